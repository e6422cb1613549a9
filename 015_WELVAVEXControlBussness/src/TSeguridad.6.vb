' Exposes the security layer's operations (temporary and regular menu-option permissions, menus
' per user, the database echo, dashboard catalogs, login, the on-line log, offline branches and
' fingerprint matching) as thin methods over data-access objects. Most methods first call
' ValidarConexion with the caller's connection string, then build one Seguridad or Catalogos
' object on the shared _Transaccion.Conexion, call a single operation on it, and convert the
' outcome into an error string, a DataSet, a record, a list or a Boolean. Most methods close
' _Transaccion.Conexion just before returning, so each call stands on its own and no connection
' state is meant to carry from one call to the next. Failures come back as data rather than
' exceptions, except in Seguridad_Eco and in uncaught errors such as bad JSON.
Imports WELVAVEX.AccesoTablas
Imports Newtonsoft.Json

Partial Public Class TSeguridad
    Inherits TControlBusiness

#Region "SegMenuOpcionesXUsuaroTemporal"


    ''' <summary>
    ''' Writes all four key ids onto the data object's Col so that Remove targets that one
    ''' permission row. Returns an empty string on success, the object's MSG_Error when Remove
    ''' returns False, or fixed text when the connection string does not validate.
    ''' </summary>
    Public Function Seg_Menu_Opciones_XUsuario_Temporal_Delete(pConexion As String, pModulo_Id As Integer, pMenu_Id As Integer, pOpcion_Id As Integer, pUsuario_Id As Integer) As String
        Dim Mensaje As String = ""
        If ValidarConexion(pConexion) Then
            Dim mMenuOpcionesXUsuarioTemporal As New Seguridad.TSegMenuOpcionesXUsuaroTemporal(_Transaccion.Conexion)

            mMenuOpcionesXUsuarioTemporal.Col.Modulo_Id = pModulo_Id
            mMenuOpcionesXUsuarioTemporal.Col.Menu_Id = pMenu_Id
            mMenuOpcionesXUsuarioTemporal.Col.Opcion_Id = pOpcion_Id
            mMenuOpcionesXUsuarioTemporal.Col.Usuario_Id = pUsuario_Id

            If Not mMenuOpcionesXUsuarioTemporal.Remove Then
                Mensaje = mMenuOpcionesXUsuarioTemporal.MSG_Error
            End If
        Else
            Mensaje = "Conexion invalid!"
        End If
        ' Runs on both branches, so the shared connection is closed even when validation failed,
        ' whatever ValidarConexion left it in.
        _Transaccion.Conexion.Close()
        Return Mensaje
    End Function

    ''' <summary>
    ''' All four key ids are set before ListKey. After a successful lookup the module, menu and option
    ''' ids on Col are overwritten with the caller's values, so the returned record always echoes
    ''' the requested key. Returns Nothing when the connection is invalid or nothing is found.
    ''' </summary>
    Public Function Seg_Menu_Opciones_X_Usuario_Temporal_ListKey(pConexion As String, pModulo_Id As Integer, pMenu_Id As Integer, pOpcion_Id As Integer, pUsuario_Id As Integer) As TRegSegMenuOpcionesXUsuarioTemporal
        Dim Col As TRegSegMenuOpcionesXUsuarioTemporal = Nothing
        If ValidarConexion(pConexion) Then
            Dim mMenuOpcionesXUsuarioTemporal As New Seguridad.TSegMenuOpcionesXUsuaroTemporal(_Transaccion.Conexion)

            mMenuOpcionesXUsuarioTemporal.Col.Modulo_Id = pModulo_Id
            mMenuOpcionesXUsuarioTemporal.Col.Menu_Id = pMenu_Id
            mMenuOpcionesXUsuarioTemporal.Col.Opcion_Id = pOpcion_Id
            mMenuOpcionesXUsuarioTemporal.Col.Usuario_Id = pUsuario_Id
            ' When ListKey returns False, the local Col stays Nothing even though the data
            ' object's own Col still holds the requested ids, so a miss can't be mistaken for a
            ' hit.
            If mMenuOpcionesXUsuarioTemporal.ListKey Then
                mMenuOpcionesXUsuarioTemporal.Col.Modulo_Id = pModulo_Id
                mMenuOpcionesXUsuarioTemporal.Col.Menu_Id = pMenu_Id
                mMenuOpcionesXUsuarioTemporal.Col.Opcion_Id = pOpcion_Id
                mMenuOpcionesXUsuarioTemporal.Col.Usuario_Id = pUsuario_Id
                Col = mMenuOpcionesXUsuarioTemporal.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Return Col
    End Function

    ''' <summary>
    ''' Never hands back Nothing from its own branches: a failed List or an invalid connection
    ''' yields a DataSet built by GenereDSError from the message, so callers have to inspect the
    ''' DataSet to tell an error from real rows.
    ''' </summary>
    Public Function Seg_Menu_Opciones_X_Usuario_Temporal_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim ds As DataSet = Nothing
        If ValidarConexion(pConexion) Then
            Dim mMenuOpcionesXUsuarioTemporal As New Seguridad.TSegMenuOpcionesXUsuaroTemporal(_Transaccion.Conexion)

            If mMenuOpcionesXUsuarioTemporal.List(pParam) Then
                ds = mMenuOpcionesXUsuarioTemporal.Data
            Else
                ds = GenereDSError(mMenuOpcionesXUsuarioTemporal.MSG_Error)
            End If
        Else
            ds = GenereDSError("Conexion invalid!")
        End If
        _Transaccion.Conexion.Close()
        Return ds
    End Function


    ''' <summary>
    ''' Typed-list variant of the filtered read. An invalid connection gives Nothing with no error
    ''' text, unlike the DataSet variant above. On a valid connection the data object's Lista result
    ''' is passed through unchanged.
    ''' </summary>
    Public Function Seg_Menu_Opciones_X_Usuario_Temporal_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegSegMenuOpcionesXUsuarioTemporal)
        Dim mLista As List(Of TRegSegMenuOpcionesXUsuarioTemporal) = Nothing
        If ValidarConexion(pConexion) Then
            Dim mMenuOpcionesXUsuarioTemporal As New Seguridad.TSegMenuOpcionesXUsuaroTemporal(_Transaccion.Conexion)
            mLista = mMenuOpcionesXUsuarioTemporal.Lista(pParam)
        End If
        _Transaccion.Conexion.Close()
        Return mLista
    End Function

