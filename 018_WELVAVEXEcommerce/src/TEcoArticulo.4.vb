' Returns the sale-active articles of one branch for the category in _Cols.Categoria_Id,
' optionally narrowed to a set of subcategories, with one image per article. An inner query joins
' each article to its images, category, subcategory and branch rows, and numbers each article's
' images so the principal one comes first. An outer query over that result keeps only the
' first-numbered row per article and sorts by name. The rows become TRegEcoArticulo records, which
' are then given average ratings from TEcoOrden. _Cols.Emp_Id and _Cols.Categoria_Id must be set
' before the call.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TEcoArticulo
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    '## para manejar los valores de los registros

    Public Function Consultar_Articulo_Por_Categoria_SubCategoria(ByVal pSuc_Id As Integer, ByVal pSubcategoriaIds() As Integer) As List(Of WELVAVEX.AccesoTablas.TRegEcoArticulo)
        Try
            ' Builds the comma-separated text for the IN filter, e.g. {4,7,9} becomes "4,7,9," and
            ' then "4,7,9", while {5} becomes "5"; a null or empty array leaves it empty, so no
            ' subcategory filter is added.
            Dim strSubcategorias As String = String.Empty
            If Not IsNothing(pSubcategoriaIds) AndAlso pSubcategoriaIds.Length > 0 Then
                If pSubcategoriaIds.Length = 1 Then
                    strSubcategorias = String.Format("{0}", pSubcategoriaIds(0))
                Else
                    ' The loop variable is declared As String, so each Integer id is converted to
                    ' text before it is formatted.
                    For Each idSubcategoria As String In pSubcategoriaIds
                        strSubcategorias += String.Format("{0},", idSubcategoria)
                    Next
                    ' Drops the trailing comma left by the loop.
                    strSubcategorias = strSubcategorias.Substring(0, strSubcategorias.Length - 1)
                End If
            End If

            Dim lista As New List(Of WELVAVEX.AccesoTablas.TRegEcoArticulo)

            'articulo - imagen
            Dim vjoin1 As New TJoin(TTipoJoin.Inner, "Eco_Articulo_Imagenes", "B", True)
            ' An inner join, so an article with no image row is left out of the result entirely.
            vjoin1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            vjoin1.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            '-------------------------------------------------------------------------------------------
            Dim vjoin12 As New TJoin(TTipoJoin.Left, "Eco_Categoria_Articulo", "C", True)
            ' A left join, so an article with no matching category still appears with null
            ' category columns, which the mapping below turns into Nothing.
            vjoin12.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            vjoin12.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C", "Categoria_Id"))

            Dim vjoin13 As New TJoin(TTipoJoin.Left, "Eco_SubCategoria_Articulo", "S", True)
            ' The subcategory is matched on company, category and subcategory together.
            vjoin13.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            vjoin13.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("S", "Categoria_Id"))
            vjoin13.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("S", "SubCategoria_Id"))

            Dim vJoin14 As New TJoin(TTipoJoin.Left, "Eco_Articulo_x_Sucursal", "D", True)
            ' This branch table supplies AxS_Precio1 and is also filtered below by branch and by
            ' AxS_Activo_Venta.
            vJoin14.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            vJoin14.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))

            ' EsPadre is 1 when an article's id equals its Articulo_Variable_Conjunto and 0
            ' otherwise.
            Dim vcase As New TCase(New TField(""), New TValue(0), "EsPadre")
            vcase.AddWhen(New TField("A.Articulo_Id = A.Articulo_Variable_Conjunto"), New TValue(1))

            Dim qry2 As New TQuery(_Transaccion.Conexion)
            '---------------------
            qry2.Selected(New TField("A", "Articulo_Id"))
            qry2.Selected(New TField("A", "Articulo_Nombre"))
            qry2.Selected(New TField("A", "Articulo_Precio_Maximo"))
            qry2.Selected(New TField("D", "AxS_Precio1"))
            qry2.Selected(New TField("C", "Categoria_Id"))
            ' Uses the label title when it is not empty and falls back to the plain name
            ' otherwise; the same rule applies to the subcategory.
            qry2.Selected(New TField("", "CASE WHEN C.Categoria_Etiqueta_Titulo <> '' THEN C.Categoria_Etiqueta_Titulo ELSE C.Categoria_Nombre END", "Categoria_Nombre"))
            qry2.Selected(New TField("S", "SubCategoria_Id"))
            qry2.Selected(New TField("", "CASE WHEN S.SubCategoria_Etiqueta_Titulo <> '' THEN S.SubCategoria_Etiqueta_Titulo ELSE S.SubCategoria_Nombre END", "SubCategoria_Nombre"))
            qry2.Selected(vcase)
            '---------------------
            qry2.Selected(New TField("B", "Imagen_Path, row_number() over (partition by  A.Articulo_Id order by Imagen_Principal desc) id"))
            qry2.From(New TFrom("Eco_Articulo", "A", True))
            qry2.From(vjoin1)
            qry2.From(vjoin12)
            qry2.From(vjoin13)
            qry2.From(vJoin14)
            '-------------------------------------------------------------------------------------------
            qry2.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            qry2.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField(pSuc_Id))
            qry2.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))

            If Not String.IsNullOrEmpty(strSubcategorias) Then
                qry2.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.En, New TConjunto(strSubcategorias))
            End If

            qry2.Where(New TField("A", "Articulo_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            ' The visibility values CB and BU are added as OR alternatives to one another.
            qry2.WhereOR(New TField("Articulo_Visibilidad"), OperadoresFiltros.Igual, New TValue("CB"))
            qry2.WhereOR(New TField("Articulo_Visibilidad"), OperadoresFiltros.Igual, New TValue("BU"))

            qry2.Where(New TField("D", "AxS_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))
            ' Together these express the stock rule: an article flagged to hide when out of stock
            ' passes only if its stock flag is 1, and an article not so flagged passes whatever
            ' its stock.
            Dim vw21 As New TWhere(New TField("A", "Articulo_OcultoSinExistencia_Eco"), OperadoresFiltros.Igual, New TValue(1))
            Dim vw22 As New TWhere(New TField("A", "Articulo_Existencia_Eco"), OperadoresFiltros.Igual, New TValue(1))
            Dim vw23 As New TWhere(New TField("A", "Articulo_OcultoSinExistencia_Eco"), OperadoresFiltros.Igual, New TValue(0))

            qry2.WhereOR(vw21, vw22, True) '<----- necesito dos WHEREs iguales separados por AND
            qry2.WhereOR(vw23, Nothing, False)

            'principal con solo el padre...no se puede filtrar padre con existencia si es variable
            Dim qrymain As New TQuery(_Transaccion.Conexion)
            With qrymain
                .Selected(New TField("tmp", "Articulo_Id"))
                .Selected(New TField("tmp", "Articulo_Nombre"))
                .Selected(New TField("tmp", "Articulo_Precio_Maximo"))
                .Selected(New TField("tmp", "AxS_Precio1"))
                .Selected(New TField("tmp", "Categoria_Id"))
                .Selected(New TField("tmp", "Categoria_Nombre"))
                .Selected(New TField("tmp", "SubCategoria_Id"))
                .Selected(New TField("tmp", "SubCategoria_Nombre"))
                .Selected(New TField("tmp", "Imagen_Path"))
                .Selected(New TField("tmp", "EsPadre"))
                .From(New TFrom(qry2, "tmp"))
                ' Keeps only the id = 1 row of the derived table, so each article appears once,
                ' with its principal image.
                .Where(New TField("id"), OperadoresFiltros.Igual, New TValue(1))
                .OrdenBy(New TField("tmp", "Articulo_Nombre"))
            End With

            ' If Open fails the result is Nothing, the same as when no rows are found.
            If qrymain.Open Then
                If qrymain.RowCount > 0 Then
                    For Each row As DataRow In qrymain.Data.Rows
                        Dim reg As New TRegEcoArticulo
                        reg.Articulo_Id = row("Articulo_Id")
                        reg.Nombre = row("Articulo_Nombre")
                        reg.PrecioMaximo = row("Articulo_Precio_Maximo")
                        reg.Precio1 = row("AxS_Precio1")
                        ' IIf turns database nulls from the left joins into Nothing.
                        reg.Categoria_Id = IIf(IsDBNull(row("Categoria_Id")), Nothing, row("Categoria_Id"))
                        reg.Categoria_Nombre = IIf(IsDBNull(row("Categoria_Nombre")), Nothing, row("Categoria_Nombre"))
                        reg.SubCategoria_Id = IIf(IsDBNull(row("SubCategoria_Id")), Nothing, row("SubCategoria_Id"))
                        reg.SubCategoria_Nombre = IIf(IsDBNull(row("SubCategoria_Nombre")), Nothing, row("SubCategoria_Nombre"))
                        reg.Imagen = IIf(IsDBNull(row("Imagen_Path")), Nothing, row("Imagen_Path"))
                        reg.EsPadre = row("EsPadre")
                        lista.Add(reg)
                    Next

                    'Agregar calificacion y puntuacion
                    '----------------------------------
                    Dim manOrden As New TEcoOrden(_Transaccion.Conexion)
                    ' The ratings are scoped to the same company and branch as the article query.
                    manOrden.Col.Emp_Id = _Cols.Emp_Id
                    manOrden.Col.Suc_Id = pSuc_Id

                    Dim lstCalificacionesTmp = manOrden.Consultar_Promedio_Calificaciones_Articulos()
                    '----------------------------------

                    For Each articulo In lista
                        ' Finds the first rating entry for the article; an article with no entry
                        ' keeps its default Puntuacion and Calificacion.
                        Dim tmpCalificacion = lstCalificacionesTmp.Where(Function(r) r.Articulo_Id = articulo.Articulo_Id).FirstOrDefault

                        If Not IsNothing(tmpCalificacion) Then
                            articulo.Puntuacion = tmpCalificacion.Puntuacion
                            articulo.Calificacion = tmpCalificacion.Calificacion
                        End If
                    Next
                Else
                    ' An empty result gives Nothing rather than an empty list, so callers must
                    ' check for Nothing.
                    lista = Nothing
                End If
            Else
                lista = Nothing
            End If

            Return lista
        Catch ex As Exception
            ' The error is logged and kept in _MsgError, and Nothing is returned; _MsgError is
            ' what tells this case apart from an empty result.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

End Class
