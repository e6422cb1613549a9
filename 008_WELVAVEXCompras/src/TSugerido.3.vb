' Loads lookup data for a purchase suggestion into the shared _Data DataSet and sends the
' suggestion's orders to suppliers. Each query is built with the AccesoDatos TQuery builder on the
' connection of the current _Transaccion and is filtered by company. On success the result table
' is added to _Data and _Eof records whether it came back empty. Every method except
' ObtenerLocSugerido wraps its work in a Try block and reports failure by returning False with the
' reason in _MsgError. EnviarEmailProveedor relies on a first table already in _Data whose rows
' line up with the order details it reads.
Imports WELVAVEX.Inventario
Imports WELVAVEX.AccesoDatos.OperadoresFiltros

Partial Public Class TSugerido
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' Returns the branches of one active purchasing center. Param.Empresa fixes company A,
    ''' Param.Id and CC_Activo = 1 select header B, detail rows C link B to its branches, and D
    ''' supplies each branch's name. An inactive center, or one without detail rows, still opens
    ''' with zero rows, so the method returns True with _Eof set. There is no Try block here, so an
    ''' exception from the builder or from Open reaches the caller.
    ''' </summary>
    Public Function ObtenerLocSugerido(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Dim Qry As New AccesoDatos.TQuery(Me._Transaccion.Conexion)

        Qry.Selected(New AccesoDatos.TField("A", "Emp_Id"))
        Qry.Selected(New AccesoDatos.TField("A", "Emp_Nombre"))
        Qry.Selected(New AccesoDatos.TField("B", "CC_Id"))
        Qry.Selected(New AccesoDatos.TField("B", "CC_Nombre"))
        Qry.Selected(New AccesoDatos.TField("D", "Suc_Id"))
        Qry.Selected(New AccesoDatos.TField("D", "Suc_Nombre"))

        Qry.From(New AccesoDatos.TFrom("Empresa", "A", True))
        Qry.From(New AccesoDatos.TFrom("CentroCompras_Encabezado", "B", True))
        Qry.From(New AccesoDatos.TFrom("CentroCompras_Detalle", "C", True))
        Qry.From(New AccesoDatos.TFrom("Sucursal", "D", True))

        Qry.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Empresa))
        Qry.Where(New AccesoDatos.TField("B", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Emp_Id"))
        Qry.Where(New AccesoDatos.TField("B", "CC_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Id))
        Qry.Where(New AccesoDatos.TField("B", "CC_Activo"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(1))

        ' C and D are matched on both Emp_Id and their own key, giving one output row per branch
        ' listed in the center's detail.
        Qry.Where(New AccesoDatos.TField("C", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Emp_Id"))
        Qry.Where(New AccesoDatos.TField("C", "CC_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "CC_Id"))

        Qry.Where(New AccesoDatos.TField("D", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Emp_Id"))
        Qry.Where(New AccesoDatos.TField("D", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Suc_Id"))

        If Qry.Open Then

            ' Clear is reached only after a successful Open, so a failed query leaves _Data as it
            ' was.
            Me._Eof = IIf(Qry.RowCount <= 0, True, False)
            Me.Clear()
            Me._Data.Tables.Add(Qry.Data)
            Me._MsgError = ""
            Return True
        Else
            ' The failure is logged with the method name as its source, while the catch blocks in
            ' this file pass ex.Source instead.
            MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "ObtenerLocSugerido")
            Me._MsgError = Qry.MSG_Error
            Return False
        End If
    End Function

    ''' <summary>
    ''' Lists the subcategories of category pCat_Id for _Cols.Emp_ID as an Id/Nombre table named
    ''' Subcategorias, sorted by name. The Subcategoria filter narrows it to one id. If
    ''' ObtenerFiltros returns 7, only subcategory 7 is listed, and only if it belongs to pCat_Id; a
    ''' value of 0 or less lists every subcategory of the category.
    ''' </summary>
    Public Function ObtenerListaSubCategorias(pCat_Id As Integer) As Boolean

        Try
            ' The filter value is kept in _ArtSubCat, so the field holds the last value read even
            ' when the query later fails.
            Me._ArtSubCat = ObtenerFiltros("Subcategoria")
            Dim Qry As New AccesoDatos.TQuery(Me._Transaccion.Conexion)
            Qry.Selected(New AccesoDatos.TField("A", "Subcategoria_Id", "Id"))
            Qry.Selected(New AccesoDatos.TFormatIDNombre("A", "Subcategoria_Id", "Subcategoria_Nombre", "Nombre"))
            Qry.From(New AccesoDatos.TFrom("Subcategoria_Articulo", "A", True))
            Qry.Where(New AccesoDatos.TField("A", "Emp_Id"), Igual, New AccesoDatos.TValue(Me._Cols.Emp_ID))
            Qry.Where(New AccesoDatos.TField("A", "Categoria_Id"), Igual, New AccesoDatos.TValue(pCat_Id))
            Qry.OrdenBy("A", "Subcategoria_Nombre", WELVAVEX.AccesoDatos.TipoOrden.Ascendente)
            If Me._ArtSubCat > 0 Then
                Qry.Where(New AccesoDatos.TField("A", "Subcategoria_Id"), Igual, New AccesoDatos.TValue(Me._ArtSubCat))
            End If
            If Qry.Open Then
                Me._Eof = IIf(Qry.RowCount <= 0, True, False)
                Me.Clear()
                Qry.Data.TableName = "Subcategorias"
                Me._Data.Tables.Add(Qry.Data)
                Return True
            Else
                ' A failed Open is not logged here; only _MsgError is set, whereas exceptions are
                ' also logged in the Catch.
                Me._MsgError = Qry.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Builds up to five Id/Nombre lookup tables in _Data, in this order: Sucursales, Proveedores,
    ''' Categorias, Casas and Rotacion. Only the first query is preceded by Clear, so the later
    ''' tables join it in the same DataSet, and _Eof ends up describing the last query that ran. A
    ''' failure at any step returns False but leaves the tables already added in _Data.
    ''' </summary>
    Public Function ObtenerListaFiltrosDetalle() As Boolean
        Try
            Dim vQry As New AccesoDatos.TQuery(Me._Transaccion.Conexion)
            vQry.Selected(New AccesoDatos.TField("A", "Suc_Id", "Id"))
            vQry.Selected(New AccesoDatos.TFormatIDNombre("A", "Suc_Id", "Suc_Nombre", "Nombre"))
            vQry.From(New AccesoDatos.TFrom("Sucursal", "A", True))
            vQry.Where(New AccesoDatos.TField("A", "Emp_Id"), Igual, New AccesoDatos.TValue(Me._Cols.Emp_ID))
            ' Branches are always limited to the set returned by ObtenerFiltros("Sucursales"),
            ' passed as a TConjunto to the En operator.
            vQry.Where(New AccesoDatos.TField("A", "Suc_Id"), En, New AccesoDatos.TConjunto(Me.ObtenerFiltros("Sucursales")))
            vQry.OrdenBy("A", "Suc_Nombre", AccesoDatos.TipoOrden.Ascendente)
            If vQry.Open Then
                Me._Eof = IIf(vQry.RowCount <= 0, True, False)
                Me.Clear()
                vQry.Data.TableName = "Sucursales"
                Me._Data.Tables.Add(vQry.Data)


                ' The supplier table is optional: an empty Proveedores filter adds no Proveedores
                ' table at all, so consumers must not assume it exists.
                Dim vCadena As String = Me.ObtenerFiltros("Proveedores")
                If vCadena <> "" Then
                    Dim vQryProv As New AccesoDatos.TQuery(Me._Transaccion.Conexion)
                    vQryProv.Selected(New AccesoDatos.TField("A", "Prov_Id", "Id"))
                    vQryProv.Selected(New AccesoDatos.TFormatIDNombre("A", "Prov_Id", "Prov_Nombre", "Nombre"))
                    vQryProv.From(New AccesoDatos.TFrom("Proveedor", "A", True))
                    vQryProv.Where(New AccesoDatos.TField("A", "Emp_Id"), Igual, New AccesoDatos.TValue(Me._Cols.Emp_ID))
                    vQryProv.Where(New AccesoDatos.TField("A", "Prov_Id"), En, New AccesoDatos.TConjunto(vCadena))
                    vQryProv.OrdenBy("A", "Prov_Nombre", AccesoDatos.TipoOrden.Ascendente)
                    If vQryProv.Open Then
                        Me._Eof = IIf(vQryProv.RowCount <= 0, True, False)
                        vQryProv.Data.TableName = "Proveedores"
                        Me._Data.Tables.Add(vQryProv.Data)
                    Else
                        Me._MsgError = vQryProv.MSG_Error
                        Return False
                    End If
                End If

                Dim vQryCat As New AccesoDatos.TQuery(Me._Transaccion.Conexion)
                vQryCat.Selected(New AccesoDatos.TField("A", "Categoria_Id", "Id"))
                vQryCat.Selected(New AccesoDatos.TFormatIDNombre("A", "Categoria_Id", "Categoria_Nombre", "Nombre"))
                vQryCat.From(New AccesoDatos.TFrom("Categoria_Articulo", "A", True))
                vQryCat.Where(New AccesoDatos.TField("A", "Emp_Id"), Igual, New AccesoDatos.TValue(Me._Cols.Emp_ID))
                ' _ArtCat works like _ArtSubCat: a positive value restricts the list to that
                ' single category, otherwise every category of the company is listed.
                Me._ArtCat = ObtenerFiltros("Categoria")
                If Me._ArtCat > 0 Then
                    vQryCat.Where(New AccesoDatos.TField("A", "Categoria_Id"), Igual, New AccesoDatos.TValue(Me._ArtCat))
                End If

                vQryCat.OrdenBy("A", "Categoria_Nombre", AccesoDatos.TipoOrden.Ascendente)
                If vQryCat.Open Then
                    Me._Eof = IIf(vQryCat.RowCount <= 0, True, False)
                    vQryCat.Data.TableName = "Categorias"
                    Me._Data.Tables.Add(vQryCat.Data)
                Else
                    Me._MsgError = vQryCat.MSG_Error
                    Return False
                End If

                Dim vQryCasa As New AccesoDatos.TQuery(Me._Transaccion.Conexion)
                vQryCasa.Selected(New AccesoDatos.TField("A", "Casa_Id", "Id"))
                vQryCasa.Selected(New AccesoDatos.TFormatIDNombre("A", "Casa_Id", "Casa_Nombre", "Nombre"))
                vQryCasa.From(New AccesoDatos.TFrom("Casa", "A", True))
                vQryCasa.Where(New AccesoDatos.TField("A", "Emp_Id"), Igual, New AccesoDatos.TValue(Me._Cols.Emp_ID))
                ' Houses follow the opposite rule to suppliers. An empty Casas filter still adds a
                ' Casas table holding every house of the company, and a non-empty filter limits it
                ' to the listed ids.
                Me._CasaList = Me.ObtenerFiltros("Casas")
                If Me._CasaList <> "" Then
                    vQryCasa.Where(New AccesoDatos.TField("A", "Casa_Id"), En, New AccesoDatos.TConjunto(Me._CasaList))
                End If
                vQryCasa.OrdenBy("A", "Casa_Nombre", AccesoDatos.TipoOrden.Ascendente)
                If vQryCasa.Open Then
                    Me._Eof = IIf(vQryCasa.RowCount <= 0, True, False)
                    vQryCasa.Data.TableName = "Casas"
                    Me._Data.Tables.Add(vQryCasa.Data)

                    ' agregar el filtro de rotacion
                    Me._ArtRotacion = Me.ObtenerFiltros("Rotacion")
                    ' Rotation has no database table behind it. The table is built in memory from
                    ' the filter string, only when that string is non-empty, and does not change
                    ' _Eof.
                    If Me._ArtRotacion <> "" Then
                        Dim vtblRotacion As New DataTable("Rotacion")
                        vtblRotacion.Columns.Add("Id")
                        vtblRotacion.Columns.Add("Nombre")
                        ' Quotes are stripped before splitting. "'A','B'" becomes "A,B" and yields
                        ' two rows, with Id and Nombre both A, then both B. Spaces are kept, so
                        ' "'A', 'B'" gives " B" as the second value.
                        Me._ArtRotacion = Me._ArtRotacion.Replace("'", "")
                        Dim vRow As DataRow
                        For Each rot As String In Me._ArtRotacion.Split(",")
                            vRow = vtblRotacion.NewRow
                            vRow("Id") = rot
                            vRow("Nombre") = rot
                            vtblRotacion.Rows.Add(vRow)
                        Next
                        Me._Data.Tables.Add(vtblRotacion)
                    End If
                    Return True
                Else
                    Me._MsgError = vQryCasa.MSG_Error
                    Return False
                End If
            Else
                Me._MsgError = vQry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends every order produced by the current suggestion (_Cols.Emp_ID, _Cols.Sugerido_ID) after
    ''' writing pObservacion into its header. LOC rows go through TOrdenLocal and EXT rows through
    ''' TOrdenExterior; any other type is skipped. A failed send only clears vResult and the loop
    ''' goes on.
    ''' </summary>
    Public Function EnviarEmailProveedor(ByVal pObservacion As String) As Boolean

        Try
            Dim Orden As New TOrdenLocal(Me._Transaccion.Conexion)
            Dim OrdenE As New TOrdenExterior(Me._Transaccion.Conexion)

            ' One ParamFilter is reused for all rows, so a field that a branch does not set keeps
            ' the previous row's value. An EXT row carries the Agencia of an earlier LOC row, and
            ' a LOC row carries the Dir_Entrega of an earlier EXT row.
            Dim Param As New AccesoTablas.ParamFilter
            Dim vResult As Boolean = True

            Dim Qry As New AccesoDatos.TQuery(Me._Transaccion.Conexion)
            Dim Reg As DataRow
            ' vInd counts every detail row, whatever its type, and picks the matching row of
            ' _Data.Tables(0) for an external order's delivery address.
            Dim vInd As Integer = 0
            Qry.Selected(New AccesoDatos.TField("Tipo_Doc"))
            Qry.Selected(New AccesoDatos.TField("Suc_id"))
            Qry.Selected(New AccesoDatos.TField("Documento_id"))
            Qry.From(New AccesoDatos.TFrom("Sugerido_Pedido_Orden_Detalle", True))
            Qry.Where(New AccesoDatos.TField("Emp_ID"), Igual, New AccesoDatos.TValue(Me._Cols.Emp_ID))
            Qry.Where(New AccesoDatos.TField("Sugerido_ID"), Igual, New AccesoDatos.TValue(Me._Cols.Sugerido_ID))
            If Qry.Open Then
                For Each Reg In Qry.Data.Rows
                    If Reg("Tipo_Doc") = "LOC" Then
                        ' Each order is reloaded by key before use: Clear, set the three key
                        ' fields, then ListKey, after which Prov_Id and Agencia_Id are read from
                        ' the loaded order. If Encabezado has no row after ListKey, Rows(0) throws
                        ' and the Catch returns False without changing the state.
                        Orden.Clear()
                        Orden.Col.Emp_Id = Me._Cols.Emp_ID
                        Orden.Col.Suc_Id = CInt(Reg("Suc_id"))
                        Orden.Col.Orden_Id = CLng(Reg("Documento_id"))
                        Orden.ListKey()
                        Orden.Data.Tables("Encabezado").Rows(0)("Orden_Observacion") = pObservacion
                        Param.Empresa = Me._Cols.Emp_ID
                        Param.Sucursal = CInt(Reg("Suc_id"))
                        Param.Proveedor = Orden.Col.Prov_Id
                        Param.Agencia = Orden.Col.Agencia_Id
                        Param.Id = CLng(Reg("Documento_id"))
                        If Not Orden.EnviarOrden(Param, Nothing) Then
                            vResult = False
                        End If

                    ElseIf Reg("Tipo_Doc") = "EXT" Then
                        OrdenE.Clear()
                        OrdenE.Col.Emp_Id = Me._Cols.Emp_ID
                        OrdenE.Col.Suc_Id = CInt(Reg("Suc_id"))
                        ' The external order id is converted with CInt, while the local one uses
                        ' CLng, so a Documento_id above Integer.MaxValue overflows into the Catch.
                        OrdenE.Col.Orden_Id = CInt(Reg("Documento_id"))
                        OrdenE.ListKey()
                        OrdenE.Data.Tables("Encabezado").Rows(0)("Orden_Comentario") = pObservacion

                        ' This needs _Data.Tables(0) to be loaded beforehand with a Dir_id column
                        ' and rows in the same order as the detail query, because the row is
                        ' chosen by position. A missing row or column raises an exception, and the
                        ' method returns False.
                        Param.Dir_Entrega = Nothing
                        Param.Dir_Entrega = CInt(Me._Data.Tables(0).Rows(vInd)("Dir_id"))
                        Param.Empresa = Me._Cols.Emp_ID
                        Param.Sucursal = CInt(Reg("Suc_id"))
                        Param.Proveedor = OrdenE.Col.Prov_Id
                        Param.Id = CLng(Reg("Documento_id"))
                        If Not OrdenE.EnviarOrden(Param) Then
                            vResult = False
                        End If
                    End If
                    ' The index advances after every row, skipped types included, so it stays
                    ' aligned with _Data.Tables(0).
                    vInd += 1


                Next
            Else
                ' If the detail query fails, nothing is sent and the state is left unchanged.
                Me._MsgError = Qry.MSG_Error
                Return False
            End If
            ' The state becomes "EN" and is saved even when some sends failed. Only an exception
            ' or a detail query that did not open skips it.
            Me._Cols.Estado = "EN"
            Me.ModificarEstado()

            Return vResult
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Lists the discounts recorded for one article of one suggestion; the keys come from the
    ''' parameters rather than _Cols. Each Sugerido_Descuento row is matched to its supplier and to
    ''' its discount definition, so rows without a match in Proveedor or Prov_Def_Descuentos drop
    ''' out. Results are sorted by supplier, then by definition id.
    ''' </summary>
    Public Function Obtener_Descuentos_Asociados(ByVal pEmp_Id As Integer, ByVal pSugerido_Id As Integer, ByVal pArticulo_Id As String) As Boolean
        Try

            Dim vQry As New AccesoDatos.TQuery(Me._Transaccion.Conexion)

            ' Id and Proveedor are each built by TConcat from two columns with "-" as the last
            ' argument. The first pairs the supplier id with the article id, and the second pairs
            ' it with the supplier name.
            vQry.Selected(New AccesoDatos.TConcat("A", "Prov_Id", "A", "Articulo_Id", "Id", "-"))
            vQry.Selected(New AccesoDatos.TConcat("A", "Prov_Id", "B", "Prov_Nombre", "Proveedor", "-"))
            vQry.Selected(New AccesoDatos.TField("C", "DefDesc_Nombre", "Descuento"))
            vQry.Selected(New AccesoDatos.TField("A", "Detalle_Desc_Porc", "Porcentaje"))
            vQry.Selected(New AccesoDatos.TField("A", "Detalle_Desc_monto", "Monto"))

            vQry.From(New AccesoDatos.TFrom("Sugerido_Descuento", "A", True))
            vQry.From(New AccesoDatos.TFrom("Proveedor", "B", True))
            vQry.From(New AccesoDatos.TFrom("Prov_Def_Descuentos", "C", True))

            vQry.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pEmp_Id))
            vQry.Where(New AccesoDatos.TField("A", "Sugerido_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pSugerido_Id))
            vQry.Where(New AccesoDatos.TField("A", "Articulo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pArticulo_Id))

            vQry.Where(New AccesoDatos.TField("B", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Emp_Id"))
            vQry.Where(New AccesoDatos.TField("B", "Prov_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Prov_Id"))

            vQry.Where(New AccesoDatos.TField("C", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Emp_Id"))
            vQry.Where(New AccesoDatos.TField("C", "DefDesc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "DefDesc_Id"))

            vQry.OrdenBy("A", "Prov_Id", AccesoDatos.TipoOrden.Ascendente)
            vQry.OrdenBy("C", "DefDesc_Id", AccesoDatos.TipoOrden.Ascendente)

            If vQry.Open Then
                ' The table is appended without Clear, without a table name and without updating
                ' _Eof, so it joins whatever tables _Data already holds from earlier calls.
                Me._Data.Tables.Add(vQry.Data)
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, vQry.MSG_Error, "Obtener_Descuentos_Asociados")
                Me._MsgError = vQry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