#End Region

#Region "MenuOpcionesXUsuario"
    ''' <summary>
    ''' Passes the module, menu, option and user ids and pWasChecked straight to
    ''' Actualizar_Menu_Opciones_x_Usuario. The invalid-connection text here is worded differently
    ''' from the other regions, so callers comparing message text can't rely on a single wording.
    ''' </summary>
    Public Function Seg_Actualizar_Menu_Opciones_x_Usuario(pConexion As String, pModuloId As Integer, pMenuID As Integer, pOpcionID As Integer, pUsuarioID As Integer, pWasChecked As Boolean) As String
        Dim Mensaje As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim oMenu_Opciones_x_Usuario As New Seguridad.TSegMenuOpcionesXUsuario(_Transaccion.Conexion)

                If Not oMenu_Opciones_x_Usuario.Actualizar_Menu_Opciones_x_Usuario(pModuloId, pMenuID, pOpcionID, pUsuarioID, pWasChecked) Then
                    Mensaje = oMenu_Opciones_x_Usuario.MSG_Error
                End If
            Else
                Mensaje = "Su Conexión es invalida."
            End If
        Catch ex As Exception
            Mensaje = ex.Message
        End Try

        _Transaccion.Conexion.Close()
        Return Mensaje
    End Function

    ''' <summary>
    ''' The data object is built before the connection is validated, so its constructor receives
    ''' _Transaccion.Conexion in whatever state it is at that moment. An invalid connection returns
    ''' Nothing.
    ''' </summary>
    Public Function Seg_Lista_Menu_Opciones_Usuario(pConexion As String, pUsuarioID As Integer, pMenuId As Integer) As DataTable
        Dim dt As DataTable = Nothing
        Dim oMenu_Opciones_x_Usuario As New Seguridad.TSegMenuOpcionesXUsuario(_Transaccion.Conexion)

        If ValidarConexion(pConexion) Then
            dt = oMenu_Opciones_x_Usuario.Lista(pUsuarioID, pMenuId)
        End If

        _Transaccion.Conexion.Close()
        Return dt
    End Function

    ''' <summary>
    ''' Reports only True or False: False covers both an invalid connection and a failed
    ''' Actualizar_Menu_Usuario, and no MSG_Error text reaches the caller. The whole DataTable is
    ''' handed over as is.
    ''' </summary>
    Public Function Seg_Actualizar_Menu_Usuario(pConexion As String, dt As DataTable) As Boolean
        Dim Resultado As Boolean = False

        If ValidarConexion(pConexion) Then
            Dim oMenuXusuario As New Seguridad.TSegMenuOpcionesXUsuario(_Transaccion.Conexion)

            If oMenuXusuario.Actualizar_Menu_Usuario(dt) Then
                Resultado = True
            End If
        End If

        _Transaccion.Conexion.Close()
        Return Resultado
    End Function

#End Region

#Region "SegMenuXUsuario"

    ''' <summary>
    ''' Returns the menus for one module and user as the data object's Lista gives them, or Nothing
    ''' when the connection does not validate.
    ''' </summary>
    Public Function Seg_Lista_Menu_X_Usuario(pConexion As String, pModulo_Id As Integer, pUsuario_Id As Integer) As DataTable
        Dim dt As DataTable = Nothing

        If ValidarConexion(pConexion) Then
            Dim oMenuXUsuario As New Seguridad.TSegMenuXUsuario(_Transaccion.Conexion)

            dt = oMenuXUsuario.Lista(pModulo_Id, pUsuario_Id)
        End If

        _Transaccion.Conexion.Close()
        Return dt
    End Function

#End Region

#Region "SegUsuario"

    ''' <summary>
    ''' Does not call ValidarConexion; ValidarEco runs on _Transaccion.Conexion as it already
    ''' stands. The method either returns True or throws; it never returns False.
    ''' </summary>
    Public Function Seguridad_Eco() As Boolean
        Try
            Dim objLogin As New Seguridad.TSegUsuario(_Transaccion.Conexion)

            If Not objLogin.ValidarEco() Then
                Throw New Exception("No se pudo obtener eco de la BD " & objLogin.MSG_Error)
            End If
            ' Closed here on success and again in the Catch on failure, so the connection is
            ' released on both outcomes.
            _Transaccion.Conexion.Close()
            Return True
        Catch ex As Exception
            _Transaccion.Conexion.Close()
            ' Rethrows a new Exception that carries only the message text, so the original
            ' exception type and stack trace do not reach the caller.
            Throw New Exception(ex.Message.ToString)
        End Try
    End Function

#End Region

#Region "Catalogos Dashboard"

    ''' <summary>
    ''' Each dashboard method in this region has the same shape: no connection validation, one
    ''' catalog object created inline on the shared connection, its list returned as is, and the
    ''' connection closed after the Try. The empty list created first is replaced either by the
    ''' catalog's result or, on any exception, by Nothing, so Nothing marks a failure rather than an
    ''' empty catalog.
    ''' </summary>
    Public Function SegHorario_ListaDashboard() As List(Of TRegSegHorarioDash)
        Dim ListaDatos As New List(Of TRegSegHorarioDash)

        Try

            ' The catalog object is not kept; only the list it returns survives the call.
            ListaDatos = (New Catalogos.TSegHorarioDash(_Transaccion.Conexion)).SegHorario_ListaDashboard()
        Catch ex As Exception
            ListaDatos = Nothing
        End Try

        _Transaccion.Conexion.Close()
        Return ListaDatos
    End Function

    ''' <summary>
    ''' Same pattern over the schedule-detail catalog; a caller that needs both schedules and
    ''' details makes two calls, and each closes the connection.
    ''' </summary>
    Public Function SegHorarioDetalle_ListaDashboard() As List(Of TRegSegHorarioDetalleDash)
        Dim ListaDatos As New List(Of TRegSegHorarioDetalleDash)

        Try

            ListaDatos = (New Catalogos.TSegHorarioDetalleDash(_Transaccion.Conexion)).SegHorarioDetalle_ListaDashboard()
        Catch ex As Exception
            ListaDatos = Nothing
        End Try

        _Transaccion.Conexion.Close()
        Return ListaDatos
    End Function

    ''' <summary>
    ''' Module catalog for the dashboard; an exception inside the catalog read is swallowed and
    ''' shows up only as a Nothing result.
    ''' </summary>
    Public Function SegModulo_ListaDashboard() As List(Of TRegSegModuloDash)
        Dim ListaDatos As New List(Of TRegSegModuloDash)

        Try

            ListaDatos = (New Catalogos.TSegModuloDash(_Transaccion.Conexion)).SegModulo_ListaDashboard()
        Catch ex As Exception
            ListaDatos = Nothing
        End Try

        _Transaccion.Conexion.Close()
        Return ListaDatos
    End Function

    ''' <summary>
    ''' Menu catalog; same Nothing-on-exception rule as the other dashboard reads.
    ''' </summary>
    Public Function SegMenu_ListaDashboard() As List(Of TRegSegMenuDash)
        Dim ListaDatos As New List(Of TRegSegMenuDash)

        Try

            ListaDatos = (New Catalogos.TSegMenuDash(_Transaccion.Conexion)).SegMenu_ListaDashboard()
        Catch ex As Exception
            ListaDatos = Nothing
        End Try

        _Transaccion.Conexion.Close()
        Return ListaDatos
    End Function

    Public Function SegRol_ListaDashboard() As List(Of TRegSegRolDash)
        Dim ListaDatos As New List(Of TRegSegRolDash)

        Try

            ListaDatos = (New Catalogos.TSegRolDash(_Transaccion.Conexion)).SegRol_ListaDashboard()
        Catch ex As Exception
            ListaDatos = Nothing
        End Try

        _Transaccion.Conexion.Close()
        Return ListaDatos
    End Function

    ''' <summary>
    ''' User catalog for the dashboard; its record type is TRegUsuarioDash, not named like the other
    ''' Seg record types.
    ''' </summary>
    Public Function SegUsuario_ListaDashboard() As List(Of TRegUsuarioDash)
        Dim ListaDatos As New List(Of TRegUsuarioDash)

        Try

            ListaDatos = (New Catalogos.TSegUsuarioDash(_Transaccion.Conexion)).SegUsuario_ListaDashboard()
        Catch ex As Exception
            ListaDatos = Nothing
        End Try

        _Transaccion.Conexion.Close()
        Return ListaDatos
    End Function

    Public Function SegHorarioXUsuario_ListaDashboard() As List(Of TRegSegHorarioXUsuarioDash)
        Dim ListaDatos As New List(Of TRegSegHorarioXUsuarioDash)

        Try

            ListaDatos = (New Catalogos.TSegHorarioXUsuarioDash(_Transaccion.Conexion)).SegHorarioXUsuario_ListaDashboard()
        Catch ex As Exception
            ListaDatos = Nothing
        End Try

        _Transaccion.Conexion.Close()
        Return ListaDatos
    End Function

    ''' <summary>
    ''' The company-by-role, company-by-user, branch-by-role, branch-by-user, menu-by-role and
    ''' menu-by-user readers below repeat the same pattern, each with its own catalog class and
    ''' record type.
    ''' </summary>
    Public Function SegEmpresaXRol_ListaDashboard() As List(Of TRegSegEmpresaXRolDash)
        Dim ListaDatos As New List(Of TRegSegEmpresaXRolDash)

        Try

            ListaDatos = (New Catalogos.TSegEmpresaXRolDash(_Transaccion.Conexion)).SegEmpresaXRol_ListaDashboard()
        Catch ex As Exception
            ListaDatos = Nothing
        End Try

        _Transaccion.Conexion.Close()
        Return ListaDatos
    End Function

    Public Function SegEmpresaXUsuario_ListaDashboard() As List(Of TRegSegEmpresaXUsuarioDash)
        Dim ListaDatos As New List(Of TRegSegEmpresaXUsuarioDash)

        Try

            ListaDatos = (New Catalogos.TSegEmpresaXUsuarioDash(_Transaccion.Conexion)).SegEmpresaXUsuario_ListaDashboard()
        Catch ex As Exception
            ListaDatos = Nothing
        End Try

        _Transaccion.Conexion.Close()
        Return ListaDatos
    End Function

    Public Function SegSucursalXRol_ListaDashboard() As List(Of TRegSegSucursalXRolDash)
        Dim ListaDatos As New List(Of TRegSegSucursalXRolDash)

        Try

            ListaDatos = (New Catalogos.TSegSucursalXRolDash(_Transaccion.Conexion)).SegSucursalXRol_ListaDashboard()
        Catch ex As Exception
            ListaDatos = Nothing
        End Try

        _Transaccion.Conexion.Close()
        Return ListaDatos
    End Function

    Public Function SegSucursalXUsuario_ListaDashboard() As List(Of TRegSegSucursalXUsuarioDash)
        Dim ListaDatos As New List(Of TRegSegSucursalXUsuarioDash)

        Try

            ListaDatos = (New Catalogos.TSegSucursalXUsuarioDash(_Transaccion.Conexion)).SegSucursalXUsuario_ListaDashboard()
        Catch ex As Exception
            ListaDatos = Nothing
        End Try

        _Transaccion.Conexion.Close()
        Return ListaDatos
    End Function

    Public Function SegMenuXRol_ListaDashboard() As List(Of TRegSegMenuXRolDash)
        Dim ListaDatos As New List(Of TRegSegMenuXRolDash)

        Try

            ListaDatos = (New Catalogos.TSegMenuXRolDash(_Transaccion.Conexion)).SegMenuXRol_ListaDashboard()
        Catch ex As Exception
            ListaDatos = Nothing
        End Try

        _Transaccion.Conexion.Close()
        Return ListaDatos
    End Function

    ''' <summary>
    ''' Last dashboard reader; like the rest it gives no error text, so the cause of a Nothing
    ''' result can't be recovered here.
    ''' </summary>
    Public Function SegMenuXUsuario_ListaDashboard() As List(Of TRegSegMenuXUsuarioDash)
        Dim ListaDatos As New List(Of TRegSegMenuXUsuarioDash)

        Try

            ListaDatos = (New Catalogos.TSegMenuXUsuarioDash(_Transaccion.Conexion)).SegMenuXUsuario_ListaDashboard()
        Catch ex As Exception
            ListaDatos = Nothing
        End Try

        _Transaccion.Conexion.Close()
        Return ListaDatos
    End Function

