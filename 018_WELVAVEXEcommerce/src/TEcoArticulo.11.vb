' Adds three members to the article table class: a query listing the articles a member has viewed
' in one branch, and overrides that load a record and compute the next consecutive number. The
' viewed-articles query nests an inner query inside an outer one. The inner query joins view
' history to the article, image, branch and category tables and numbers the rows of each article
' with row_number. The outer query keeps one row per article, newest view first. Those rows become
' TRegEcoArticulo records, and rating averages from TEcoOrden are then copied onto them by
' Articulo_Id.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TEcoArticulo
    Inherits TManagerTable

    ''' <summary>
    ''' The result is Nothing when the query fails to open, finds no rows, or raises any exception,
    ''' so callers must treat Nothing as an empty result. A history row counts only when its
    ''' company, branch and member all match the three arguments.
    ''' </summary>
    Function Consultar_Articulos_Vistos_Por_Socio(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pSocio_Id As Long) As List(Of TRegEcoArticulo)
        Try
            Dim ListNew As New List(Of TRegEcoArticulo)
            ' The article join is inner, so history rows whose article no longer exists in
            ' Eco_Articulo are dropped.
            Dim joinEcoArt As New TJoin(TTipoJoin.Inner, "Eco_Articulo", "B", True)

            With joinEcoArt
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            End With

            ' A left join keeps articles that have no image. Their Imagen_Path is DBNull, which is
            ' later turned into an empty string.
            Dim joinEcoArtImgs As New TJoin(TTipoJoin.Left, "Eco_Articulo_Imagenes", "C", True)

            With joinEcoArtImgs
                .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            End With

            ' The join matches branch as well as article, so an article not set up for the history
            ' row's branch is excluded. AxS_Precio1 is therefore the price in that branch.
            Dim joinEcoArtXSuc As New TJoin(TTipoJoin.Inner, "Eco_Articulo_x_Sucursal", "D", True)

            With joinEcoArtXSuc
                .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                .Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            End With

            ' The category is reached through the article (B), not the history row, so each row
            ' carries the article's own category.
            Dim joinEcoCategoria_Articulo As New TJoin(TTipoJoin.Inner, "Eco_Categoria_Articulo", "E", True)

            With joinEcoCategoria_Articulo
                .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("E", "Categoria_Id"), OperadoresFiltros.Igual, New TField("B", "Categoria_Id"))
            End With

            '---- Determinar si el articulo es un padre  (1)--- o es hijo (0) ------- 
            Dim EsPadre As New TCase(New TField(""), New TValue(0), "EsPadre")
            ' EsPadre is 1 when the article's id equals its own Articulo_Variable_Conjunto value,
            ' otherwise 0.
            EsPadre.AddWhen(New TField("B.Articulo_Id = B.Articulo_Variable_Conjunto"), New TValue(1))

            Dim qEcommerce_Articulos_Imagen As New TQuery(_Transaccion.Conexion)
            With qEcommerce_Articulos_Imagen
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("B", "Articulo_Nombre"))
                .Selected(New TField("D", "AxS_Precio1"))
                .Selected(New TField("B", "Articulo_Precio_Maximo"))
                .Selected(New TField("E", "Categoria_Id"))

                ' The category label title is used when it is not an empty string; when it is
                ' empty or NULL, the comparison fails and the category name is used.
                .Selected(New TField("", "CASE WHEN E.Categoria_Etiqueta_Titulo <> '' THEN E.Categoria_Etiqueta_Titulo ELSE E.Categoria_Nombre END", "Categoria_Nombre"))

                .Selected(EsPadre)
                ' Numbering restarts for each article, ordered by newest view and then by
                ' principal image first. For example, an article with one view and three images
                ' gives rows 1 to 3, and row 1 holds the principal image.
                .Selected(New TField("C", "Imagen_Path, row_number() over( partition by A.Articulo_Id order by A.Historial_Fec_Actualizacion desc, C.Imagen_Principal desc ) ImagenPrincipal"))

                .Selected(New TField("A", "Historial_Fec_Actualizacion"))
                .From(New TFrom("Eco_Historial_Socio_Articulo", "A", True))
                .From(joinEcoArt)
                .From(joinEcoArtImgs)
                .From(joinEcoArtXSuc)
                .From(joinEcoCategoria_Articulo)

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))

                .Where(New TField("A", "Socio_Id"), OperadoresFiltros.Igual, New TValue(pSocio_Id))
                .Where(New TField("B", "Articulo_Estado"), OperadoresFiltros.Igual, New TValue("A"))
                .Where(New TField("D", "AxS_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))

                ' These three conditions combine the hidden-without-stock flag with the stock
                ' flag; how they are grouped is decided by the boolean argument passed to WhereOR.
                Dim WhereOR1 As New TWhere(New TField("B", "Articulo_OcultoSinExistencia_Eco"), OperadoresFiltros.Igual, New TValue(1), Nothing)
                Dim WhereOR2 As New TWhere(New TField("B", "Articulo_Existencia_Eco"), OperadoresFiltros.Igual, New TValue(1), Nothing)
                Dim WhereOR3 As New TWhere(New TField("B", "Articulo_OcultoSinExistencia_Eco"), OperadoresFiltros.Igual, New TValue(0), Nothing)
                .WhereOR(WhereOR1, WhereOR2, True)
                .WhereOR(WhereOR3, Nothing, False)

            End With

            Dim qEcommerce_Art_Img As New TQuery(_Transaccion.Conexion)

            With qEcommerce_Art_Img
                .Selected(New TField("tmp", "Articulo_Id"))
                .Selected(New TField("tmp", "Articulo_Nombre"))
                .Selected(New TField("tmp", "AxS_Precio1"))
                .Selected(New TField("tmp", "Articulo_Precio_Maximo"))
                .Selected(New TField("tmp", "Categoria_Id"))
                .Selected(New TField("tmp", "Categoria_Nombre"))
                .Selected(New TField("tmp", "Imagen_Path"))
                .Selected(New TField("tmp", "EsPadre"))
                ' The numbered query is wrapped as a derived table so that its ImagenPrincipal
                ' alias can be filtered on.
                .From(New TFrom(qEcommerce_Articulos_Imagen, "tmp"))
                ' Keeping only number 1 leaves exactly one row per viewed article.
                .Where(New TField("ImagenPrincipal"), OperadoresFiltros.Igual, New TValue(1))

                ' The most recently viewed article comes first in the list.
                .OrdenBy(New TField("tmp", "Historial_Fec_Actualizacion"), TipoOrden.Descendente)

            End With

            ' RowCount is read only after Open succeeds; a failed open falls into the Else branch.
            If qEcommerce_Art_Img.Open AndAlso qEcommerce_Art_Img.RowCount > 0 Then
                For Each row As DataRow In qEcommerce_Art_Img.Data.Rows
                    Dim regVistoxArt As New TRegEcoArticulo
                    regVistoxArt.Articulo_Id = row("Articulo_Id")
                    regVistoxArt.Nombre = If(IsDBNull(row("Articulo_Nombre")), String.Empty, CStr(row("Articulo_Nombre")))
                    ' Price, category id, category name and EsPadre are converted without a null
                    ' check, so a DBNull there raises an exception and the catch returns Nothing
                    ' for the whole list.
                    regVistoxArt.Precio1 = CDbl(row("AxS_Precio1"))
                    regVistoxArt.PrecioMaximo = row("Articulo_Precio_Maximo")
                    regVistoxArt.Categoria_Id = CInt(row("Categoria_Id"))
                    regVistoxArt.Categoria_Nombre = CStr(row("Categoria_Nombre"))
                    regVistoxArt.Imagen = If(IsDBNull(row("Imagen_Path")), String.Empty, row("Imagen_Path"))
                    regVistoxArt.EsPadre = CInt(row("EsPadre"))

                    ListNew.Add(regVistoxArt)
                Next
                '--------------------------Promedio de calificaciones de articulos
                Dim EcoOrden As New TEcoOrden(_Transaccion.Conexion)
                EcoOrden.Col.Emp_Id = pEmp_Id
                EcoOrden.Col.Suc_Id = pSuc_Id
                ' The averages for the whole company and branch are fetched once and then matched
                ' to each article in memory.
                Dim ListRegPromedio As List(Of TRegEcoArticulo) = EcoOrden.Consultar_Promedio_Calificaciones_Articulos()
                For Each regEcoArt As TRegEcoArticulo In ListNew

                    ' An article with no rating entry keeps the default Puntuacion and
                    ' Calificacion of a new TRegEcoArticulo.
                    Dim RegExist As TRegEcoArticulo = ListRegPromedio.Where(Function(x) x.Articulo_Id = regEcoArt.Articulo_Id).FirstOrDefault
                    If Not IsNothing(RegExist) Then
                        regEcoArt.Puntuacion = RegExist.Puntuacion
                        regEcoArt.Calificacion = RegExist.Calificacion
                    End If

                Next
            Else
                ' When there are no rows, the result is Nothing rather than an empty list.
                ListNew = Nothing
            End If


            Return ListNew
        Catch ex As Exception
            ' The error is recorded through Save_Msg and kept in _MsgError for callers to read
            ' after getting Nothing.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Only the first row of the first table in _Data is read, so that row must exist. Initialize
    ''' resets _Cols first, so no values remain from an earlier record.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Articulo_Id = CStr(.Item("Articulo_Id"))
            _Cols.Nombre_Corto = CStr(.Item("Articulo_Nombre_Corto"))
            _Cols.Categoria_Id = CInt(.Item("Categoria_Id"))
            _Cols.SubCategoria_Id = CInt(.Item("SubCategoria_Id"))
            _Cols.Marca_Id = CInt(.Item("Marca_Id"))
            _Cols.Casa_Id = CInt(.Item("Casa_Id"))
            _Cols.Departamento_Id = CInt(.Item("Depto_Id"))
            _Cols.Codigo_Principal = CStr(.Item("Articulo_Codigo_Principal"))
            _Cols.Sugerencia = CStr(.Item("Articulo_Sugerencia"))
            _Cols.Nuevo_Eco = CBool(.Item("Articulo_Nuevo_Eco"))
            _Cols.Nuevo_Eco_FecInicial = CDate(.Item("Articulo_Nuevo_Eco_FecInicial"))
            _Cols.Nuevo_Eco_FecFinal = CDate(.Item("Articulo_Nuevo_Eco_FecFinal"))
            ' TopVentas becomes 0 and Nombre becomes an empty string when the column is null. The
            ' other columns are cast directly, so a DBNull in any of them raises an exception.
            _Cols.TopVentas = IIf(IsDBNull(.Item("Articulo_TopVentas")),
                                  0,
                                  .Item("Articulo_TopVentas"))
            _Cols.TopVentas_Mostrar = CBool(.Item("Articulo_TopVentas_Mostrar"))
            _Cols.Estado = CStr(.Item("Articulo_Estado"))
            _Cols.Peso = CDec(.Item("Articulo_Peso_Empaque"))
            _Cols.Nombre = CStr(IIf(Not IsDBNull(.Item("Articulo_Nombre")),
                                    .Item("Articulo_Nombre"),
                                    ""))
            _Cols.Descripcion_Completa = CStr(.Item("Articulo_Descripcion_Completa"))
            _Cols.Variable = CBool(.Item("Articulo_Variable"))
            _Cols.Visibilidad = CStr(.Item("Articulo_Visibilidad"))
            _Cols.OcultoSinExistencia = CBool(.Item("Articulo_OcultoSinExistencia_Eco"))
        End With
    End Sub

    ''' <summary>
    ''' The next number is the highest Consecutivo for the company in _Cols.Emp_Id plus one, so
    ''' Emp_Id must be set before this runs. For example, a maximum of 41 gives 42.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Q As New TQuery(_Transaccion.Conexion)

        With Q
            .Selected(New TMax(New TField("A", "Consecutivo"), "Maximo"))
            .From(New TFrom("Eco_Articulo", "A", True))
            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

            If .Open Then
                If IsDBNull(.Data.Rows(0)("Maximo")) Then
                    ' A company with no articles yet has a null maximum, so numbering starts at 1.
                    Return 1
                Else
                    Return .Data.Rows(0)("Maximo") + 1
                End If
            Else
                ' A failed query raises an exception carrying the query's own error message
                ' instead of returning a number.
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function
End Class
