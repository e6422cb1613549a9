' Both methods build and run SQL queries through the TQuery/TJoin builder to read e-commerce
' articles for one company and one branch (pSuc_Id), then add rating data from TEcoOrden.
' Consultar_Articulo_Detalle returns one article with all its image paths.
' Consultar_Articulo_Por_Nombre returns a list of articles whose names fuzzily match
' _Cols.Nombre_Corto. Both read the company from _Cols.Emp_Id, which must be set before the call.
' Both run on _Transaccion.Conexion and share it with TEcoOrden. On an exception, the message is
' stored in _MsgError and Nothing is returned.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TEcoArticulo
    Inherits TManagerTable

    ''' <summary>
    ''' Consultar el Articulo ppor ID
    ''' </summary>    
    ''' <returns>TRegEcoArticulo</returns>
    Public Function Consultar_Articulo_Detalle(ByVal pSuc_Id As Integer) As TRegEcoArticulo
        ' Expects _Cols.Emp_Id and _Cols.Articulo_Id to be set. Any exception goes to the Catch
        ' block and the method returns Nothing.
        Try
            Dim rReg = New TRegEcoArticulo

            ' The image join is a Left join, so an article with no images still returns one row
            ' with a null Imagen_Path. An article with several images returns one row per image,
            ' and the other selected columns repeat on each row.
            Dim jImag As New TJoin(TTipoJoin.Left, "Eco_Articulo_Imagenes", "B")
            jImag.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            jImag.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            ' The Inner joins drop the article completely if its house, category, department,
            ' brand or branch row is missing.
            Dim jCasa As New TJoin(TTipoJoin.Inner, "Eco_Casa", "C")
            jCasa.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            jCasa.Where(New TField("A", "Casa_Id"), OperadoresFiltros.Igual, New TField("C", "Casa_Id"))

            Dim jCat As New TJoin(TTipoJoin.Inner, "Eco_Categoria_Articulo", "D")
            jCat.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            jCat.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("D", "Categoria_Id"))

            Dim jDpto As New TJoin(TTipoJoin.Inner, "Eco_Departamento", "E")
            jDpto.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            jDpto.Where(New TField("A", "Depto_Id"), OperadoresFiltros.Igual, New TField("E", "Depto_Id"))

            Dim jMarca As New TJoin(TTipoJoin.Inner, "Eco_Marca", "F")
            jMarca.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            jMarca.Where(New TField("A", "Marca_Id"), OperadoresFiltros.Igual, New TField("F", "Marca_Id"))

            Dim jArt2Suc As New TJoin(TTipoJoin.Inner, "Eco_Articulo_x_Sucursal", "G")
            jArt2Suc.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
            jArt2Suc.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("G", "Articulo_Id"))

            Dim q As New TQuery(_Transaccion.Conexion)
            q.Selected(New TField("A", "Articulo_Id"))
            q.Selected(New TField("A", "Articulo_Nombre"))
            q.Selected(New TField("A", "Articulo_Variable"))
            q.Selected(New TField("A", "Articulo_Precio_Maximo"))
            q.Selected(New TField("A", "Articulo_Descripcion_Completa"))
            q.Selected(New TField("G", "AxS_Precio1"))
            q.Selected(New TField("B", "Imagen_Path"))
            q.Selected(New TField("D", "Categoria_Id"))
            q.Selected(New TField("D", "Categoria_Nombre"))
            q.Selected(New TField("F", "Marca_Id"))
            q.Selected(New TField("F", "Marca_Nombre"))
            q.Selected(New TField("C", "Casa_Id"))
            q.Selected(New TField("C", "Casa_Nombre"))
            q.Selected(New TField("E", "Depto_Id"))
            q.Selected(New TField("E", "Depto_Nombre"))
            q.From(New TFrom("Eco_Articulo", "A"))
            q.From(jImag)
            q.From(jCasa)
            q.From(jCat)
            q.From(jDpto)
            q.From(jMarca)
            q.From(jArt2Suc)
            ' Active-state, company, article and branch conditions together narrow the result to a
            ' single article, so every row differs only in its image.
            q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            q.Where(New TField("G", "Suc_Id"), OperadoresFiltros.Igual, New TField(pSuc_Id))
            q.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            q.Where(New TField("A", "Articulo_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            q.Where(New TField("G", "AxS_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))
            ' Sorting by Imagen_Principal descending puts the main image's row first, so
            ' Imagenes(0) becomes the main image.
            q.OrdenBy(New TField("B", "Imagen_Principal"), TipoOrden.Descendente)

            ' When Open fails, the method returns Nothing. When Open succeeds but finds no rows,
            ' it returns an empty TRegEcoArticulo instead, and callers can tell the two cases
            ' apart.
            If q.Open = True Then
                If q.RowCount > 0 Then

                    With q.Data
                        ' The scalar fields are read only from row 0, because they repeat on every
                        ' image row.
                        rReg.Articulo_Id = .Rows(0)("Articulo_Id")
                        rReg.Nombre = .Rows(0)("Articulo_Nombre")
                        rReg.PrecioMaximo = .Rows(0)("Articulo_Precio_Maximo")
                        rReg.Precio1 = .Rows(0)("AxS_Precio1")
                        rReg.Descripcion_Completa = .Rows(0)("Articulo_Descripcion_Completa")
                        rReg.Categoria_Id = .Rows(0)("Categoria_Id")
                        rReg.Categoria_Nombre = .Rows(0)("Categoria_Nombre")
                        rReg.Marca_Id = .Rows(0)("Marca_Id")
                        rReg.Marca_Nombre = .Rows(0)("Marca_Nombre")
                        rReg.Casa_Id = .Rows(0)("Casa_Id")
                        rReg.Casa_Nombre = .Rows(0)("Casa_Nombre")
                        rReg.Departamento_Id = .Rows(0)("Depto_Id")
                        rReg.Departamento_Nombre = .Rows(0)("Depto_Nombre")

                        rReg.Imagenes = New List(Of String)
                        For Each r As DataRow In .Rows
                            ' A null image path is stored as an empty string, so an article
                            ' without images gets a list holding one "".
                            rReg.Imagenes.Add(IIf(IsDBNull(r("Imagen_Path")), "", r("Imagen_Path")))
                        Next

                        ' TEcoOrden receives the same connection plus the company, branch and
                        ' article keys, and computes the average rating for this article.
                        Dim xOrden As New TEcoOrden(_Transaccion.Conexion)
                        xOrden.Col.Emp_Id = _Cols.Emp_Id
                        xOrden.Col.Suc_Id = pSuc_Id
                        xOrden.Col.Articulo_Id = _Cols.Articulo_Id
                        Dim Proms = xOrden.Consultar_Promedio_Calificacion_Articulo()
                        If IsNothing(Proms) = False Then
                            ' Item 0 of the result becomes Puntuacion and item 1 becomes
                            ' Calificacion. When the result is Nothing, both keep their defaults.
                            rReg.Puntuacion = Proms.Item(0)
                            rReg.Calificacion = Proms.Item(1)
                        End If

                    End With
                End If
            Else
                rReg = Nothing
            End If

            Return rReg
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Consultar el Articulo por Nombre Corto parecido. Busqueda Rapida
    ''' </summary>    
    ''' <returns>TRegEcoArticulo</returns>
    Public Function Consultar_Articulo_Por_Nombre(ByVal pSuc_Id As Integer) As List(Of TRegEcoArticulo)
        ' Expects _Cols.Emp_Id and a non-Nothing _Cols.Nombre_Corto. A Nothing name throws at the
        ' Length call and ends in the Catch, which returns Nothing.
        Try
            Dim rReg As New List(Of TRegEcoArticulo)

            ' All three joins are Left joins. However, the later filters on D.Suc_Id and
            ' D.AxS_Activo_Venta still require a matching branch row.
            Dim jImag As New TJoin(TTipoJoin.Left, "Eco_Articulo_Imagenes", "B")
            jImag.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            jImag.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            Dim jCat As New TJoin(TTipoJoin.Left, "Eco_Categoria_Articulo", "C")
            jCat.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            jCat.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C", "Categoria_Id"))

            Dim jArt2Suc As New TJoin(TTipoJoin.Left, "Eco_Articulo_x_Sucursal", "D")
            jArt2Suc.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            jArt2Suc.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))

            ' EsPadre defaults to 0 and becomes 1 when an article's Id equals its own
            ' Articulo_Variable_Conjunto value.
            Dim oCaseEsPadre As New WELVAVEX.AccesoDatos.TCase(New WELVAVEX.AccesoDatos.TField(""), New WELVAVEX.AccesoDatos.TValue(0), "EsPadre")
            oCaseEsPadre.AddWhen(New WELVAVEX.AccesoDatos.TField("A.Articulo_Id = A.Articulo_Variable_Conjunto"), New WELVAVEX.AccesoDatos.TValue(1))

            Dim xQrSelect As New TQuery(_Transaccion.Conexion)
            xQrSelect.Selected(New TField("A", "Articulo_Id"))
            xQrSelect.Selected(New TField("A", "Articulo_Nombre"))
            xQrSelect.Selected(New TField("A", "Articulo_Precio_Maximo"))
            xQrSelect.Selected(New TField("D", "AxS_Precio1"))
            xQrSelect.Selected(New TField("C", "Categoria_Id"))
            xQrSelect.Selected(New TField("C", "Categoria_Nombre"))
            xQrSelect.Selected(New TField("B", "Imagen_Path"))
            xQrSelect.Selected(oCaseEsPadre)
            ' The raw text adds Articulo_Estado plus a row_number named id. The row_number
            ' restarts for each article and orders the main image first, so id = 1 marks a single
            ' row per article.
            xQrSelect.Selected(New TField("A", "Articulo_Estado, row_number() over (partition by  A.Articulo_Id order by  A.Articulo_Id, B.Imagen_Principal desc ) id "))

            xQrSelect.Selected(New TField("CA", "Score"))
            xQrSelect.From(New TFrom("Eco_Articulo", "A"))
            xQrSelect.From(jImag)
            xQrSelect.From(jCat)
            xQrSelect.From(jArt2Suc)
            ' CROSS APPLY scores each article name against the search text using
            ' dbo.FuzzyMatchString. Single quotes in the search text are doubled so it can sit
            ' inside the SQL string literal.
            xQrSelect.CrossApply(New TCrossApply("SELECT dbo.FuzzyMatchString('" & Replace(_Cols.Nombre_Corto, "'", "''") & "', A.Articulo_Nombre) AS Score", "CA"))

            xQrSelect.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ' The minimum score is 70% of the search text's length, converted with
            ' Convert.ToInt32, which rounds halves to even. For example, a length of 10 requires a
            ' score of 7, a length of 5 gives 3.5, which rounds to 4, and a length of 3 gives 2.1,
            ' which becomes 2.
            xQrSelect.Where(New TField("CA", "Score"), OperadoresFiltros.MayorOIgual, New TValue(Convert.ToInt32(_Cols.Nombre_Corto.Length * 0.7)))
            xQrSelect.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField(pSuc_Id))
            xQrSelect.Where(New TField("Articulo_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            ' Articulo_Visibilidad is accepted when it is either CB or BU. The grouping of these
            ' alternatives with the other conditions is decided by TQuery.WhereOR.
            xQrSelect.WhereOR(New TField("Articulo_Visibilidad"), OperadoresFiltros.Igual, New TValue("CB"))
            xQrSelect.WhereOR(New TField("Articulo_Visibilidad"), OperadoresFiltros.Igual, New TValue("BU"))
            xQrSelect.Where(New TField("D", "AxS_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))

            ' These three conditions cover two cases. In the first,
            ' Articulo_OcultoSinExistencia_Eco is 1 and Articulo_Existencia_Eco is 1. In the
            ' second, Articulo_OcultoSinExistencia_Eco is 0. The third argument of WhereOR tells
            ' TQuery how to group each pair.
            Dim wOculto As New WELVAVEX.AccesoDatos.TWhere(New WELVAVEX.AccesoDatos.TField("A", "Articulo_OcultoSinExistencia_Eco"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(1))
            Dim wExistencia As New WELVAVEX.AccesoDatos.TWhere(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Existencia_Eco"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(1))
            Dim wMostrar As New WELVAVEX.AccesoDatos.TWhere(New WELVAVEX.AccesoDatos.TField("A", "Articulo_OcultoSinExistencia_Eco"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(0))
            xQrSelect.WhereOR(wOculto, wExistencia, True)
            xQrSelect.WhereOR(wMostrar, Nothing, False)

            ' The outer query reads the inner query as the derived table tmp. This lets it filter
            ' on the computed id and sort by Score, neither of which can be referenced inside the
            ' same SELECT.
            Dim qPadre As New TQuery(_Transaccion.Conexion)
            With qPadre
                .Selected(New TField("tmp", "Articulo_Id"))
                .Selected(New TField("tmp", "Articulo_Nombre"))
                .Selected(New TField("tmp", "Articulo_Precio_Maximo"))
                .Selected(New TField("tmp", "AxS_Precio1"))
                .Selected(New TField("tmp", "Categoria_Id"))
                .Selected(New TField("tmp", "Categoria_Nombre"))
                .Selected(New TField("tmp", "Imagen_Path"))
                .Selected(New TField("tmp", "Articulo_Estado"))
                .Selected(New TField("tmp", "EsPadre"))
                .From(New TFrom(xQrSelect, "tmp"))
                ' Keeping only id = 1 reduces the many image rows of an article to one row, the
                ' one with the main image.
                .Where(New TField("id"), OperadoresFiltros.Igual, New TValue(1))
                ' Results are sorted by descending Score, with ties broken by name.
                .OrdenBy(New TField("tmp", "Score"), TipoOrden.Descendente)
                .OrdenBy(New TField("tmp", "Articulo_Nombre"))
            End With

            ' This method returns Nothing both when Open fails and when no article matches. It
            ' never returns an empty list.
            If qPadre.Open = True Then
                If qPadre.RowCount > 0 Then

                    'Consultar Calificaciones
                    For Each r As DataRow In qPadre.Data.Rows
                        Dim reg = New TRegEcoArticulo
                        reg.Articulo_Id = r("Articulo_Id")
                        reg.Nombre = r("Articulo_Nombre")
                        reg.PrecioMaximo = r("Articulo_Precio_Maximo")
                        reg.Precio1 = r("AxS_Precio1")
                        reg.Categoria_Id = r("Categoria_Id")
                        reg.Categoria_Nombre = r("Categoria_Nombre")
                        ' A missing image becomes Nothing here, unlike the empty string used by
                        ' the detail method.
                        reg.Imagen = IIf(IsDBNull(r("Imagen_Path")) = True, Nothing, r("Imagen_Path"))
                        reg.EsPadre = r("EsPadre")
                        rReg.Add(reg)
                    Next

                    ' Ratings for every article of the company and branch are fetched once and
                    ' then matched in memory. This avoids running one rating query per result.
                    Dim xOrden As New TEcoOrden(_Transaccion.Conexion)
                    xOrden.Col.Emp_Id = _Cols.Emp_Id
                    xOrden.Col.Suc_Id = pSuc_Id
                    Dim CalifsArts = xOrden.Consultar_Promedio_Calificaciones_Articulos()

                    For Each Items As TRegEcoArticulo In rReg
                        ' Matching is done on Articulo_Id. An article with no rating entry keeps
                        ' the default Puntuacion and Calificacion.
                        Dim CalsArt = From i As TRegEcoArticulo In CalifsArts Where i.Articulo_Id = Items.Articulo_Id
                        If IsNothing(CalsArt.FirstOrDefault) = False Then
                            Items.Puntuacion = CalsArt.FirstOrDefault.Puntuacion
                            Items.Calificacion = CalsArt.FirstOrDefault.Calificacion
                        End If

                    Next

                Else
                    rReg = Nothing
                End If
            Else
                rReg = Nothing
            End If


            Return rReg
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

End Class