#End Region

#Region "Login"

    ''' <summary>
    ''' Does not validate a connection string; Login runs on the shared connection with only the
    ''' module id. Returns the loaded user record when Login returns True, otherwise Nothing with no
    ''' error text.
    ''' </summary>
    Public Function Seg_Usuario_Login(pModulo_Id As Integer) As TRegSegUsuario
        Dim pUsuario As TRegSegUsuario = Nothing

        Dim objLogin As New Seguridad.TSegUsuario(_Transaccion.Conexion)

        If objLogin.Login(pModulo_Id) Then
            pUsuario = objLogin.Col
        End If

        ' pUsuario already holds Col, so clearing objLogin does not clear the returned value.
        objLogin = Nothing
        _Transaccion.Conexion.Close()
        Return pUsuario
    End Function

#End Region

#Region "Bitacora On-Line"

    ''' <summary>
    ''' Copies the record, the PVOffLine value and the ActivarBitacora flag onto the data object
    ''' before Insertar_BitacoraOnLine runs, because that call takes no arguments. The string
    ''' returned here is filled only on the invalid-connection branch; nothing from the insert call
    ''' is read.
    ''' </summary>
    Public Function Bitacora_OnLine_Insert(pConexion As String, pDatos As TRegPVBitacoraOnLine, pPVOffLine As Integer, pActivar_Bitacora As Boolean) As String
        Dim Mensaje As String = ""


        If ValidarConexion(pConexion) Then
            Dim mPVBitacoraOnLine As New Seguridad.TPVBitacoraOnLine(_Transaccion.Conexion)
            mPVBitacoraOnLine.Col = pDatos
            mPVBitacoraOnLine.PVOffLine = pPVOffLine
            mPVBitacoraOnLine.ActivarBitacora = pActivar_Bitacora

            mPVBitacoraOnLine.Insertar_BitacoraOnLine()

        Else
            Mensaje = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return Mensaje
    End Function

    ''' <summary>
    ''' Modify works from the DataSet assigned to Data rather than from Col, so the rows to change
    ''' have to be inside pDatos.
    ''' </summary>
    Public Function Bitacora_OnLine_Update(pConexion As String, pDatos As DataSet) As String
        Dim Mensaje As String = ""
        If ValidarConexion(pConexion) Then
            Dim mPVBitacoraOnLine As New Seguridad.TPVBitacoraOnLine(_Transaccion.Conexion)
            mPVBitacoraOnLine.Data = pDatos
            If Not mPVBitacoraOnLine.Modify Then
                Mensaje = mPVBitacoraOnLine.MSG_Error
            End If
            mPVBitacoraOnLine = Nothing
        Else
            Mensaje = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return Mensaje
    End Function

    ''' <summary>
    ''' No key is set before Remove, so which log rows it removes is decided entirely inside
    ''' TPVBitacoraOnLine.
    ''' </summary>
    Public Function Bitacora_OnLine_Delete(pConexion As String) As String
        Dim Mensaje As String = ""
        If ValidarConexion(pConexion) Then
            Dim mPVBitacoraOnLine As New Seguridad.TPVBitacoraOnLine(_Transaccion.Conexion)
            If Not mPVBitacoraOnLine.Remove Then
                Mensaje = mPVBitacoraOnLine.MSG_Error
            End If
            mPVBitacoraOnLine = Nothing
        Else
            Mensaje = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return Mensaje
    End Function

    ''' <summary>
    ''' Looks a log record up by company, branch and till ids. Unlike the temporary-permission
    ''' lookup, the key is not rewritten after ListKey, so the record carries exactly what ListKey
    ''' loaded.
    ''' </summary>
    Public Function Bitacora_OnLine_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer) As TRegPVBitacoraOnLine
        Dim Col As TRegPVBitacoraOnLine = Nothing
        If ValidarConexion(pConexion) Then
            Dim mPVBitacoraOnLine As New Seguridad.TPVBitacoraOnLine(_Transaccion.Conexion)
            mPVBitacoraOnLine.Col.Emp_id = pEmp_Id
            mPVBitacoraOnLine.Col.Suc_id = pSuc_Id
            mPVBitacoraOnLine.Col.Caja_id = pCaja_Id
            If mPVBitacoraOnLine.ListKey Then
                Col = mPVBitacoraOnLine.Col
            End If
            mPVBitacoraOnLine = Nothing
        End If
        _Transaccion.Conexion.Close()
        Return Col
    End Function

    Public Function Bitacora_OnLine_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim ds As DataSet = Nothing
        If ValidarConexion(pConexion) Then
            Dim mPVBitacoraOnLine As New Seguridad.TPVBitacoraOnLine(_Transaccion.Conexion)
            If mPVBitacoraOnLine.List(pParam) Then
                ds = mPVBitacoraOnLine.Data
            Else
                ds = GenereDSError(mPVBitacoraOnLine.MSG_Error)
            End If
            mPVBitacoraOnLine = Nothing
        Else
            ' This branch's error text carries accents that the other regions' invalid-connection
            ' messages do not.
            ds = GenereDSError("Conexión inválida!")
        End If
        _Transaccion.Conexion.Close()
        Return ds
    End Function

