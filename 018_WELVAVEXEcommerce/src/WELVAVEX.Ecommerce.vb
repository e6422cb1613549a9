' Looks up article data for the e-commerce catalog through the TQuery, TJoin and TField builders,
' running each query on the connection of the inherited _Transaccion and mapping the result rows
' into record lists. There are three independent lookups: the text attribute values of the current
' article at a branch, up to twelve articles often sold together with a given set of articles, and
' the sale status of a list of articles. The first two read the company from _Cols.Emp_Id, so
' _Cols must be loaded before they are called. Every method catches exceptions, logs them with
' MENSAJES.Metodos.Save_Msg, stores the message in _MsgError and returns Nothing, so callers need
' to check both the result and _MsgError.
Partial Public Class TEcoArticulo
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Returns attribute name and value pairs for the article in _Cols.Articulo_Id at branch
    ''' pSuc_Id, leaving out attributes shown as images. It returns Nothing when no rows match or on
    ''' error, and also when Open fails, because the function then reaches its end without a Return.
    ''' </summary>
    Function Consultar_Attributo_Texto_Por_Articulo(ByVal pSuc_Id As Integer) As List(Of AccesoTablas.TRegVariacionArticulo)
        Try

            ' The Where calls on a join form its ON clause: A is linked to its detail rows in B,
            ' and only attributes with Representar_Imagen = 0 and detail rows with
            ' Atributo_Detalle_Id = 0 are kept, for the current company.
            Dim sql As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Inner, "Eco_Articulo_Atributo_Detalle", "B", True)
            With sql
                .Where(New AccesoDatos.TField("A", "Articulo_Atributo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Articulo_Atributo_Id"))
                .Where(New AccesoDatos.TField("A", "Representar_Imagen"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(0))
                .Where(New AccesoDatos.TField("B", "Atributo_Detalle_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(0))
                .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Me._Cols.Emp_Id))
            End With


            ' C supplies the attribute name that is selected as Nombre.
            Dim xTJoinDetalle As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Inner, "Eco_Atributo", "C", True)
            xTJoinDetalle.Where(New AccesoDatos.TField("A", "Atributo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Atributo_Id"))

            ' Joining D does two things: it keeps the article only if it is assigned to branch
            ' pSuc_Id, and it fixes the article to _Cols.Articulo_Id, so an article missing from
            ' that branch yields no rows.
            Dim xTJoinSuc As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Inner, "Eco_articulo_x_sucursal", "D", True)
            xTJoinSuc.Where(New AccesoDatos.TField("D", "Articulo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Articulo_Id"))
            xTJoinSuc.Where(New AccesoDatos.TField("D", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pSuc_Id))
            xTJoinSuc.Where(New AccesoDatos.TField("D", "Articulo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Me._Cols.Articulo_Id))

            Dim xTQuery As New AccesoDatos.TQuery(Me._Transaccion.Conexion)
            With xTQuery
                .Selected(New AccesoDatos.TField("C", "Nombre"))
                .Selected(New AccesoDatos.TField("B", "Valor"))
                ' The base table aliased A goes first because the ON clause of every later join
                ' refers to A.
                .From(New AccesoDatos.TFrom("Eco_Articulo_Atributo", "A", True))
                .From(sql)
                .From(xTJoinDetalle)
                .From(xTJoinSuc)

            End With

            If xTQuery.Open Then
                If xTQuery.RowCount > 0 Then
                    Dim xLista As New List(Of AccesoTablas.TRegVariacionArticulo)
                    ' Each result row becomes one record; no ORDER BY is added, so the list
                    ' follows whatever order the database returns.
                    xLista = (From xDatos As DataRow In xTQuery.Data.Rows
                              Select New AccesoTablas.TRegVariacionArticulo With {
                                  .Atributo_Nombre = xDatos("Nombre"),
                                  .Valor = xDatos("Valor")
                }).ToList

                    Return xLista


                Else
                    ' An empty result gives Nothing rather than an empty list.
                    Return Nothing

                End If
            End If


        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Suggests articles that appear paired with any id in pArticulosIds in
    ''' Eco_Venta_Frecuente_Articulo, and returns their catalog data sorted by name. A null or empty
    ''' pArticulosIds returns an empty list, while no matching rows or a failed Open returns
    ''' Nothing.
    ''' </summary>
    Function Consultar_Articulos_Clientes_Tambien_Compraron(ByVal pSuc_Id As Integer, ByVal pArticulosIds As String()) As List(Of AccesoTablas.TRegEcoArticulo)

        Try

            Dim Result As New List(Of AccesoTablas.TRegEcoArticulo)

            If Not IsNothing(pArticulosIds) AndAlso pArticulosIds.Length > 0 Then

                Dim sqlArticulos As String

                Dim ArticulosCompraronCliente As String

                ' Builds an IN-list literal: Nothing becomes an empty string and each single quote
                ' is doubled, so {"5","O'K"} becomes ('5','O''K').
                ArticulosCompraronCliente = String.Format("('{0}')", String.Join("','", pArticulosIds.Select(Function(pId) If(pId, "").Replace("'", "''"))))

                ' An article can sit in either column of the pair table, so the union takes the
                ' partner from both directions, drops the input articles and keeps the 12 with the
                ' highest Ocurrencias. The filters applied later can remove some of these, so
                ' fewer than 12 may come back.
                sqlArticulos = "Select Top 12 Articulo_Id from ( select Articulo_id Articulo_Id, Ocurrencias from dbo.Eco_Venta_Frecuente_Articulo with(Nolock) where Emp_id = '" _
                        & Me._Cols.Emp_Id & "' and suc_id ='" & pSuc_Id & "' and articulo_id2 in " & ArticulosCompraronCliente & " union " _
                        & "select Articulo_id2 Articulo_Id, Ocurrencias from dbo.Eco_Venta_Frecuente_Articulo with(Nolock) where Emp_id ='" & Me._Cols.Emp_Id & "' and suc_id ='" _
                        & pSuc_Id & "' and articulo_id in " & ArticulosCompraronCliente & " ) b where Articulo_Id not in " & ArticulosCompraronCliente & " Order by Ocurrencias desc"

                ' The left join keeps articles that have no image. An article with several images
                ' produces several rows, which the row_number and the outer id = 1 filter reduce
                ' to one.
                Dim TJoinImagen As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Left, "Eco_Articulo_Imagenes", "B", True)
                TJoinImagen.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Emp_Id"))
                TJoinImagen.Where(New AccesoDatos.TField("A", "Articulo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Articulo_Id"))

                Dim TJoinCategoria As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Inner, "Eco_Categoria_Articulo", "C", True)
                TJoinCategoria.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Emp_Id"))
                TJoinCategoria.Where(New AccesoDatos.TField("A", "Categoria_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Categoria_Id"))

                Dim TJoinSucursal As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Inner, "Eco_Articulo_x_Sucursal", "D", True)
                TJoinSucursal.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("D", "Emp_Id"))
                TJoinSucursal.Where(New AccesoDatos.TField("A", "Articulo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("D", "Articulo_Id"))

                ' The CASE has an empty input field and yields 1 as EsPadre when Articulo_Id
                ' equals Articulo_Variable_Conjunto, and 0 otherwise.
                Dim CaseEsPadre As New AccesoDatos.TCase(New AccesoDatos.TField(""), New AccesoDatos.TValue(0), "EsPadre")
                CaseEsPadre.AddWhen(New AccesoDatos.TField("A.Articulo_Id = A.Articulo_Variable_Conjunto"), New AccesoDatos.TValue(1))

                Dim TQuery As New AccesoDatos.TQuery(Me._Transaccion.Conexion)
                With TQuery
                    .Selected(New AccesoDatos.TField("A", "Articulo_Id"))
                    .Selected(New AccesoDatos.TField("A", "Articulo_Nombre"))
                    .Selected(New AccesoDatos.TField("A", "Articulo_Precio_Maximo"))
                    .Selected(New AccesoDatos.TField("D", "AxS_Precio1"))
                    .Selected(New AccesoDatos.TField("C", "Categoria_Id"))
                    .Selected(New AccesoDatos.TField("C", "Categoria_Nombre"))
                    .Selected(New AccesoDatos.TField("B", "Imagen_Path"))
                    .Selected(CaseEsPadre)
                    ' The field text carries raw SQL: Articulo_Estado plus a row_number per
                    ' article. Rows with the higher Imagen_Principal come first, so that image row
                    ' gets id 1.
                    .Selected(New AccesoDatos.TField("A", "Articulo_Estado, row_number() over (partition by  A.Articulo_Id order by  A.Articulo_Id, B.Imagen_Principal desc ) id "))
                    .From(New AccesoDatos.TFrom("Eco_Articulo", "A", True))
                    .From(TJoinImagen)
                    .From(TJoinCategoria)
                    .From(TJoinSucursal)
                    .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Me._Cols.Emp_Id))
                    ' The branch number is passed as field text rather than as a TValue, in the
                    ' same way as the subquery on the next line.
                    .Where(New AccesoDatos.TField("D", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField(CStr(pSuc_Id)))
                    ' The raw subquery string from above becomes the set for the IN filter.
                    .Where(New AccesoDatos.TField("A", "Articulo_Id"), AccesoDatos.OperadoresFiltros.En, New AccesoDatos.TField(sqlArticulos))
                    .Where(New AccesoDatos.TField("A", "Articulo_Estado"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue("A"))
                    ' Visibility values CB and BU are added with WhereOR; how they combine with
                    ' the AND conditions depends on how TQuery groups WhereOR calls.
                    .WhereOR(New AccesoDatos.TField("A", "Articulo_Visibilidad"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue("CB"))
                    .WhereOR(New AccesoDatos.TField("A", "Articulo_Visibilidad"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue("BU"))
                    .Where(New AccesoDatos.TField("D", "AxS_Activo_Venta"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(1))

                    ' Stock rule: an article flagged Articulo_OcultoSinExistencia_Eco = 1 needs
                    ' Articulo_Existencia_Eco = 1 (W1 with W2), while W3 admits articles with the
                    ' flag at 0.
                    Dim W1 As New AccesoDatos.TWhere(New AccesoDatos.TField("A", "Articulo_OcultoSinExistencia_Eco"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(1), Nothing)
                    Dim W2 As New AccesoDatos.TWhere(New AccesoDatos.TField("A", "Articulo_Existencia_Eco"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(1), Nothing)
                    Dim W3 As New AccesoDatos.TWhere(New AccesoDatos.TField("A", "Articulo_OcultoSinExistencia_Eco"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(0), Nothing)
                    .WhereOR(W1, W2, True)
                    .WhereOR(W3, Nothing, False)
                End With

                ' Wraps TQuery as the derived table tmp and keeps only id = 1, giving one row per
                ' article. Sorting by name here means the result does not keep the Ocurrencias
                ' ranking.
                Dim TQueryPadre As New AccesoDatos.TQuery(Me._Transaccion.Conexion)
                With TQueryPadre
                    .Selected(New AccesoDatos.TField("tmp", "Articulo_Id"))
                    .Selected(New AccesoDatos.TField("tmp", "Articulo_Nombre"))
                    .Selected(New AccesoDatos.TField("tmp", "Articulo_Precio_Maximo"))
                    .Selected(New AccesoDatos.TField("tmp", "AxS_Precio1"))
                    .Selected(New AccesoDatos.TField("tmp", "Categoria_Id"))
                    .Selected(New AccesoDatos.TField("tmp", "Categoria_Nombre"))
                    .Selected(New AccesoDatos.TField("tmp", "Imagen_Path"))
                    .Selected(New AccesoDatos.TField("tmp", "Articulo_Estado"))
                    .Selected(New AccesoDatos.TField("tmp", "EsPadre"))
                    .From(New AccesoDatos.TFrom(TQuery, "tmp"))
                    .Where(New AccesoDatos.TField("id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(1))
                    .OrdenBy(New AccesoDatos.TField("tmp", "Articulo_Nombre"), AccesoDatos.TipoOrden.Ascendente)
                End With

                If TQueryPadre.Open Then
                    If TQueryPadre.RowCount > 0 Then
                        Dim _Reg As AccesoTablas.TRegEcoArticulo
                        For Each rowPadre As DataRow In TQueryPadre.Data.Rows
                            _Reg = New AccesoTablas.TRegEcoArticulo
                            _Reg.Articulo_Id = rowPadre("Articulo_Id")
                            _Reg.Nombre = rowPadre("Articulo_Nombre")
                            _Reg.PrecioMaximo = rowPadre("Articulo_Precio_Maximo")
                            _Reg.Precio1 = rowPadre("AxS_Precio1")
                            _Reg.Categoria_Id = rowPadre("Categoria_Id")
                            _Reg.Categoria_Nombre = rowPadre("Categoria_Nombre")
                            ' Imagen_Path is DBNull when the left join found no image, and that
                            ' case maps to Nothing.
                            _Reg.Imagen = IIf(IsDBNull(rowPadre("Imagen_Path")), Nothing, rowPadre("Imagen_Path"))
                            _Reg.EsPadre = CInt(rowPadre("EsPadre"))
                            Result.Add(_Reg)
                        Next
                    Else
                        ' Matching ids with no rows give Nothing, unlike empty input, which leaves
                        ' the empty list.
                        Result = Nothing
                    End If
                Else
                    Result = Nothing
                End If

            End If

            Return Result

        Catch ex As Exception
            ' Any failure, including one raised inside the query builders, is logged and recorded
            ' in _MsgError before Nothing is returned.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' For the articles listed in pArticulos at company pEmpresaId and branch pSucursalId, returns
    ''' each article's Articulo_Estado and AXS_Activo_Venta. The company is taken from the
    ''' parameter, not from _Cols. Ids that are not found are absent from the list.
    ''' </summary>
    Function Verificar_Estado_Venta_Articulos(ByVal pEmpresaId As Integer, ByVal pSucursalId As Integer, ByVal pArticulos As String) As List(Of AccesoTablas.TRegEcoArticuloActivo)

        Dim _Result As List(Of AccesoTablas.TRegEcoArticuloActivo) = Nothing

        Try
            Dim tjoinArtSur As AccesoDatos.TJoin

            ' The inner join on company and article keeps only articles that have a row in
            ' Eco_Articulo_x_Sucursal; the branch filter comes later in the query.
            tjoinArtSur = New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Inner, "Eco_Articulo_x_Sucursal", "B", True)
            With tjoinArtSur
                .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Emp_Id"))
                .Where(New AccesoDatos.TField("A", "Articulo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Articulo_Id"))
            End With

            Dim tqueryArticulo As AccesoDatos.TQuery = Nothing
            tqueryArticulo = New AccesoDatos.TQuery(Me._Transaccion.Conexion)
            With tqueryArticulo
                .Selected(New AccesoDatos.TField("A", "Articulo_Id"))
                .Selected(New AccesoDatos.TField("A", "Articulo_Estado"))
                .Selected(New AccesoDatos.TField("B", "AXS_Activo_Venta"))
                .From(New AccesoDatos.TFrom("Eco_Articulo", "A", True))
                .From(tjoinArtSur)
                .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pEmpresaId))
                .Where(New AccesoDatos.TField("B", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pSucursalId))
                ' The whole pArticulos string is handed to TConjunto to build the IN set.
                .Where(New AccesoDatos.TField("A", "Articulo_Id"), AccesoDatos.OperadoresFiltros.En, New AccesoDatos.TConjunto(pArticulos))

            End With

            ' _Result starts as Nothing and is assigned only when rows exist, so the single Return
            ' at the end gives Nothing for no rows, a failed Open and errors alike.
            If tqueryArticulo.Open Then
                If tqueryArticulo.RowCount > 0 Then

                    Dim rslt = (From rows As DataRow In tqueryArticulo.Data.Rows
                               Select New AccesoTablas.TRegEcoArticuloActivo With {
                               .Articulo_Id = rows("Articulo_Id"),
                               .Articulo_Estado = rows("Articulo_Estado"),
                               .AXS_Activo_Venta = rows("AXS_Activo_Venta")
                               }).ToList

                    _Result = rslt
                End If
            End If



        Catch ex As Exception
            ' On error _Result keeps its last value, which is still Nothing, because the
            ' assignment is the last step in the Try.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
        End Try

        Return _Result

    End Function

End Class
