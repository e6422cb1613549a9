' Exposes security operations as thin wrappers over table objects: menu option permissions per
' role and user, menu access validation, favourite menus, login and two-factor codes, the role
' change log, and roles with their locations. Most methods pass the connection name to
' ValidarConexion, build one table object on the shared _Transaccion.Conexion, make a single call
' on it, and turn the outcome into a return value. A failed DataSet call returns a GenereDSError
' set, a String result is empty on success or holds error text, and a record lookup returns
' Nothing. The LDCODE login and two-factor methods skip ValidarConexion and use the connection as
' it already stands. Each method closes the shared connection before it returns.
Imports WELVAVEX.Seguridad
Imports Welvavex.Parametros
Imports WELVAVEX.AccesoTablas


Partial Public Class TSeguridad
    Inherits TControlBusiness

#Region "Menu Opciones"

    ''' <summary>
    ''' Sets the pattern for the DataSet methods that follow. The table object is built only when
    ''' ValidarConexion accepts pConexion. A True result from the list call means obj.Data holds the
    ''' rows. A False result becomes a one-off error DataSet built from obj.MSG_Error. Callers
    ''' therefore always get a DataSet back on these paths and must inspect it for the error form.
    ''' </summary>
    Public Function Seg_Menu_Opciones_List_ConPermisos_x_Rol(pConexion As String, pModulo_Id As Integer, pRol_Id As Integer, pUsuarioID As Integer) As DataSet
        Dim ds As DataSet = Nothing
        If Me.ValidarConexion(pConexion) Then
            Dim obj As New TSegMenuOpciones(_Transaccion.Conexion)
            If obj.List_ConPermisos_x_Rol(pModulo_Id, pRol_Id, pUsuarioID) Then
                ds = obj.Data
            Else
                ds = GenereDSError(obj.MSG_Error)
            End If
        Else
            ' The invalid-connection text varies across this class: "Conexion invalid!", "Conexión
            ' incorrecta" and "Conexión inválida" all appear. Code that matches on message text
            ' must allow for all three.
            ds = GenereDSError("Conexion invalid!")
        End If
        _Transaccion.Conexion.Close()
        Return ds

    End Function

    ''' <summary>
    ''' Same gate-call-convert flow, but on TSegMenu rather than TSegMenuOpciones. The module and
    ''' menu ids go straight to the table method.
    ''' </summary>
    Public Function Seg_Lista_Menu_Usuarios(pConexion As String, pModulo_Id As Integer, pMenu_Id As Integer) As DataSet
        Dim ds As DataSet = Nothing
        If Me.ValidarConexion(pConexion) Then
            Dim obj As New TSegMenu(_Transaccion.Conexion)
            If obj.Seg_Lista_Menu_Usuarios(pModulo_Id, pMenu_Id) Then
                ds = obj.Data
            Else
                ds = GenereDSError(obj.MSG_Error)
            End If
        Else
            ds = GenereDSError("Conexion invalid!")
        End If
        _Transaccion.Conexion.Close()
        Return ds
    End Function

    ''' <summary>
    ''' Adds the option id to the module and menu ids used by the previous method. Otherwise it has
    ''' the same flow and the same error DataSet on failure.
    ''' </summary>
    Public Function Seg_Lista_Menu_Opciones_Usuarios(pConexion As String, pModulo_Id As Integer, pMenu_Id As Integer, pOpcion_Id As Integer) As DataSet
        Dim ds As DataSet = Nothing
        If Me.ValidarConexion(pConexion) Then
            Dim obj As New TSegMenuOpciones(_Transaccion.Conexion)
            If obj.Seg_Lista_Menu_Opciones_Usuarios(pModulo_Id, pMenu_Id, pOpcion_Id) Then
                ds = obj.Data
            Else
                ds = GenereDSError(obj.MSG_Error)
            End If
        Else
            ds = GenereDSError("Conexion invalid!")
        End If
        _Transaccion.Conexion.Close()
        Return ds
    End Function

    ''' <summary>
    ''' Passes both a role id and a user id. The sibling below passes only the module and user ids.
    ''' </summary>
    Public Function Seg_Menu_Opciones_List_ConPermisos_x_Usuario(pConexion As String, pModulo_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As DataSet
        Dim ds As DataSet = Nothing
        If Me.ValidarConexion(pConexion) Then
            Dim obj As New TSegMenuOpciones(_Transaccion.Conexion)
            If obj.List_ConPermisos_x_Usuario(pModulo_Id, pRol_Id, pUsuario_Id) Then
                ds = obj.Data
            Else
                ds = GenereDSError(obj.MSG_Error)
            End If
        Else
            ds = GenereDSError("Conexion invalid!")
        End If
        _Transaccion.Conexion.Close()
        Return ds
    End Function

    ''' <summary>
    ''' Uses the user-based list that takes no role id. Only the module and user ids reach
    ''' List_ConPermisos_x_Usuario_Sin_Rol.
    ''' </summary>
    Public Function Seg_Menu_Opciones_List_ConPermisos_x_Usuario_Sin_Rol(pConexion As String, pModulo_Id As Integer, pUsuario_Id As Integer) As DataSet
        Dim ds As DataSet = Nothing
        If Me.ValidarConexion(pConexion) Then
            Dim obj As New TSegMenuOpciones(_Transaccion.Conexion)

            Dim _Pais As String = "Costa Rica"
            Dim _ParamSeg As New TParametrosSeguridad(_Transaccion.Conexion)
            If _ParamSeg.ListKey Then
                _Pais = _ParamSeg.Col.Pais
            End If

            ' Only the outcome of this call decides what is returned. The result is either the
            ' option rows or an error DataSet.
            If obj.List_ConPermisos_x_Usuario_Sin_Rol(pModulo_Id, pUsuario_Id) Then
                ds = obj.Data
            Else
                ds = GenereDSError(obj.MSG_Error)
            End If
        Else
            ds = GenereDSError("Conexion invalid!")
        End If
        _Transaccion.Conexion.Close()
        Return ds
    End Function

    ''' <summary>
    ''' This is the only method in the menu-options region wrapped in Try. An exception raised while
    ''' listing still produces a DataSet for the caller instead of propagating.
    ''' </summary>
    Public Function Seg_Menu_List_Permisos_Rol_Con_OpcionID(pConexion As String, pModulo_Id As Integer, pRol_Id As Integer) As DataSet
        Dim ds As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim obj As New TSegMenuOpciones(_Transaccion.Conexion)
                If obj.List_Permisos_Rol_Con_OpcionID(pModulo_Id, pRol_Id) Then
                    ds = obj.Data
                Else
                    ds = GenereDSError(obj.MSG_Error)
                End If
            Else
                ds = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            ' An exception here yields an error DataSet carrying its message, like the other error
            ' paths. The Close below sits outside the Try and still runs after the exception.
            ds = GenereDSError(ex.Message)
        End Try
        _Transaccion.Conexion.Close()
        Return ds
    End Function

    ''' <summary>
    ''' Returns an empty string on success and the table object's error text otherwise. Only the
    ''' first table of pDatos is handed on. A DataSet with no tables makes Tables(0) throw before
    ''' the insert is attempted.
    ''' </summary>
    Public Function Seg_Menu_Opciones_Insert_Permisos_x_Rol(pConexion As String, pDatos As DataSet) As String
        Dim pResp As String = ""
        If Me.ValidarConexion(pConexion) Then
            Dim obj As New TSegMenuOpciones(_Transaccion.Conexion)
            If Not obj.Insert_Menu_Opciones_x_Rol(pDatos.Tables(0)) Then
                pResp = obj.MSG_Error
            End If
        Else
            pResp = "Conexión incorrecta"
        End If
        _Transaccion.Conexion.Close()
        Return pResp
    End Function

    ''' <summary>
    ''' Takes the tables directly, not inside a DataSet. It first gathers two inputs from other
    ''' table objects that share the same connection: the users linked to pRol_id, and the security
    ''' parameter flag. All four values then go into one insert call.
    ''' </summary>
    Public Function Seg_Menu_Opciones_Insert_Permisos_x_Rol_Heredado(pConexion As String, pDatos As DataTable, pDatosEliminar As DataTable, pRol_id As Integer) As String
        Dim pResp As String = ""
        If Me.ValidarConexion(pConexion) Then
            Dim obj As New TSegMenuOpciones(_Transaccion.Conexion)

            Dim _RegSegUsuarioXRol As New TSegUsuarioXRol(_Transaccion.Conexion)
            Dim _ParamSeguridad As New TParametrosSeguridad(_Transaccion.Conexion)
            ' The list is built before the insert so that the insert can receive the role's
            ' current users along with the rows to add and the rows to remove.
            Dim _UsuariosAsociadosRol As List(Of TRegSegUsuarioXRol) = _RegSegUsuarioXRol.ListaXRol(pRol_id)

            _ParamSeguridad.ListKey()
            ' The flag is read from Col after ListKey and decides, inside the insert, whether user
            ' permissions follow the role's. Its value is taken whatever ListKey returned.
            Dim _Heredar_Permisos_Usuarios As Boolean = _ParamSeguridad.Col.Heredar_Permisos_Usuarios_Rol

            If Not obj.Insert_Menu_Opciones_x_Rol_Heredado(pDatos, pDatosEliminar, _UsuariosAsociadosRol, _Heredar_Permisos_Usuarios) Then
                pResp = obj.MSG_Error
            End If
        Else
            pResp = "Conexión incorrecta"
        End If
        _Transaccion.Conexion.Close()
        Return pResp
    End Function

    ''' <summary>
    ''' Same shape as the role insert, but it calls the update operation on the first table of
    ''' pDatos.
    ''' </summary>
    Public Function Seg_Menu_Opciones_Actualizar_Permisos_x_Rol(pConexion As String, pDatos As DataSet) As String
        Dim pResp As String = ""
        If Me.ValidarConexion(pConexion) Then
            Dim obj As New TSegMenuOpciones(_Transaccion.Conexion)
            If Not obj.Actualizar_Menu_Opciones_x_Rol(pDatos.Tables(0)) Then
                pResp = obj.MSG_Error
            End If
        Else
            pResp = "Conexión incorrecta"
        End If
        _Transaccion.Conexion.Close()
        Return pResp
    End Function

    ''' <summary>
    ''' The optional module and user ids default to 0, and that 0 is passed through unchanged when a
    ''' caller omits them.
    ''' </summary>
    Public Function Seg_Menu_Opciones_Insert_Permisos_x_Usuario(pConexion As String, pDatos As DataSet, Optional pModulo_Id As Integer = 0, Optional pUsuario_Id As Integer = 0) As String
        Dim pResp As String = ""
        If Me.ValidarConexion(pConexion) Then
            Dim obj As New TSegMenuOpciones(_Transaccion.Conexion)
            If Not obj.Insert_Opciones_Menu_x_Usuario(pDatos.Tables(0), pModulo_Id, pUsuario_Id) Then
                pResp = obj.MSG_Error
            End If
        Else
            pResp = "Conexión incorrecta"
        End If
        _Transaccion.Conexion.Close()
        Return pResp
    End Function

#End Region

#Region "Validar Acceso Menu"

    ''' <summary>
    ''' The module filter is handed to the table object through Col.Modulo_Id rather than as an
    ''' argument, because ListaOpcionesValidar takes none. The assignment must therefore come before
    ''' the call.
    ''' </summary>
    Public Function Seg_Menu_Opciones_ListaValidar(pConexion As String, pModulo_Id As Integer) As DataSet
        Dim pDs As DataSet = Nothing
        If Me.ValidarConexion(pConexion) Then
            Dim x As New TSegMenuOpciones(_Transaccion.Conexion)
            x.Col.Modulo_Id = pModulo_Id
            If x.ListaOpcionesValidar() Then
                pDs = x.Data
            Else
                pDs = GenereDSError(x.MSG_Error)
            End If
        Else
            pDs = GenereDSError("Conexión incorrecta")
        End If
        _Transaccion.Conexion.Close()
        Return pDs
    End Function

    ''' <summary>
    ''' Same Col-based filter as the method above, feeding the access-validation list instead.
    ''' </summary>
    Public Function Seg_Menu_Opciones_ListaValidarAcceso(pConexion As String, pModulo_Id As Integer) As DataSet
        Dim pDs As DataSet = Nothing
        If Me.ValidarConexion(pConexion) Then
            Dim x As New TSegMenuOpciones(_Transaccion.Conexion)
            x.Col.Modulo_Id = pModulo_Id
            If x.ListaOpcionesValidarAcesso() Then
                pDs = x.Data
            Else
                pDs = GenereDSError(x.MSG_Error)
            End If
        Else
            pDs = GenereDSError("Conexión incorrecta")
        End If
        _Transaccion.Conexion.Close()
        Return pDs
    End Function

    ''' <summary>
    ''' The whole DataSet is placed on x.Data before the call, because ActualizarOpcionesValidar
    ''' takes no arguments and works from what the object already holds.
    ''' </summary>
    Public Function Seg_Menu_Opciones_ActualizarValidar(pConexion As String, pDatos As DataSet) As String
        Dim pResp As String = ""
        If Me.ValidarConexion(pConexion) Then
            Dim x As New TSegMenuOpciones(_Transaccion.Conexion)
            x.Data = pDatos
            If Not x.ActualizarOpcionesValidar() Then
                pResp = x.MSG_Error
            End If
        Else
            pResp = "Conexión incorrecta"
        End If
        _Transaccion.Conexion.Close()
        Return pResp
    End Function

#End Region

#Region "TSegMenuFavoritos"

    ''' <summary>
    ''' The caller's record becomes the table object's Col, so Insert writes exactly the fields the
    ''' caller filled in.
    ''' </summary>
    Public Function Seg_Menu_Favoritos_Insert(pConexion As String, pDatos As TRegSegMenuFavoritos) As String
        Dim pResp As String = ""
        If Me.ValidarConexion(pConexion) Then
            Dim obj As New TSegMenuFavoritos(_Transaccion.Conexion)
            obj.Col = pDatos
            If Not obj.Insert() Then
                pResp = obj.MSG_Error
            End If
        Else
            pResp = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return pResp
    End Function

    ''' <summary>
    ''' Same flow as the insert, with Modify applied to the record placed on Col.
    ''' </summary>
    Public Function Seg_Menu_Favoritos_Update(pConexion As String, pDatos As TRegSegMenuFavoritos) As String
        Dim pResp As String = ""
        If Me.ValidarConexion(pConexion) Then
            Dim obj As New TSegMenuFavoritos(_Transaccion.Conexion)
            obj.Col = pDatos
            If Not obj.Modify() Then
                pResp = obj.MSG_Error
            End If
        Else
            pResp = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return pResp
    End Function

    ''' <summary>
    ''' Delete takes the three key parts as plain ids and writes them into Col, because Remove reads
    ''' its key from there.
    ''' </summary>
    Public Function Seg_Menu_Favoritos_Delete(pConexion As String, pModulo_Id As Integer, pMenu_Id As Integer, pUsuario_Id As Integer) As String
        Dim pResp As String = ""
        If Me.ValidarConexion(pConexion) Then
            Dim obj As New TSegMenuFavoritos(_Transaccion.Conexion)
            obj.Col.Modulo_Id = pModulo_Id
            obj.Col.Menu_Id = pMenu_Id
            obj.Col.Usuario_Id = pUsuario_Id
            If Not obj.Remove() Then
                pResp = obj.MSG_Error
            End If
        Else
            pResp = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return pResp
    End Function

    ''' <summary>
    ''' Returns the filled record when ListKey finds it. It returns Nothing when the key is absent,
    ''' when the lookup fails, or when the connection is rejected. The three cases cannot be told
    ''' apart, and no error text is surfaced.
    ''' </summary>
    Public Function Seg_Menu_Favoritos_ListKey(pConexion As String, pModulo_Id As Integer, pMenu_Id As Integer, pUsuario_Id As Integer) As TRegSegMenuFavoritos
        Dim pResp As TRegSegMenuFavoritos = Nothing
        If Me.ValidarConexion(pConexion) Then
            Dim obj As New TSegMenuFavoritos(_Transaccion.Conexion)
            obj.Col.Modulo_Id = pModulo_Id
            obj.Col.Menu_Id = pMenu_Id
            obj.Col.Usuario_Id = pUsuario_Id
            If obj.ListKey() Then
                pResp = obj.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Return pResp
    End Function

    ''' <summary>
    ''' The ParamFilter is passed through untouched. Any filtering or paging it describes is applied
    ''' by the table object's List.
    ''' </summary>
    Public Function Seg_Menu_Favoritos_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim pResp As DataSet = Nothing
        If Me.ValidarConexion(pConexion) Then
            Dim obj As New TSegMenuFavoritos(_Transaccion.Conexion)
            If obj.List(pParam) Then
                pResp = obj.Data()
            Else
                pResp = GenereDSError(obj.MSG_Error)
            End If
        Else
            pResp = GenereDSError("Conexion invalid!")
        End If
        _Transaccion.Conexion.Close()
        Return pResp
    End Function

    ''' <summary>
    ''' Unlike the other list methods, a failed query or a rejected connection here returns Nothing
    ''' rather than an error DataSet. Callers must check for Nothing.
    ''' </summary>
    Public Function Seg_Menu_Favoritos_Lista_x_Usuario(pConexion As String, pModulo_Id As Integer, pUsuario_Id As Integer) As DataSet
        Dim pResp As DataSet = Nothing
        If Me.ValidarConexion(pConexion) Then
            Dim x As New TSegMenuFavoritos(_Transaccion.Conexion)
            If x.Consultar_Favoritos(pModulo_Id, pUsuario_Id) Then
                pResp = x.Data
            End If
        End If
        _Transaccion.Conexion.Close()
        Return pResp
    End Function

    ''' <summary>
    ''' Saves the favourites in the first table of pDatos. An empty string means success.
    ''' </summary>
    Public Function Seg_Menu_Favoritos_Guardar(pConexion As String, pDatos As DataSet) As String
        Dim pResp As String = ""
        If Me.ValidarConexion(pConexion) Then
            Dim x As New TSegMenuFavoritos(_Transaccion.Conexion)
            If Not x.Guardar_Favoritos(pDatos.Tables(0)) Then
                pResp = x.MSG_Error
            End If
        Else
            pResp = "Conexión incorrecta"
        End If
        _Transaccion.Conexion.Close()
        Return pResp
    End Function

