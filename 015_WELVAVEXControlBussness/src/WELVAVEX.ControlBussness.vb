' Exposes the Express module's quotes, call-center parameters, call-center actions, branch-by-zone
' links, times, claim types and zones as one flat set of functions. Each function checks the
' supplied connection string with ValidarConexion, builds an EXPRESS data object on the inherited
' _Transaccion.Conexion, loads its Col or Data, runs one operation and turns the outcome into a
' return value. String results are empty on success and hold error text otherwise; DataSet results
' carry errors through GenereDSError; single records come back as Nothing on any failure. Every
' function closes the shared connection in its Finally block, so no call leaves it open for the
' next.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TExpress
    Inherits TControlBusiness

#Region "MODULO EXPRESS"

#Region "Cotizacion"
    ''' <summary>
    ''' Returns the quote rows from TCotizacion.List filtered by pParam. On a failed list, an
    ''' invalid connection or an exception, it returns an error DataSet from GenereDSError instead
    ''' of Nothing, so callers always receive a DataSet.
    ''' </summary>
    Public Function Cotizacion_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim ds_Result As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New EXPRESS.TCotizacion(_Transaccion.Conexion)
                If obj.List(pParam) Then
                    ds_Result = obj.Data
                Else
                    ' The object's MSG_Error is wrapped rather than returned as text, because this
                    ' function's contract is a DataSet.
                    ds_Result = GenereDSError(obj.MSG_Error)
                End If
            Else
                ds_Result = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            ds_Result = GenereDSError(ex.Message)
        Finally
            ' Runs on every path, including after an exception or an invalid connection, so the
            ' shared connection is closed once per call.
            _Transaccion.Conexion.Close()
        End Try
        Return ds_Result
    End Function

    ''' <summary>
    ''' Sends a quote built from the caller's DataSet. Returns an empty string on success, otherwise
    ''' the object's error text, the invalid-connection text or the exception message.
    ''' </summary>
    Public Function Cotizacion_EnviarCotizacion(ByVal pConexion As String, ByVal pParam As ParamFilter, pDatos As DataSet) As String
        Dim Rtn As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New EXPRESS.TCotizacion(_Transaccion.Conexion)
                ' The data to send travels through obj.Data, so it must be set before
                ' EnviarCotizacion reads it.
                obj.Data = pDatos
                ' The second argument is passed as Nothing. Only a False result is turned into an
                ' error, so a True result leaves Rtn empty.
                If Not obj.EnviarCotizacion(pParam, Nothing) Then Rtn = obj.MSG_Error
            Else
                Rtn = "Conexion invalid!"
            End If
        Catch ex As Exception
            Rtn = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Rtn
    End Function

#End Region

#Region "PARAMETROS CALL CENTER"
    ''' <summary>
    ''' Inserts a call-center parameter record. The record is handed over whole through obj.Col. An
    ''' empty return means the insert succeeded.
    ''' </summary>
    Public Function Exp_Parametros_Insert(ByVal pConexion As String, ByVal pDatos As TRegParametroCallCenter) As String
        Dim Rta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New EXPRESS.TParametroCallCenter(_Transaccion.Conexion)
                obj.Col = pDatos
                If Not obj.Insert Then
                    Rta = obj.MSG_Error
                End If
            Else
                Rta = "Conexion invalid!"
            End If
        Catch ex As Exception
            Rta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Rta
    End Function

    ''' <summary>
    ''' Same flow as the insert, except that Modify is called, so pDatos must carry the key of an
    ''' existing record.
    ''' </summary>
    Public Function Exp_Parametros_Update(ByVal pConexion As String, ByVal pDatos As TRegParametroCallCenter) As String
        Dim Rta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New EXPRESS.TParametroCallCenter(_Transaccion.Conexion)
                obj.Col = pDatos
                If Not obj.Modify Then Rta = obj.MSG_Error
            Else
                Rta = "Conexion invalid!"
            End If
        Catch ex As Exception
            Rta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Rta
    End Function

    ''' <summary>
    ''' Deletes one call-center parameter, identified by company id and call-center id.
    ''' </summary>
    Public Function Exp_Parametros_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, pCC_Id As Integer) As String
        Dim Rta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New EXPRESS.TParametroCallCenter(_Transaccion.Conexion)
                ' Only the two key fields are written into the object's own Col before Remove. No
                ' other field of the record is filled.
                obj.Col.Emp_id = pEmp_id
                obj.Col.CC_Id = pCC_Id
                If Not obj.Remove Then Rta = obj.MSG_Error
            Else
                Rta = "Conexion invalid!"
            End If
        Catch ex As Exception
            Rta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Rta
    End Function

    ''' <summary>
    ''' Loads one parameter record by company and call-center key. Nothing is returned when the
    ''' connection is invalid, when ListKey finds no row and when an exception occurs. A Nothing
    ''' result therefore can't tell "not found" apart from "failed".
    ''' </summary>
    Public Function Exp_Parametros_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, pCC_Id As Integer) As TRegParametroCallCenter
        Dim pData As TRegParametroCallCenter = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New EXPRESS.TParametroCallCenter(_Transaccion.Conexion)
                obj.Col.Emp_id = pEmp_id
                obj.Col.CC_Id = pCC_Id
                ' On success ListKey fills obj.Col, and that same Col object is what the caller
                ' receives.
                If obj.ListKey Then
                    pData = obj.Col
                End If
            End If
        Catch ex As Exception
            ' The exception is swallowed, and no error text reaches the caller.
            pData = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return pData
    End Function

    ''' <summary>
    ''' This overload skips ValidarConexion and uses _Transaccion.Conexion exactly as it stands. It
    ''' is meant for callers that have already prepared that connection, and it still closes the
    ''' connection in Finally.
    ''' </summary>
    Public Function Exp_Parametros_ListKey(ByVal pEmp_id As Integer, pCC_Id As Integer) As TRegParametroCallCenter
        Dim pData As TRegParametroCallCenter = Nothing
        Try
            Dim obj As New EXPRESS.TParametroCallCenter(_Transaccion.Conexion)
            obj.Col.Emp_id = pEmp_id
            obj.Col.CC_Id = pCC_Id
            If obj.ListKey Then
                pData = obj.Col
            End If
        Catch ex As Exception
            pData = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return pData
    End Function

    ''' <summary>
    ''' Lists call-center parameters for pParam. Failures are reported the same way as in
    ''' Cotizacion_List, as an error DataSet from GenereDSError.
    ''' </summary>
    Public Function Exp_Parametros_List(ByVal pConexion As String, pParam As ParamFilter) As DataSet
        Dim pData As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New EXPRESS.TParametroCallCenter(_Transaccion.Conexion)
                If obj.List(pParam) Then
                    pData = obj.Data
                Else
                    pData = GenereDSError(obj.MSG_Error)
                End If
            Else
                pData = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            pData = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return pData
    End Function
