' Three catalogue queries run on the transaction's connection held by the table manager. Each
' builds its SQL through the query-builder types, opens it, and maps the rows onto record objects.
' The category search reads the search text and company from the shared _Cols state and then
' merges in ratings from the orders table. The variations query needs _Cols.Emp_Id and
' _Cols.Articulo_Id set beforehand. Failures are logged, stored in _MsgError and returned as
' Nothing, the same value returned when no rows match.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TEcoArticulo
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' Fuzzy-searches active, sellable articles in the given categories and branch against
    ''' _Cols.Nombre. It returns one row per article, sorted by name. A null or empty category array
    ''' skips the query entirely and returns an empty list, not Nothing.
    ''' </summary>
    Public Function Consultar_Articulos_Por_Categorias(pSuc_Id As Integer, pCategoriaIds As Integer()) As List(Of TRegEcoArticulo)
        Try
            Dim Lista As New List(Of TRegEcoArticulo)
            If Not IsNothing(pCategoriaIds) AndAlso pCategoriaIds.Length > 0 Then
                Dim ListaCategoriaId As String = ""
                ' Builds the comma-separated list for the IN filter. For example, {3,5,8} becomes
                ' "3,5,8," in the loop and then "3,5,8" once the trailing comma is trimmed. A
                ' single id is formatted directly, so no comma needs trimming.
                If (pCategoriaIds.Length = 1) Then
                    ListaCategoriaId = String.Format("{0}", pCategoriaIds(0))
                Else
                    For Each CategoriaId As String In pCategoriaIds
                        ListaCategoriaId &= String.Format("{0},", CategoriaId)
                    Next
                    ListaCategoriaId = ListaCategoriaId.Substring(0, ListaCategoriaId.Length - 1)
                End If
                ' The images join is LEFT, so articles with no image still appear; their null
                ' Imagen_Path is mapped to Nothing further down.
                Dim JImagenes As New TJoin(TTipoJoin.Left, "Eco_Articulo_Imagenes", "B", True)
                JImagenes.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                JImagenes.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
                Dim jcategorias As New TJoin(TTipoJoin.Inner, "Eco_Categoria_Articulo", "C", True)
                jcategorias.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                jcategorias.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C", "Categoria_Id"))
                Dim jsuc As New TJoin(TTipoJoin.Inner, "Eco_Articulo_x_Sucursal", "D", True)
                jsuc.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                jsuc.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))
                ' EsPadre is 1 when the article's id equals its Articulo_Variable_Conjunto, and 0
                ' otherwise.
                Dim esPadre As New TCase(New TField(""), New TValue(0), "EsPadre")
                esPadre.AddWhen(New TField("A.Articulo_Id = A.Articulo_Variable_Conjunto"), New TValue(1))
                Dim NestedQuery As New TQuery(_Transaccion.Conexion)
                NestedQuery.Selected(New TField("A", "Articulo_Id"))
                NestedQuery.Selected(New TField("A", "Articulo_Nombre"))
                NestedQuery.Selected(New TField("A", "Articulo_Precio_Maximo"))
                NestedQuery.Selected(New TField("D", "AxS_Precio1"))
                NestedQuery.Selected(New TField("C", "Categoria_Id"))
                NestedQuery.Selected(New TField("C", "Categoria_Nombre"))
                NestedQuery.Selected(esPadre)
                ' The row_number is passed as raw text inside the field name. It numbers each
                ' article's image rows, with the highest Imagen_Principal numbered 1; the outer
                ' query filters on id = 1 to keep one image per article.
                NestedQuery.Selected(New TField("B", "Imagen_Path, row_number() over( partition by A.Articulo_Id order by B.Imagen_Principal  desc ) id"))
                NestedQuery.From(New TFrom("Eco_Articulo", "A", True))
                NestedQuery.From(JImagenes)
                NestedQuery.From(jcategorias)
                NestedQuery.From(jsuc)
                ' Single quotes in the search text are doubled so the text stays a valid SQL
                ' string literal. Score is the FuzzyMatchString result for each article name.
                NestedQuery.CrossApply(New TCrossApply("SELECT dbo.FuzzyMatchString('" & Replace(_Cols.Nombre, "'", "''") & "', A.Articulo_Nombre) AS Score", "CA"))
                NestedQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                NestedQuery.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField(CStr(pSuc_Id)))
                NestedQuery.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.En, New TConjunto(ListaCategoriaId))
                ' The minimum score is 70% of the search text length, converted to an integer. For
                ' example, a 10-character text needs a score of 7 or more, and a 20-character text
                ' needs 14.
                NestedQuery.Where(New TField("CA", "Score"), OperadoresFiltros.MayorOIgual, New TValue(Convert.ToInt32(_Cols.Nombre.Length * 0.7)))
                NestedQuery.Where(New TField("A", "Articulo_Estado"), OperadoresFiltros.Igual, New TValue("A"))
                ' Only the visibility values "CB" and "BU" are accepted, as alternatives of one OR
                ' condition.
                NestedQuery.WhereOR(New TField("Articulo_Visibilidad"), OperadoresFiltros.Igual, New TValue("CB"))
                NestedQuery.WhereOR(New TField("Articulo_Visibilidad"), OperadoresFiltros.Igual, New TValue("BU"))
                NestedQuery.Where(New TField("D", "AxS_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))


                ' These conditions cover stock. An article that is hidden when out of stock passes
                ' only with Articulo_Existencia_Eco = 1, and an article without that flag passes
                ' regardless of stock.
                Dim whr1 As New TWhere(New TField("A", "Articulo_OcultoSinExistencia_Eco"), OperadoresFiltros.Igual, New TValue(1), Nothing)
                Dim whr2 As New TWhere(New TField("A", "Articulo_Existencia_Eco"), OperadoresFiltros.Igual, New TValue(1), Nothing)
                Dim whr3 As New TWhere(New TField("A", "Articulo_OcultoSinExistencia_Eco"), OperadoresFiltros.Igual, New TValue(0), Nothing)
                NestedQuery.WhereOR(whr1, whr2, True)
                NestedQuery.WhereOR(whr3, Nothing, False)

                ' The outer query wraps the nested one as "tmp" so it can filter on the window
                ' column id, which cannot be referenced in the WHERE of the query that defines it.
                Dim Q As New TQuery(_Transaccion.Conexion)
                With Q
                    .Selected(New TField("tmp", "Articulo_Id"))
                    .Selected(New TField("tmp", "Articulo_Nombre"))
                    .Selected(New TField("tmp", "Articulo_Precio_Maximo"))
                    .Selected(New TField("tmp", "AxS_Precio1"))
                    .Selected(New TField("tmp", "Categoria_Id"))
                    .Selected(New TField("tmp", "Categoria_Nombre"))
                    .Selected(New TField("tmp", "Imagen_Path"))
                    .Selected(New TField("tmp", "EsPadre"))
                    .From(New TFrom(NestedQuery, "tmp"))
                    .Where(New TField("id"), OperadoresFiltros.Igual, New TValue(1))
                    .OrdenBy(New TField("tmp", "Articulo_Nombre"), TipoOrden.Ascendente)
                End With
                If Q.Open Then
                    If Q.RowCount > 0 Then
                        For Each R As DataRow In Q.Data.Rows
                            Dim Reg As New TRegEcoArticulo
                            Reg.Articulo_Id = R("Articulo_Id")
                            Reg.Nombre = R("Articulo_Nombre")
                            Reg.Precio1 = R("AxS_Precio1")
                            Reg.PrecioMaximo = R("Articulo_Precio_Maximo")
                            Reg.Categoria_Id = R("Categoria_Id")
                            Reg.Categoria_Nombre = R("Categoria_Nombre")
                            Reg.Imagen = IIf(IsDBNull(R("Imagen_Path")), Nothing, R("Imagen_Path"))
                            ' Values are assigned straight from the row, so a null in any column
                            ' other than Imagen_Path would raise and fall through to the Catch.
                            Reg.EsPadre = R("EsPadre")
                            Lista.Add(Reg)
                        Next

                        'Buscar calificaciones  
                        Dim Ordenes As New TEcoOrden(_Transaccion.Conexion)
                        Ordenes.Col.Emp_Id = _Cols.Emp_Id
                        Ordenes.Col.Suc_Id = pSuc_Id
                        Dim Calificaciones As List(Of TRegEcoArticulo) = Ordenes.Consultar_Promedio_Calificaciones_Articulos()
                        For Each art In Lista
                            ' Takes the first rating matching company and article; articles
                            ' without one keep the record's default Puntuacion and Calificacion.
                            Dim calif = (From cali In Calificaciones
                                         Where cali.Emp_Id = _Cols.Emp_Id And cali.Articulo_Id = art.Articulo_Id
                                        ).FirstOrDefault
                            If Not IsNothing(calif) Then
                                art.Puntuacion = calif.Puntuacion
                                art.Calificacion = calif.Calificacion
                            End If
                        Next

                    Else
                        ' No rows returns Nothing, unlike the empty-category case above, which
                        ' returns an empty list.
                        Lista = Nothing
                    End If
                Else
                    Lista = Nothing
                End If
            End If
            Return Lista
        Catch ex As Exception
            ' Callers get Nothing both here and when nothing matched; _MsgError is the only way to
            ' tell an error apart.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists the attribute values configured for the article in _Cols.Articulo_Id under company
    ''' _Cols.Emp_Id, with the attribute and value names and the variation detail id. Both fields
    ''' must be set before calling.
    ''' </summary>
    Public Function Consultar_Articulo_Variaciones() As List(Of TRegVariacionArticulo)
        Try
            Dim JAtributoDetalle As New TJoin(TTipoJoin.Inner, "Eco_Atributo_Detalle", "B", True)
            JAtributoDetalle.Where(New TField("A", "Atributo_Id"), OperadoresFiltros.Igual, New TField("B", "Atributo_Id"))
            ' The company filter sits in the join condition to B rather than in a WHERE clause;
            ' because the joins are INNER, it still removes rows from other companies.
            JAtributoDetalle.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Dim JArticuloAtributo As New TJoin(TTipoJoin.Inner, "Eco_Articulo_Atributo", "C", True)
            JArticuloAtributo.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            JArticuloAtributo.Where(New TField("B", "Atributo_Id"), OperadoresFiltros.Igual, New TField("C", "Atributo_Id"))
            JArticuloAtributo.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            Dim JArticuloAtributoDetalle As New TJoin(TTipoJoin.Inner, "Eco_Articulo_Atributo_Detalle", "D", True)
            ' D links the article's attribute (C) to the specific value (B), so only values
            ' assigned to this article survive.
            JArticuloAtributoDetalle.Where(New TField("D", "Articulo_Atributo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Atributo_Id"))
            JArticuloAtributoDetalle.Where(New TField("D", "Atributo_Detalle_Id"), OperadoresFiltros.Igual, New TField("B", "Atributo_Detalle_Id"))
            Dim tsql As New TQuery(_Transaccion.Conexion)
            tsql.Selected(New TField("A", "Atributo_Id"))
            tsql.Selected(New TField("A", "Nombre", "Atributo_Nombre"))
            tsql.Selected(New TField("B", "Atributo_Detalle_Id"))
            tsql.Selected(New TField("B", "Nombre", "AtributoDetalle_Nombre"))
            tsql.Selected(New TField("D", "Base"))
            tsql.Selected(New TField("D", "Articulo_Atributo_Detalle_Id"))
            tsql.Selected(New TField("C", "Representar_Imagen"))
            tsql.From(New TFrom("Eco_Atributo", "A", True))
            tsql.From(JAtributoDetalle)
            tsql.From(JArticuloAtributo)
            tsql.From(JArticuloAtributoDetalle)
            tsql.OrdenBy(New TField("A", "Atributo_Id"), TipoOrden.Ascendente)
            ' Within each attribute, rows with the larger Base come first, which puts the base
            ' value ahead of the others.
            tsql.OrdenBy(New TField("D", "Base"), TipoOrden.Descendente)
            If tsql.Open Then
                If tsql.RowCount > 0 Then
                    Dim TItems As New List(Of TRegVariacionArticulo)
                    ' Columns are read by the aliases given in Selected, such as Atributo_Nombre
                    ' and AtributoDetalle_Nombre, not by the underlying column names.
                    TItems = (From row In tsql.Data.Rows Select New TRegVariacionArticulo With {
                              .Atributo_Id = row("Atributo_Id"),
                              .Atributo_Nombre = row("Atributo_Nombre"),
                              .Atributo_Detalle_Nombre = row("AtributoDetalle_Nombre"),
                              .Atributo_Detalle_Id = row("Atributo_Detalle_Id"),
                              .Base = row("Base"),
                              .ArtAttrDetId = row("Articulo_Atributo_Detalle_Id"),
                              .RepresentaImagen = row("Representar_Imagen")
                    }).ToList
                    Return TItems
                Else
                    ' An article with no configured variations yields Nothing rather than an empty
                    ' list.
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the ids of the company's articles that have a row for the given branch in
    ''' Eco_Articulo_x_Sucursal. Unlike the other methods it takes the company as a parameter
    ''' instead of reading _Cols. Only Articulo_Id is filled on each record.
    ''' </summary>
    Public Function ListaArticuloxSucursal(pEmp_Id As Integer, pSuc_Id As Integer) As List(Of TRegEcoArticulo)
        Try
            Dim JAxS As New TJoin(TTipoJoin.Inner, "Eco_Articulo_x_Sucursal", "B", True)
            JAxS.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            JAxS.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            Dim Q As New TQuery(_Transaccion.Conexion)
            Dim Lista As New List(Of TRegEcoArticulo)
            With Q
                .Selected(New TField("A", "Articulo_Id", "Id"))
                .From(New TFrom("Eco_Articulo", "A", True))
                .From(JAxS)
                ' No state, visibility or sale filter is applied here, so inactive articles linked
                ' to the branch are included.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            End With
            If Q.Open Then
                If Q.RowCount > 0 Then
                    For Each R As DataRow In Q.Data.Rows
                        Dim Reg As New TRegEcoArticulo
                        Reg.Articulo_Id = R("Id")
                        Lista.Add(Reg)
                    Next
                Else
                    ' An empty result is reported as Nothing, matching the other methods in this
                    ' file.
                    Lista = Nothing
                End If
            Else
                Lista = Nothing
            End If
            Return Lista
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
End Class