#End Region

#Region "TSegUsuario LDCODE"

    ''' <summary>
    ''' Works without ValidarConexion, so _Transaccion.Conexion must already point at a usable
    ''' database when this is called. Login and password are placed on Col. The first argument False
    ''' with an empty PIN selects the password path of LDCODE_Login. On success the filled user
    ''' record is returned, otherwise Nothing.
    ''' </summary>
    Public Function LDCODE_Login(pLogin As String, pPassword As String) As WELVAVEX.AccesoTablas.TRegSegUsuario
        Dim x As WELVAVEX.AccesoTablas.TRegSegUsuario = Nothing
        Dim otbl As New WELVAVEX.Seguridad.TSegUsuario(_Transaccion.Conexion)
        otbl.Col.Login = pLogin
        otbl.Col.Password = pPassword
        If otbl.LDCODE_Login(False, "") Then
            x = otbl.Col
        End If
        _Transaccion.Conexion.Close()
        Return x
    End Function

    ''' <summary>
    ''' PIN variant: it sets only Login on Col and passes True with the PIN. Password is left as a
    ''' new TSegUsuario holds it.
    ''' </summary>
    Public Function LDCODE_Login_PIN(pLogin As String, pPIN As String) As WELVAVEX.AccesoTablas.TRegSegUsuario
        Dim x As WELVAVEX.AccesoTablas.TRegSegUsuario = Nothing
        Dim otbl As New WELVAVEX.Seguridad.TSegUsuario(_Transaccion.Conexion)
        otbl.Col.Login = pLogin
        If otbl.LDCODE_Login(True, pPIN) Then
            x = otbl.Col
        End If
        _Transaccion.Conexion.Close()
        Return x
    End Function

    ''' <summary>
    ''' Overload of the password login that also hands the device id, name and OS to the table
    ''' object's login call.
    ''' </summary>
    Public Function LDCODE_Login(pLogin As String, pPassword As String, pDispositivo As String, pDispositivo_Nombre As String, pDispositivo_OS As String) As WELVAVEX.AccesoTablas.TRegSegUsuario
        Dim x As WELVAVEX.AccesoTablas.TRegSegUsuario = Nothing
        Dim otbl As New WELVAVEX.Seguridad.TSegUsuario(_Transaccion.Conexion)
        otbl.Col.Login = pLogin
        otbl.Col.Password = pPassword
        If otbl.LDCODE_Login(False, "", pDispositivo, pDispositivo_Nombre, pDispositivo_OS) Then
            x = otbl.Col
        End If
        _Transaccion.Conexion.Close()
        Return x
    End Function

    ''' <summary>
    ''' Overload of the PIN login that also hands over the device id, name and OS.
    ''' </summary>
    Public Function LDCODE_Login_PIN(pLogin As String, pPIN As String, pDispositivo As String, pDispositivo_Nombre As String, pDispositivo_OS As String) As WELVAVEX.AccesoTablas.TRegSegUsuario
        Dim x As WELVAVEX.AccesoTablas.TRegSegUsuario = Nothing
        Dim otbl As New WELVAVEX.Seguridad.TSegUsuario(_Transaccion.Conexion)
        otbl.Col.Login = pLogin
        If otbl.LDCODE_Login(True, pPIN, pDispositivo, pDispositivo_Nombre, pDispositivo_OS) Then
            x = otbl.Col
        End If
        _Transaccion.Conexion.Close()
        Return x
    End Function

    ''' <summary>
    ''' Like the login methods, it uses the current connection without validating a name. An empty
    ''' string means the PIN was updated, and any failure returns MSG_Error.
    ''' </summary>
    Public Function LDCODE_Actualizar_PIN(pLogin As String, pPIN As String) As String
        Dim x As String = ""
        Dim otbl As New WELVAVEX.Seguridad.TSegUsuario(_Transaccion.Conexion)
        otbl.Col.Login = pLogin
        If Not otbl.LDCODE_Actualizar_PIN(pPIN) Then
            x = otbl.MSG_Error
        End If
        _Transaccion.Conexion.Close()
        Return x
    End Function

    ''' <summary>
    ''' regCodigo is created up front so the Catch block has a record to fill. On the normal path it
    ''' is replaced by the object's RegCodigoDobleFactor, so the outcome is read from that record
    ''' and not from the generating call.
    ''' </summary>
    Public Function LDCODE_Genera_Codigo_Doble_Factor(pLogin As String) As WELVAVEX.AccesoTablas.TRegCodigoDobleFactor
        Dim regCodigo As New WELVAVEX.AccesoTablas.TRegCodigoDobleFactor
        Try
            Dim otbl As New WELVAVEX.Seguridad.TSegUsuario(_Transaccion.Conexion)
            otbl.Col.Login = pLogin
            otbl.LDCODE_Genera_Codigo_Doble_Factor(pLogin)
            regCodigo = otbl.RegCodigoDobleFactor
            _Transaccion.Conexion.Close()
        Catch ex As Exception
            ' A Respuesta_Id of 2 with the exception message marks a failure that happened outside
            ' the normal response. The connection is also closed on this path.
            regCodigo.Respuesta_Id = 2
            regCodigo.Mensaje_Error = ex.Message
            _Transaccion.Conexion.Close()
        End Try
        Return regCodigo
    End Function

    ''' <summary>
    ''' The nine ids and the code go straight to the table object. The caller gets back
    ''' RegValidarCDF, or on an exception the pre-built record marked with Respuesta_Id 2 and the
    ''' message, as in code generation.
    ''' </summary>
    Public Function LDCODE_Validar_Codigo_Doble_Factor(pCodigoDF As String, pEmp_Id As Integer, pSuc_Id As Integer, pUsuario_Id As Integer, pModulo_Id As Integer, pMenu_Id As Integer, pOpcion_Id As Integer, pTipo_Aprobacion_Uso As Integer, pDocumento_Id As String) As WELVAVEX.AccesoTablas.TRegValidacionDobleFactor
        Dim regValidarDF As New WELVAVEX.AccesoTablas.TRegValidacionDobleFactor
        Try
            Dim otbl As New WELVAVEX.Seguridad.TSegUsuario(_Transaccion.Conexion)
            otbl.LDCODE_Validar_Codigo_Doble_Factor(pCodigoDF, pEmp_Id, pSuc_Id, pUsuario_Id, pModulo_Id, pMenu_Id, pOpcion_Id, pTipo_Aprobacion_Uso, pDocumento_Id)
            regValidarDF = otbl.RegValidarCDF
            _Transaccion.Conexion.Close()
        Catch ex As Exception
            regValidarDF.Respuesta_Id = 2
            regValidarDF.Mensaje_Error = ex.Message
            _Transaccion.Conexion.Close()
        End Try
        Return regValidarDF
    End Function

    ''' <summary>
    ''' The user id travels through Col because Doble_Factor_Limpiar_Dispositivo takes no arguments.
    ''' An empty string means the device data was cleared.
    ''' </summary>
    Public Function LDCODE_Limpiar_Dispositivo(pConexion As String, pUsuario_Id As Integer) As String
        Dim pResp As String = ""
        If Me.ValidarConexion(pConexion) Then
            Dim x As New WELVAVEX.Seguridad.TSegUsuario(_Transaccion.Conexion)
            x.Col.Usuario_Id = pUsuario_Id
            If Not x.Doble_Factor_Limpiar_Dispositivo() Then
                pResp = x.MSG_Error
            End If
        Else
            pResp = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return pResp
    End Function

    ''' <summary>
    ''' Nothing is set on Col here. All four ids are passed directly as arguments to the validation
    ''' call.
    ''' </summary>
    Public Function LDCODE_Validar_Codigo_Switch_Autonomo_Tradicional(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pUsuario_Cajero As Integer, pDF_Id As Integer) As String
        Dim pResp As String = ""
        If Me.ValidarConexion(pConexion) Then
            Dim x As New WELVAVEX.Seguridad.TSegUsuario(_Transaccion.Conexion)

            If Not x.Doble_Factor_Validar_Codigo_Switch_Autonomo_Tradicional(pEmp_Id, pSuc_Id, pUsuario_Cajero, pDF_Id) Then
                pResp = x.MSG_Error
            End If
        Else
            pResp = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return pResp
    End Function


#End Region

#Region "TSegBitacoraRolUsuario"

    ''' <summary>
    ''' On success the response is "ID:" followed by Col.Consecutivo, read back after Insert. A
    ''' caller tells success from failure by that prefix rather than by an empty string.
    ''' </summary>
    Public Function Seg_Bitacora_Rol_Usuario_Insert(pConexion As String, pDatos As TRegSegBitacoraRolUsuario) As String
        Dim pResp As String = ""
        If Me.ValidarConexion(pConexion) Then
            Dim x As New TSegBitacoraRolUsuario(_Transaccion.Conexion)
            x.Col = pDatos
            If Not x.Insert() Then
                pResp = x.MSG_Error
            Else
                pResp = "ID:" & x.Col.Consecutivo
            End If
        Else
            pResp = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return pResp
    End Function

    ''' <summary>
    ''' Returns the log list, or Nothing when the connection is rejected. The optional user and role
    ''' ids default to 0 and are passed on as given.
    ''' </summary>
    Public Function Seg_Bitacora_Rol_Usuario_Lista(pConexion As String,
                                                   pBit_Tipo As String,
                                                   pBit_Tipo_Cambio As String,
                                                   Optional pUsuario_Id As Integer = 0,
                                                   Optional pRol_Id As Integer = 0) As List(Of TRegSegBitacoraRolUsuario)
        Dim pResp As List(Of TRegSegBitacoraRolUsuario) = Nothing
        If Me.ValidarConexion(pConexion) Then
            Dim obj As New TParametrosSeguridad(_Transaccion.Conexion)
            ' The security parameters are loaded first so their Maximo_Historial_Bitacora value
            ' can be passed to Lista as the size argument.
            obj.ListKey()

            Dim x As New TSegBitacoraRolUsuario(_Transaccion.Conexion)
            pResp = x.Lista(pBit_Tipo, pBit_Tipo_Cambio, obj.Col.Maximo_Historial_Bitacora, pUsuario_Id, pRol_Id)
        Else
            pResp = Nothing
        End If
        _Transaccion.Conexion.Close()
        Return pResp
    End Function

#End Region

#Region "TSegRol"

    ''' <summary>
    ''' Same "ID:" convention as the log insert, using the Rol_Id read back from Col after Insert.
    ''' </summary>
    Public Function Seg_Rol_Insert(pConexion As String, pDatos As TRegSegRol) As String
        Dim pResp As String = ""
        If Me.ValidarConexion(pConexion) Then
            Dim x As New TSegRol(_Transaccion.Conexion)
            x.Col = pDatos
            If Not x.Insert() Then
                pResp = x.MSG_Error
            Else
                pResp = "ID:" & x.Col.Rol_Id
            End If
        Else
            pResp = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return pResp
    End Function

    ''' <summary>
    ''' Modify applies the caller's full role record. An empty string means success.
    ''' </summary>
    Public Function Seg_Rol_Update(pConexion As String, pDatos As TRegSegRol) As String
        Dim pResp As String = ""
        If Me.ValidarConexion(pConexion) Then
            Dim x As New TSegRol(_Transaccion.Conexion)
            x.Col = pDatos
            If Not x.Modify() Then
                pResp = x.MSG_Error
            End If
        Else
            pResp = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return pResp
    End Function

    ''' <summary>
    ''' Plain delete by Rol_Id. The cascading variants below use the same key but call different
    ''' removal routines.
    ''' </summary>
    Public Function Seg_Rol_Delete(pConexion As String, pRol_Id As Integer) As String
        Dim pResp As String = ""
        If Me.ValidarConexion(pConexion) Then
            Dim x As New TSegRol(_Transaccion.Conexion)
            x.Col.Rol_Id = pRol_Id
            If Not x.Remove() Then
                pResp = x.MSG_Error
            End If
        Else
            pResp = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return pResp
    End Function

    ''' <summary>
    ''' The role id is set on Col because Eliminar_Rol_Cascada takes no arguments.
    ''' </summary>
    Public Function Seg_Rol_Delete_Cascada(pConexion As String, pRol_Id As Integer) As String
        Dim pResp As String = ""
        If Me.ValidarConexion(pConexion) Then
            Dim x As New TSegRol(_Transaccion.Conexion)
            x.Col.Rol_Id = pRol_Id
            If Not x.Eliminar_Rol_Cascada() Then
                pResp = x.MSG_Error
            End If
        Else
            pResp = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return pResp
    End Function

    ''' <summary>
    ''' Same key handling as the cascade delete, calling Eliminar_Rol_Cascada_Multiple.
    ''' </summary>
    Public Function Seg_Rol_Delete_Cascada_Multiple(pConexion As String, pRol_Id As Integer) As String
        Dim pResp As String = ""
        If Me.ValidarConexion(pConexion) Then
            Dim x As New TSegRol(_Transaccion.Conexion)
            x.Col.Rol_Id = pRol_Id
            If Not x.Eliminar_Rol_Cascada_Multiple() Then
                pResp = x.MSG_Error
            End If
        Else
            pResp = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return pResp
    End Function


    ''' <summary>
    ''' Returns the filled role record, or Nothing in every failure case, with no error text.
    ''' </summary>
    Public Function Seg_Rol_ListKey(pConexion As String, pRol_Id As Integer) As TRegSegRol
        Dim pResp As TRegSegRol = Nothing
        If Me.ValidarConexion(pConexion) Then
            Dim x As New TSegRol(_Transaccion.Conexion)
            x.Col.Rol_Id = pRol_Id
            If x.ListKey() Then
                pResp = x.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Return pResp
    End Function

    ''' <summary>
    ''' The role list filtered by the caller's ParamFilter, with the usual error DataSet on failure.
    ''' </summary>
    Public Function Seg_Rol_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim pResp As DataSet = Nothing
        If Me.ValidarConexion(pConexion) Then
            Dim x As New TSegRol(_Transaccion.Conexion)
            If x.List(pParam) Then
                pResp = x.Data()
            Else
                pResp = GenereDSError(x.MSG_Error)
            End If
        Else
            pResp = GenereDSError("Conexion invalid!")
        End If
        _Transaccion.Conexion.Close()
        Return pResp
    End Function

    ''' <summary>
    ''' pNivel_Padre is the only input given to Lista_Hijos_Rol.
    ''' </summary>
    Public Function Seg_Rol_List_Hijos(pConexion As String, pNivel_Padre As Integer) As DataSet
        Dim pResp As DataSet = Nothing
        If Me.ValidarConexion(pConexion) Then
            Dim x As New TSegRol(_Transaccion.Conexion)
            If x.Lista_Hijos_Rol(pNivel_Padre) Then
                pResp = x.Data()
            Else
                pResp = GenereDSError(x.MSG_Error)
            End If
        Else
            pResp = GenereDSError("Conexion invalid!")
        End If
        _Transaccion.Conexion.Close()
        Return pResp
    End Function

    ''' <summary>
    ''' Lists the role's locations through Obtener_Localizacion. The FAS variant below differs only
    ''' in the table method it calls.
    ''' </summary>
    Public Function Seg_Rol_Obtener_Localizacion(pConexion As String, pRol_Id As Integer) As DataSet
        Dim ds As DataSet = Nothing
        If Me.ValidarConexion(pConexion) Then
            Dim x As New TSegRol(_Transaccion.Conexion)
            If x.Obtener_Localizacion(pRol_Id) Then
                ds = x.Data
            Else
                ds = GenereDSError(x.MSG_Error)
            End If
        Else
            ds = GenereDSError("Conexión inválida")
        End If
        _Transaccion.Conexion.Close()
        Return ds
    End Function

    ''' <summary>
    ''' Calls Obtener_LocalizacionFas with the same role id and the same error handling.
    ''' </summary>
    Public Function Seg_Rol_Obtener_LocalizacionFAS(pConexion As String, pRol_Id As Integer) As DataSet
        Dim ds As DataSet = Nothing
        If Me.ValidarConexion(pConexion) Then
            Dim x As New TSegRol(_Transaccion.Conexion)
            If x.Obtener_LocalizacionFas(pRol_Id) Then
                ds = x.Data
            Else
                ds = GenereDSError(x.MSG_Error)
            End If
        Else
            ds = GenereDSError("Conexión inválida")
        End If
        _Transaccion.Conexion.Close()
        Return ds
    End Function

    ''' <summary>
    ''' Looks up by company and branch ids rather than by role.
    ''' </summary>
    Public Function Seg_Rol_Obtener_Localizacion_X_Sucursal_Lista_Usuarios(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer) As DataSet
        Dim ds As DataSet = Nothing
        If Me.ValidarConexion(pConexion) Then
            Dim x As New TSegRol(_Transaccion.Conexion)
            If x.Seg_Rol_Obtener_Localizacion_X_Sucursal_Lista_Usuarios(pEmp_Id, pSuc_Id) Then
                ds = x.Data
            Else
                ds = GenereDSError(x.MSG_Error)
            End If
        Else
            ds = GenereDSError("Conexión inválida")
        End If
        _Transaccion.Conexion.Close()
        Return ds
    End Function

    ''' <summary>
    ''' Two steps: save the role's locations, then update the locations of the role's users. The
    ''' second step runs only if the first succeeded. If it fails, its error is returned, and this
    ''' method does not undo the first step.
    ''' </summary>
    Public Function Seg_Rol_Modificar_Localizacion(pConexion As String, pDatos As DataSet, pRol_Id As Integer) As String
        Dim pResp As String = ""
        If Me.ValidarConexion(pConexion) Then
            Dim x As New TSegRol(_Transaccion.Conexion)
            If Not x.SalvarLocalizaciones(pDatos, pRol_Id) Then
                pResp = x.MSG_Error
            Else
                Dim _Ind_Actualiza_Todos As Integer = 1
                Dim _Ind_Actualizar_Localizacion_Id As Integer = 2
                ' The locals give names to the first two arguments. The final 0 is passed as a
                ' literal alongside pRol_Id.
                If Not x.ActualizarLocalizaciones_Rol_Usuario(_Ind_Actualiza_Todos, _Ind_Actualizar_Localizacion_Id, pRol_Id, 0) Then
                    pResp = x.MSG_Error
                End If
            End If
        Else
            pResp = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return pResp
    End Function

#End Region

End Class