#End Region '/Parametros Call Center

#Region "CALL CENTER"

    ''' <summary>
    ''' Asks TCallCenter to email a client the location details. All the email content (address,
    ''' sender alias, company name, client, address alias, location URL) is passed through
    ''' unchanged.
    ''' </summary>
    Public Function Exp_Enviar_Email_Localizacion_Cliente(ByVal pConexion As String, ByVal pEmail_Cliente As String, ByVal pAlias_From As String,
                                                          ByVal pEmp_Nombre As String, ByVal pCliente As String, ByVal pAlias_Direccion As String,
                                                          ByVal pUrl_Localizacion As String) As String
        Dim Rta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New EXPRESS.TCallCenter(_Transaccion.Conexion)
                ' The result depends only on the returned Boolean. When it is False, the object's
                ' MSG_Error becomes the return value.
                If Not obj.Enviar_Email_Localizacion_Cliente(pEmail_Cliente, pAlias_From, pEmp_Nombre, pCliente, pAlias_Direccion, pUrl_Localizacion) Then Rta = obj.MSG_Error
            Else
                Rta = "Conexión invalida"
            End If
        Catch ex As Exception
            Rta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Rta
    End Function

    ''' <summary>
    ''' Records a location entry through TCallCenter.Registra_Exp_Ubicacion_Util. An empty string
    ''' means success.
    ''' </summary>
    Public Function Insertar_Exp_Ubicacion_Util(ByVal pConexion As String, ByVal pReg As TRegExp_Ubicacion_Util) As String
        Dim Rta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New EXPRESS.TCallCenter(_Transaccion.Conexion)
                If Not obj.Registra_Exp_Ubicacion_Util(pReg) Then Rta = obj.MSG_Error
            Else
                Rta = "Conexión invalida"
            End If
        Catch ex As Exception
            Rta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Rta
    End Function

    ''' <summary>
    ''' Returns the seller id that TCallCenter maps to the given company and user. The result is 0
    ''' when the connection is invalid or an exception occurs, so callers can't tell a real 0 from a
    ''' failure.
    ''' </summary>
    Public Function Consultar_Vendedor_x_Usuario(ByVal pConexion As String, ByVal pEmp_Id As Integer, pUsuario_Id As Integer) As Integer
        Dim pMsg_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                ' Returning from inside Try still runs the Finally block, so the connection is
                ' closed after the lookup value has been computed.
                Return (New EXPRESS.TCallCenter(_Transaccion.Conexion).Consultar_Vendedor_x_Usuario(pEmp_Id, pUsuario_Id))
            Else
                Return 0
            End If
        Catch ex As Exception
            Return 0
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

#End Region

#Region "SucursalZona"
    ''' <summary>
    ''' Inserts a branch-to-zone link passed whole in pDatos. An empty return means success.
    ''' </summary>
    Public Function Exp_Sucursal_x_Zona_Insert(ByVal pConexion As String, ByVal pDatos As TRegSucursalZona) As String
        Dim Rta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New EXPRESS.TSucursalZona(_Transaccion.Conexion)
                obj.Col = pDatos
                If Not obj.Insert Then
                    Rta = obj.MSG_Error
                End If
            Else
                Rta = "Conexion invalid!"
            End If
        Catch ex As Exception
            Rta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Rta
    End Function


    ''' <summary>
    ''' Updates an existing branch-to-zone link through Modify, using the key carried inside pDatos.
    ''' </summary>
    Public Function Exp_Sucursal_x_Zona_Update(ByVal pConexion As String, ByVal pDatos As TRegSucursalZona) As String
        Dim Rta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New EXPRESS.TSucursalZona(_Transaccion.Conexion)
                obj.Col = pDatos
                If Not obj.Modify Then Rta = obj.MSG_Error
            Else
                Rta = "Conexion invalid!"
            End If
        Catch ex As Exception
            Rta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Rta
    End Function

    ''' <summary>
    ''' Deletes a branch-to-zone link. The link is identified by four values: company, branch, call
    ''' center and zone.
    ''' </summary>
    Public Function Exp_Sucursal_x_Zona_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, pSuc_id As Integer,
                                         pCC_Id As Integer, pZona_id As Integer) As String
        Dim Rta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New EXPRESS.TSucursalZona(_Transaccion.Conexion)
                ' All four key fields are set on the object's own Col before Remove, which
                ' suggests each of them is part of the row's identity.
                obj.Col.Emp_id = pEmp_id
                obj.Col.Suc_id = pSuc_id
                obj.Col.CC_Id = pCC_Id
                obj.Col.Zona_id = pZona_id
                If Not obj.Remove Then Rta = obj.MSG_Error
            Else
                Rta = "Conexion invalid!"
            End If
        Catch ex As Exception
            Rta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Rta
    End Function

    ''' <summary>
    ''' Loads one branch-to-zone link by its four-part key. Nothing covers invalid connections,
    ''' missing rows and exceptions alike.
    ''' </summary>
    Public Function Exp_Sucursal_x_Zona_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, pSuc_id As Integer,
                                         pCC_Id As Integer, pZona_id As Integer) As TRegSucursalZona
        Dim pData As TRegSucursalZona = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New EXPRESS.TSucursalZona(_Transaccion.Conexion)
                obj.Col.Emp_id = pEmp_id
                obj.Col.Suc_id = pSuc_id
                obj.Col.CC_Id = pCC_Id
                obj.Col.Zona_id = pZona_id
                If obj.ListKey Then
                    pData = obj.Col
                End If
            End If
        Catch ex As Exception
            pData = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return pData
    End Function

    ''' <summary>
    ''' Lists branch-to-zone links for pParam. Errors are wrapped with GenereDSError, so the caller
    ''' always gets a DataSet.
    ''' </summary>
    Public Function Exp_Sucursal_x_Zona_List(ByVal pConexion As String, pParam As ParamFilter) As DataSet
        Dim pData As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New EXPRESS.TSucursalZona(_Transaccion.Conexion)
                If obj.List(pParam) Then
                    pData = obj.Data
                Else
                    pData = GenereDSError(obj.MSG_Error)
                End If
            Else
                pData = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            pData = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return pData
    End Function

    ''' <summary>
    ''' Returns the branches of a zone through ObtenerListaSucursalesXZona, which fills obj.Data
    ''' when it returns True. The invalid-connection text here differs in wording and accents from
    ''' the other "Conexion invalid!" messages, which matters to any caller that matches on it.
    ''' </summary>
    Public Function Exp_Sucursal_x_Zona_ObtenerListaSucursalesXZona(ByVal pConexion As String, pParam As ParamFilter) As DataSet
        Dim pData As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New EXPRESS.TSucursalZona(_Transaccion.Conexion)
                If obj.ObtenerListaSucursalesXZona(pParam) Then
                    pData = obj.Data
                Else
                    pData = GenereDSError(obj.MSG_Error)
                End If
            Else
                pData = GenereDSError("Conexión inválida")
            End If

        Catch ex As Exception
            pData = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return pData
    End Function


    ''' <summary>
    ''' Saves the branch list for one company, call center and zone. Only the first table of pData
    ''' is passed on, together with those three ids.
    ''' </summary>
    Public Function Exp_Sucursal_x_Zona_SalvarListaSucursalesXZona(ByVal pConexion As String, pData As DataSet, ByVal pEmpId As Integer,
                                                                    pCallCenter_Id As Integer, pZonaId As Integer) As String
        Dim pMsg_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim objData As New EXPRESS.TSucursalZona(_Transaccion.Conexion)
                ' If pData is Nothing or has no tables, indexing Tables(0) throws. The catch block
                ' then returns that exception message as the result.
                If Not objData.SalvarListaSucursalesXZona(pData.Tables(0), pEmpId, pCallCenter_Id, pZonaId) Then
                    pMsg_Error = objData.MSG_Error
                End If
            Else
                pMsg_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            pMsg_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return pMsg_Error
    End Function

    ''' <summary>
    ''' Returns the call-center branches as a typed list instead of a DataSet. The result is Nothing
    ''' when the connection is invalid or when an exception occurs, and no error text is available
    ''' in either case.
    ''' </summary>
    Public Function Exp_Sucursal_x_Zona_Obtener_Sucursales_CallCenter(ByVal pConexion As String, pParam As ParamFilter) As List(Of TRegSucursalZona)
        Dim lstSucursales As List(Of TRegSucursalZona) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                ' The TSucursalZona object is created only for this call, and the method's result
                ' is assigned directly.
                lstSucursales = New EXPRESS.TSucursalZona(_Transaccion.Conexion).Obtener_Sucursales_CallCenter(pParam)
            End If
        Catch ex As Exception
            lstSucursales = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lstSucursales
    End Function

