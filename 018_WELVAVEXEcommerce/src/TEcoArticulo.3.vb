' Searches a company's active e-commerce articles whose names fuzzily match the short name in
' _Cols, within a price range and sold at a given branch. An inner query joins each article to its
' images, category and branch price, and numbers each article's image rows. An outer query keeps
' one row per article, ordered by name. The rows become TRegEcoArticulo records, and average
' ratings from TEcoOrden are then merged in by Articulo_Id.
Imports System
Imports System.Collections.Generic
Imports WELVAVEX.AccesoDatos
Imports System.Data
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Partial Public Class TEcoArticulo
    Inherits TManagerTable

    ''' <summary>
    ''' Returns the matching articles, or Nothing when the query fails to open, finds no rows or
    ''' throws. Needs _Cols.Emp_Id, Nombre_Corto, Precio1 and Precio2 set beforehand.
    ''' </summary>
    Function Consultar_Articulo_Por_Nombre_Precios(
                            ByVal pSuc_Id As Integer) As List(Of TRegEcoArticulo)
        Try
            Dim Lista As New List(Of TRegEcoArticulo)
            'query interno
            Dim JoinA As New TJoin(TTipoJoin.Left, "Eco_Articulo_Imagenes", "B", True)
            JoinA.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            JoinA.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            Dim JoinC As New TJoin(TTipoJoin.Inner, "Eco_Categoria_Articulo", "C", True)
            JoinC.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            JoinC.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C", "Categoria_Id"))

            Dim JoinD As New TJoin(TTipoJoin.Inner, "Eco_Articulo_x_Sucursal", "D", True)
            JoinD.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            JoinD.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))

            'creando la query principal
            '--------------Query Principal--------------
            Dim SqlA As New TQuery(_Transaccion.Conexion)

            SqlA.Selected(New TField("A", "Articulo_Id"))
            SqlA.Selected(New TField("A", "Articulo_Nombre"))
            SqlA.Selected(New TField("A", "Articulo_Precio_Maximo"))
            SqlA.Selected(New TField("D", "AxS_Precio1"))
            SqlA.Selected(New TField("C", "Categoria_Id"))
            SqlA.Selected(New TField("C", "Categoria_Nombre"))
            ' The row_number numbers each article's image rows, with principal images first, so id
            ' 1 marks the preferred image row.
            SqlA.Selected(New TField("B", "Imagen_Path, row_number() over (partition by  A.Articulo_Id order by  A.Articulo_Id, B.Imagen_Principal desc ) id"))


            SqlA.From(New TFrom("Eco_Articulo", "A", True))
            SqlA.From(JoinA)
            SqlA.From(JoinC)
            SqlA.From(JoinD)

            ' Single quotes are doubled so the name can sit inside the SQL string literal passed
            ' to FuzzyMatchString.
            SqlA.CrossApply(New TCrossApply("SELECT dbo.FuzzyMatchString('" & Replace(_Cols.Nombre_Corto, "'", "''") & "', A.Articulo_Nombre) AS Score", "CA"))

            SqlA.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SqlA.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField(CStr(pSuc_Id)))
            ' The minimum score is 70% of the search name's length, rounded by Convert.ToInt32.
            ' Length 10 gives 7. Length 5 gives 3.5, which becomes 4. Length 3 gives 2.1, which
            ' becomes 2.
            SqlA.Where(New TField("CA", "Score"), OperadoresFiltros.MayorOIgual, New TValue(Convert.ToInt32(_Cols.Nombre_Corto.Length * 0.7)))

            ' Precio1 and Precio2 act as inclusive lower and upper bounds on the branch price
            ' AxS_Precio1.
            SqlA.Where(New TField("D", "AxS_Precio1"), OperadoresFiltros.MayorOIgual, New TConjunto(CStr(_Cols.Precio1)))
            SqlA.Where(New TField("D", "AxS_Precio1"), OperadoresFiltros.MenorOIgual, New TConjunto(CStr(_Cols.Precio2)))
            SqlA.Where(New TField("A", "Articulo_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            ' Visibility may be either CB or BU.
            SqlA.WhereOR(New TField("Articulo_Visibilidad"), OperadoresFiltros.Igual, New TValue("CB"))
            SqlA.WhereOR(New TField("Articulo_Visibilidad"), OperadoresFiltros.Igual, New TValue("BU"))
            SqlA.Where(New TField("D", "AxS_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))

            '----------where 1
            Dim Where1 As New TWhere(New TField("A", "Articulo_OcultoSinExistencia_Eco"), OperadoresFiltros.Igual, New TValue(1), Nothing)

            Dim WhereA1 As New TWhere(New TField("A", "Articulo_Existencia_Eco"), OperadoresFiltros.Igual, New TValue(1), Nothing)
            '----------where 2
            Dim Where2 As New TWhere(New TField("A", "Articulo_OcultoSinExistencia_Eco"), OperadoresFiltros.Igual, New TValue(0), Nothing)
            ' These conditions pair the hide-when-out-of-stock flag with stock. Flag 1 requires
            ' Articulo_Existencia_Eco = 1, while flag 0 needs no stock check.
            SqlA.WhereOR(Where1, WhereA1, True)

            SqlA.WhereOR(Where2, Nothing, False)

            '--------------Query Principal--------------

            Dim sqlFinal As New TQuery(_Transaccion.Conexion)

            With sqlFinal
                .Selected(New TField("tmp", "Articulo_Id"))
                .Selected(New TField("tmp", "Articulo_Nombre"))
                .Selected(New TField("tmp", "Articulo_Precio_Maximo"))
                .Selected(New TField("tmp", "AxS_Precio1"))
                .Selected(New TField("tmp", "Categoria_Id"))
                .Selected(New TField("tmp", "Categoria_Nombre"))
                .Selected(New TField("tmp", "Imagen_Path"))
                ' The inner query is wrapped as "tmp" so the outer query can filter on its
                ' computed id column.
                .From(New TFrom(SqlA, "tmp"))
                ' Keeping only id = 1 leaves one row per article, the one with its highest-ranked
                ' image.
                .Where(New TField("id"), OperadoresFiltros.Igual, New TValue(1))
                .OrdenBy(New TField("tmp", "Articulo_Nombre"), TipoOrden.Ascendente)
            End With

            If sqlFinal.Open Then
                If sqlFinal.RowCount > 0 Then
                    For Each dR As DataRow In sqlFinal.Data.Rows
                        Dim obj As New TRegEcoArticulo
                        obj.Articulo_Id = CStr(dR("Articulo_Id"))
                        obj.Nombre = CStr(dR("Articulo_Nombre"))
                        obj.PrecioMaximo = CDbl(dR("Articulo_Precio_Maximo"))
                        obj.Precio1 = CDbl(dR("AxS_Precio1"))
                        obj.Categoria_Id = CInt(dR("Categoria_Id"))
                        obj.Categoria_Nombre = CStr(dR("Categoria_Nombre"))
                        ' A null image path becomes Nothing rather than failing in CStr.
                        obj.Imagen = CStr(IIf(IsDBNull(dR("Imagen_Path")), Nothing, dR("Imagen_Path")))
                        Lista.Add(obj)
                    Next

                    'Añadiendo las calificaciones
                    Dim _Orden As New TEcoOrden(_Transaccion.Conexion)
                    _Orden.Col.Emp_Id = _Cols.Emp_Id
                    _Orden.Col.Suc_Id = pSuc_Id

                    Dim oData As List(Of TRegEcoArticulo) = _Orden.Consultar_Promedio_Calificaciones_Articulos()
                    Dim objRegCal As TRegEcoArticulo

                    For Each Reg As TRegEcoArticulo In Lista
                        ' Each article is matched to its rating record by Articulo_Id. Articles
                        ' with no rating keep their default Puntuacion and Calificacion.
                        objRegCal = oData.Where(Function(x) x.Articulo_Id = Reg.Articulo_Id).FirstOrDefault()
                        If Not IsNothing(objRegCal) Then
                            Reg.Puntuacion = objRegCal.Puntuacion
                            Reg.Calificacion = objRegCal.Calificacion
                        End If
                    Next
                    Return Lista
                End If
            End If
            Return Nothing
        Catch ex As Exception
            ' The error is logged and stored in _MsgError so callers can tell a failure from an
            ' empty result, since both return Nothing.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function


End Class
