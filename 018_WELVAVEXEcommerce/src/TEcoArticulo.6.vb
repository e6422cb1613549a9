' Lists the articles of one department that are active, enabled for sale at a given branch and
' pass the visibility and stock rules, and can narrow them to one category and to a set of
' category/subcategory pairs. An inner query joins each article to its images, department,
' category, subcategory and branch data, and ranks each article's images. An outer query keeps
' only the first-ranked row of each article and sorts by name. The rows become TRegEcoArticulo
' records, and then the rating statistics from TEcoOrden are merged in by Articulo_Id.
#Region "Imports"

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
#End Region

Partial Public Class TEcoArticulo
    Inherits TManagerTable

    ''' <summary>
    ''' Company, department and optional category come from _Cols, and the connection comes from
    ''' _Transaccion. Returns Nothing when the query fails to open, when it yields no rows, or when
    ''' any exception is thrown, so callers must handle Nothing rather than expect an empty list.
    ''' </summary>
    Public Function Consultar_Articulo_Por_Departamento_Subcategorias(pSuc_Id As Integer, pSubcategorias As List(Of WELVAVEX.AccesoTablas.TRegEcoSubCategoriaArticulo)) As List(Of WELVAVEX.AccesoTablas.TRegEcoArticulo)
        Try
            Dim _Sql As String = String.Empty
            Dim _Lst As List(Of WELVAVEX.AccesoTablas.TRegEcoArticulo)
            Dim _Join_Imagenes As TJoin
            Dim _Join_Categoria As TJoin
            Dim _Join_Subcategoria As TJoin
            Dim _Join_Departamento As TJoin
            Dim _Lst_Cal As List(Of WELVAVEX.AccesoTablas.TRegEcoArticulo)
            'Verificacion de las subcategorias para un posible filtro adicional en la consulta
            If Not IsNothing(pSubcategorias) AndAlso pSubcategorias.Count > 0 Then
                ' A single pair becomes one quoted literal, e.g. Categoria_Id 3 and
                ' SubCategoria_Id 7 give '3_7'.
                If (pSubcategorias.Count = 1) Then
                    _Sql = String.Format("'{0}_{1}'", pSubcategorias(0).Categoria_Id, pSubcategorias(0).SubCategoria_Id)
                Else
                    For Each Item In pSubcategorias
                        ' Each pair is appended with a trailing comma, e.g. (3,7) and (3,9) give
                        ' '3_7','3_9', and the line below removes the last comma to leave
                        ' '3_7','3_9'.
                        _Sql &= String.Format("'{0}_{1}',", Item.Categoria_Id, Item.SubCategoria_Id)
                    Next
                    _Sql = _Sql.Substring(0, _Sql.Length - 1)
                End If
            End If
            _Lst = New List(Of WELVAVEX.AccesoTablas.TRegEcoArticulo)

            ' A left join keeps articles that have no image, whose Imagen_Path is then null. An
            ' article with several images yields several rows here, which the ranking below
            ' reduces to one.
            _Join_Imagenes = New TJoin(TTipoJoin.Left, "Eco_Articulo_Imagenes", "B", True)
            _Join_Imagenes.Where(New TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            _Join_Imagenes.Where(New TField("A", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            ' The inner joins drop any article whose department, category or subcategory row is
            ' not found for the same Emp_Id.
            _Join_Departamento = New TJoin(TTipoJoin.Inner, "Eco_Departamento", "DE", True)
            _Join_Departamento.Where(New TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TField("DE", "Emp_Id"))
            _Join_Departamento.Where(New TField("A", "Depto_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TField("DE", "Depto_Id"))

            _Join_Categoria = New TJoin(TTipoJoin.Inner, "Eco_Categoria_Articulo", "C", True)
            _Join_Categoria.Where(New TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            _Join_Categoria.Where(New TField("A", "Categoria_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TField("C", "Categoria_Id"))


            ' The subcategory is matched on both Categoria_Id and SubCategoria_Id, so the same
            ' subcategory id under another category never joins.
            _Join_Subcategoria = New TJoin(TTipoJoin.Inner, "Eco_SubCategoria_Articulo", "S", True)
            _Join_Subcategoria.Where(New TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            _Join_Subcategoria.Where(New TField("A", "Categoria_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TField("S", "Categoria_Id"))
            _Join_Subcategoria.Where(New TField("A", "SubCategoria_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TField("S", "SubCategoria_Id"))

            ' An inner join with the per-branch article data supplies AxS_Precio1. Together with
            ' the Suc_Id filter, it limits results to articles registered at this branch.
            Dim _JoinEsPadre As New TJoin(TTipoJoin.Inner, "Eco_Articulo_x_Sucursal", "D", True)
            _JoinEsPadre.Where(New TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            _JoinEsPadre.Where(New TField("A", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))

            Dim _CaseEsPadre As TCase
            ' EsPadre is 1 when the article id equals its Articulo_Variable_Conjunto, otherwise 0.
            _CaseEsPadre = New TCase(New TField(""), New TValue(0), "EsPadre")
            _CaseEsPadre.AddWhen(New TField("A.Articulo_Id = A.Articulo_Variable_Conjunto"), New TValue(1))

            Dim _QTmp As New TQuery(_Transaccion.Conexion)
            _QTmp.Selected(New TField("A", "Articulo_Id"))
            _QTmp.Selected(New TField("A", "Articulo_Nombre"))
            _QTmp.Selected(New TField("A", "Articulo_Precio_Maximo"))
            _QTmp.Selected(New TField("D", "AxS_Precio1"))
            _QTmp.Selected(New TField("C", "Categoria_Id"))
            ' The display title is preferred when it is not empty. A null title fails the
            ' comparison, so the category name is used instead.
            _QTmp.Selected(New TField("", "CASE WHEN C.Categoria_Etiqueta_Titulo <> '' THEN C.Categoria_Etiqueta_Titulo ELSE C.Categoria_Nombre END", "Categoria_Nombre"))
            _QTmp.Selected(New TField("DE", "Depto_Id"))
            _QTmp.Selected(New TField("DE", "Depto_Nombre"))
            _QTmp.Selected(New TField("S", "SubCategoria_Id"))
            _QTmp.Selected(New TField("", "CASE WHEN S.SubCategoria_Etiqueta_Titulo <> '' THEN S.SubCategoria_Etiqueta_Titulo ELSE S.SubCategoria_Nombre END", "SubCategoria_Nombre"))
            _QTmp.Selected(_CaseEsPadre)
            ' The field text carries a window function that numbers each article's image rows,
            ' with Imagen_Principal descending first, as column id. For example, an article with a
            ' principal image (1) and another (0) gets id 1 on the principal one.
            _QTmp.Selected(New TField("B", "Imagen_Path, row_number() over (partition by  A.Articulo_Id order by Imagen_Principal desc) id"))
            _QTmp.From(New TFrom("Eco_Articulo", "A", True)) '--Tabla principal
            _QTmp.From(_Join_Imagenes) 'Join para obtener la imagen principal
            _QTmp.From(_Join_Categoria) ' Join para obtener la categoria
            _QTmp.From(_Join_Departamento) ' Join para obtener el departamento
            _QTmp.From(_Join_Subcategoria) 'Join para obtener la subcategoria del articulo
            _QTmp.From(_JoinEsPadre) ' Join con los datos del articulo por sucursal

            _QTmp.Where(New TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id)) 'Filtro de empresa
            ' The branch id is passed as a TField built from its string, so it goes into the SQL
            ' as raw text rather than as a TValue.
            _QTmp.Where(New TField("D", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TField(CStr(pSuc_Id)))
            _QTmp.Where(New TField("A", "Depto_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Departamento_Id))
            ' A Categoria_Id of zero or less means no category filter, so every category of the
            ' department is returned.
            If _Cols.Categoria_Id > 0 Then _QTmp.Where(New TField("A", "Categoria_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
            ' The composite "category_subcategory" key is compared against the list built above.
            ' The filter is skipped when no subcategories were given.
            If Not String.IsNullOrEmpty(_Sql) Then _QTmp.Where(New TField("CONCAT(A.Categoria_Id, '_', A.SubCategoria_Id)"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New TConjunto(_Sql))
            _QTmp.Where(New TField("A", "Articulo_Estado"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue("A"))
            ' Either visibility code CB or BU is accepted.
            _QTmp.WhereOR(New TField("Articulo_Visibilidad"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue("CB"))
            _QTmp.WhereOR(New TField("Articulo_Visibilidad"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue("BU"))
            _QTmp.Where(New TField("D", "AxS_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))

            ' These three conditions admit articles flagged to be hidden without stock only when
            ' their stock flag is 1, and admit articles not so flagged regardless of stock.
            Dim _Where_ArtOcultoSinExistencia As New TWhere(New TField("A", "Articulo_OcultoSinExistencia_Eco"), OperadoresFiltros.Igual, New TValue(1), Nothing)
            Dim _Where_ArtExistencia As New TWhere(New TField("A", "Articulo_Existencia_Eco"), OperadoresFiltros.Igual, New TValue(1), Nothing)
            Dim _Where_ArtOculto As New TWhere(New TField("A", "Articulo_OcultoSinExistencia_Eco"), OperadoresFiltros.Igual, New TValue(0), Nothing)
            _QTmp.WhereOR(_Where_ArtOcultoSinExistencia, _Where_ArtExistencia, True)
            _QTmp.WhereOR(_Where_ArtOculto, Nothing, False)

            ' The outer query reads the ranked rows as derived table tmp, keeps the row with id 1
            ' for each article, and orders by article name.
            Dim _Q1 As New TQuery(_Transaccion.Conexion)
            With _Q1
                .Selected(New TField("tmp", "Articulo_Id"))
                .Selected(New TField("tmp", "Articulo_Nombre"))
                .Selected(New TField("tmp", "Articulo_Precio_Maximo"))
                .Selected(New TField("tmp", "AxS_Precio1"))
                .Selected(New TField("tmp", "Categoria_Id"))
                .Selected(New TField("tmp", "Categoria_Nombre"))
                .Selected(New TField("tmp", "Depto_Id"))
                .Selected(New TField("tmp", "Depto_Nombre"))
                .Selected(New TField("tmp", "SubCategoria_Id"))
                .Selected(New TField("tmp", "SubCategoria_Nombre"))
                .Selected(New TField("tmp", "Imagen_Path"))
                .Selected(New TField("tmp", "EsPadre"))
                .From(New TFrom(_QTmp, "tmp"))
                .Where(New TField("id"), OperadoresFiltros.Igual, New TValue(1))
                .OrdenBy(New TField("tmp", "Articulo_Nombre"), TipoOrden.Ascendente)
            End With

            'Evaluamos apertura y ejecucion de la consulta
            If _Q1.Open Then
                ' Zero rows returns Nothing, not an empty list.
                If _Q1.RowCount > 0 Then
                    'recorremos el datatable para cargar la coleccion _Lst
                    For Each r As DataRow In _Q1.Data.Rows
                        Dim pReg As New WELVAVEX.AccesoTablas.TRegEcoArticulo
                        ' Only Imagen_Path is guarded against DBNull, because it alone comes from
                        ' the left join. A null in any other column makes CStr, CDbl or CInt
                        ' throw, and the whole call then returns Nothing.
                        pReg.Articulo_Id = CStr(r.Item("Articulo_Id"))
                        pReg.Nombre = CStr(r.Item("Articulo_Nombre"))
                        pReg.PrecioMaximo = CDbl(r.Item("Articulo_Precio_Maximo"))
                        pReg.Precio1 = CDbl(r.Item("AxS_Precio1"))
                        pReg.Categoria_Id = CInt(r.Item("Categoria_Id"))
                        pReg.Categoria_Nombre = CStr(r.Item("Categoria_Nombre"))
                        pReg.Departamento_Id = CInt(r.Item("Depto_Id"))
                        pReg.Departamento_Nombre = CStr(r.Item("Depto_Nombre"))
                        pReg.SubCategoria_Id = CInt(r.Item("SubCategoria_Id"))
                        pReg.SubCategoria_Nombre = CStr(r.Item("SubCategoria_Nombre"))
                        ' Imagen stays Nothing for articles without an image.
                        pReg.Imagen = CStr(IIf(IsDBNull(r.Item("Imagen_Path")), Nothing, r.Item("Imagen_Path")))
                        pReg.EsPadre = CInt(r.Item("EsPadre"))
                        _Lst.Add(pReg)
                    Next
                    'Consulta de estadisticas de calificacion, para incluir dentro del resultado del listado.
                    Dim Ord As New TEcoOrden(_Transaccion.Conexion)
                    ' The rating statistics are scoped to the same company and branch as the
                    ' listing.
                    Ord.Col.Emp_Id = _Cols.Emp_Id
                    Ord.Col.Suc_Id = pSuc_Id
                    _Lst_Cal = Ord.Consultar_Promedio_Calificaciones_Articulos 'Consultamos las calificaciones de los articulos y sus estadisticas.
                    'Por cada articulo buscamos con Linq su calificacion y la añadimos a la coleccion de articulos.
                    For Each item As TRegEcoArticulo In _Lst
                        ' This is a linear search of the rating list for each article, taking the
                        ' first match. Articles with no rating keep their default Puntuacion and
                        ' Calificacion.
                        Dim _art As TRegEcoArticulo = (From p In _Lst_Cal Where p.Articulo_Id = item.Articulo_Id).FirstOrDefault
                        If Not IsNothing(_art) Then
                            item.Puntuacion = _art.Puntuacion
                            item.Calificacion = _art.Calificacion
                        End If
                    Next
                Else
                    _Lst = Nothing
                End If
            Else
                _Lst = Nothing
            End If
            Return _Lst
        Catch ex As Exception
            ' The error is logged through Metodos.Save_Msg, and its message is kept in _MsgError
            ' so the caller can read why Nothing came back.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

End Class
