' Handles the article lines of a cart or wish list in table Eco_Carrito_Detalle, using the query
' builders of the data-access layer. Callers fill the shared Col record (cart, article, detail id,
' quantity) before a call, and every query reads its keys from it. Insertar is the entry point: it
' asks Consultar_Cantidad_Carrito_WishList whether the article is already present and then chooses
' Insert or Modify. Insert, Modify, Remove, Actualizar_Cantidad_Detalle and
' Cambiar_WishList_A_Carrito each finish by refreshing the owning cart's date through TEcoCarrito
' on the same connection. Failures are logged with Save_Msg, kept in _MsgError and reported as
' False, Nothing or -1.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoTablas.TablasGeneral
Imports WELVAVEX.MENSAJES.Metodos

''' <summary>
''' Table manager for detail rows; _Transaccion and _MsgError, used by every method, come from
''' TManagerTable.
''' </summary>
Public Class TEcoCarritoDetalle
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Current record read by every query; the Col setter replaces it wholesale, so it must be
    ''' filled before any operation.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegEcoCarritoDetalle
    Public Property Col() As WELVAVEX.AccesoTablas.TRegEcoCarritoDetalle
        Get
            Return _Cols
        End Get
        Set(ByVal pCol As WELVAVEX.AccesoTablas.TRegEcoCarritoDetalle)
            _Cols = pCol
        End Set
    End Property


    ''' <summary>
    ''' Every method builds its commands on _Transaccion.Conexion, so they all share the connection
    ''' held by the base class.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.new(pConexion)
    End Sub