#End Region

#Region "Sucursal OffLine"

    ''' <summary>
    ''' The caller's record replaces Col whole, so every field Insert uses has to be set in pDatos.
    ''' </summary>
    Public Function Sucursal_OffLine_Insert(pConexion As String, pDatos As TRegSucursalOffLine) As String
        Dim Mensaje As String = ""
        If ValidarConexion(pConexion) Then
            Dim mSegSucursalOffLine As New Seguridad.TSucursalOffLine(_Transaccion.Conexion)
            mSegSucursalOffLine.Col = pDatos
            If Not mSegSucursalOffLine.Insert Then
                Mensaje = mSegSucursalOffLine.MSG_Error
            End If
        Else
            Mensaje = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return Mensaje
    End Function

    ''' <summary>
    ''' Modify works from the record assigned to Col, so the company and branch ids in pDatos decide
    ''' which row is updated.
    ''' </summary>
    Public Function Sucursal_OffLine_Update(pConexion As String, pDatos As TRegSucursalOffLine) As String
        Dim Mensaje As String = ""
        If ValidarConexion(pConexion) Then
            Dim mSegSucursalOffLine As New Seguridad.TSucursalOffLine(_Transaccion.Conexion)
            mSegSucursalOffLine.Col = pDatos
            If Not mSegSucursalOffLine.Modify Then
                Mensaje = mSegSucursalOffLine.MSG_Error
            End If
        Else
            Mensaje = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return Mensaje
    End Function

    ''' <summary>
    ''' Deletes by the two-part key company id plus branch id; no other field of Col is set before
    ''' Remove.
    ''' </summary>
    Public Function Sucursal_OffLine_Delete(pConexion As String, pEmp_id As Integer, pSuc_id As Integer) As String
        Dim Mensaje As String = ""
        If ValidarConexion(pConexion) Then
            Dim mSegSucursalOffLine As New Seguridad.TSucursalOffLine(_Transaccion.Conexion)
            mSegSucursalOffLine.Col.Emp_id = pEmp_id
            mSegSucursalOffLine.Col.Suc_id = pSuc_id
            If Not mSegSucursalOffLine.Remove Then
                Mensaje = mSegSucursalOffLine.MSG_Error
            End If
        Else
            Mensaje = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return Mensaje
    End Function

    ''' <summary>
    ''' Returns the record for the company and branch pair, or Nothing when the connection is
    ''' invalid or ListKey returns False.
    ''' </summary>
    Public Function Sucursal_OffLine_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer) As TRegSucursalOffLine
        Dim Col As TRegSucursalOffLine = Nothing
        If ValidarConexion(pConexion) Then
            Dim mSegSucursalOffLine As New Seguridad.TSucursalOffLine(_Transaccion.Conexion)
            mSegSucursalOffLine.Col.Emp_id = pEmp_id
            mSegSucursalOffLine.Col.Suc_id = pSuc_id
            If mSegSucursalOffLine.ListKey Then
                Col = mSegSucursalOffLine.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Return Col
    End Function

    Public Function Sucursal_OffLine_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim ds As DataSet = Nothing
        If ValidarConexion(pConexion) Then
            Dim mTipoTransaccion As New Seguridad.TSucursalOffLine(_Transaccion.Conexion)
            If mTipoTransaccion.List(pParam) Then
                ds = mTipoTransaccion.Data
            Else
                ds = GenereDSError(mTipoTransaccion.MSG_Error)
            End If
        Else
            ds = GenereDSError("Conexion invalid!")
        End If
        _Transaccion.Conexion.Close()
        Return ds
    End Function

    ''' <summary>
    ''' Returns False both when the connection does not validate and when ConsultaSucursalOffline
    ''' answers False, so callers can't tell these two cases apart.
    ''' </summary>
    Public Function ConsultaSucursalOffline(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer) As Boolean
        Dim mResultado As Boolean = False
        If ValidarConexion(pConexion) Then
            Dim mSucursalOffLine As New Seguridad.TSucursalOffLine(_Transaccion.Conexion)

            mResultado = mSucursalOffLine.ConsultaSucursalOffline(pEmp_Id, pSuc_Id)
        End If
        _Transaccion.Conexion.Close()
        Return mResultado
    End Function

#End Region

    ''' <summary>
    ''' Resultado is 1 for a match, 0 for no match and 2 for any exception, with ex.ToString() in
    ''' Mensaje. Reader types 1 and 2 compare pHuella2 in TSegHuellaDigital against the full user
    ''' list; type 3 sends the bytes from pHuella to the query helper, which returns only the
    ''' matching rows. For any other reader type, neither branch runs and the record comes back with
    ''' Resultado 0 and no message set by this method.
    ''' </summary>
    Public Function Seg_Usuario_Valida_Huella(ByVal pConexion As String, ByVal pHandleToInt32 As Integer, ByVal pTipoLector As Integer, ByVal pHuella2 As String, Optional pHuella As String = "") As TRegHuellaDigital
        Dim pRegHuellaDigital As New TRegHuellaDigital
        Dim mDS As DataSet

        pRegHuellaDigital.Resultado = 0

        Try
            ' The TSegHuellaDigital object is built only for reader types 1 and 2, from the handle
            ' and the reader type.
            If pTipoLector = 1 Or pTipoLector = 2 Then
                Dim oHuella As New Seguridad.TSegHuellaDigital(pHandleToInt32, pTipoLector)
                mDS = Seg_Usuario_Lista_Usuarios_Huella(pConexion)
                If Not IsNothing(mDS) Then
                    If mDS.Tables(0).Rows.Count > 0 Then
                        ' Matches against user records using the right hand and the fixed values
                        ' 10, 235 and 110. On a match, the message and login come from the
                        ' comparer object rather than from the DataSet.
                        If oHuella.Valida_Huella(mDS, WELVAVEX.Seguridad.TSegHuellaDigital.TTipoControles.Usuario, WELVAVEX.Seguridad.TSegHuellaDigital.TipoMano.derecha, 10, 235, 110, pHuella2) Then
                            pRegHuellaDigital.Mensaje = oHuella.Mensaje
                            pRegHuellaDigital.Login = oHuella.Login
                            pRegHuellaDigital.Resultado = 1
                        Else
                            pRegHuellaDigital.Mensaje = "Usuario No Encontrado"
                            pRegHuellaDigital.Login = ""
                            pRegHuellaDigital.Resultado = 0
                        End If
                    Else
                        ' An empty user table and a Nothing DataSet both throw, and the Catch
                        ' turns that into Resultado 2, so having no users is reported as an error,
                        ' not as "not found".
                        Throw New Exception("No existen usuarios por lo tanto no es posible comparar huellas.")
                    End If
                Else
                    Throw New Exception("No existen usuarios por lo tanto no es posible comparar huellas.")
                End If
            End If

            If pTipoLector = 3 Then
                ' Type 3 reads only pHuella, which must be JSON text that Json.NET can read as
                ' Byte(); types 1 and 2 read only pHuella2.
                Dim mHuella As Byte() = JsonConvert.DeserializeObject(pHuella, GetType(Byte()))
                Dim mDTHuellas As DataSet = Seg_Usuario_Valida_Usuarios_Huella(pConexion, mHuella)
                Dim mRow As DataRow
                If Not IsNothing(mDTHuellas) Then
                    If mDTHuellas.Tables(0).Rows.Count > 0 Then
                        ' Each row overwrites the same fields, so when several rows match, the
                        ' last one wins: rows for users A then B return B's Nombre, Login and ID.
                        ' ID comes from the row's "ID" column as text.
                        For index = 0 To mDTHuellas.Tables(0).Rows.Count - 1
                            mRow = mDTHuellas.Tables(0).Rows(index)
                            pRegHuellaDigital.Mensaje = mRow("Nombre").ToString()
                            pRegHuellaDigital.Login = mRow("Login").ToString()
                            pRegHuellaDigital.ID = mRow("ID").ToString()
                            pRegHuellaDigital.Resultado = 1
                        Next
                    Else
                        pRegHuellaDigital.Mensaje = "Usuario No Encontrado"
                        pRegHuellaDigital.Login = ""
                        pRegHuellaDigital.Resultado = 0
                    End If
                Else
                    ' A Nothing result from the query helper is treated as an error (Resultado 2),
                    ' while an empty table is a plain "not found" with Resultado 0.
                    Throw New Exception("No existen usuarios por lo tanto no es posible comparar huellas.")
                End If
            End If
        Catch ex As Exception
            pRegHuellaDigital.Mensaje = ex.ToString()
            pRegHuellaDigital.Login = ""
            pRegHuellaDigital.Resultado = 2
        End Try

        Return pRegHuellaDigital
    End Function

    ''' <summary>
    ''' Employee variant of the match. There is no reader-type branch: any pTipoLector goes straight
    ''' to the TSegHuellaDigital constructor, and the employees come from
    ''' TEmpleado.Lista_Empleados_Huella on the shared connection rather than from a validated
    ''' connection string.
    ''' </summary>
    Public Function Empleado_Valida_Huella(ByVal pConexion As String, ByVal pHandleToInt32 As Integer, ByVal pTipoLector As Integer, ByVal pHuella2 As String, Optional pHuella As String = "") As TRegHuellaDigital
        Dim pRegHuellaDigital As New TRegHuellaDigital

        pRegHuellaDigital.Resultado = 0

        Try
            Dim oHuella As New Seguridad.TSegHuellaDigital(pHandleToInt32, pTipoLector)
            Dim oEmpl As New Catalogos.TEmpleado(_Transaccion.Conexion)
            ' Lista_Empleados_Huella reports success as a Boolean and leaves the rows in Data,
            ' which is why Data is checked only after it returns True.
            If oEmpl.Lista_Empleados_Huella Then
                If Not IsNothing(oEmpl.Data) Then
                    If oEmpl.Data.Tables(0).Rows.Count > 0 Then
                        If oHuella.Valida_Huella(oEmpl.Data, WELVAVEX.Seguridad.TSegHuellaDigital.TTipoControles.Empleado, WELVAVEX.Seguridad.TSegHuellaDigital.TipoMano.derecha, 10, 235, 110, pHuella2) Then
                            pRegHuellaDigital.Mensaje = oHuella.Mensaje
                            pRegHuellaDigital.Login = oHuella.Login
                            pRegHuellaDigital.Resultado = 1
                        Else
                            pRegHuellaDigital.Mensaje = "Empleado No Encontrado"
                            pRegHuellaDigital.Login = ""
                            pRegHuellaDigital.Resultado = 0
                        End If
                    Else
                        Throw New Exception("No existen empleados por lo tanto no es posible comparar huellas.")
                    End If
                Else
                    Throw New Exception("No existen empleados por lo tanto no es posible comparar huellas.")
                End If
            Else
                ' A failed employee load is turned into an exception carrying MSG_Error, so it
                ' surfaces as Resultado 2 like the empty-list cases.
                Throw New Exception(oEmpl.MSG_Error)
            End If

        Catch ex As Exception
            pRegHuellaDigital.Mensaje = ex.ToString()
            pRegHuellaDigital.Login = ""
            pRegHuellaDigital.Resultado = 2
        End Try

        ' Reached on every path because the Catch handles all exceptions, so the connection is
        ' closed whether or not a match was found.
        _Transaccion.Conexion.Close()
        Return pRegHuellaDigital
    End Function

    ''' <summary>
    ''' pHuellaD is JSON for a whole TRegHuellaDigital and is deserialized before the update. A
    ''' deserialization error is not caught here and reaches the caller. Returns an empty string on
    ''' success or the update's MSG_Error.
    ''' </summary>
    Public Function Seg_Usuario_Actualiza_Huellas(ByVal pConexion As String, pHuellaD As String) As String
        Dim Mensaje As String = ""
        If ValidarConexion(pConexion) Then
            Dim mUsuario As New Seguridad.TSegUsuario(_Transaccion.Conexion)

            Dim mHuella As TRegHuellaDigital = JsonConvert.DeserializeObject(pHuellaD, GetType(TRegHuellaDigital))

            If Not mUsuario.Actualizar_Usuario_Huellas(mHuella) Then
                Mensaje = mUsuario.MSG_Error
            End If
        Else
            Mensaje = "Conexion invalida!"
        End If
        _Transaccion.Conexion.Close()
        Return Mensaje
    End Function

    ''' <summary>
    ''' Same flow as the user version, but Actualizar_Empleado_Huellas is called on a TSegUsuario
    ''' object, so employee fingerprints are also stored through the user data class.
    ''' </summary>
    Public Function Seg_Empleado_Actualiza_Huellas(ByVal pConexion As String, pHuellaD As String) As String
        Dim Mensaje As String = ""
        If ValidarConexion(pConexion) Then
            Dim mUsuario As New Seguridad.TSegUsuario(_Transaccion.Conexion)

            Dim mHuella As TRegHuellaDigital = JsonConvert.DeserializeObject(pHuellaD, GetType(TRegHuellaDigital))

            If Not mUsuario.Actualizar_Empleado_Huellas(mHuella) Then
                Mensaje = mUsuario.MSG_Error
            End If
        Else
            Mensaje = "Conexion invalida!"
        End If
        _Transaccion.Conexion.Close()
        Return Mensaje
    End Function

End Class
