' Exposes create, read, update, delete and list operations on several table-access objects
' (support branches, locations and their details, delivery zones, article stock, orders) to
' callers that pass a connection string. Each data method first calls ValidarConexion(pConexion).
' Only when that returns True does it build a table object over the shared _Transaccion.Conexion,
' fill its Col record with keys or the caller's record, and run one operation. Failures are
' reported as the method's own return shape: a message string, Nothing, a response record, or a
' DataSet from GenereDSError. Every method except Validar_Conexion_Fija closes
' _Transaccion.Conexion in Finally, whatever the outcome.
Imports WELVAVEX.EXPRESS
Imports WELVAVEX.AccesoTablas

Partial Public Class TExpress
    Inherits TControlBusiness


    ''' <summary>
    ''' Deletes the support-branch row keyed by company, zone and branch. Returns an empty string on
    ''' success. Otherwise it returns Obj.MSG_Error, "Conexión inválida" when validation fails, or
    ''' the exception message, so callers treat any non-empty text as failure.
    ''' </summary>
    Public Function Sucursal_Apoyo_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pZona_id As Integer, ByVal pSuc_id As Integer) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TSucursal_Apoyo(_Transaccion.Conexion)

                Obj.Col.Emp_id = pEmp_id
                Obj.Col.Zona_id = pZona_id
                Obj.Col.Suc_id = pSuc_id
                ' Remove reports failure through its Boolean result; the reason is read from
                ' MSG_Error on the same object.
                If Obj.Remove() = False Then Msg = Obj.MSG_Error
            Else
                Msg = "Conexión inválida"
            End If
            Return Msg
        Catch ex As Exception
            Return ex.Message
        Finally
            ' Finally runs after the Return value has already been evaluated, so closing here does
            ' not alter the message. It also runs on the invalid-connection and exception paths.
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' The same three-part key is loaded into Col before ListKey. On success the filled Col is
    ''' returned. A missing row, an invalid connection and an exception all yield Nothing, so the
    ''' caller cannot tell them apart.
    ''' </summary>
    Public Function Sucursal_Apoyo_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pZona_id As Integer, ByVal pSuc_id As Integer) As TRegSucursal_Apoyo
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TSucursal_Apoyo(_Transaccion.Conexion)

                Obj.Col.Emp_id = pEmp_id
                Obj.Col.Zona_id = pZona_id
                Obj.Col.Suc_id = pSuc_id
                If Obj.ListKey Then Return Obj.Col
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' On success returns Obj.Data as filled by List(pParam). Failures come back as a DataSet built
    ''' by GenereDSError rather than Nothing, so callers must inspect the DataSet contents to detect
    ''' an error.
    ''' </summary>
    Public Function Sucursal_Apoyo_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TSucursal_Apoyo(_Transaccion.Conexion)

                If Obj.List(pParam) Then
                    Return Obj.Data
                Else
                    Return GenereDSError(Obj.MSG_Error)
                End If
            Else
                Return GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            Return GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other insert methods, success returns a non-empty text: "ID:" followed by
    ''' Obj.Col.Ubicacion_Id as read after Insert. Any value Insert stores there is what the caller
    ''' sees, e.g. "ID:57". Callers distinguish success by that prefix, because failures return
    ''' MSG_Error, "Conexion invalid!" or the exception message.
    ''' </summary>
    Function Ubicacion_Insert(ByVal pConexion As String, ByVal pDatos As TRegUbicacion) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TUbicacion(_Transaccion.Conexion)

                Obj.Col = pDatos
                If Obj.Insert = False Then
                    Msg = Obj.MSG_Error
                Else
                    Msg = "ID:" & Obj.Col.Ubicacion_Id
                End If
            Else
                Msg = "Conexion invalid!"
            End If
            Return Msg
        Catch ex As Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs Modify on the caller's record as given. Returns an empty string on success, otherwise
    ''' the failure text.
    ''' </summary>
    Function Ubicacion_Update(ByVal pConexion As String, ByVal pDatos As TRegUbicacion) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TUbicacion(_Transaccion.Conexion)

                Obj.Col = pDatos
                If Obj.Modify = False Then
                    Msg = Obj.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If
            Return Msg
        Catch ex As Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same shape as Ubicacion_Update but calls Modify_Coordenadas instead of Modify. pDatos must
    ''' carry whatever key and values that operation reads.
    ''' </summary>
    Function Ubicacion_Coordenadas_Update(ByVal pConexion As String, ByVal pDatos As TRegUbicacion) As String
        Dim Msg As String = String.Empty
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TUbicacion(_Transaccion.Conexion)

                Obj.Col = pDatos
                If Obj.Modify_Coordenadas = False Then
                    Msg = Obj.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If
            Return Msg
        Catch ex As Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' The caller passes the location id as an Integer, while the Col field takes a string
    ''' (Ubicacion_ListKey accepts it as String).
    ''' </summary>
    Function Ubicacion_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pUbicacion_Id As Integer) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TUbicacion(_Transaccion.Conexion)

                Obj.Col.Emp_id = pEmp_Id
                ' CStr converts the number to its decimal text, e.g. 42 becomes "42", before
                ' Remove uses it as part of the key.
                Obj.Col.Ubicacion_Id = CStr(pUbicacion_Id)
                If Obj.Remove = False Then
                    Msg = Obj.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If
            Return Msg
        Catch ex As Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Here the location id arrives already as a string and is stored unchanged. Returns the loaded
    ''' record, or Nothing on not found, invalid connection or exception.
    ''' </summary>
    Function Ubicacion_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pUbicacion_Id As String) As TRegUbicacion
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TUbicacion(_Transaccion.Conexion)

                Obj.Col.Emp_id = pEmp_Id
                Obj.Col.Ubicacion_Id = pUbicacion_Id
                If Obj.ListKey Then Return Obj.Col
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Mirrors Sucursal_Apoyo_List for locations. The invalid-connection text here is the English
    ''' "Conexion invalid!", so error texts differ between tables.
    ''' </summary>
    Function Ubicacion_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TUbicacion(_Transaccion.Conexion)

                If Obj.List(pParam) Then
                    Return Obj.Data
                Else
                    Return GenereDSError(Obj.MSG_Error)
                End If
            Else
                Return GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Return GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lookup by a three-part key: company, string location id and integer detail id. Returns the
    ''' TRegUbicacion_Detalle filled by ListKey, or Nothing.
    ''' </summary>
    Public Function Exp_Ubicacion_Detalle_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pUbicacion_Id As String, ByVal pDetalle_Id As Integer) As TRegUbicacion_Detalle
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TExp_Ubicacion_Detalle(_Transaccion.Conexion)

                Obj.Col.Emp_id = pEmp_Id
                Obj.Col.Ubicacion_Id = pUbicacion_Id
                Obj.Col.Detalle_Id = pDetalle_Id
                If Obj.ListKey Then Return Obj.Col
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Calls Modify_Coordenadas on the location-detail object with the caller's full record.
    ''' Returns an empty string on success.
    ''' </summary>
    Function Ubicacion_Detalle_Coordenadas_Update(ByVal pConexion As String, ByVal pDatos As TRegUbicacion_Detalle) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TExp_Ubicacion_Detalle(_Transaccion.Conexion)

                Obj.Col = pDatos
                If Obj.Modify_Coordenadas = False Then
                    Msg = Obj.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If
            Return Msg
        Catch ex As Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Keyed only by Loc_Solicitud_Id, with no company id set before ListKey. Returns Nothing when
    ''' nothing is found or on any failure.
    ''' </summary>
    Public Function Ubicacion_Util_ListKey(ByVal pConexion As String, ByVal pLoc_Solicitud_Id As String) As TRegUbicacion_Util
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TUbicacion_Util(_Transaccion.Conexion)

                Obj.Col.Loc_Solicitud_Id = pLoc_Solicitud_Id
                If Obj.ListKey Then Return Obj.Col
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Full-record Modify for the utility location record. Returns an empty string on success.
    ''' </summary>
    Function Ubicacion_Util_Update(ByVal pConexion As String, ByVal pDatos As TRegUbicacion_Util) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TUbicacion_Util(_Transaccion.Conexion)

                Obj.Col = pDatos
                If Obj.Modify = False Then
                    Msg = Obj.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If
            Return Msg
        Catch ex As Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Unlike Ubicacion_Insert, success returns an empty string and no generated id is reported
    ''' back.
    ''' </summary>
    Function Zona_Entrega_Insert(ByVal pConexion As String, ByVal pDatos As TRegZona_Entrega) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TZona_Entrega(_Transaccion.Conexion)
                Obj.Col = pDatos
                If Obj.Insert = False Then Msg = Obj.MSG_Error
            Else
                Msg = "Conexion invalid!"
            End If
            Return Msg
        Catch ex As Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Modify on the whole delivery-zone record supplied by the caller. Returns an empty string on
    ''' success.
    ''' </summary>
    Function Zona_Entrega_Update(ByVal pConexion As String, ByVal pDatos As TRegZona_Entrega) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TZona_Entrega(_Transaccion.Conexion)
                Obj.Col = pDatos
                If Obj.Modify = False Then Msg = Obj.MSG_Error
            Else
                Msg = "Conexion invalid!"
            End If
            Return Msg
        Catch ex As Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Removes the delivery zone keyed by company and zone. This method uses the accented Spanish
    ''' invalid-connection text, so callers matching error text must allow for both wordings used in
    ''' this class.
    ''' </summary>
    Public Function Zona_Entrega_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pZona_id As Integer) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TZona_Entrega(_Transaccion.Conexion)
                Obj.Col.Emp_id = pEmp_id
                Obj.Col.Zona_id = pZona_id
                If Obj.Remove = False Then Msg = Obj.MSG_Error
            Else
                Msg = "Conexión inválida"
            End If
            Return Msg
        Catch ex As Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the delivery zone loaded by company and zone id, or Nothing on not found, invalid
    ''' connection or exception.
    ''' </summary>
    Public Function Zona_Entrega_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pZona_id As Integer) As TRegZona_Entrega
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TZona_Entrega(_Transaccion.Conexion)

                Obj.Col.Emp_id = pEmp_id
                Obj.Col.Zona_id = pZona_id
                If Obj.ListKey Then Return Obj.Col
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same success/error convention as the other list methods: Obj.Data on success, a
    ''' GenereDSError DataSet otherwise.
    ''' </summary>
    Public Function Zona_Entrega_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TZona_Entrega(_Transaccion.Conexion)
                If Obj.List(pParam) Then
                    Return Obj.Data
                Else
                    Return GenereDSError(Obj.MSG_Error)
                End If
            Else
                Return GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            Return GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Company, branch and article id go into Col. pCantidad is not stored in Col but passed
    ''' straight to Lista_Existencia. The filled Col is returned only when that call returns True,
    ''' otherwise Nothing.
    ''' </summary>
    Public Function ExpArticuloExistencia_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pArticulo_Id As String, ByVal pCantidad As Decimal) As TRegExpArticuloExistencia
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TExpArticuloExistencia(_Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Suc_Id = pSuc_Id
                Obj.Col.Articulo_Id = pArticulo_Id
                If Obj.Lista_Existencia(pCantidad) Then Return Obj.Col
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' pArticulos is handed unchanged to Lista_Existencia_Articulos, whose list is returned
    ''' directly. A Nothing from that call looks the same as an invalid connection or an exception.
    ''' </summary>
    Public Function ExpArticuloExistencia_Lista_Existencia_Articulos(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pArticulos As String) As List(Of TRegExpArticuloExistencia)
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TExpArticuloExistencia(_Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Suc_Id = pSuc_Id
                Return Obj.Lista_Existencia_Articulos(pArticulos)
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Wraps the insert outcome in a response record. Success gives code "0", an empty message and
    ''' the new order id. Insert failure gives code "-1", MSG_Error and id -1. An invalid connection
    ''' or an exception returns Nothing instead, so callers must check for Nothing before reading
    ''' Respuesta_Codigo.
    ''' </summary>
    Public Function ExpOrden_Insert(ByVal pConexion As String, ByVal pDatos As TRegExpOrden, Optional ByVal pVentaMultiple_Suc As Boolean = False) As TRegExpOrdenRespuesta
        Try
            If ValidarConexion(pConexion) Then
                'El objeto que se va a insertar.
                Dim Obj As New TExpOrden(_Transaccion.Conexion)
                Obj.Col = pDatos
                ' Set before Insert so that Insert runs with the flag; it defaults to False when
                ' the caller omits it.
                Obj.EsVentaMultiple_Suc = pVentaMultiple_Suc
                'El regisro de retorno
                Dim colRegRes As New TRegExpOrdenRespuesta
                If Obj.Insert = False Then
                    '' Err
                    colRegRes.Respuesta_Codigo = "-1"
                    colRegRes.Respuesta_Mensaje = Obj.MSG_Error
                    colRegRes.Orden_Id = -1
                Else
                    '' OKK
                    colRegRes.Respuesta_Codigo = "0"
                    colRegRes.Respuesta_Mensaje = ""
                    ' The id is taken from Obj.Orden_Id, not from Obj.Col.
                    colRegRes.Orden_Id = Obj.Orden_Id

                End If
                Return colRegRes
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delegates directly to ValidarConexionFija. Unlike every other method here, it has no Try
    ''' block and does not close the shared connection.
    ''' </summary>
    Public Function Validar_Conexion_Fija(ByVal pConexion As String) As Boolean
        Return ValidarConexionFija(pConexion)
    End Function

    ''' <summary>
    ''' Only Emp_Id goes into Col. The EcoVenta id and the user name are passed as arguments to
    ''' Eliminar_Orden_Completa_Por_Eco_Venta. Returns an empty string on success, otherwise
    ''' MSG_Error, "Conexion invalid!" or the exception message.
    ''' </summary>
    Public Function Exp_Orden_Encabezado_Par_Anular_Por_EcoVenta(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pEcoVenta_Id As Long, ByVal pUsuario As String) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TExp_Orden_Encabezado_Par(_Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmp_Id

                If (Obj.Eliminar_Orden_Completa_Por_Eco_Venta(pEcoVenta_Id, pUsuario) = False) Then
                    Msg = Obj.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If
            Return Msg
        Catch ex As Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Resultado starts as an empty list and is replaced by whatever Listar_Ordenes_A_Pantalla
    ''' returns, including Nothing. The final Return after the Try block delivers it; invalid
    ''' connections and exceptions return Nothing earlier.
    ''' </summary>
    Public Function Listar_Ordenes_A_Pantalla(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pCallCenter As Integer, ByVal pOrden As Integer) As List(Of TRegExpOrdenes_A_Pantalla)
        Dim Resultado As New List(Of TRegExpOrdenes_A_Pantalla)
        Try
            If ValidarConexion(pConexion) Then

                Dim Orden As New TExp_Orden_Encabezado_Par(_Transaccion.Conexion)
                Dim ListaOrdenesAPantalla As New List(Of TRegExpOrdenes_A_Pantalla)
                With Orden
                    .Col.Emp_Id = pEmpresa
                    .Col.CC_Id = pCallCenter
                    .Col.Orden_Id = pOrden

                    ListaOrdenesAPantalla = .Listar_Ordenes_A_Pantalla
                    Resultado = ListaOrdenesAPantalla
                End With

            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        ' Reached only on the valid-connection path, after Finally has closed the connection.
        Return Resultado
    End Function

    ''' <summary>
    ''' pEsPar chooses the source: True uses TExp_Orden_Encabezado_Par, False uses
    ''' TExp_Orden_Encabezado. Both receive the same company, call-center and order key and return
    ''' the same record type. An invalid connection or exception gives Nothing.
    ''' </summary>
    Public Function Listar_Ordenes_A_Pantalla_Gen(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pCallCenter As Integer, ByVal pOrden As Integer, ByVal pEsPar As Boolean) As List(Of TRegExpOrdenes_A_Pantalla)
        Try
            If ValidarConexion(pConexion) Then
                Dim ListaOrdenesAPantalla As New List(Of TRegExpOrdenes_A_Pantalla)

                If (pEsPar) Then
                    Dim Orden_Par As New TExp_Orden_Encabezado_Par(_Transaccion.Conexion)
                    With Orden_Par
                        .Col.Emp_Id = pEmpresa
                        .Col.CC_Id = pCallCenter
                        .Col.Orden_Id = pOrden

                        ListaOrdenesAPantalla = .Listar_Ordenes_A_Pantalla
                    End With
                Else
                    Dim Orden As New TExp_Orden_Encabezado(_Transaccion.Conexion)
                    With Orden
                        .Col.Emp_Id = pEmpresa
                        .Col.CC_Id = pCallCenter
                        .Col.Orden_Id = pOrden

                        ListaOrdenesAPantalla = .Listar_Ordenes_A_Pantalla
                    End With
                End If

                Return ListaOrdenesAPantalla
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads orders for one branch, state string and date through ListEco. If that returns a list,
    ''' it also loads sub-orders and passes both lists to CalculaDiferenciasColores, whose result is
    ''' returned. When ListEco returns Nothing, execution falls through to the final Return Nothing.
    ''' </summary>
    Public Function Listar_Ordenes_Muestra_Despacho_RO(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pCallCenter As Integer, ByVal pSucursal As Integer, ByVal pEstados_Orden As String, ByVal pFecha As Date) As List(Of TRegExp_Orden_Encabezado_Par)
        Try
            If ValidarConexion(pConexion) Then
                Dim eco As New TExp_Orden_Encabezado_Par(_Transaccion.Conexion)
                eco.Col.Emp_Id = pEmpresa
                eco.Col.CC_Id = pCallCenter
                ' The same date goes into Col.Fec_Activar and is also passed as an argument to
                ' ListEco.
                eco.Col.Fec_Activar = pFecha

                Dim listEco As New List(Of TRegExp_Orden_Encabezado_Par)
                listEco = eco.ListEco(pSucursal, pEstados_Orden, pFecha)
                If IsNothing(listEco) = False Then
                    Dim listSub As New List(Of TRegExp_Suborden_Encabezado_Par)
                    ' Sub-orders are requested with branch 0, whereas the orders used pSucursal.
                    ' The states string and date are the same as for the orders.
                    listSub = Listar_SubOrdenes_Muestra_Despacho_RO(pConexion, pEmpresa, pCallCenter, 0, pEstados_Orden, pFecha)
                    ' The queries above ran with the requested date. From here pFecha holds the
                    ' current time, so CalculaDiferenciasColores measures against now. pFecha is
                    ' ByVal, so the caller's value is unchanged.
                    pFecha = Now()

                    'Se devuelve la lista para comparar los tiempos
                    listEco = CalculaDiferenciasColores(pEmpresa, pCallCenter, pSucursal, pFecha, listEco, listSub)

                    Return listEco
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        ' Reached when ListEco returned Nothing, so no lists are processed.
        Return Nothing
    End Function

End Class