#Region "Operaciones con Registro"

    ''' <summary>
    ''' Adds a new line from Carrito, Articulo and Cantidad; Detalle_Id is not set here. A failed
    ''' Execute is turned into an exception so the catch block logs it and returns False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            'Cargar Entrada Segun el Tipo
            Dim act As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)


            With act
                .Table = "Eco_Carrito_Detalle"
                .Into("Carrito_Id", New TValue(_Cols.Carrito))
                .Into("Articulo_Id", New TValue(_Cols.Articulo))
                .Into("Detalle_Cantidad", New TValue(_Cols.Cantidad))


                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            ' Runs only after the row is written, so a failed insert never touches the parent
            ' cart's date.
            Dim eco_cart As New TEcoCarrito(Me._Transaccion.Conexion)
            eco_cart.Col.Carrito = Me._Cols.Carrito
            eco_cart.Actualizar_Fecha_CarritoWishList()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Required by the base class; returns True without running any query.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean

        Return True
    End Function

    ''' <summary>
    ''' Required by the base class; returns True without running any query.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean


        Return True
    End Function

    ''' <summary>
    ''' Adds to the stored quantity instead of replacing it: Detalle_Cantidad = Detalle_Cantidad +
    ''' Cantidad. Example: stored 3 with Col.Cantidad 2 gives 5. Actualizar_Cantidad_Detalle is the
    ''' method that sets an absolute value.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try


            Dim act As New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)
            With act
                .Table = "Eco_Carrito_Detalle"
                .SetValue("Detalle_Cantidad", New TExpOperation(New TField("Detalle_Cantidad"), OperacionExp.Suma, New TValue(_Cols.Cantidad)))

                ' Matched by cart and article only, not by Detalle_Id, so every line of that
                ' article in the cart is incremented.
                .Where(New TField("Carrito_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Carrito))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo))

                If Not .Execute Then Throw New Exception(.MSG_Error)

            End With

            Dim eco_cart As New TEcoCarrito(Me._Transaccion.Conexion)
            eco_cart.Col.Carrito = Me._Cols.Carrito
            eco_cart.Actualizar_Fecha_CarritoWishList()
            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one line only when detail, cart and article all match the stored row.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim act As New WELVAVEX.AccesoDatos.TDelete(Me._Transaccion.Conexion)

            With act
                .Table = "Eco_Carrito_Detalle"
                .Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle))
                .Where(New TField("Carrito_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Carrito))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo))

                If Not .Execute Then Throw New Exception(.MSG_Error)
            End With

            Dim eco_cart As New TEcoCarrito(Me._Transaccion.Conexion)
            eco_cart.Col.Carrito = Me._Cols.Carrito
            eco_cart.Actualizar_Fecha_CarritoWishList()
            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the lines of cart Col.Carrito with article name, branch price and one image, limited
    ''' to company pEmpresa and branch pSucursal. A failed or empty query returns Nothing, so an
    ''' empty list never comes back and callers must test for Nothing.
    ''' </summary>
    Public Function Lista(ByVal pEmpresa As Integer, ByVal pSucursal As Integer) As List(Of TRegEcoCarritoDetalle)
        Try
            Dim lstDetalle As New List(Of TRegEcoCarritoDetalle)


            ' Aliases: B article data, C images, D price per branch, E the owning cart restricted
            ' to branch pSucursal.
            Dim tblArt As New TJoin(TTipoJoin.Left, "Eco_Articulo", "B", true)
            tblArt.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            ' Inner join, so a line whose article has no image row is dropped from the result.
            Dim tblArtIm As New TJoin(TTipoJoin.Inner, "Eco_Articulo_Imagenes", "C", True)
            tblArtIm.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            tblArtIm.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))

            Dim TblArtSuc As New TJoin(TTipoJoin.Left, "Eco_Articulo_x_Sucursal", "D", True)
            TblArtSuc.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            TblArtSuc.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))

            Dim tblCart As New TJoin(TTipoJoin.Left, "Eco_Carrito", "E", True)
            tblCart.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            tblCart.Where(New TField("E", "Suc_id"), OperadoresFiltros.Igual, New TValue(pSucursal))
            tblCart.Where(New TField("E", "Carrito_Id"), OperadoresFiltros.Igual, New TField("A", "Carrito_Id"))

            Dim QName As New TQuery(Me._Transaccion.Conexion)

            With QName
                .Selected(New TField("A", "Carrito_Id"))
                .Selected(New TField("A", "Detalle_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Detalle_Cantidad"))
                .Selected(New TField("B", "Articulo_Nombre"))
                .Selected(New TField("D", "AxS_Precio1"))
                ' The window function rides in the column text: it numbers each article's images
                ' ordered by Imagen_Principal descending, and the outer query keeps only id 1.
                ' Example: an article with three images gives rows 1, 2 and 3 here and a single
                ' row after filtering.
                .Selected(New TField("C", "Imagen_Path, row_number() over (partition by  A.Articulo_Id order by C.Imagen_Principal desc) id"))

                .From(New TFrom("Eco_Carrito_Detalle", "A", True))
                .From(tblArt)
                .From(TblArtSuc)
                .From(tblArtIm)
                .From(tblCart)
                ' These conditions on the left-joined B and D keep only lines where those joins
                ' found a match.
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
                .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucursal))
                .Where(New TField("A", "Carrito_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Carrito))

                Dim qPrecio As New TQuery(Me._Transaccion.Conexion)

                With qPrecio
                    .Selected(New TField("tmp", "Carrito_Id"))
                    .Selected(New TField("tmp", "Detalle_Id"))
                    .Selected(New TField("tmp", "Articulo_Id"))
                    .Selected(New TField("tmp", "Detalle_Cantidad"))
                    .Selected(New TField("tmp", "Articulo_Nombre"))
                    .Selected(New TField("tmp", "AxS_Precio1"))
                    .Selected(New TField("tmp", "Imagen_Path"))
                    ' The inner query becomes derived table tmp so the row_number result can be
                    ' filtered; a window value cannot be filtered at the level where it is
                    ' computed.
                    .From(New TFrom(QName, "tmp"))
                    .Where(New TField("id"), OperadoresFiltros.Igual, New TValue(1))
                End With

                If qPrecio.Open Then
                    If qPrecio.RowCount > 0 Then
                        ' The mapping sets ActivoVenta to False and CantidadDisponible to 0 on
                        ' every returned line.
                        lstDetalle = Me.Obtener_TReg_Desde_DataTable(qPrecio.Data)
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            End With

            Return lstDetalle
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds line records from article ids without reading any stored cart; only article, name,
    ''' price and image are filled, and cart, detail and quantity keep their defaults. Nothing or an
    ''' empty id array gives an empty list, while a failed or empty query gives Nothing.
    ''' </summary>
    Public Function ObtenerDetalleCarritoDesconectado(ByVal pEmpresaId As Integer, ByVal pSucursalId As Integer, ByVal pArticuloIds As String()) As List(Of TRegEcoCarritoDetalle)
        Try
            Dim detalles As New List(Of TRegEcoCarritoDetalle)

            If Not IsNothing(pArticuloIds) AndAlso pArticuloIds.Length > 0 Then
                '-- Construir Where In según cantidad de elementos en el arreglo
                Dim iden As String = ""

                ' Each id is quoted with its single quotes doubled, then joined for the IN list.
                ' Example: ids 5 and O'1 give '5','O''1'. One id yields the same text the loop
                ' would produce.
                If pArticuloIds.Length = 1 Then
                    iden = String.Format("'{0}'", If(pArticuloIds(0), "").Replace("'", "''"))
                Else
                    For Each id As String In pArticuloIds
                        iden &= String.Format("'{0}',", If(id, "").Replace("'", "''"))
                    Next
                    ' Removes the trailing comma left by the loop.
                    iden = iden.Substring(0, iden.Length - 1)
                End If

                ' Here A is Eco_Articulo itself, so both joins key on A's company and article.
                Dim tblArtSuc As New TJoin(TTipoJoin.Left, "Eco_Articulo_x_Sucursal", "B", True)
                tblArtSuc.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                tblArtSuc.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

                ' Inner join, so articles without an image row are left out.
                Dim tblArtIm As New TJoin(TTipoJoin.Inner, "Eco_Articulo_Imagenes", "C", True)
                tblArtIm.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
                tblArtIm.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))

                Dim qName As New TQuery(Me._Transaccion.Conexion)
                With qName
                    .Selected(New TField("A", "Articulo_Id"))
                    .Selected(New TField("A", "Articulo_Nombre"))
                    .Selected(New TField("B", "AxS_Precio1"))
                    .Selected(New TField("C", "Imagen_Path, row_number() over (partition by  A.Articulo_Id order by C.Imagen_Principal desc) id"))

                    .From(New TFrom("Eco_Articulo", "A", True))
                    .From(tblArtSuc)
                    .From(tblArtIm)

                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresaId))
                    ' The prepared quoted text is used as the IN set.
                    .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(iden))
                    ' Only articles whose Articulo_Estado is "A" are returned, so other ids drop
                    ' out silently and the result can be shorter than pArticuloIds.
                    .Where(New TField("A", "Articulo_Estado"), OperadoresFiltros.Igual, New TValue("A"))
                    .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucursalId))
                End With

                Dim qPrecio As New TQuery(Me._Transaccion.Conexion)
                With qPrecio
                    .Selected(New TField("tmp", "Articulo_Id"))
                    .Selected(New TField("tmp", "Articulo_Nombre"))
                    .Selected(New TField("tmp", "AxS_Precio1"))
                    .Selected(New TField("tmp", "Imagen_Path"))
                    .From(New TFrom(qName, "tmp"))
                    ' Same rank filter as in Lista: one row per article, carrying its first-ranked
                    ' image.
                    .Where(New TField("id"), OperadoresFiltros.Igual, New TValue(1))
                End With

                If qPrecio.Open Then
                    If qPrecio.RowCount > 0 Then
                        For Each fila As DataRow In qPrecio.Data.Rows
                            Dim carDetalle As New TRegEcoCarritoDetalle
                            With carDetalle
                                .Articulo = fila("Articulo_Id")
                                .ArticuloNombre = fila("Articulo_Nombre")
                                .Precio = fila("AxS_Precio1")
                                ' A null image path becomes an empty string; name and price are
                                ' copied as they come.
                                .Imagen = IIf(IsDBNull(fila("Imagen_Path")), "", fila("Imagen_Path"))
                                detalles.Add(carDetalle)
                            End With
                        Next
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            End If

            Return detalles
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the stored quantity with Col.Cantidad (Modify adds instead), matching the row by
    ''' detail, cart and article, then refreshes the cart date.
    ''' </summary>
    Public Function Actualizar_Cantidad_Detalle() As Boolean
        Try
            Dim tup As New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)
            tup.Table = "Eco_Carrito_detalle"
            tup.SetValue("Detalle_Cantidad", New TValue(_Cols.Cantidad))
            tup.Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle))
            tup.Where(New TField("Carrito_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Carrito))
            tup.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo))

            If Not tup.Execute Then
                Throw New Exception(tup.MSG_Error)
            End If

            Dim eco_cart As New TEcoCarrito(Me._Transaccion.Conexion)
            eco_cart.Col.Carrito = Me._Cols.Carrito
            eco_cart.Actualizar_Fecha_CarritoWishList()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves the line (Col.Detalle, Col.Articulo) into the member's cart with Carrito_Tipo "0" for
    ''' company pEmp_Id, branch pSuc_Id and member pSocio_Id. If that cart already holds the
    ''' article, its quantity rises by one and the source line is deleted; otherwise the source line
    ''' is repointed to Col.Carrito, which must already hold the destination cart id.
    ''' </summary>
    Public Function Cambiar_WishList_A_Carrito(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pSocio_Id As Long) As Boolean
        Try
            ' Left join, but the condition on B.Articulo_Id below keeps only carts that already
            ' contain the article.
            Dim joinDet As New TJoin(TTipoJoin.Left, "Eco_Carrito_Detalle", "B", True)
            joinDet.Where(New TField("A", "Carrito_Id"), OperadoresFiltros.Igual, New TField("B", "Carrito_Id"))

            Dim QName As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            With QName
                .Selected(New TField("B", "Carrito_Id"))
                .Selected(New TField("B", "Detalle_Id"))
                .Selected(New TField("B", "Detalle_Cantidad"))
                .From(New TFrom("Eco_Carrito", "A", True))
                .From(joinDet)
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
                .Where(New TField("A", "Socio_Id"), OperadoresFiltros.Igual, New TValue(pSocio_Id))
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo))
                .Where(New TField("A", "Carrito_Tipo"), OperadoresFiltros.Igual, New TValue("0"))
            End With


            Dim act As New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)

            With act
                .Table = "Eco_Carrito_detalle"

                If QName.Open Then
                    '-- Determinar si el artículo ya existe en el carrito destino
                    If QName.RowCount > 0 Then
                        ' Only the first matching row is used; example: an existing quantity of 2
                        ' becomes 3, whatever the moved line's own quantity was.
                        .SetValue("Detalle_Cantidad", New TValue(1 + CInt(QName.Data.Rows(0)("Detalle_Cantidad"))))
                        .Where(New TField("Carrito_Id"), OperadoresFiltros.Igual, New TValue(QName.Data.Rows(0)("Carrito_Id")))
                        .Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(QName.Data.Rows(0)("Detalle_Id")))
                        .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo))

                        If Not .Execute Then
                            Throw New Exception(.MSG_Error)
                        End If

                        ' The source line is deleted by article and detail id alone, because its
                        ' cart differs from the destination.
                        Dim del As New WELVAVEX.AccesoDatos.TDelete(Me._Transaccion.Conexion)
                        del.Table = "Eco_Carrito_detalle"
                        del.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo))
                        del.Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle))

                        If Not del.Execute Then
                            Throw New Exception(del.MSG_Error)
                        End If
                    Else
                        ' No existing line: the source row keeps its Detalle_Id and quantity and
                        ' only changes cart.
                        .SetValue("Carrito_Id", New TValue(_Cols.Carrito))
                        .Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle))
                        .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo))

                        If Not .Execute Then
                            Throw New Exception(.MSG_Error)
                        End If
                    End If
                Else
                    ' A failed lookup returns False without setting _MsgError.
                    Return False
                End If
            End With

            ' Only the cart in Col.Carrito has its date refreshed; the source cart is not touched
            ' here.
            Dim eco_cart As New TEcoCarrito(Me._Transaccion.Conexion)
            eco_cart.Col.Carrito = Me._Cols.Carrito
            eco_cart.Actualizar_Fecha_CarritoWishList()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Entry point for adding an article. The lookup returns -1 when the query fails, 0 when the
    ''' article is absent, otherwise its current quantity.
    ''' </summary>
    Public Function Insertar() As Boolean
        Try
            '-- Si el carrito está definido, es porque se está agregando un detalle a un carrito
            If _Cols.Carrito > 0 Then
                Dim Resultado As Boolean = False
                Dim cant As Integer = Me.Consultar_Cantidad_Carrito_WishList()
                If cant = -1 Then
                    _MsgError = "Se produjo un error en el servidor tratando de agregar el artículo al carrito."
                    Return False
                End If

                ' Absent: insert a new line. Present: Modify adds Col.Cantidad to the stored
                ' amount, e.g. 2 in the cart plus 1 requested gives 3.
                If cant = 0 Then Return Me.Insert()
                If Me.Modify Then
                    Dim eco_cart As New TEcoCarrito(Me._Transaccion.Conexion)
                    eco_cart.Col.Carrito = Me._Cols.Carrito
                    eco_cart.Actualizar_Fecha_CarritoWishList()
                    Return True
                End If

                Return False
            Else
                '-- En otro caso, se está agregando un detalle a la lista de deseos
                Dim cant As Integer = Me.Consultar_Cantidad_Carrito_WishList()

                ' In this branch an article that is already present is not incremented; it is
                ' reported as already in the list.
                If cant = 0 Then Return Me.Insert()
                If cant = -1 Then
                    _MsgError = "Se produjo un error en el servidor tratando de agregar el artículo a tu lista."
                    Return False
                End If

                _MsgError = "El artículo ya se encuentra en tu lista."
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sums Articulo_Peso_Empaque times Detalle_Cantidad over the lines of cart Col.Carrito, with
    ''' the product written into the field text. Example: lines of 0.5 x 2 and 1.2 x 1 give 2.2. An
    ''' empty cart gives 0 because SUM returns NULL, and a failure gives -1.
    ''' </summary>
    Public Function Calcular_Peso_Carrito() As Double
        Try
            Dim pesocarrto As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            pesocarrto.Selected(New TSum(New TField("B", "Articulo_Peso_Empaque *  A.Detalle_Cantidad"), "Peso"))
            pesocarrto.From(New TFrom("Eco_Carrito_Detalle", "A", True))
            ' The two FROM tables are joined by the Articulo_id condition below, so lines whose
            ' article row is missing add no weight.
            pesocarrto.From(New TFrom("Eco_Articulo", "B", True))
            pesocarrto.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))
            pesocarrto.Where(New TField("A", "Carrito_id"), OperadoresFiltros.Igual, New TValue(_Cols.Carrito))
            If pesocarrto.Open Then
                If pesocarrto.RowCount > 0 AndAlso Not IsDBNull(pesocarrto.Data.Rows(0)("Peso")) Then
                    Return pesocarrto.Data.Rows(0)("Peso")
                Else
                    Return 0
                End If
            Else
                Return -1
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message

            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Deletes every line of cart Col.Carrito and, unlike the other writes, leaves the cart date as
    ''' it is. With no return type declared, it returns an Object holding True or False.
    ''' </summary>
    Public Function Eliminar_Carrito_Detalle()
        Try

            Dim DEL As New TDelete(Me._Transaccion.Conexion)
            With DEL
                .Table = "Eco_Carrito_Detalle"
                .Where(New TField("Carrito_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Carrito))

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when cart Col.Carrito has a line for Col.Articulo. False covers both absence and query
    ''' failure; only _MsgError tells them apart.
    ''' </summary>
    Public Function Existe_Articulo_En_WishList() As Boolean
        Try
            Dim qName As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            qName.Selected(New TField("Articulo_Id"))
            qName.From(New TFrom("Eco_carrito_Detalle", True))
            qName.Where(New TField("Carrito_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Carrito))
            qName.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo))

            If qName.Open Then
                If qName.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Me._MsgError = "Se produjo un error en el servidor consultando tu lista."
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message

            Return False
        End Try

    End Function
    ''' <summary>
    ''' Returns the quantity of Col.Articulo in the member's cart with Carrito_Tipo 0 at branch
    ''' pSucursal_Id: 0 when there is none, -1 on failure. If several rows match, only the first is
    ''' read.
    ''' </summary>
    Public Function Obtener_Cantidad_Detalle_Articulo_Carrito(ByVal pSucursal_Id As Integer, ByVal pSocio_Id As Long) As Double
        Try
            Dim TblHartosPuntos As New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Left, "Eco_Carrito", "B", True)
            TblHartosPuntos.Where(New TField("A", "Carrito_Id"), OperadoresFiltros.Igual, New TField("B", "Carrito_Id"))

            Dim qPuntos As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            With qPuntos
                .Selected(New TField("A", "Detalle_Cantidad"))
                .Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TValue(pSucursal_Id))
                .Where(New TField("B", "Socio_Id"), OperadoresFiltros.Igual, New TValue(pSocio_Id))
                .Where(New TField("B", "Carrito_Tipo"), OperadoresFiltros.Igual, New TValue(0))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo))
                .From(New TFrom("Eco_Carrito_Detalle", "A", True))
                .From(TblHartosPuntos)
            End With

            If qPuntos.Open Then
                If qPuntos.RowCount > 0 Then
                    Return qPuntos.Data.Rows(0)("Detalle_Cantidad")
                Else
                    Return 0
                End If
            Else
                Return -1
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return -1
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Returns 0; Insert does not set Detalle_Id and never asks for an identity.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

    ''' <summary>
    ''' Left empty; rows are mapped by Obtener_TReg_Desde_DataTable.
    ''' </summary>
    Protected Overrides Sub Record_Load()

    End Sub

    ''' <summary>
    ''' Expects the seven columns selected by Lista; a missing column makes the DataRow indexer
    ''' throw. ActivoVenta and CantidadDisponible are reset rather than read.
    ''' </summary>
    Public Function Obtener_TReg_Desde_DataTable(ByVal pDatos As DataTable) As List(Of TRegEcoCarritoDetalle)
        Dim lst As New List(Of TRegEcoCarritoDetalle)
        For Each fila As DataRow In pDatos.Rows
            Dim tmpReg As New TRegEcoCarritoDetalle

            tmpReg.Detalle = fila("Detalle_Id")
            tmpReg.Carrito = fila("Carrito_Id")
            tmpReg.Articulo = fila("Articulo_Id")
            tmpReg.ArticuloNombre = fila("Articulo_Nombre")
            tmpReg.Precio = fila("AxS_Precio1")
            tmpReg.Cantidad = fila("Detalle_Cantidad")
            tmpReg.Imagen = IIf(IsDBNull(fila("Imagen_Path")), "", fila("Imagen_Path"))
            tmpReg.ActivoVenta = False
            tmpReg.CantidadDisponible = 0
            lst.Add(tmpReg)
        Next
        Return lst
    End Function

    ''' <summary>
    ''' Returns the quantity of Col.Articulo in cart Col.Carrito: 0 when absent, -1 when the query
    ''' fails. It has no Try block, so exceptions reach the caller, where Insertar's catch handles
    ''' them.
    ''' </summary>
    Public Function Consultar_Cantidad_Carrito_WishList() As Integer
        Dim qExists As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
        qExists.Selected(New TField("B", "Detalle_Cantidad"))
        qExists.From(New TFrom("Eco_Carrito", "A", True))
        qExists.From(New TFrom("Eco_Carrito_Detalle", "B", True))
        qExists.Where(New TField("A", "Carrito_Id"), OperadoresFiltros.Igual, New TField("B", "Carrito_Id"))
        qExists.Where(New TField("A", "Carrito_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Carrito))
        qExists.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo))

        If qExists.Open Then
            If qExists.RowCount > 0 Then
                ' If the article has more than one line, only the first row's quantity counts.
                Return qExists.Data.Rows(0)("Detalle_Cantidad")
            Else
                Return 0
            End If
        Else
            Return -1
        End If
    End Function
End Class
