' Reads storefront article data for one company through TQuery objects that run on the current
' transaction's connection. It serves three lookups: a branch's top-selling list with each
' article's image and average rating, the child article that matches a chosen set of attribute
' details, and whether an article is the parent of its variation set. The company comes from
' _Cols.Emp_Id, and the last method also reads the article from _Cols.Articulo_Id, so both must be
' set before calling. On an exception, each method records the message through Metodos.Save_Msg
' and in _MsgError, then returns Nothing, an empty string or -1 instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TEcoArticulo
    Inherits TManagerTable

#Region "FOR WEB"

    ''' <summary>
    ''' Returns up to N top-selling articles for the branch, where N is the branch's
    ''' CantidadArticulosTopVentas parameter. Department, category and subcategory filters apply
    ''' only when their id is above zero. After mapping the rows, a second pass fills each article's
    ''' rating from TEcoOrden.
    ''' </summary>
    Public Function Consultar_Articulos_TopVentas(ByVal pSuc_Id As Integer, Optional ByVal pDepartamentoId As Integer = 0, Optional ByVal pCategoriaId As Integer = 0, Optional ByVal pSubcategoriaId As Integer = 0) As List(Of TRegEcoArticulo)
        Try
            Dim vCant As Integer
            Dim vQry As TQuery

            vQry = New TQuery(Me._Transaccion.Conexion)
            vQry.Selected(New TField("Eco_Parametro_Valor"))
            vQry.From(New TFrom("Eco_Parametro", True))
            vQry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            vQry.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            vQry.Where(New TField("Eco_Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("CantidadArticulosTopVentas"))

            vCant = 0

            ' Returns Nothing in three cases: the parameter query fails, the parameter is missing,
            ' or it is zero. A zero count therefore turns the list off instead of returning an
            ' empty list.
            If vQry.Open Then
                If vQry.RowCount > 0 Then
                    ' The parameter value is converted implicitly to Integer. A non-numeric value
                    ' throws and ends up in the Catch block.
                    vCant = vQry.Data.Rows(0).Item("Eco_Parametro_Valor")
                    If vCant = 0 Then
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If

            Dim vArticulos As List(Of TRegEcoArticulo)
            vArticulos = New List(Of TRegEcoArticulo)

            Dim vJoinImagenes As TJoin
            ' A left join keeps articles that have no image. Such an article gives a single row
            ' with a null Imagen_Path, and that row is numbered 1.
            vJoinImagenes = New TJoin(TTipoJoin.Left, "Eco_Articulo_Imagenes", "B", True)
            vJoinImagenes.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            vJoinImagenes.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            Dim vJoinAxS As TJoin
            vJoinAxS = New TJoin(TTipoJoin.Right, "Eco_Articulo_x_Sucursal", "D", True)
            vJoinAxS.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            vJoinAxS.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))

            Dim vJoinCatArticulo As TJoin
            vJoinCatArticulo = New TJoin(TTipoJoin.Right, "Eco_Categoria_Articulo", "C", True)
            vJoinCatArticulo.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            vJoinCatArticulo.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C", "Categoria_Id"))

            'Sub query previo
            Dim vSQrySub As New TQuery(Me._Transaccion.Conexion)
            vSQrySub.Selected(New TField("A", "Articulo_Id"))
            vSQrySub.Selected(New TField("A", "Articulo_Nombre"))
            vSQrySub.Selected(New TField("A", "Articulo_Precio_Maximo"))
            vSQrySub.Selected(New TField("C", "Categoria_Id"))
            vSQrySub.Selected(New TField("C", "Categoria_Nombre"))
            vSQrySub.Selected(New TField("A", "SubCategoria_Id"))
            vSQrySub.Selected(New TField("A", "Depto_Id"))
            vSQrySub.Selected(New TField("D", "AxS_Precio1"))
            vSQrySub.Selected(New TField("D", "AxS_Top_Venta"))
            ' The row_number is passed as raw text inside the field name. It numbers each
            ' article's image rows with the highest Imagen_Principal first. For example, an
            ' article with three images gets rows 1, 2 and 3, and only row 1 survives the outer
            ' filter.
            vSQrySub.Selected(New TField("B", "Imagen_Path, row_number() over( partition by A.Articulo_Id order by B.Imagen_Principal  desc ) id"))

            vSQrySub.From(New TFrom("Eco_Articulo", "A", True))
            vSQrySub.From(vJoinImagenes)
            vSQrySub.From(vJoinCatArticulo)
            vSQrySub.From(vJoinAxS)

            vSQrySub.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            vSQrySub.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField(pSuc_Id))
            vSQrySub.Where(New TField("A", "Articulo_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            vSQrySub.Where(New TField("A", "Articulo_TopVentas_Mostrar"), OperadoresFiltros.Igual, New TValue(1))
            ' Only branch rows with a positive AxS_Top_Venta count as top sellers; this value also
            ' drives the ranking order below.
            vSQrySub.Where(New TField("D", "AxS_Top_Venta"), OperadoresFiltros.Mayor, New TValue(0))
            vSQrySub.Where(New TField("D", "AxS_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))

            'Departamento
            If pDepartamentoId > 0 Then
                vSQrySub.Where(New TField("A", "Depto_Id"), OperadoresFiltros.Igual, New TField(pDepartamentoId))
            End If
            'Categoria
            If pCategoriaId > 0 Then
                vSQrySub.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField(pCategoriaId))
            End If
            'Subcategoria
            If pSubcategoriaId > 0 Then
                vSQrySub.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField(pSubcategoriaId))
            End If

            'Se validan los articuos que se muestran en la tienda
            Dim vWhere As TWhere
            Dim vWhere2 As TWhere
            Dim vWhere3 As TWhere
            ' These three conditions decide store visibility from the hide-when-out-of-stock flag
            ' and the e-commerce stock flag. How they group with the other filters depends on the
            ' boolean passed to WhereOR.
            vWhere = New TWhere(New TField("A", "Articulo_OcultoSinExistencia_Eco"), OperadoresFiltros.Igual, New TValue(1), Nothing)
            vWhere2 = New TWhere(New TField("A", "Articulo_Existencia_Eco"), OperadoresFiltros.Igual, New TValue(1), Nothing)
            vWhere3 = New TWhere(New TField("A", "Articulo_OcultoSinExistencia_Eco"), OperadoresFiltros.Igual, New TValue(0), Nothing)

            vSQrySub.WhereOR(vWhere, vWhere2, True)
            vSQrySub.WhereOR(vWhere3, Nothing, False)

            'Query principal
            Dim vQryP As TQuery
            vQryP = New TQuery(Me._Transaccion.Conexion)
            With vQryP
                ' Top limits the outer query, not the subquery, so the limit counts distinct
                ' articles once the id = 1 filter has left one row per article.
                .Top = vCant
                .Selected(New TField("tmp", "Articulo_Id"))
                .Selected(New TField("tmp", "Articulo_Nombre"))
                .Selected(New TField("tmp", "Articulo_Precio_Maximo"))
                .Selected(New TField("tmp", "AxS_Precio1"))
                .Selected(New TField("tmp", "Imagen_Path"))
                .Selected(New TField("tmp", "Categoria_Id"))
                .Selected(New TField("tmp", "Categoria_Nombre"))
                .Selected(New TField("tmp", "SubCategoria_Id"))
                .Selected(New TField("tmp", "Depto_Id"))
                .Selected(New TField("tmp", "AxS_Top_Venta"))
                .From(New TFrom(vSQrySub, "tmp"))
                ' This keeps a single row per article, the one carrying the preferred image, so no
                ' article repeats in the list.
                .Where(New TField("id"), OperadoresFiltros.Igual, New TValue(1))
                ' Ascending order puts the lowest AxS_Top_Venta first. For example, with N = 3 and
                ' ranks 1, 2, 4 and 7 available, ranks 1, 2 and 4 are returned.
                .OrdenBy(New TField("tmp", "AxS_Top_Venta"), TipoOrden.Ascendente)
            End With

            Dim vArticulo As TRegEcoArticulo

            If vQryP.Open Then
                If vQryP.RowCount > 0 Then

                    For Each vR As DataRow In vQryP.Data.Rows
                        vArticulo = New TRegEcoArticulo
                        vArticulo.Articulo_Id = vR.Item("Articulo_Id")
                        vArticulo.Nombre = vR.Item("Articulo_Nombre")
                        vArticulo.Precio1 = vR.Item("AxS_Precio1")
                        vArticulo.PrecioMaximo = vR.Item("Articulo_Precio_Maximo")
                        vArticulo.Categoria_Id = vR.Item("Categoria_Id")
                        vArticulo.Categoria_Nombre = vR.Item("Categoria_Nombre")
                        vArticulo.SubCategoria_Id = vR.Item("SubCategoria_Id")
                        vArticulo.Departamento_Id = vR.Item("Depto_Id")
                        ' A null image path becomes Nothing instead of DBNull, so callers can test
                        ' it with IsNothing.
                        vArticulo.Imagen = IIf(IsDBNull(vR.Item("Imagen_Path")), Nothing, vR.Item("Imagen_Path"))
                        vArticulos.Add(vArticulo)
                    Next


                    Dim vOrden As TEcoOrden
                    ' One TEcoOrden is reused for all articles. Only its Articulo_Id changes per
                    ' iteration, while company and branch stay fixed.
                    vOrden = New TEcoOrden(Me._Transaccion.Conexion)
                    vOrden.Col.Emp_Id = Me._Cols.Emp_Id
                    vOrden.Col.Suc_Id = pSuc_Id

                    For Each vA As TRegEcoArticulo In vArticulos
                        vOrden.Col.Articulo_Id = vA.Articulo_Id
                        Dim vCalificacion As List(Of Integer)
                        vCalificacion = vOrden.Consultar_Promedio_Calificacion_Articulo()
                        If Not IsNothing(vCalificacion) Then
                            ' Only the first element of the rating list is used. When the lookup
                            ' returns Nothing, Puntuacion is left at its default.
                            vA.Puntuacion = vCalificacion(0)
                        End If

                    Next

                Else
                    ' An empty result gives Nothing rather than an empty list, the same as a
                    ' failed query.
                    vArticulos = Nothing
                End If
            Else
                vArticulos = Nothing
            End If

            Return vArticulos
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try

    End Function

#End Region
    ''' <summary>
    ''' Finds the child article in the variation set of pArticulo_Id whose attribute details include
    ''' every id in pArtAttrDetIds. It returns that article's id, or an empty string when the array
    ''' is null or empty or no child matches.
    ''' </summary>
    Public Function Consultar_Articulo_Detalle_Variacion(ByVal pArticulo_Id As String, ByVal pArtAttrDetIds() As Integer) As String
        Try
            Dim vStrArtAttrDets As String = ""
            If Not IsNothing(pArtAttrDetIds) AndAlso pArtAttrDetIds.Length > 0 Then
                If pArtAttrDetIds.Length = 1 Then
                    ' A single id needs no separator. With several ids, each is followed by a
                    ' comma and the trailing comma is removed, so {4, 7, 9} becomes "4,7,9" for
                    ' the IN list.
                    vStrArtAttrDets = pArtAttrDetIds(0)
                Else
                    For Each vArtAttrDet As Integer In pArtAttrDetIds
                        vStrArtAttrDets &= vArtAttrDet & ","
                    Next
                    vStrArtAttrDets = vStrArtAttrDets.Substring(0, vStrArtAttrDets.Length - 1)
                End If


                Dim vJoinArtAttr As TJoin
                vJoinArtAttr = New TJoin(TTipoJoin.Right, "Eco_Articulo_Atributo", "B", True)
                vJoinArtAttr.Where(New TField("A", "Articulo_Atributo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Atributo_Id"))

                Dim vJoinArt As TJoin
                vJoinArt = New TJoin(TTipoJoin.Right, "Eco_Articulo", "C", True)
                vJoinArt.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
                ' The active-state check sits in the join condition on C, so only active articles
                ' take part.
                vJoinArt.Where(New TField("C", "Articulo_Estado"), OperadoresFiltros.Igual, New TValue("A"))

                Dim vQry As TQuery
                vQry = New TQuery(Me._Transaccion.Conexion)
                vQry.Selected(New TField("C", "Articulo_Id"))
                vQry.Selected(New TField("COUNT(C.Articulo_Id)"))
                vQry.From(New TFrom("Eco_Articulo_Atributo_Detalle", "A", True))
                vQry.From(vJoinArtAttr)
                vQry.From(vJoinArt)

                vQry.Where(New TField("A", "Atributo_Detalle_Id"), OperadoresFiltros.En, New TConjunto(vStrArtAttrDets))
                ' This excludes the parent itself, whose Articulo_Variable_Conjunto equals its own
                ' id. Only children of the given set remain.
                vQry.Where(New TField("C", "Articulo_Variable_Conjunto"), OperadoresFiltros.Diferente, New TField("C", "Articulo_Id"))
                vQry.Where(New TField("C", "Articulo_Variable_Conjunto"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))

                ' The HAVING clause is appended as text to the grouping field. It requires the
                ' number of matching detail rows to equal the number of requested ids. For
                ' example, with ids {4, 7}, an article holding both details counts 2 and matches,
                ' while one holding only 4 counts 1 and is dropped. A duplicated id raises the
                ' required count without adding matches, so that search finds nothing.
                vQry.GroupBy("C", "Articulo_Id  having Count(C.Articulo_Id) = " & pArtAttrDetIds.Length)

                If vQry.Open AndAlso vQry.RowCount > 0 Then
                    ' If more than one article qualifies, the first row returned by the database
                    ' wins.
                    Return vQry.Data.Rows(0).Item("Articulo_Id")
                End If

            End If
            Return ""
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            ' On an exception an empty string (no variation) is returned; the message is kept in
            ' _MsgError.
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Tells whether _Cols.Articulo_Id, stocked in the given branch, heads its own variation set.
    ''' It returns 1 when the article's id equals its Articulo_Variable_Conjunto, 0 otherwise, and
    ''' -1 when the branch has no such article, the query fails or an exception occurs.
    ''' </summary>
    Public Function Consultar_Articulo_Es_Padre(ByVal pSuc_Id As Integer) As Integer
        Try
            Dim vJoinAxS As TJoin
            vJoinAxS = New TJoin(TTipoJoin.Right, "Eco_Articulo_x_Sucursal", "B", True)
            vJoinAxS.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            Dim vQry As TQuery
            vQry = New TQuery(Me._Transaccion.Conexion)

            Dim vCase As TCase
            ' The CASE defaults to 0 under the alias EsPadre. The When added next gives 1 when the
            ' id equals the variation-set id.
            vCase = New TCase(New TField(""), New TValue(0), "EsPadre")
            vCase.AddWhen(New TField("A.Articulo_Id = A.Articulo_Variable_Conjunto"), New TValue(1))

            vQry.Selected(vCase)
            vQry.From(New TFrom("Eco_Articulo", "A", True))
            vQry.From(vJoinAxS)

            vQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            vQry.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            vQry.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Articulo_Id))

            ' Callers must check for -1 before treating the result as a yes or no answer.
            If vQry.Open Then
                If vQry.RowCount > 0 Then
                    Dim vEsPadre As Object = vQry.Data.Rows(0).Item("EsPadre")
                    Return CInt(vEsPadre)
                Else
                    Return -1
                End If
            Else
                Return -1
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return -1
        End Try
    End Function

End Class
