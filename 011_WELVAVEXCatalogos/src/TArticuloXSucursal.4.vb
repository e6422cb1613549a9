' Partial class code for Articulo_x_Sucursal rows: one method bulk-sets the discount limit and
' update timestamp for chosen branches, narrowed by Casa, article, category and provider filters.
' The other reads, for one article, each branch's costs, discount, pricing policy and
' tax-inclusive price into _Data. Both run on the class's transaction connection and take the
' company and article from _Cols. The update reads general parameters first, because
' SubNivelesCategoria decides which category-level tables are joined and which level the article
' and category filters attach to. Both return False on failure after storing the message in
' _MsgError and passing it to Save_Msg, instead of throwing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Partial Public Class TArticuloXSucursal
    Inherits TManagerTable

    Public Function Actualizar_Limite_Descuento_Masivo(ByVal pSucursales As String, ByVal pFactor As Double, ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim cmd As TUpdate = New TUpdate(_Transaccion.Conexion)

            ' ParamGen starts as a new record, so it can still be read when Load returns False;
            ' SubNivelesCategoria then keeps whatever that new record holds.
            Dim ParamGen As New WELVAVEX.AccesoTablas.TRegParamGenerales
            Dim MParametros As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)
            If MParametros.Load() Then
                ParamGen = MParametros.Param
            End If

            ' The category levels form a chain: B1 matches A1, C1 matches B1, D1 matches C1 and E1
            ' matches D1, each on every key of the level above. They are only built here.
            ' SubNivelesCategoria later decides which of them enter the FROM, and they must be
            ' added in this order because each one references the previous alias.
            Dim JoinSub2 As New WELVAVEX.AccesoDatos.TJoin(TTipoJoin.Inner, "SubCategoria_Articulo", "B1", True)
            With JoinSub2
                .Where(New TField("A1", "Emp_Id"), OperadoresFiltros.Igual, New TField("B1", "Emp_Id"))
                .Where(New TField("A1", "Categoria_Id"), OperadoresFiltros.Igual, New TField("B1", "Categoria_Id"))
            End With

            Dim JoinSub3 As New WELVAVEX.AccesoDatos.TJoin(TTipoJoin.Inner, "SubCategoria2_Articulo", "C1", True)
            With JoinSub3
                .Where(New TField("C1", "Emp_Id"), OperadoresFiltros.Igual, New TField("B1", "Emp_Id"))
                .Where(New TField("C1", "Categoria_Id"), OperadoresFiltros.Igual, New TField("B1", "Categoria_Id"))
                .Where(New TField("C1", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("B1", "SubCategoria_Id"))
            End With

            Dim JoinSub4 As New WELVAVEX.AccesoDatos.TJoin(TTipoJoin.Inner, "SubCategoria3_Articulo", "D1", True)
            With JoinSub4
                .Where(New TField("D1", "Emp_Id"), OperadoresFiltros.Igual, New TField("C1", "Emp_Id"))
                .Where(New TField("D1", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C1", "Categoria_Id"))
                .Where(New TField("D1", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria_Id"))
                .Where(New TField("D1", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria2_Id"))
            End With

            Dim JoinSub5 As New WELVAVEX.AccesoDatos.TJoin(TTipoJoin.Inner, "SubCategoria4_Articulo", "E1", True)
            With JoinSub5
                .Where(New TField("E1", "Emp_Id"), OperadoresFiltros.Igual, New TField("D1", "Emp_Id"))
                .Where(New TField("E1", "Categoria_Id"), OperadoresFiltros.Igual, New TField("D1", "Categoria_Id"))
                .Where(New TField("E1", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria_Id"))
                .Where(New TField("E1", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria2_Id"))
                .Where(New TField("E1", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria3_Id"))
            End With

            Dim JoinArticulo As New WELVAVEX.AccesoDatos.TJoin(TTipoJoin.Inner, "Articulo", "A", True)
            With JoinArticulo
                ' Articulo is tied to the deepest category level in use, on every key column of
                ' that level. Example: SubNivelesCategoria = 3 ties A to C1 on Emp_Id,
                ' Categoria_Id, SubCategoria_Id and SubCategoria2_Id, and only B1 and C1 are
                ' joined below A1.
                Select Case ParamGen.SubNivelesCategoria
                    Case 5
                        .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E1", "Emp_Id"))
                        .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("E1", "Categoria_Id"))
                        .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria_Id"))
                        .Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria2_Id"))
                        .Where(New TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria3_Id"))
                        .Where(New TField("A", "SubCategoria4_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria4_Id"))
                    Case 4
                        .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D1", "Emp_Id"))
                        .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("D1", "Categoria_Id"))
                        .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria_Id"))
                        .Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria2_Id"))
                        .Where(New TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria3_Id"))
                    Case 3
                        .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C1", "Emp_Id"))
                        .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C1", "Categoria_Id"))
                        .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria_Id"))
                        .Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria2_Id"))
                    Case 2
                        .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B1", "Emp_Id"))
                        .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("B1", "Categoria_Id"))
                        .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("B1", "SubCategoria_Id"))
                End Select
            End With

            Dim JoinProveedor As New WELVAVEX.AccesoDatos.TJoin(TTipoJoin.Inner, "Articulo_x_Proveedor", "B", True)
            With JoinProveedor
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            End With

            ' These filters are appended to the Articulo join's own conditions, not to the
            ' command's WHERE. Because the join is inner, articles that fail them drop out of the
            ' update. Casas and Categorias go through TConjunto, while Articulos goes through
            ' TConjuntoString.
            If Param.Casas <> "Todas" Then
                JoinArticulo.Where(New TField("A", "Casa_Id"), OperadoresFiltros.En, New TConjunto(Param.Casas))
            End If
            If Param.Articulos <> "Todos" Then
                JoinArticulo.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjuntoString(Param.Articulos))
            End If
            ' The category list is compared with Consecutivo on the same level that A was tied to
            ' above, so only ids of that level can match.
            If Param.Categorias <> "Todas" Then
                Select Case ParamGen.SubNivelesCategoria
                    Case 5
                        JoinArticulo.Where(New TField("E1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                    Case 4
                        JoinArticulo.Where(New TField("D1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                    Case 3
                        JoinArticulo.Where(New TField("C1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                    Case 2
                        JoinArticulo.Where(New TField("B1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                End Select

            End If
            ' Both branches build the same UPDATE. The provider branch only adds an inner join to
            ' Articulo_X_Proveedor, so articles without any of the listed providers are left out.
            If Param.Proveedores = "Todos" Then
                cmd.Table = "Articulo_x_Sucursal"
                cmd.SetValue("AXS_Limite_Desc", New TValue(pFactor))
                cmd.SetValue("AxS_Fec_Actualizacion", New TValue(Now))

                ' AXS and A1 enter as plain FROM sources. AXS is tied to the article chain only by
                ' the Articulo_Id condition at the end of this branch. Without it, every AXS row
                ' of the chosen branches would be updated whenever any article matched.
                cmd.From(New TFrom("Articulo_x_Sucursal", "AXS", True))
                cmd.From(New TFrom("Categoria_Articulo", "A1", True))
                cmd.From(JoinSub2)
                ' Each level is added up to the configured depth, so a depth of 2 uses only B1.
                If ParamGen.SubNivelesCategoria >= 3 Then
                    cmd.From(JoinSub3)
                End If

                If ParamGen.SubNivelesCategoria >= 4 Then
                    cmd.From(JoinSub4)
                End If

                If ParamGen.SubNivelesCategoria >= 5 Then
                    cmd.From(JoinSub5)
                End If

                cmd.From(JoinArticulo)

                ' Rows are limited to the current company and to the branch ids in pSucursales.
                cmd.Where(New TField("AXS", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                cmd.Where(New TField("AXS", "Suc_Id"), OperadoresFiltros.En, New TConjunto(pSucursales))

                ' The product list is applied to AXS as well as to A. AXS is always tied to A by
                ' Articulo_Id.
                If Param.Articulos <> "Todos" Then
                    cmd.Where(New TField("AXS", "Articulo_Id"), OperadoresFiltros.En, New TConjuntoString(Param.Articulos))
                End If
                cmd.Where(New TField("AXS", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            Else
                ' An article with several of the listed providers produces several joined rows.
                ' Every row sets the same two values, so the outcome is the same.
                Dim JoinProv As New WELVAVEX.AccesoDatos.TJoin(TTipoJoin.Inner, "Articulo_X_Proveedor", "C", True)
                With JoinProv
                    .Where(New TField("C", "Prov_Id"), OperadoresFiltros.En, New TConjunto(Param.Proveedores))
                    .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                    .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
                End With

                cmd.Table = "Articulo_x_Sucursal"
                cmd.SetValue("AXS_Limite_Desc", New TValue(pFactor))
                cmd.SetValue("AxS_Fec_Actualizacion", New TValue(Now))

                cmd.From(New TFrom("Articulo_x_Sucursal", "AXS", True))
                cmd.From(New TFrom("Categoria_Articulo", "A1", True))
                cmd.From(JoinSub2)
                If ParamGen.SubNivelesCategoria >= 3 Then
                    cmd.From(JoinSub3)
                End If

                If ParamGen.SubNivelesCategoria >= 4 Then
                    cmd.From(JoinSub4)
                End If

                If ParamGen.SubNivelesCategoria >= 5 Then
                    cmd.From(JoinSub5)
                End If

                cmd.From(JoinArticulo)
                cmd.From(JoinProv)

                cmd.Where(New TField("AXS", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                cmd.Where(New TField("AXS", "Suc_Id"), OperadoresFiltros.En, New TConjunto(pSucursales))

                If Param.Articulos <> "Todos" Then
                    cmd.Where(New TField("AXS", "Articulo_Id"), OperadoresFiltros.En, New TConjuntoString(Param.Articulos))
                End If
                cmd.Where(New TField("AXS", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            End If

            ' cmd.Clear runs only after a successful execute. On failure the command's message is
            ' kept in _MsgError and the method returns False.
            If cmd.Execute Then
                cmd.Clear()
            Else
                Save_Msg(Me, cmd.MSG_Error, "Actualizar_Limite_Descuento_Masivo")
                _MsgError = cmd.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            ' Exceptions raised while building or running the command become a False return.
            ' ex.Source is logged where the other path logs the method name.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one row per branch for the article in _Cols.Articulo_Id into _Data as table
    ''' AXS_PRECIOS, then adds the detail table when Agregar_Detalle_Precios returns one. Returns
    ''' False only when the query fails or throws.
    ''' </summary>
    Public Function Lista_Precios_Costo_x_Sucursal() As Boolean
        Try
            Dim cmd As New TQuery(_Transaccion.Conexion)
            ' Turns AxS_Precio_Fijo into a policy label: 0 gives "Precio Fijo", 1 gives "Margen
            ' sobre costo menos descuento", and any other value falls to the default "Margen sobre
            ' costo".
            Dim CasPoliExp As New TCase(New TField("A", "AxS_Precio_Fijo"), New TValue("Margen sobre costo"), "Política")
            With CasPoliExp
                .AddWhen(New TValue(0), New TValue("Precio Fijo"))
                .AddWhen(New TValue(1), New TValue("Margen sobre costo menos descuento"))
            End With
            ' Precio_Total is AXS_Precio1 multiplied by one plus the summed tax percentages
            ' divided by Cien_Porciento. Example, taking Cien_Porciento as 100: a price of 200
            ' with taxes of 13 and 2 gives 200 × (1 + 15/100) = 230. With no tax rows, ISNULL
            ' makes the sum 0, and the total equals AXS_Precio1.
            Dim PrecioTotal As New TExpOperation(New TField("A", "AXS_Precio1"), OperacionExp.Mult, _
                        New TExpOperation(New TValue(1), OperacionExp.Suma, _
                        New TExpOperation(New TIsNull(New TSum(New TField("D", "Impuesto_Porcentaje")), New TValue(0)), OperacionExp.Div, _
                        New TValue(Cien_Porciento))), "Precio_Total")

            ' Both tax joins are left joins, so branches with no tax rows for the article are
            ' still listed. D matches a tax only when it is assigned to the article (C) and also
            ' set up for that same branch.
            Dim JoinImpArticulo As New TJoin(TTipoJoin.Left, "Impuesto_Articulo", "C", True)
            With JoinImpArticulo
                .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            End With

            Dim JoinImpuestoSuc As New TJoin(TTipoJoin.Left, "Impuesto_Sucursal", "D", True)
            With JoinImpuestoSuc
                .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                .Where(New TField("D", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("C", "Impuesto_Id"))
            End With
            With cmd
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("S", "Suc_Nombre"))
                .Selected(New TField("A", "AxS_Ultimo_Costo"))
                .Selected(New TField("A", "AxS_Descuento"))
                .Selected(New TField("A", "AxS_Costo_Actual"))
                .Selected(CasPoliExp)
                .Selected(PrecioTotal)

                .From(New TFrom("Sucursal", "S", True))
                .From(New TFrom("Articulo_x_Sucursal", "A", True))
                .From(JoinImpArticulo)
                .From(JoinImpuestoSuc)

                .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                ' Branch ids of 0 or below are excluded.
                .Where(New TField("S", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                ' Grouping is needed because SUM over the tax rows collapses several taxes per
                ' branch into one row. AxS_Precio_Fijo and AxS_Precio1 are grouped as well because
                ' the CASE and the price expression use them.
                .GroupBy("A", "Suc_Id")
                .GroupBy("S", "Suc_Nombre")
                .GroupBy("A", "AxS_Ultimo_Costo")
                .GroupBy("A", "AxS_Descuento")
                .GroupBy("A", "AxS_Costo_Actual")
                .GroupBy("A", "AxS_Precio_Fijo")
                .GroupBy("A", "AxS_Precio1")
            End With
            ' The query result is renamed before it is added, so callers can find it in _Data as
            ' AXS_PRECIOS.
            If cmd.Open Then
                cmd.Data.TableName = "AXS_PRECIOS"
                _Data.Tables.Add(cmd.Data)

                ' A Nothing detail result still counts as success. Only the main table is then
                ' present in _Data.
                Dim DtDetalle As DataTable = Agregar_Detalle_Precios()
                If Not IsNothing(DtDetalle) Then
                    DtDetalle.TableName = "AXS_PRECIOS_DETALLE"
                    _Data.Tables.Add(DtDetalle)
                End If

                Return True
            Else
                _MsgError = cmd.MSG_Error
                Save_Msg(Me, _MsgError, "Lista_Precios_Costo_x_Sucursal")
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Save_Msg(Me, _MsgError, "Lista_Precios_Costo_x_Sucursal")
            Return False
        End Try
    End Function

End Class
