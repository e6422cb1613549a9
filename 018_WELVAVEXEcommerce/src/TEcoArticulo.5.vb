' Builds and runs a two-level query that lists the active e-commerce articles of one company,
' branch and department, narrowed by category and subcategory when those are set, with one image
' per article, then adds average ratings to each result. The inner query joins articles to their
' images, department, category, subcategory and branch record, and numbers each article's image
' rows. The outer query keeps only the first-numbered row and sorts by name. Filter values come
' from the shared _Cols state, which must be filled before the call, and _Transaccion supplies the
' connection. Failures are logged and leave their message in _MsgError.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Partial Public Class TEcoArticulo

    Inherits WELVAVEX.AccesoTablas.TManagerTable

 ''' <summary>
 ''' Returns the article list, or Nothing when the query does not open, finds no rows or throws, so
 ''' callers must test for Nothing rather than for an empty list. pSuc_Id picks the branch whose
 ''' price and sale flag are read from Eco_Articulo_x_Sucursal.
 ''' </summary>
 Public Function Consultar_Articulo_Por_Departamento_Categoria(ByVal pSuc_Id As Integer) As List(Of TRegEcoArticulo)
        Dim D As TJoin
        Dim E As TJoin
        Dim F As TJoin
        Dim G As TJoin
        Dim Tmp As TQuery
        Dim Lst As List(Of TRegEcoArticulo)
        Try
            Lst = New List(Of TRegEcoArticulo)

            ' A left join, so articles without any image still appear once, with a null
            ' Imagen_Path; it matches on both company and article.
            F = New TJoin(TTipoJoin.Left, "Eco_Articulo_Imagenes", "B")

            F.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            F.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            ' Department, category, subcategory and branch are inner joins, so an article missing
            ' any of those rows is dropped from the result.
            G = New TJoin(TTipoJoin.Inner, "Eco_Departamento", "DE")
            G.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("DE", "Emp_Id"))
            G.Where(New TField("A", "Depto_Id"), OperadoresFiltros.Igual, New TField("DE", "Depto_Id"))

            D = New TJoin(TTipoJoin.Inner, "Eco_Categoria_Articulo", "C")
            D.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            D.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C", "Categoria_Id"))

            ' The subcategory key has three columns, company, category and subcategory, so a
            ' subcategory id is matched only within its own category.
            Dim H = New TJoin(TTipoJoin.Inner, "Eco_SubCategoria_Articulo", "S")
            H.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            H.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("S", "Categoria_Id"))
            H.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("S", "SubCategoria_Id"))

            E = New TJoin(TTipoJoin.Inner, "Eco_Articulo_x_Sucursal", "D")
            E.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            E.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))

            'TCase on a condition
            Dim Esp = New TCase(New TField(""),
                                New TValue(0),
                                "EsPadre")
            ' EsPadre is 1 when an article's Articulo_Id equals its Articulo_Variable_Conjunto and
            ' 0 otherwise; an article with both set to 'X10' gives 1.
            Esp.AddWhen(New TField("A.Articulo_Id = A.Articulo_Variable_Conjunto"),
                        New TValue(1))
            Dim SQLTop = New TQuery(_Transaccion.Conexion)
            SQLTop.Selected(New TField("A", "Articulo_Id"))
            SQLTop.Selected(New TField("A", "Articulo_Nombre"))
            SQLTop.Selected(New TField("A", "Articulo_Precio_Maximo"))
            SQLTop.Selected(New TField("D", "AxS_Precio1"))
            SQLTop.Selected(New TField("C", "Categoria_Id"))
            ' A non-empty title label replaces the category name. A label of 'Ofertas' is shown as
            ' is, while an empty or NULL label fails the <> '' test and falls back to
            ' Categoria_Nombre. The subcategory column below works the same way.
            SQLTop.Selected(New TField("", "CASE WHEN C.Categoria_Etiqueta_Titulo <> '' THEN C.Categoria_Etiqueta_Titulo ELSE C.Categoria_Nombre END", "Categoria_Nombre"))
            SQLTop.Selected(New TField("DE", "Depto_Id"))
            SQLTop.Selected(New TField("DE", "Depto_Nombre"))
            SQLTop.Selected(New TField("S", "SubCategoria_Id"))
            SQLTop.Selected(New TField("", "CASE WHEN S.SubCategoria_Etiqueta_Titulo <> '' THEN S.SubCategoria_Etiqueta_Titulo ELSE S.SubCategoria_Nombre END", "SubCategoria_Nombre"))
            SQLTop.Selected(Esp)
            ' row_number numbers each article's image rows, highest Imagen_Principal first, under
            ' the name id. For three images with Imagen_Principal 0, 1 and 0, the one with 1 gets
            ' id 1. Among equal values the order is not fixed.
            SQLTop.Selected(New TField("B",
                                       "Imagen_Path, row_number() over (partition by  A.Articulo_Id order by Imagen_Principal desc) id"))
            SQLTop.From(New TFrom("Eco_Articulo",
                                  "A",
                                  True))

            SQLTop.From(F)
            SQLTop.From(D)
            SQLTop.From(G)
            SQLTop.From(H)
            SQLTop.From(E)
            SQLTop.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQLTop.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField(CStr(pSuc_Id)))
            ' The department filter is always applied, so _Cols.Departamento_Id must hold a real
            ' department.
            SQLTop.Where(New TField("A", "Depto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Departamento_Id))

            ' Category and subcategory filters are added only for ids above zero, so leaving both
            ' at 0 lists the whole department.
            If _Cols.Categoria_Id > 0 Then
                SQLTop.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
            End If

            If _Cols.SubCategoria_Id > 0 Then
                SQLTop.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TConjunto(CStr(_Cols.SubCategoria_Id)))
            End If

            SQLTop.Where(New TField("A", "Articulo_Estado"), OperadoresFiltros.Igual, New TValue("A"))

            ' The article must have visibility CB or BU.
            SQLTop.WhereOR(New TField("Articulo_Visibilidad"), OperadoresFiltros.Igual, New TValue("CB"))
            SQLTop.WhereOR(New TField("Articulo_Visibilidad"), OperadoresFiltros.Igual, New TValue("BU"))

            SQLTop.Where(New TField("D", "AxS_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))
            ' The stock conditions are built as separate TWhere objects so that WhereOR can
            ' combine them. w1 and w2 test the hidden-without-stock flag together with the stock
            ' flag, and w3 tests that flag being off.
            Dim w1 = New TWhere(New TField("A", "Articulo_OcultoSinExistencia_Eco"), OperadoresFiltros.Igual, New TValue(1))
            Dim w2 = New TWhere(New TField("A", "Articulo_Existencia_Eco"), OperadoresFiltros.Igual, New TValue(1))
            Dim w3 = New TWhere(New TField("A", "Articulo_OcultoSinExistencia_Eco"), OperadoresFiltros.Igual, New TValue(0))
            SQLTop.WhereOR(w1, w2, True)
            SQLTop.WhereOR(w3, Nothing, False)

            ' The outer query reads the inner one as the derived table tmp and repeats its
            ' columns, leaving out the row number.
            Tmp = New TQuery(_Transaccion.Conexion)
            With Tmp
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
                .From(New TFrom(SQLTop, "tmp"))
                ' Keeping id = 1 leaves exactly one row per article, the top-ranked image or the
                ' single imageless row.
                .Where(New TField("id"), OperadoresFiltros.Igual, New TValue(1))
                .OrdenBy(New TField("tmp", "Articulo_Nombre"), TipoOrden.Ascendente)
            End With

            If Tmp.Open Then
                If Tmp.RowCount > 0 Then
                    ' Each row becomes one TRegEcoArticulo. The CStr, CDbl and CInt conversions on
                    ' unguarded columns expect non-null values.
                    For Each Dr As DataRow In Tmp.Data.Rows
                        Dim Temp As New TRegEcoArticulo
                        Temp.Articulo_Id = CStr(Dr("Articulo_Id"))
                        Temp.Nombre = CStr(Dr("Articulo_Nombre"))
                        Temp.PrecioMaximo = CDbl(Dr("Articulo_Precio_Maximo"))
                        Temp.Precio1 = CDbl(Dr("AxS_Precio1"))
                        Temp.Categoria_Id = CInt(Dr("Categoria_Id"))
                        Temp.Categoria_Nombre = CStr(Dr("Categoria_Nombre"))
                        ' Department and subcategory come from inner joins but are still guarded,
                        ' defaulting to 0 or Nothing.
                        Temp.Departamento_Id = CInt(IIf(IsDBNull(Dr("Depto_Id")), 0, Dr("Depto_Id")))
                        Temp.Departamento_Nombre = CStr(IIf(IsDBNull(Dr("Depto_Nombre")), Nothing, Dr("Depto_Nombre")))
                        Temp.SubCategoria_Id = CInt(IIf(IsDBNull(Dr("SubCategoria_Id")), 0, Dr("SubCategoria_Id")))
                        Temp.SubCategoria_Nombre = CStr(IIf(IsDBNull(Dr("SubCategoria_Nombre")), Nothing, Dr("SubCategoria_Nombre")))
                        ' Imagen_Path and the department and subcategory columns are checked for
                        ' DBNull. A null in any other column throws, and the call then returns Nothing.
                        Temp.Imagen = CStr(IIf(IsDBNull(Dr("Imagen_Path")), Nothing, Dr("Imagen_Path")))
                        Temp.EsPadre = CInt(Dr("EsPadre"))

                        Lst.Add(Temp)
                    Next

                    ' Ratings are fetched once for the whole company and branch after the list is
                    ' built, not once per article.
                    Dim O = New TEcoOrden(_Transaccion.Conexion)
                    O.Col.Emp_Id = _Cols.Emp_Id
                    O.Col.Suc_Id = pSuc_Id
                    Dim lstPuntuaciones = O.Consultar_Promedio_Calificaciones_Articulos()

                    For Each p In Lst
                        ' A linear search over the ratings for each article. Articles with no
                        ' rating keep the Puntuacion and Calificacion they were created with.
                        Dim result = lstPuntuaciones.Where(Function(r) r.Articulo_Id = p.Articulo_Id).FirstOrDefault()

                        If Not IsNothing(result) Then
                            p.Puntuacion = result.Puntuacion
                            p.Calificacion = result.Calificacion
                        End If
                    Next
                Else
                    ' Zero rows gives Nothing rather than an empty list, the same as a failed
                    ' Open.
                    Lst = Nothing
                End If
            Else
                Lst = Nothing
            End If

            Return Lst

        Catch ex As Exception
            ' The error is saved through the shared message store before its text is kept in
            ' _MsgError for the caller.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message

            Return Nothing
        End Try
    End Function

End Class