#End Region

#Region "TIEMPO"
    ''' <summary>
    ''' Inserts a time record passed whole in pDatos. An empty return means success.
    ''' </summary>
    Public Function Exp_Tiempo_Insert(ByVal pConexion As String, ByVal pDatos As TRegTiempo) As String
        Dim Rta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New EXPRESS.TTiempo(_Transaccion.Conexion)
                obj.Col = pDatos
                If Not obj.Insert Then
                    Rta = obj.MSG_Error
                End If
            Else
                Rta = "Conexion invalid!"
            End If
        Catch ex As Exception
            Rta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Rta
    End Function

    ''' <summary>
    ''' Updates a time record through Modify. The key comes from pDatos.
    ''' </summary>
    Public Function Exp_Tiempo_Update(ByVal pConexion As String, ByVal pDatos As TRegTiempo) As String
        Dim Rta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New EXPRESS.TTiempo(_Transaccion.Conexion)
                obj.Col = pDatos
                If Not obj.Modify Then Rta = obj.MSG_Error
            Else
                Rta = "Conexion invalid!"
            End If
        Catch ex As Exception
            Rta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Rta
    End Function

    ''' <summary>
    ''' Deletes a time record identified by company id and a single-character status id.
    ''' </summary>
    Public Function Exp_Tiempo_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, pEstatus_Id As Char) As String
        Dim Rta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New EXPRESS.TTiempo(_Transaccion.Conexion)
                obj.Col.Emp_id = pEmp_id
                ' The record's key is the status character paired with the company. For example,
                ' company 3 with status 'A' selects exactly the row that Exp_Tiempo_ListKey(…, 3,
                ' 'A') would load.
                obj.Col.Estatus_Id = pEstatus_Id
                If Not obj.Remove Then Rta = obj.MSG_Error
            Else
                Rta = "Conexion invalid!"
            End If
        Catch ex As Exception
            Rta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Rta
    End Function

    ''' <summary>
    ''' Loads one time record by company and status character. It returns Nothing when the
    ''' connection is invalid, when no row matches or when an exception occurs.
    ''' </summary>
    Public Function Exp_Tiempo_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, pEstatus_Id As Char) As TRegTiempo
        Dim pData As TRegTiempo = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New EXPRESS.TTiempo(_Transaccion.Conexion)
                obj.Col.Emp_id = pEmp_id
                obj.Col.Estatus_Id = pEstatus_Id
                If obj.ListKey Then
                    pData = obj.Col
                End If
            End If
        Catch ex As Exception
            pData = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return pData
    End Function

    ''' <summary>
    ''' Lists time records for pParam. Errors come back inside a GenereDSError DataSet.
    ''' </summary>
    Public Function Exp_Tiempo_List(ByVal pConexion As String, pParam As ParamFilter) As DataSet
        Dim pData As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New EXPRESS.TTiempo(_Transaccion.Conexion)
                If obj.List(pParam) Then
                    pData = obj.Data
                Else
                    pData = GenereDSError(obj.MSG_Error)
                End If
            Else
                pData = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            pData = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return pData
    End Function
