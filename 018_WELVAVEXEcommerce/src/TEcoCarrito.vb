' Reads and writes rows of the Eco_Carrito table for one company, branch and socio, using the
' TInsert, TQuery, TUpdate and TDelete builders on the connection of the shared _Transaccion.
' Callers first fill Col with key values, then call a method; Insert and ListKey write their
' results back into Col, while the list methods return new TRegEcoCarrito lists. Insert,
' Insert_Datos_Entrega and Actualizar_Fecha_CarritoWishList stamp Carrito_Fecha with the server
' clock, and Remove deletes by that date. Insert must run GetNext_Identity after its own insert,
' inside its transaction, to learn the new id. The public methods catch their own exceptions, log
' them through Metodos.Save_Msg, store the message in _MsgError and return False or Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES

Public Class TEcoCarrito
    Inherits TManagerTable

    ''' <summary>
    ''' Working record shared by every method: callers set the keys it needs (Empresa, Sucursal,
    ''' Socio, Tipo, Carrito, Fecha) before a call; Insert writes Carrito back and ListKey writes
    ''' the three delivery fields back.
    ''' </summary>
    Private _Cols As New TRegEcoCarrito

    Public Property Col() As TRegEcoCarrito
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegEcoCarrito)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' The connection is handed to TManagerTable; every statement here is built on
    ''' _Transaccion.Conexion, which Insertar also passes to the detail writer so both tables share
    ''' it.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Overrides Function Insert() As Boolean
        Try
            Dim Carrito As Long
            ' The transaction spans the insert and the id lookup, so the lookup sees the new row
            ' and a failure in either undoes both.
            Me._Transaccion.BeginTransaction()

            Dim Query As New TInsert(_Transaccion.Conexion)
            With Query
                .Table = "Eco_Carrito"
                .Into("Emp_Id", New TValue(Me._Cols.Empresa))
                .Into("Suc_Id", New TValue(Me._Cols.Sucursal))
                .Into("Socio_Id", New TValue(Me._Cols.Socio))
                ' Passed as a TField, the way column names are passed elsewhere, so it goes into
                ' the statement as an SQL expression and the database server's clock supplies the
                ' date.
                .Into("Carrito_Fecha", New TField("GETDATE()"))
                .Into("Carrito_Tipo", New TValue(Me._Cols.Tipo))

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            ' Obtenemos el siguiente valor autonumérico para poder utilizarlo desde donde se invoque este método.
            Carrito = GetNext_Identity()
            ' GetNext_Identity returns the company's highest Carrito_Id plus one, read after the
            ' insert, so subtracting one yields the id just written: highest 57 after the insert
            ' returns 58, stored as 57. A result of 1 is kept as is. The highest id covers all
            ' carts of Col.Empresa, not only this branch or socio.
            _Cols.Carrito = CInt(IIf(Carrito = 1, Carrito, Carrito - 1))

            _Transaccion.Commit()
            Return True

        Catch ex As Exception
            ' Also reached when GetNext_Identity throws after the row was written, so the rollback
            ' removes that row too.
            _Transaccion.RollBack()
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function


    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Return True
    End Function


    ''' <summary>
    ''' Loads the delivery fields of the single cart matched on all five keys in Col; True only when
    ''' a row is found, False when none matches, the query fails or a cast throws.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            With Query
                .Selected(New TField("Venta_Tipo_Entrega"))
                .Selected(New TField("Ubicacion_Direccion_Id"))
                .Selected(New TField("Suc_Id_Recoger"))
                .From(New TFrom("Eco_Carrito", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Empresa))
                .Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Sucursal))
                .Where(New TField("Socio_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Socio))
                .Where(New TField("Carrito_Tipo"), OperadoresFiltros.Igual, New TValue(Me._Cols.Tipo))
                .Where(New TField("Carrito_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Carrito))

                If .Open Then
                    If .RowCount > 0 Then
                        ' A NULL in any of these three columns makes CInt throw, and the catch
                        ' returns False; fields assigned before the failing one stay changed in
                        ' Col.
                        _Cols.Venta_TipoEntrega = CInt(.Data.Rows(0)("Venta_Tipo_Entrega"))
                        _Cols.Ubicacion_Direccion = CInt(.Data.Rows(0)("Ubicacion_Direccion_Id"))
                        _Cols.Sucursal_Recoger = CInt(.Data.Rows(0)("Suc_Id_Recoger"))

                        Return True
                    End If
                Else
                    Throw New Exception(.MSG_Error)
                End If

                Return False
            End With

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function


    Public Overrides Function Modify() As Boolean
        Return True
    End Function


    ''' <summary>
    ''' Deletes every cart of Col.Empresa whose Carrito_Fecha is earlier than Col.Fecha, across all
    ''' branches, socios and types, so Col.Fecha acts as the cutoff. Because
    ''' Actualizar_Fecha_CarritoWishList and Insert_Datos_Entrega restamp Carrito_Fecha, a cart
    ''' touched after the cutoff is kept.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Query As New TDelete(_Transaccion.Conexion)
            With Query
                .Table = "Eco_Carrito"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Empresa))
                .Where(New TField("Carrito_Fecha"), OperadoresFiltros.Menor, New TValue(Me._Cols.Fecha))

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            Return True

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes a new cart and one detail line in order: the outer transaction opens, Insert runs
    ''' with its own begin and commit, then the detail insert runs on the same connection before the
    ''' outer commit.
    ''' </summary>
    Public Function Insertar(ByVal pCarritoDetalle As TRegEcoCarritoDetalle) As Boolean
        Try
            '--------------------
            ' Insertar 
            '--------------------
            Me._Transaccion.BeginTransaction()

            ' Carrito
            If Not Me.Insert Then
                ' Insert has already rolled back and left its message in MSG_Error; rolling back
                ' here before throwing leaves the catch below to only log.
                Me._Transaccion.RollBack()
                Throw New Exception(MSG_Error)
            End If

            '--------------------------------
            ' Insertar Carrito_Detalle 
            '--------------------------------
            Dim _CarritoDetalle As New TEcoCarritoDetalle(Me._Transaccion.Conexion)
            ' The detail record is used as passed; the id Insert just placed in Col.Carrito is not
            ' copied into it here, so any link to the new cart must already be set in
            ' pCarritoDetalle.
            _CarritoDetalle.Col = pCarritoDetalle
            If Not _CarritoDetalle.Insert Then
                Me._Transaccion.RollBack()
                Throw New Exception(_CarritoDetalle.MSG_Error)
            End If

            Me._Transaccion.Commit()
            Return True

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the id and type of every cart the socio has in Col's company and branch, whatever
    ''' its type. An empty result and a query that fails to open both return Nothing, and the latter
    ''' does not set _MsgError.
    ''' </summary>
    Public Function Consultar_Tiene_Carrito_Wishlist_Socio() As List(Of TRegEcoCarrito)
        Try
            Dim Datos As New List(Of TRegEcoCarrito)

            Dim Tabla As New TQuery(Me._Transaccion.Conexion)
            With Tabla
                .Selected(New TField("Carrito_Id"))
                .Selected(New TField("Carrito_Tipo"))
                .From(New TFrom("Eco_Carrito", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Empresa))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Sucursal))
                .Where(New TField("Socio_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Socio))


                If .Open Then
                    If .RowCount > 0 Then
                        Datos = Obtener_TReg_Para_Carrito_Wishlist(.Data)
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If

                Return Datos
            End With
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Takes its keys from the parameters instead of Col and leaves Col untouched; Carrito_Tipo is
    ''' fixed at 0 and only the first matching row is read.
    ''' </summary>
    Public Function Obtener_Informacion_Carrito_Compra(ByVal pEmpresaId As Integer, ByVal pSucursalId As Integer, ByVal pSocioId As Long) As TRegEcoCarrito
        Try
            Dim _Carrito As TRegEcoCarrito
            Dim Tabla As New TQuery(Me._Transaccion.Conexion)
            With Tabla
                .Selected(New TField("Carrito_Id"))
                .Selected(New TField("Venta_Tipo_Entrega"))
                .Selected(New TField("Ubicacion_Direccion_Id"))
                .Selected(New TField("Suc_Id_Recoger"))
                .From(New TFrom("Eco_Carrito", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresaId))
                .Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(pSucursalId))
                .Where(New TField("Socio_Id"), OperadoresFiltros.Igual, New TValue(pSocioId))
                .Where(New TField("Carrito_Tipo"), OperadoresFiltros.Igual, New TValue(0))

                If .Open Then
                    If .RowCount > 0 Then
                        Dim FilaDato As DataRow
                        FilaDato = .Data.Rows(0)
                        Dim Registro As New TRegEcoCarrito
                        ' A NULL in any of these columns makes CInt throw, and the method then
                        ' returns Nothing just as it does when no cart matches.
                        Registro.Carrito = CInt(FilaDato("Carrito_Id"))
                        Registro.Venta_TipoEntrega = CInt(FilaDato("Venta_Tipo_Entrega"))
                        Registro.Ubicacion_Direccion = CInt(FilaDato("Ubicacion_Direccion_Id"))
                        Registro.Sucursal_Recoger = CInt(FilaDato("Suc_Id_Recoger"))
                        _Carrito = Registro
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If

                Return _Carrito
            End With

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Filters on company, cart id, socio and type from Col but, unlike ListKey, not on Sucursal;
    ''' the five selected columns are exactly those Obtener_TReg_Desde_DataTable reads.
    ''' </summary>
    Public Function Lista() As List(Of TRegEcoCarrito)
        Try
            Dim Datos As New List(Of TRegEcoCarrito)
            Dim Tabla As New TQuery(Me._Transaccion.Conexion)
            With Tabla
                .Selected(New TField("Carrito_Id"))
                .Selected(New TField("Emp_Id"))
                .Selected(New TField("Socio_Id"))
                .Selected(New TField("Carrito_Fecha"))
                .Selected(New TField("Carrito_Tipo"))
                .From(New TFrom("Eco_Carrito", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Empresa))
                .Where(New TField("Carrito_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Carrito))
                .Where(New TField("Socio_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Socio))
                .Where(New TField("Carrito_Tipo"), OperadoresFiltros.Igual, New TValue(Me._Cols.Tipo))

                If .Open Then
                    If .RowCount > 0 Then
                        Datos = Obtener_TReg_Desde_DataTable(.Data)
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If

                Return Datos
            End With

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Joins detail lines (A) to their cart (B), limited to Col.Socio, then to the article (C) of
    ''' the cart's company and to the article's images (D). Being inner joins, they drop lines whose
    ''' article has no image row and repeat a line once per image.
    ''' </summary>
    Public Function Lista_Detalle_Carrito_General() As List(Of TRegEcoCarrito)
        Try
            'Eco_Carrito
            Dim Carrito As New TJoin(TTipoJoin.Inner, "Eco_Carrito", "B", True)
            With Carrito
                .Where(New TField("A", "Carrito_Id"), OperadoresFiltros.Igual, New TField("B", "Carrito_Id"))
                .Where(New TField("B", "Socio_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Socio))
            End With

            'Eco_Articulo
            Dim Articulo As New TJoin(TTipoJoin.Inner, "Eco_Articulo", "C", True)
            With Articulo
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))
            End With

            Dim Imagenes As New TJoin(TTipoJoin.Inner, "Eco_Articulo_Imagenes", "D", True)
            With Imagenes
                .Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            End With

            Dim Datos As New List(Of TRegEcoCarrito)

            Dim Tabla As New TQuery(Me._Transaccion.Conexion)
            With Tabla
                .Selected(New TField("A", "Detalle_Id"))
                .Selected(New TField("A", "Carrito_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Detalle_Cantidad"))
                .Selected(New TField("B", "Emp_Id"))
                .Selected(New TField("B", "Socio_Id"))
                .Selected(New TField("B", "Carrito_Fecha"))
                .Selected(New TField("B", "Carrito_Tipo"))
                .Selected(New TField("C", "Articulo_Nombre"))
                .Selected(New TField("D", "Imagen_Path"))

                .From(New TFrom("Eco_Carrito_Detalle", "A", True))
                .From(Carrito)
                .From(Articulo)
                .From(Imagenes)

                If .Open Then
                    If .RowCount > 0 Then
                        ' The mapper reads only Carrito_Id and the four B columns, so the detail,
                        ' article and image columns selected above do not reach the returned
                        ' records; each joined row still yields one record.
                        Datos = Obtener_TReg_Desde_DataTable(.Data)
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If

                Return Datos
            End With

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Restamps Carrito_Fecha with the server clock, matching on Carrito_Id alone, so a newer date
    ''' keeps the cart outside Remove's cutoff.
    ''' </summary>
    Public Function Actualizar_Fecha_CarritoWishList() As Boolean
        Try
            Dim Query As New TUpdate(Me._Transaccion.Conexion)
            With Query
                .Table = "Eco_Carrito"
                .SetValue("Carrito_Fecha", New TField("GETDATE()"))
                .Where(New TField("Carrito_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Carrito))

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            Return True

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Updates an existing row matched on Carrito_Id alone: it stores the three delivery fields
    ''' that ListKey and Obtener_Informacion_Carrito_Compra read back, and restamps Carrito_Fecha.
    ''' </summary>
    Public Function Insert_Datos_Entrega() As Boolean
        Try
            Dim Query As New TUpdate(Me._Transaccion.Conexion)
            With Query
                .Table = "Eco_Carrito"
                .SetValue("Venta_Tipo_Entrega", New TValue(Me._Cols.Venta_TipoEntrega))
                .SetValue("Ubicacion_Direccion_Id", New TValue(Me._Cols.Ubicacion_Direccion))
                .SetValue("Suc_Id_Recoger", New TValue(Me._Cols.Sucursal_Recoger))
                .SetValue("Carrito_Fecha", New TField("GETDATE()"))

                .Where(New TField("Carrito_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Carrito))

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            Return True

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the highest Carrito_Id for Col.Empresa plus one. It returns 1 when the company has
    ''' no carts; a query that does not open raises its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Query As New TQuery(_Transaccion.Conexion)
        With Query
            .Selected(New TMax(New TField("A", "Carrito_Id"), "Maximo"))
            .From(New TFrom("Eco_Carrito", "A", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Empresa))

            If .Open Then
                ' An aggregate without GROUP BY returns one row even when the company has no
                ' carts, so Rows(0) exists and Maximo is DBNull in that case.
                If Not IsDBNull(.Data.Rows(0)("Maximo")) Then
                    ' Example: a highest id of 41 returns 42.
                    Return CLng(.Data.Rows(0)("Maximo") + 1)
                Else
                    Return 1
                End If
            End If

            ' Reached only when the query did not open.
            Throw New Exception(.MSG_Error)
        End With

    End Function


    Protected Overrides Sub Record_Load()

    End Sub


#Region "Obtenemos los datos de la Base de datos"

    ''' <summary>
    ''' Maps each row to a record with company, cart, socio, date and type. All five columns must be
    ''' present and non-NULL, or a cast throws to the calling method, whose catch returns Nothing.
    ''' An empty table gives an empty list.
    ''' </summary>
    Public Function Obtener_TReg_Desde_DataTable(ByVal pDatos As DataTable) As List(Of TRegEcoCarrito)
        Dim Datos As New List(Of TRegEcoCarrito)
        Dim FilaDato As DataRow
        For Each FilaDato In pDatos.Rows
            Dim Registro As New TRegEcoCarrito
            Registro.Empresa = CInt(FilaDato("Emp_Id"))
            Registro.Carrito = CInt(FilaDato("Carrito_Id"))
            Registro.Socio = CLng(FilaDato("Socio_Id"))
            Registro.Fecha = CDate(FilaDato("Carrito_Fecha"))
            Registro.Tipo = CInt(FilaDato("Carrito_Tipo"))

            Datos.Add(Registro)
        Next FilaDato
        Return Datos
    End Function

    ''' <summary>
    ''' Fills only Carrito and Tipo, the two columns Consultar_Tiene_Carrito_Wishlist_Socio selects;
    ''' other record fields keep the values a new TRegEcoCarrito starts with.
    ''' </summary>
    Public Function Obtener_TReg_Para_Carrito_Wishlist(ByVal pDatos As DataTable) As List(Of TRegEcoCarrito)
        Dim Datos As New List(Of TRegEcoCarrito)
        Dim FilaDato As DataRow
        For Each FilaDato In pDatos.Rows
            Dim Registro As New TRegEcoCarrito
            Registro.Carrito = CInt(FilaDato("Carrito_Id"))
            Registro.Tipo = CInt(FilaDato("Carrito_Tipo"))
            Datos.Add(Registro)
        Next FilaDato
        Return Datos
    End Function

    ''' <summary>
    ''' Uses the same five-column mapping as Obtener_TReg_Desde_DataTable, with the same need for
    ''' each column to be present and non-NULL.
    ''' </summary>
    Public Function Obtener_TReg_Para_Detalle_Carrito(ByVal pDatos As DataTable) As List(Of TRegEcoCarrito)
        Dim Datos As New List(Of TRegEcoCarrito)
        Dim FilaDato As DataRow
        For Each FilaDato In pDatos.Rows
            Dim Registro As New TRegEcoCarrito
            Registro.Empresa = CInt(FilaDato("Emp_Id"))
            Registro.Carrito = CInt(FilaDato("Carrito_Id"))
            Registro.Socio = CLng(FilaDato("Socio_Id"))
            Registro.Fecha = CDate(FilaDato("Carrito_Fecha"))
            Registro.Tipo = CInt(FilaDato("Carrito_Tipo"))

            Datos.Add(Registro)
        Next FilaDato
        Return Datos

    End Function


#End Region


End Class
