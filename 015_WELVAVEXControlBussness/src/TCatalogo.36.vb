' Each method wraps one service-tax, route, route-customer or salesperson-commission operation of
' the TCatalogo business class as a single call that takes a connection argument and returns a
' plain result. Each method follows the same path. ValidarConexion checks pConexion, a manager
' (TServicio, TImpuestoServicio, TRuta, TRutaCliente or TComision) is built on the shared
' _Transaccion.Conexion, and keys or a whole record are placed on its Col. One manager call then
' runs and its outcome is translated. Write methods return an empty string or error text, while
' reads return a DataSet, a record or a list, and each Finally closes the shared connection
' whatever happened.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos

Partial Public Class TCatalogo
    Inherits TControlBusiness

#Region "Servicio"

    ''' <summary>
    ''' Returns the taxes tied to one service of one company as the manager's DataSet. Every failure
    ''' path goes through GenereDSError, with the manager's error, the connection message or the
    ''' exception text, instead of leaving _Ds as Nothing.
    ''' </summary>
    Public Function Servicio_Impuestos(pConexion As String, pEmp_Id As Integer, pServicio_Id As String) As DataSet
        Dim _Servicio As TServicio
        Dim _Ds As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                _Servicio = New TServicio(Me._Transaccion.Conexion)
                _Servicio.Col.Emp_Id = pEmp_Id
                _Servicio.Col.Servicio_Id = pServicio_Id
                ' Lista_Impuestos takes no arguments, so Emp_Id and Servicio_Id must already be on
                ' Col. Data is read only when the call reports True.
                If _Servicio.Lista_Impuestos Then
                    _Ds = _Servicio.Data
                Else
                    _Ds = GenereDSError(_Servicio.MSG_Error)
                End If
            Else
                _Ds = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            ' Runs on every path, including when ValidarConexion returned False or the manager
            ' threw, so the shared connection is closed before the result is returned.
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    ''' <summary>
    ''' Hands a caller-built DataSet of taxes to the service manager for association with one
    ''' service. The result is an empty string on success, otherwise the manager's MSG_Error, the
    ''' invalid-connection text or the exception message.
    ''' </summary>
    Public Function Servicio_Asociar_Impuestos(pConexion As String, pEmp_id As Integer, _
                                               pServicio_Id As String, pImpuestos As DataSet) As String
        Dim _Servicio As TServicio
        Dim _MSG As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                _Servicio = New TServicio(Me._Transaccion.Conexion)
                _Servicio.Col.Emp_Id = pEmp_id
                _Servicio.Col.Servicio_Id = pServicio_Id
                ' Asociar_Impuestos takes no parameters, so the taxes travel through Data. The
                ' keys and Data must both be set before the call.
                _Servicio.Data = pImpuestos
                If Not _Servicio.Asociar_Impuestos() Then
                    _MSG = _Servicio.MSG_Error
                End If
            Else
                _MSG = "Conexion invalid!"
            End If
        Catch ex As Exception
            _MSG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _MSG
    End Function

    ''' <summary>
    ''' Only Emp_Id is set on Col before Lista_Cobrar, so the listing is scoped by company alone.
    ''' Result rules match Servicio_Impuestos.
    ''' </summary>
    Public Function Servicio_Lista_Cobrar(pConexion As String, pEmp_id As Integer) As DataSet
        Dim _Servicio As TServicio
        Dim _Ds As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                _Servicio = New TServicio(Me._Transaccion.Conexion)
                _Servicio.Col.Emp_Id = pEmp_id
                If _Servicio.Lista_Cobrar Then
                    _Ds = _Servicio.Data
                Else
                    _Ds = GenereDSError(_Servicio.MSG_Error)
                End If
            Else
                _Ds = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    ''' <summary>
    ''' Unlike Servicio_Impuestos, this returns typed TRegServicioImpuesto records and no error
    ''' text: an invalid connection and an exception both give Nothing.
    ''' </summary>
    Public Function Servicio_Lista_ImpuestoxServicio(pConexion As String, pEmp_id As Integer, pServicio_Id As String) As List(Of TRegServicioImpuesto)
        Dim _Servicio As TServicio
        Dim _Lista As List(Of TRegServicioImpuesto) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                _Servicio = New TServicio(Me._Transaccion.Conexion)
                _Servicio.Col.Emp_Id = pEmp_id
                _Servicio.Col.Servicio_Id = pServicio_Id
                ' Lista_Servicio_Impuesto returns the list directly with no success flag, so
                ' whatever it yields is passed on unchanged.
                _Lista = _Servicio.Lista_Servicio_Impuesto
            End If
        Catch ex As Exception
            _Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Lista
    End Function

    'Impuesto de servicios
    Public Function ImpuestoServicio_Guardar(pConexion As String, pDatos As TRegServicioImpuesto) As String
        ' Saves one service-tax link through TImpuestoServicio, taking the whole record as Col, so
        ' every key and value comes from pDatos. An empty string means success.
        Dim _Servicio As TImpuestoServicio
        Dim _SMG As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                _Servicio = New TImpuestoServicio(Me._Transaccion.Conexion)
                _Servicio.Col = pDatos
                If Not _Servicio.GuardarImpuestoXServicio() Then
                    _SMG = _Servicio.MSG_Error
                End If
            Else
                _SMG = "Conexion invalid!"
            End If
        Catch ex As Exception
            _SMG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _SMG
    End Function

    ''' <summary>
    ''' A service-tax link is identified by the three-part key of company, service and tax.
    ''' EliminarImpuestoXServicio takes no arguments, so that key reaches it only through Col.
    ''' </summary>
    Public Function ImpuestoServicio_Eliminar(pConexion As String, pEmp_Id As Integer, _
                                              pImpuesto_Id As Integer, pServicio_Id As String) As String
        Dim _Servicio As TImpuestoServicio
        Dim _SMG As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                _Servicio = New TImpuestoServicio(Me._Transaccion.Conexion)
                _Servicio.Col.Emp_Id = pEmp_Id
                _Servicio.Col.Servicio_Id = pServicio_Id
                _Servicio.Col.Impuesto_Id = pImpuesto_Id
                If Not _Servicio.EliminarImpuestoXServicio() Then
                    _SMG = _Servicio.MSG_Error
                End If
            Else
                _SMG = "Conexion invalid!"
            End If
        Catch ex As Exception
            _SMG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _SMG
    End Function

    ''' <summary>
    ''' Filtered list of service-tax links; the ParamFilter goes straight to
    ''' TImpuestoServicio.Lista. An invalid connection or an exception yields Nothing, not an empty
    ''' list.
    ''' </summary>
    Public Function ImpuestoServicio_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegServicioImpuesto)
        Dim _Servicio As TImpuestoServicio
        Dim _List As List(Of TRegServicioImpuesto) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                _Servicio = New TImpuestoServicio(Me._Transaccion.Conexion)
                _List = _Servicio.Lista(pParam)
            End If
        Catch ex As Exception
            _List = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _List
    End Function

#End Region

#Region "Ruta"

    ''' <summary>
    ''' On success this returns "ID:" followed by Col.Ruta_id as read after Insert, for example
    ''' "ID:15" when that field holds 15. Success is therefore a non-empty string too, and only the
    ''' "ID:" prefix tells it apart from error text.
    ''' </summary>
    Public Function Ruta_Insert(pConexion As String, pDatos As TRegRuta) As String
        Dim _Ruta As TRuta
        Dim _MsgError As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                _Ruta = New TRuta(Me._Transaccion.Conexion)
                _Ruta.Col = pDatos

                If Not _Ruta.Insert() Then
                    _MsgError = _Ruta.MSG_Error
                Else
                    _MsgError = "ID:" & _Ruta.Col.Ruta_id
                End If
            Else
                ' The invalid-connection text differs across methods: accented Spanish here,
                ' "Conexion invalid!" in most others, and no exclamation mark in
                ' Ruta_Consultar_Clientes. No single fixed string identifies this case.
                _MsgError = "Conexión inválida!"
            End If
        Catch ex As Exception
            _MsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _MsgError
    End Function

    ''' <summary>
    ''' Updates a route from the full record. Unlike Ruta_Insert, it returns an empty string on
    ''' success.
    ''' </summary>
    Public Function Ruta_Update(pConexion As String, pDatos As TRegRuta) As String
        Dim _Ruta As TRuta
        Dim _MsgError As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                _Ruta = New TRuta(Me._Transaccion.Conexion)
                _Ruta.Col = pDatos
                If Not _Ruta.Modify() Then
                    _MsgError = _Ruta.MSG_Error
                End If
            Else
                _MsgError = "Conexion invalid!"
            End If
        Catch ex As Exception
            _MsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _MsgError
    End Function

    ''' <summary>
    ''' Removes a route by its company and route id, the only two Col fields set before Remove.
    ''' </summary>
    Public Function Ruta_Delete(pConexion As String, pEmp_id As Integer, pRuta_id As Integer) As String
        Dim _Ruta As TRuta
        Dim _MsgError As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                _Ruta = New TRuta(Me._Transaccion.Conexion)
                _Ruta.Col.Emp_id = pEmp_id
                _Ruta.Col.Ruta_id = pRuta_id
                If Not _Ruta.Remove() Then
                    _MsgError = _Ruta.MSG_Error
                End If
            Else
                _MsgError = "Conexion invalid!"
            End If
        Catch ex As Exception
            _MsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _MsgError
    End Function

    ''' <summary>
    ''' Loads one route by key and returns Col once ListKey reports True. Nothing comes back when
    ''' ListKey reports False, when the connection is invalid or when an exception occurs, and the
    ''' caller cannot tell these cases apart.
    ''' </summary>
    Public Function Ruta_ListKey(pConexion As String, pEmp_id As Integer, pRuta_id As Integer) As TRegRuta
        Dim _Ruta As TRuta
        Dim _Reg As TRegRuta = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                _Ruta = New TRuta(Me._Transaccion.Conexion)
                _Ruta.Col.Emp_id = pEmp_id
                _Ruta.Col.Ruta_id = pRuta_id

                If _Ruta.ListKey() Then
                    _Reg = _Ruta.Col
                End If
            End If
        Catch ex As Exception
            _Reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Reg
    End Function

    ''' <summary>
    ''' The ParamFilter goes unchanged to TRuta.Lista. Failure of any kind gives Nothing.
    ''' </summary>
    Public Function Ruta_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegRuta)
        Dim _Ruta As TRuta
        Dim _Lista As List(Of TRegRuta) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                _Ruta = New TRuta(Me._Transaccion.Conexion)
                _Lista = _Ruta.Lista(pParam)
            End If
        Catch ex As Exception
            _Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Lista
    End Function

    ''' <summary>
    ''' Adds a customer to a route from the full record. Unlike Ruta_Insert, no id is appended, so
    ''' success is an empty string.
    ''' </summary>
    Public Function Ruta_Cliente_Insert(pConexion As String, pDatos As TRegRutaCliente) As String
        Dim _Ruta As TRutaCliente
        Dim _Msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                _Ruta = New TRutaCliente(Me._Transaccion.Conexion)
                _Ruta.Col = pDatos
                If Not _Ruta.Insert() Then
                    _Msg = _Ruta.MSG_Error
                End If
            Else
                _Msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            _Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Msg
    End Function

    Public Function Ruta_Cliente_Update(pConexion As String, pDatos As TRegRutaCliente) As String
        Dim _Ruta As TRutaCliente
        Dim _Msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                _Ruta = New TRutaCliente(Me._Transaccion.Conexion)
                _Ruta.Col = pDatos
                If Not _Ruta.Modify() Then
                    _Msg = _Ruta.MSG_Error
                End If
            Else
                _Msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            _Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Msg
    End Function

    ''' <summary>
    ''' The route-customer key has three parts: company, route and a Long customer id. All three are
    ''' set on Col before Remove.
    ''' </summary>
    Public Function Ruta_Cliente_Delete(pConexion As String, pEmp_id As Integer, pRuta_id As Integer, pCliente_id As Long) As String
        Dim _Ruta As TRutaCliente
        Dim _Msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                _Ruta = New TRutaCliente(Me._Transaccion.Conexion)
                _Ruta.Col.Emp_id = pEmp_id
                _Ruta.Col.Ruta_id = pRuta_id
                _Ruta.Col.Cliente_id = pCliente_id
                If Not _Ruta.Remove() Then
                    _Msg = _Ruta.MSG_Error
                End If
            Else
                _Msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            _Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Msg
    End Function

    ''' <summary>
    ''' Uses the same three-part key as Ruta_Cliente_Delete. Col is returned only when ListKey
    ''' reports True, otherwise Nothing.
    ''' </summary>
    Public Function Ruta_Cliente_ListKey(pConexion As String, pEmp_id As Integer, pRuta_id As Integer, pCliente_id As Long) As TRegRutaCliente
        Dim _Ruta As TRutaCliente
        Dim _Reg As TRegRutaCliente = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                _Ruta = New TRutaCliente(Me._Transaccion.Conexion)
                _Ruta.Col.Emp_id = pEmp_id
                _Ruta.Col.Ruta_id = pRuta_id
                _Ruta.Col.Cliente_id = pCliente_id
                If _Ruta.ListKey() Then
                    _Reg = _Ruta.Col
                End If
            End If
        Catch ex As Exception
            _Reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Reg
    End Function

    ''' <summary>
    ''' Returns the manager's DataSet from List, or an error DataSet built by GenereDSError on any
    ''' failure. RutaCliente_Lista takes the same ParamFilter but returns typed records.
    ''' </summary>
    Public Function Ruta_Cliente_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim _Ruta As TRutaCliente
        Dim _Ds As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                _Ruta = New TRutaCliente(Me._Transaccion.Conexion)
                If _Ruta.List(pParam) Then
                    _Ds = _Ruta.Data
                Else
                    _Ds = GenereDSError(_Ruta.MSG_Error)
                End If
            Else
                _Ds = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    ''' <summary>
    ''' Typed counterpart of Ruta_Cliente_List built on Lista. Failures give Nothing rather than
    ''' error text.
    ''' </summary>
    Public Function RutaCliente_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegRutaCliente)
        Dim _Ruta As TRutaCliente
        Dim _Lista As List(Of TRegRutaCliente) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                _Ruta = New TRutaCliente(Me._Transaccion.Conexion)
                _Lista = _Ruta.Lista(pParam)
            End If
        Catch ex As Exception
            _Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Lista
    End Function

    ''' <summary>
    ''' Emp_id and Ruta_id on Col select the route, Consultar_Clientes runs without arguments, and
    ''' Data holds the customers only when it reports True.
    ''' </summary>
    Public Function Ruta_Consultar_Clientes(pConexion As String, pEmp_Id As Integer, pRuta_Id As Integer) As DataSet
        Dim mManager As TRutaCliente
        Dim _DS As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                mManager = New TRutaCliente(Me._Transaccion.Conexion)
                mManager.Col.Emp_id = pEmp_Id
                mManager.Col.Ruta_id = pRuta_Id

                If mManager.Consultar_Clientes() Then
                    _DS = mManager.Data
                Else
                    _DS = Me.GenereDSError(mManager.MSG_Error)
                End If
            Else
                _DS = Me.GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            _DS = Me.GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _DS
    End Function

    ''' <summary>
    ''' The route keys go on Col while the customer rows are passed as the argument to
    ''' Actualizar_Clientes, so both must be supplied. Success is an empty string.
    ''' </summary>
    Public Function Ruta_Actualizar_Clientes(pConexion As String, pEmp_Id As Integer, pRuta_Id As Integer, pDatos As DataSet) As String
        Dim mManager As TRutaCliente
        Dim _Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                mManager = New TRutaCliente(Me._Transaccion.Conexion)
                mManager.Col.Emp_id = pEmp_Id
                mManager.Col.Ruta_id = pRuta_Id
                If Not mManager.Actualizar_Clientes(pDatos) Then
                    _Msg = mManager.MSG_Error
                End If
            Else
                _Msg = "Conexión inválida"
            End If
        Catch ex As Exception
            _Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Msg
    End Function

    ''' <summary>
    ''' Inserts a single route customer through Insert_unitario rather than Insert, with the same
    ''' empty-string-on-success result as Ruta_Cliente_Insert.
    ''' </summary>
    Public Function Rutas_Clientes_Insert_Unitario(pConexion As String, pDatos As TRegRutaCliente) As String
        Dim _Ruta As TRutaCliente
        Dim _Msg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                _Ruta = New TRutaCliente(Me._Transaccion.Conexion)
                _Ruta.Col = pDatos

                If Not _Ruta.Insert_unitario() Then
                    _Msg = _Ruta.MSG_Error
                End If
            Else
                _Msg = "Conexion inválida!"
            End If
        Catch ex As Exception
            _Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Msg
    End Function

    ''' <summary>
    ''' Moves one route customer up through Subir_Nivel, with the whole record passed as Col. The
    ''' result is empty on success, otherwise the manager's error text.
    ''' </summary>
    Public Function RutaCliente_SubirNivel(pConexion As String, pDatos As TRegRutaCliente) As String
        Dim _Ruta As TRutaCliente
        Dim _Msg As String = String.Empty
        Try
            If Me.ValidarConexion(pConexion) Then
                _Ruta = New TRutaCliente(Me._Transaccion.Conexion)
                _Ruta.Col = pDatos
                If Not _Ruta.Subir_Nivel() Then
                    _Msg = _Ruta.MSG_Error
                End If
            Else
                _Msg = "Conexión inválida!"
            End If
        Catch ex As Exception
            _Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Msg
    End Function

    ''' <summary>
    ''' Counterpart of RutaCliente_SubirNivel built on Bajar_Nivel, with the same inputs and result
    ''' rules.
    ''' </summary>
    Public Function RutaCliente_BajarNivel(pConexion As String, pDatos As TRegRutaCliente) As String
        Dim _Ruta As TRutaCliente
        Dim _Msg As String = String.Empty
        Try
            If Me.ValidarConexion(pConexion) Then
                _Ruta = New TRutaCliente(Me._Transaccion.Conexion)
                _Ruta.Col = pDatos
                If Not _Ruta.Bajar_Nivel() Then
                    _Msg = _Ruta.MSG_Error
                End If
            Else
                _Msg = "Conexión inválida!"
            End If
        Catch ex As Exception
            _Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Msg
    End Function


    ''' <summary>
    ''' As Ruta_Actualizar_Clientes, the result is empty when Modify_Unitario succeeds, and
    ''' otherwise its error text, the connection message or the exception text.
    ''' </summary>
    Public Function Ruta_Actualizar_Clientes_Unitario(pConexion As String, pEmp_Id As Integer, pDs As DataSet) As String
        Dim mManager As TRutaCliente
        Dim _Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                mManager = New TRutaCliente(Me._Transaccion.Conexion)
                ' No keys are placed on Col here; the company id and the DataSet travel as
                ' arguments to Modify_Unitario.
                If Not mManager.Modify_Unitario(pEmp_Id, pDs) Then
                    _Msg = mManager.MSG_Error
                End If
            Else
                _Msg = "Conexión inválida"
            End If
        Catch ex As Exception
            _Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Msg
    End Function

    ''' <summary>
    ''' Returns a Boolean instead of text: False for an invalid connection, an exception or a
    ''' failure reported by Eliminar_Unitario, so the manager's MSG_Error never reaches the caller.
    ''' All identifiers and the DataSet are passed as arguments, with pRuta_Id typed Long and
    ''' pClienteId Integer.
    ''' </summary>
    Public Function Ruta_Clientes_Eliminar_Unitario(pConexion As String, pEmp_Id As Integer, pRuta_Id As Long, _
                                                    pClienteId As Integer, pDs As DataSet) As Boolean
        Dim mManager As TRutaCliente
        Dim _Res As Boolean = False
        Try
            If ValidarConexion(pConexion) Then
                mManager = New TRutaCliente(Me._Transaccion.Conexion)
                _Res = mManager.Eliminar_Unitario(pEmp_Id, pRuta_Id, pClienteId, pDs)
            End If
        Catch ex As Exception
            _Res = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Res
    End Function

    ''' <summary>
    ''' Lists route customers through List_x_Cliente with the given filter. Result rules match
    ''' Ruta_Cliente_List.
    ''' </summary>
    Public Function Ruta_Cliente_List_x_Cliente(pConexion As String, pParam As ParamFilter) As DataSet
        Dim _Ruta As TRutaCliente
        Dim _Ds As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                _Ruta = New TRutaCliente(Me._Transaccion.Conexion)
                If _Ruta.List_x_Cliente(pParam) Then
                    _Ds = _Ruta.Data
                Else
                    _Ds = GenereDSError(_Ruta.MSG_Error)
                End If
            Else
                _Ds = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

#End Region

#Region "Comision de vendedores"

    ''' <summary>
    ''' Runs the commission calculation for one commission of one company over the period pDesde to
    ''' pHasta, passing the user id to the manager. An empty string marks success.
    ''' </summary>
    Public Function COMI_Comision_Calcular(pConexion As String, pEmp_id As Integer, pComision_id As Integer, pDesde As DateTime, pHasta As DateTime, pUsuario_Id As Integer) As String
        Dim _Comi As TComision
        Dim _MsgError As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                _Comi = New TComision(Me._Transaccion.Conexion)
                _Comi.Col.Emp_Id = pEmp_id
                _Comi.Col.Comision_Id = pComision_id
                If Not _Comi.CalcularComisiones(pDesde, pHasta, pUsuario_Id) Then
                    _MsgError = _Comi.MSG_Error
                End If
            Else
                _MsgError = "Conexion invalid!"
            End If
        Catch ex As Exception
            _MsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _MsgError
    End Function

    ''' <summary>
    ''' The result is empty when ExisteComisionPago returns True for the given month and year,
    ''' otherwise its MSG_Error. Callers read the answer from whether the string is empty, not from
    ''' a Boolean.
    ''' </summary>
    Public Function COMI_Comision_ExisteComisionPago(pConexion As String, pEmp_id As Integer, pComision_id As Integer, pMes As Integer, pAnno As Integer) As String
        Dim _Comi As TComision
        Dim _MsgError As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                _Comi = New TComision(Me._Transaccion.Conexion)
                _Comi.Col.Emp_Id = pEmp_id
                _Comi.Col.Comision_Id = pComision_id
                If Not _Comi.ExisteComisionPago(pMes, pAnno) Then
                    _MsgError = _Comi.MSG_Error
                End If
            Else
                _MsgError = "Conexion invalid!"
            End If
        Catch ex As Exception
            _MsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _MsgError
    End Function

    ''' <summary>
    ''' As with Ruta_Insert, success returns "ID:" followed by Col.Comision_Id as read after Insert,
    ''' for example "ID:7" when it holds 7.
    ''' </summary>
    Public Function COMI_Comision_Insert(pConexion As String, pDatos As TRegComision) As String
        Dim _Comi As TComision
        Dim _MsgError As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                _Comi = New TComision(Me._Transaccion.Conexion)
                _Comi.Col = pDatos
                If Not _Comi.Insert() Then
                    _MsgError = _Comi.MSG_Error
                Else
                    _MsgError = "ID:" & _Comi.Col.Comision_Id
                End If
            Else
                _MsgError = "Conexion invalid!"
            End If
        Catch ex As Exception
            _MsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _MsgError
    End Function

    ''' <summary>
    ''' Updates a commission from the full record, returning an empty string on success.
    ''' </summary>
    Public Function COMI_Comision_Update(pConexion As String, pDatos As TRegComision) As String
        Dim _Comi As TComision
        Dim _MsgError As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                _Comi = New TComision(Me._Transaccion.Conexion)
                _Comi.Col = pDatos
                If Not _Comi.Modify() Then
                    _MsgError = _Comi.MSG_Error
                End If
            Else
                _MsgError = "Conexion invalid!"
            End If
        Catch ex As Exception
            _MsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _MsgError
    End Function

    ''' <summary>
    ''' Deletes by the company and commission id set on Col, returning an empty string on success.
    ''' </summary>
    Public Function COMI_Comision_Delete(pConexion As String, pEmp_Id As Integer, pComision_Id As Integer) As String
        Dim _Comi As TComision
        Dim _MsgError As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                _Comi = New TComision(Me._Transaccion.Conexion)
                _Comi.Col.Emp_Id = pEmp_Id
                _Comi.Col.Comision_Id = pComision_Id
                If Not _Comi.Remove() Then
                    _MsgError = _Comi.MSG_Error
                End If
            Else
                _MsgError = "Conexion invalid!"
            End If
        Catch ex As Exception
            _MsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _MsgError
    End Function

    ''' <summary>
    ''' Returns Col once ListKey reports True. An invalid connection, a False result or an exception
    ''' all give Nothing.
    ''' </summary>
    Public Function COMI_Comision_ListKey(pConexion As String, pEmp_Id As Integer, pComision_Id As Integer) As TRegComision
        Dim _Comi As TComision
        Dim _Reg As TRegComision = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                _Comi = New TComision(Me._Transaccion.Conexion)
                _Comi.Col.Emp_Id = pEmp_Id
                _Comi.Col.Comision_Id = pComision_Id
                If _Comi.ListKey() Then
                    _Reg = _Comi.Col
                End If
            End If
        Catch ex As Exception
            _Reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Reg
    End Function

#End Region

End Class