#End Region

#Region "TIPO RECLAMO"
    ''' <summary>
    ''' Inserts a claim type. Unlike most other inserts here, success returns "ID:" followed by the
    ''' object's Tipo_id instead of an empty string.
    ''' </summary>
    Public Function Exp_Tipo_Reclamo_Insert(ByVal pConexion As String, ByVal pDatos As TRegTipoReclamo) As String
        Dim Rta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New EXPRESS.TTipoReclamo(_Transaccion.Conexion)
                obj.Col = pDatos
                If Not obj.Insert Then
                    Rta = obj.MSG_Error
                Else
                    ' Tipo_id is read from Col after Insert, so it reflects whatever Insert left
                    ' there. For example, a value of 15 yields "ID:15". Callers must check for the
                    ' "ID:" prefix to detect success, because a non-empty string does not mean
                    ' failure here.
                    Rta = "ID:" & obj.Col.Tipo_id
                End If
            Else
                Rta = "Conexion invalid!"
            End If
        Catch ex As Exception
            Rta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Rta
    End Function

    ''' <summary>
    ''' Updates a claim type through Modify. An empty return means success.
    ''' </summary>
    Public Function Exp_Tipo_Reclamo_Update(ByVal pConexion As String, ByVal pDatos As TRegTipoReclamo) As String
        Dim Rta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New EXPRESS.TTipoReclamo(_Transaccion.Conexion)
                obj.Col = pDatos
                If Not obj.Modify Then Rta = obj.MSG_Error
            Else
                Rta = "Conexion invalid!"
            End If
        Catch ex As Exception
            Rta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Rta
    End Function

    ''' <summary>
    ''' Deletes a claim type identified by company id and a Long type id.
    ''' </summary>
    Public Function Exp_Tipo_Reclamo_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, pTipo_id As Long) As String
        Dim Rta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New EXPRESS.TTipoReclamo(_Transaccion.Conexion)
                obj.Col.Emp_id = pEmp_id
                obj.Col.Tipo_id = pTipo_id
                If Not obj.Remove Then Rta = obj.MSG_Error
            Else
                Rta = "Conexion invalid!"
            End If
        Catch ex As Exception
            Rta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Rta
    End Function

    ''' <summary>
    ''' Loads one claim type by company and type id. It returns Nothing on an invalid connection, a
    ''' missing row or an exception.
    ''' </summary>
    Public Function Exp_Tipo_Reclamo_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, pTipo_id As Long) As TRegTipoReclamo
        Dim pData As TRegTipoReclamo = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New EXPRESS.TTipoReclamo(_Transaccion.Conexion)
                obj.Col.Emp_id = pEmp_id
                obj.Col.Tipo_id = pTipo_id
                If obj.ListKey Then
                    pData = obj.Col
                End If
            End If
        Catch ex As Exception
            pData = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return pData
    End Function

    ''' <summary>
    ''' Lists claim types for pParam. Errors are wrapped with GenereDSError.
    ''' </summary>
    Public Function Exp_Tipo_Reclamo_List(ByVal pConexion As String, pParam As ParamFilter) As DataSet
        Dim pData As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New EXPRESS.TTipoReclamo(_Transaccion.Conexion)
                If obj.List(pParam) Then
                    pData = obj.Data
                Else
                    pData = GenereDSError(obj.MSG_Error)
                End If
            Else
                pData = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            pData = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return pData
    End Function
#End Region

#Region "ZONA"
    ''' <summary>
    ''' Inserts a zone and, like the claim-type insert, reports success as "ID:" plus the zone id
    ''' instead of an empty string.
    ''' </summary>
    Public Function Exp_Zona_Insert(ByVal pConexion As String, ByVal pDatos As TRegExp_Zona) As String
        Dim Rta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New EXPRESS.TExp_Zona(_Transaccion.Conexion)
                obj.Col = pDatos
                If Not obj.Insert Then
                    Rta = obj.MSG_Error
                Else
                    ' Zona_id is read back from Col after Insert. For example, a Col.Zona_id of 7
                    ' produces "ID:7", which the caller must recognise as success.
                    Rta = "ID:" & obj.Col.Zona_id
                End If
            Else
                Rta = "Conexion invalid!"
            End If
        Catch ex As Exception
            Rta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Rta
    End Function

    ''' <summary>
    ''' Updates a zone through Modify. The key comes from pDatos, and an empty return means success.
    ''' </summary>
    Public Function Exp_Zona_Update(ByVal pConexion As String, ByVal pDatos As TRegExp_Zona) As String
        Dim Rta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New EXPRESS.TExp_Zona(_Transaccion.Conexion)
                obj.Col = pDatos
                If Not obj.Modify Then Rta = obj.MSG_Error
            Else
                Rta = "Conexion invalid!"
            End If
        Catch ex As Exception
            Rta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Rta
    End Function

    ''' <summary>
    ''' Deletes a zone identified by company, call center and zone id. These are set on the object's
    ''' own Col before Remove, and an empty string means the removal succeeded.
    ''' </summary>
    Public Function Exp_Zona_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, pCC_id As Integer, pZona_id As Integer) As String
        Dim Rta As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New EXPRESS.TExp_Zona(_Transaccion.Conexion)
                obj.Col.Emp_Id = pEmp_Id
                obj.Col.CC_id = pCC_id
                obj.Col.Zona_id = pZona_id
                If Not obj.Remove Then Rta = obj.MSG_Error
            Else
                Rta = "Conexion invalid!"
            End If
        Catch ex As Exception
            Rta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Rta
    End Function

#End Region

#End Region

End Class
