' Exposes security operations as thin wrappers over data classes in WELVAVEX.Catalogos,
' WELVAVEX.Seguridad and WELVAVEX.Parametros: license check, security parameters, modules, version
' control, menus, menu permissions and menu options. Each method builds a new data object on the
' inherited _Transaccion.Conexion. Most methods first pass the caller's pConexion through
' ValidarConexion, then load keys or a record into the object's Col or Data, call one data method
' and translate its Boolean result. Failures come back as a message string, Nothing, or a DataSet
' from GenereDSError, depending on the return type, and one method throws instead. Every method
' closes _Transaccion.Conexion before it returns.
Imports WELVAVEX.AccesoTablas
Partial Public Class TSeguridad
    Inherits TControlBusiness

#Region "Metodos Generador"

    Sub New()
        ' Every method below works on _Transaccion.Conexion from this base, which is created for
        ' AccesoDatos.GalvoVel.Maestro.
        MyBase.New(AccesoDatos.GalvoVel.Maestro)
    End Sub

#Region "Paremetros Seguridad"
    ''' <summary>
    ''' Returns an empty string when TLicencia.Verificar_Licencia returns True for the
    ''' pEmpresa/pSucursal pair, and its MSG_Error otherwise. There is no ValidarConexion step here,
    ''' so this method never returns "Conexion invalid!".
    ''' </summary>
    Public Function Seg_Verificar_Licencia(ByVal pEmpresa As Integer,
                                            ByVal pSucursal As Integer) As String
        ' The empty string is the success signal; any non-empty text is an error message.
        Seg_Verificar_Licencia = ""
        Dim objDatos As New WELVAVEX.Catalogos.TLicencia(_Transaccion.Conexion)
        If Not objDatos.Verificar_Licencia(pEmpresa, pSucursal) Then
            Seg_Verificar_Licencia = objDatos.MSG_Error
        End If
        ' Closed on both outcomes, so the base connection is released before the message is
        ' returned.
        _Transaccion.Conexion.Close()
    End Function
#Region "Parametros Seguridad"

    ''' <summary>
    ''' Copies the caller's record into the data object's Col and inserts it. Returns "" on success,
    ''' MSG_Error when Insert reports False, or the literal "Conexion invalid!" when ValidarConexion
    ''' rejects pConexion; in that last case no data object is created.
    ''' </summary>
    Public Function Parametros_Seguridad_Insert(ByVal pConexion As String, _
                                ByVal pDatos As TRegParamSeguridad) As String
        Parametros_Seguridad_Insert = ""
        ' ValidarConexion comes from TControlBusiness; each pConexion-based method here gates all
        ' its data access behind it.
        If ValidarConexion(pConexion) Then
            Dim objDatos As New Welvavex.Parametros.TParametrosSeguridad(_Transaccion.Conexion)
            ' Col must be assigned before Insert, because the insert reads the record from Col
            ' rather than from a parameter.
            objDatos.Col = pDatos
            If Not objDatos.Insert() Then
                Parametros_Seguridad_Insert = objDatos.MSG_Error
            End If
        Else
            ' Callers that tell connection failures apart from data errors must match this exact
            ' text; the permission methods below use "Conexión incorrecta" or "Conexión
            ' Incorrecta" instead.
            Parametros_Seguridad_Insert = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Same flow as the insert, but Modify writes the record held in Col over the stored one.
    ''' </summary>
    Public Function Parametros_Seguridad_Update(ByVal pConexion As String, _
                                ByVal pDatos As TRegParamSeguridad) As String
        Parametros_Seguridad_Update = ""
        If ValidarConexion(pConexion) Then
            Dim objDatos As New Welvavex.Parametros.TParametrosSeguridad(_Transaccion.Conexion)
            objDatos.Col = pDatos
            If Not objDatos.Modify() Then
                Parametros_Seguridad_Update = objDatos.MSG_Error
            End If
        Else
            Parametros_Seguridad_Update = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' No key fields are assigned before Remove, so what gets removed is decided entirely inside
    ''' TParametrosSeguridad.
    ''' </summary>
    Public Function Parametros_Seguridad_Delete(ByVal pConexion As String) As String
        Parametros_Seguridad_Delete = ""
        If ValidarConexion(pConexion) Then
            Dim objDatos As New Welvavex.Parametros.TParametrosSeguridad(_Transaccion.Conexion)
            If Not objDatos.Remove() Then
                Parametros_Seguridad_Delete = objDatos.MSG_Error
            End If
        Else
            Parametros_Seguridad_Delete = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Returns the Col record filled by ListKey, or Nothing when ListKey fails or pConexion is
    ''' rejected. As with the delete, no key is set first, and callers cannot tell the two Nothing
    ''' cases apart.
    ''' </summary>
    Public Function Parametros_Seguridad_ListKey(ByVal pConexion As String) As TRegParamSeguridad
        Parametros_Seguridad_ListKey = Nothing
        If ValidarConexion(pConexion) Then
            Dim objDatos As New Welvavex.Parametros.TParametrosSeguridad(_Transaccion.Conexion)
            If objDatos.ListKey() Then
                Parametros_Seguridad_ListKey = objDatos.Col
            End If
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Returns the object's Data after a successful filtered List. On failure or a rejected
    ''' connection it returns Nothing, not an error DataSet, unlike the module and menu list methods
    ''' below.
    ''' </summary>
    Public Function Parametros_Seguridad_List(ByVal pConexion As String, _
                                            ByVal pParam As ParamFilter) As DataSet
        Parametros_Seguridad_List = Nothing
        If ValidarConexion(pConexion) Then
            Dim objDatos As New Welvavex.Parametros.TParametrosSeguridad(_Transaccion.Conexion)
            If objDatos.List(pParam) Then
                Parametros_Seguridad_List = objDatos.Data
            End If
        End If
        _Transaccion.Conexion.Close()
    End Function

#End Region

#End Region

#Region "Modulo"

    ''' <summary>
    ''' Module insert follows the same pattern: record into Col, Insert called, then "" on success
    ''' or the error text.
    ''' </summary>
    Public Function Seg_Modulo_Insert(ByVal pConexion As String, _
                                ByVal pDatos As TRegSegModulo) As String
        Seg_Modulo_Insert = ""
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegModulo(_Transaccion.Conexion)
            objDatos.Col = pDatos
            If Not objDatos.Insert() Then
                Seg_Modulo_Insert = objDatos.MSG_Error
            End If
        Else
            Seg_Modulo_Insert = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Unlike the other updates, this one takes a whole DataSet and hands it to Data, so Modify
    ''' works from the dataset rather than from a single Col record.
    ''' </summary>
    Public Function Seg_Modulo_Update(ByVal pConexion As String, _
                                ByVal pDatos As DataSet) As String
        Seg_Modulo_Update = ""
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegModulo(_Transaccion.Conexion)
            objDatos.Data = pDatos
            If Not objDatos.Modify() Then
                Seg_Modulo_Update = objDatos.MSG_Error
            End If
        Else
            Seg_Modulo_Update = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Only Modulo_Id is written into the Col that the TSegModulo constructor provides, so Remove
    ''' is keyed by that single id.
    ''' </summary>
    Public Function Seg_Modulo_Delete(ByVal pConexion As String, ByVal pModulo_Id As Integer) As String
        Seg_Modulo_Delete = ""
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegModulo(_Transaccion.Conexion)
            objDatos.Col.Modulo_Id = pModulo_Id
            If Not objDatos.Remove() Then
                Seg_Modulo_Delete = objDatos.MSG_Error
            End If
        Else
            Seg_Modulo_Delete = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Sets the key on Col and, when ListKey succeeds, returns that same Col now populated. Returns
    ''' Nothing when the read fails or the connection is rejected.
    ''' </summary>
    Public Function Seg_Modulo_ListKey(ByVal pConexion As String, ByVal pModulo_Id As Integer) As TRegSegModulo
        Seg_Modulo_ListKey = Nothing
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegModulo(_Transaccion.Conexion)
            objDatos.Col.Modulo_Id = pModulo_Id
            If objDatos.ListKey() Then
                Seg_Modulo_ListKey = objDatos.Col
            End If
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Every branch replaces the initial Nothing: a failed List gives GenereDSError(MSG_Error) and
    ''' a rejected connection gives GenereDSError("Conexion invalid!"), so the caller receives a
    ''' DataSet in each case.
    ''' </summary>
    Public Function Seg_Modulo_List(ByVal pConexion As String, _
                                ByVal pParam As ParamFilter) As DataSet
        Seg_Modulo_List = Nothing
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegModulo(_Transaccion.Conexion)
            If objDatos.List(pParam) Then
                Seg_Modulo_List = objDatos.Data
            Else
                ' GenereDSError turns the message into a DataSet, which keeps the return type the
                ' same on failure as on success.
                Seg_Modulo_List = GenereDSError(objDatos.MSG_Error)
            End If
        Else
            Seg_Modulo_List = GenereDSError("Conexion invalid!")
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Passes back whatever Lista_Combo returns, with no success flag to check; the result is
    ''' Nothing when the connection is rejected.
    ''' </summary>
    Public Function Seg_Modulo_Lista_Combo(ByVal pConexion As String) As List(Of TRegSegModulo)
        Seg_Modulo_Lista_Combo = Nothing
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegModulo(_Transaccion.Conexion)

            Seg_Modulo_Lista_Combo = objDatos.Lista_Combo()

        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Job listing follows the DataSet-or-GenereDSError pattern of Seg_Modulo_List but takes no
    ''' filter argument.
    ''' </summary>
    Public Function Seg_Modulo_ListaJob(ByVal pConexion As String) As DataSet
        Seg_Modulo_ListaJob = Nothing
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegModulo(_Transaccion.Conexion)
            If objDatos.ListaJob() Then
                Seg_Modulo_ListaJob = objDatos.Data
            Else
                Seg_Modulo_ListaJob = GenereDSError(objDatos.MSG_Error)
            End If
        Else
            Seg_Modulo_ListaJob = GenereDSError("Conexion invalid!")
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' pJob goes straight to ListajoBDetalle; the result is its Data or an error DataSet.
    ''' </summary>
    Public Function Seg_Modulo_ListaJobDetalle(ByVal pConexion As String, ByVal pJob As String) As DataSet
        Seg_Modulo_ListaJobDetalle = Nothing
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegModulo(_Transaccion.Conexion)
            If objDatos.ListajoBDetalle(pJob) Then
                Seg_Modulo_ListaJobDetalle = objDatos.Data
            Else
                Seg_Modulo_ListaJobDetalle = GenereDSError(objDatos.MSG_Error)
            End If
        Else
            Seg_Modulo_ListaJobDetalle = GenereDSError("Conexion invalid!")
        End If
        _Transaccion.Conexion.Close()
    End Function

#End Region 'Modulo

    ''' <summary>
    ''' Reads the module by id without any pConexion check and returns its Modulo_Demo flag. A
    ''' module that is not found, or a failed read, gives False, the same value as a non-demo
    ''' module.
    ''' </summary>
    Public Function Seg_Modulo_IsDemo(ByVal pModulo_Id As Integer) As Boolean
        Seg_Modulo_IsDemo = False
        Dim objDatos As New WELVAVEX.Seguridad.TSegModulo(_Transaccion.Conexion)
        objDatos.Col.Modulo_Id = pModulo_Id
        If objDatos.ListKey Then
            Seg_Modulo_IsDemo = objDatos.Col.Modulo_Demo
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Sets the module id on Col and returns Control_Version's result for pMachineName and pDatos
    ''' unchanged. There is no connection check and no error translation in this method.
    ''' </summary>
    Public Function Seg_Control_Version(ByVal pModulo_id As Integer, ByVal pMachineName As String,
                                         ByVal pDatos As DataSet) As TRegSegVersion
        Dim objData As New Seguridad.TSegModulo(_Transaccion.Conexion)
        objData.Col.Modulo_Id = pModulo_id
        Seg_Control_Version = objData.Control_Version(pMachineName, pDatos)
        _Transaccion.Conexion.Close()
    End Function
    ''' <summary>
    ''' Same as Seg_Control_Version, but it also forwards pEmp_Id and pSuc_id to
    ''' Control_Version_Sucursal, so the result depends on that pair as well.
    ''' </summary>
    Public Function Seg_Control_Version_Sucursal(ByVal pModulo_id As Integer, ByVal pMachineName As String,
                                             ByVal pDatos As DataSet, ByVal pEmp_Id As Integer, ByVal pSuc_id As Integer) As TRegSegVersion
        Dim objData As New Seguridad.TSegModulo(_Transaccion.Conexion)
        objData.Col.Modulo_Id = pModulo_id
        Seg_Control_Version_Sucursal = objData.Control_Version_Sucursal(pMachineName, pDatos, pEmp_Id, pSuc_id)
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Calls Control_Version_Con_Id; its inputs and return handling match Seg_Control_Version.
    ''' </summary>
    Public Function Seg_Control_Version_Con_Id(ByVal pModulo_id As Integer, ByVal pMachineName As String,
                                         ByVal pDatos As DataSet) As TRegSegVersion
        Dim objData As New Seguridad.TSegModulo(_Transaccion.Conexion)
        objData.Col.Modulo_Id = pModulo_id
        Seg_Control_Version_Con_Id = objData.Control_Version_Con_Id(pMachineName, pDatos)
        _Transaccion.Conexion.Close()
    End Function
    ''' <summary>
    ''' Combines the two variants above: it takes the pEmp_Id/pSuc_id arguments and makes the Con_Id
    ''' call.
    ''' </summary>
    Public Function Seg_Control_Version_Sucursal_Con_Id(ByVal pModulo_id As Integer, ByVal pMachineName As String,
                                             ByVal pDatos As DataSet, ByVal pEmp_Id As Integer, ByVal pSuc_id As Integer) As TRegSegVersion
        Dim objData As New Seguridad.TSegModulo(_Transaccion.Conexion)
        objData.Col.Modulo_Id = pModulo_id
        Seg_Control_Version_Sucursal_Con_Id = objData.Control_Version_Sucursal_Con_Id(pMachineName, pDatos, pEmp_Id, pSuc_id)
        _Transaccion.Conexion.Close()
    End Function
    ''' <summary>
    ''' Returns MSG_Error when Seg_Modulo_Verificar_Demo returns True and "" when it returns False.
    ''' This is the reverse of the Boolean handling in the insert, update and delete methods, so a
    ''' non-empty result here follows a True check.
    ''' </summary>
    Public Function Seg_Verificar_Demo(ByVal pModulo_Id As Integer) As String
        Seg_Verificar_Demo = ""
        Dim objDatos As New WELVAVEX.Seguridad.TSegModulo(_Transaccion.Conexion)
        objDatos.Col.Modulo_Id = pModulo_Id
        If objDatos.Seg_Modulo_Verificar_Demo() Then
            Seg_Verificar_Demo = objDatos.MSG_Error

        End If
        _Transaccion.Conexion.Close()
    End Function
#Region "Menu"

    ''' <summary>
    ''' Menu insert with the usual string result: "" on success, MSG_Error, or "Conexion invalid!".
    ''' </summary>
    Public Function Seg_Menu_Insert(ByVal pConexion As String, _
                                ByVal pDatos As TRegSegMenu) As String
        Seg_Menu_Insert = ""
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegMenu(_Transaccion.Conexion)
            objDatos.Col = pDatos
            If Not objDatos.Insert() Then
                Seg_Menu_Insert = objDatos.MSG_Error
            End If
        Else
            Seg_Menu_Insert = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Menu update: the whole TRegSegMenu replaces Col before Modify runs.
    ''' </summary>
    Public Function Seg_Menu_Update(ByVal pConexion As String, _
                                ByVal pDatos As TRegSegMenu) As String
        Seg_Menu_Update = ""
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegMenu(_Transaccion.Conexion)
            objDatos.Col = pDatos
            If Not objDatos.Modify() Then
                Seg_Menu_Update = objDatos.MSG_Error
            End If
        Else
            Seg_Menu_Update = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' A menu is keyed by the pair Modulo_Id and Menu_Id; both are set on Col before Remove.
    ''' </summary>
    Public Function Seg_Menu_Delete(ByVal pConexion As String, ByVal pModulo_Id As Integer, _
                                    ByVal pMenu_Id As Integer) As String
        Seg_Menu_Delete = ""
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegMenu(_Transaccion.Conexion)
            objDatos.Col.Modulo_Id = pModulo_Id
            objDatos.Col.Menu_Id = pMenu_Id
            If Not objDatos.Remove() Then
                Seg_Menu_Delete = objDatos.MSG_Error
            End If
        Else
            Seg_Menu_Delete = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Looks up one menu by the same two-part key and returns the filled Col, or Nothing.
    ''' </summary>
    Public Function Seg_Menu_ListKey(ByVal pConexion As String, ByVal pModulo_Id As Integer, _
                                    ByVal pMenu_Id As Integer) As TRegSegMenu
        Seg_Menu_ListKey = Nothing
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegMenu(_Transaccion.Conexion)
            objDatos.Col.Modulo_Id = pModulo_Id
            objDatos.Col.Menu_Id = pMenu_Id
            If objDatos.ListKey() Then
                Seg_Menu_ListKey = objDatos.Col
            End If
        End If
        _Transaccion.Conexion.Close()
    End Function


    ''' <summary>
    ''' Filtered menu list with the DataSet-or-GenereDSError result.
    ''' </summary>
    Public Function Seg_Menu_List(ByVal pConexion As String, _
                                ByVal pParam As ParamFilter) As DataSet
        Seg_Menu_List = Nothing
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegMenu(_Transaccion.Conexion)
            If objDatos.List(pParam) Then
                Seg_Menu_List = objDatos.Data
            Else
                Seg_Menu_List = GenereDSError(objDatos.MSG_Error)
            End If
        Else
            Seg_Menu_List = GenereDSError("Conexion invalid!")
        End If
        _Transaccion.Conexion.Close()
    End Function


    ''' <summary>
    ''' Passes module and role straight to List_ConFavoritos; nothing is set on Col first.
    ''' </summary>
    Public Function Seg_Menu_List_ConFavoritos(ByVal pConexion As String, _
                                ByVal pModulo_Id As Integer, ByVal pRol_Id As Integer) As DataSet
        Seg_Menu_List_ConFavoritos = Nothing
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegMenu(_Transaccion.Conexion)
            If objDatos.List_ConFavoritos(pModulo_Id, pRol_Id) Then
                Seg_Menu_List_ConFavoritos = objDatos.Data
            Else
                Seg_Menu_List_ConFavoritos = GenereDSError(objDatos.MSG_Error)
            End If
        Else
            Seg_Menu_List_ConFavoritos = GenereDSError("Conexion invalid!")
        End If
        _Transaccion.Conexion.Close()
    End Function
    ''' <summary>
    ''' Reads the security parameters, then lists menus with permissions for pModulo_Id, pRol_Padre
    ''' and pRol_Id. The listing runs whether or not the parameter read succeeds, and only
    ''' List_ConPermisos_x_Rol decides the returned DataSet.
    ''' </summary>
    Public Function Seg_Menu_List_ConPermisos_x_Rol(ByVal pConexion As String,
                               ByVal pModulo_Id As Integer, ByVal pRol_Padre As Integer, ByVal pRol_Id As Integer) As DataSet
        Seg_Menu_List_ConPermisos_x_Rol = Nothing
        Dim Pais As String = "Costa Rica"
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegMenu(_Transaccion.Conexion)
            Dim objParamSeg As New Welvavex.Parametros.TParametrosSeguridad(_Transaccion.Conexion)
            If objParamSeg.ListKey Then
                Pais = objParamSeg.Col.Pais
            End If
            ' All three arguments are Integers, so a change in their order would still compile;
            ' they must stay in the order List_ConPermisos_x_Rol expects, with pRol_Padre in the
            ' middle.
            If objDatos.List_ConPermisos_x_Rol(pModulo_Id, pRol_Padre, pRol_Id) Then
                Seg_Menu_List_ConPermisos_x_Rol = objDatos.Data
            Else
                Seg_Menu_List_ConPermisos_x_Rol = GenereDSError(objDatos.MSG_Error)
            End If
        Else
            Seg_Menu_List_ConPermisos_x_Rol = GenereDSError("Conexion invalid!")
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Same flow as the method above, but it calls the _Opciones variant of the role query.
    ''' </summary>
    Public Function Seg_Menu_Opciones_List_x_Rol(ByVal pConexion As String,
                               ByVal pModulo_Id As Integer, ByVal pRol_Padre As Integer, ByVal pRol_Id As Integer) As DataSet
        Seg_Menu_Opciones_List_x_Rol = Nothing
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegMenu(_Transaccion.Conexion)
            Dim Pais As String = "Costa Rica"
            Dim objParamSeg As New Welvavex.Parametros.TParametrosSeguridad(_Transaccion.Conexion)
            If objParamSeg.ListKey Then
                Pais = objParamSeg.Col.Pais
            End If
            If objDatos.List_ConPermisos_x_Rol_Opciones(pModulo_Id, pRol_Padre, pRol_Id) Then
                Seg_Menu_Opciones_List_x_Rol = objDatos.Data
            Else
                Seg_Menu_Opciones_List_x_Rol = GenereDSError(objDatos.MSG_Error)
            End If
        Else
            Seg_Menu_Opciones_List_x_Rol = GenereDSError("Conexion invalid!")
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Forwards pModulo_Id, pRol_Id and pUsuario_Id in that order and returns Data or an error
    ''' DataSet.
    ''' </summary>
    Public Function Seg_Menu_List_ConPermisos_x_Usuario(ByVal pConexion As String,
                                ByVal pModulo_Id As Integer, ByVal pRol_Id As Integer, ByVal pUsuario_Id As Integer) As DataSet
        Seg_Menu_List_ConPermisos_x_Usuario = Nothing
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegMenu(_Transaccion.Conexion)
            If objDatos.List_ConPermisos_x_Usuario(pModulo_Id, pRol_Id, pUsuario_Id) Then
                Seg_Menu_List_ConPermisos_x_Usuario = objDatos.Data
            Else
                Seg_Menu_List_ConPermisos_x_Usuario = GenereDSError(objDatos.MSG_Error)
            End If
        Else
            Seg_Menu_List_ConPermisos_x_Usuario = GenereDSError("Conexion invalid!")
        End If
        _Transaccion.Conexion.Close()
    End Function

    '-%WELVAVEX.Seguridad.TSegMenu.List_ConPermisos_x_Usuario_Sin_Rol%-
    Public Function Seg_Menu_List_ConPermisos_x_Usuario_Sin_Rol(ByVal pConexion As String,
                                ByVal pModulo_Id As Integer, ByVal pUsuario_Id As Integer) As DataSet
        ' Like the user variant above but without a role argument. As in the role methods, the
        ' parameter read before the query does not change which DataSet is returned.
        Seg_Menu_List_ConPermisos_x_Usuario_Sin_Rol = Nothing
        Dim Pais As String = "Costa Rica"
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegMenu(_Transaccion.Conexion)
            Dim objParamSegu As New Welvavex.Parametros.TParametrosSeguridad(_Transaccion.Conexion)
            If objParamSegu.ListKey Then
                Pais = objParamSegu.Col.Pais
            End If
            If objDatos.List_ConPermisos_x_Usuario_Sin_Rol(pModulo_Id, pUsuario_Id) Then
                Seg_Menu_List_ConPermisos_x_Usuario_Sin_Rol = objDatos.Data
            Else
                Seg_Menu_List_ConPermisos_x_Usuario_Sin_Rol = GenereDSError(objDatos.MSG_Error)
            End If
        Else
            Seg_Menu_List_ConPermisos_x_Usuario_Sin_Rol = GenereDSError("Conexion invalid!")
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Returns the DataTable from List_ConPermisos_x_Nombre directly, with no success flag and no
    ''' error table; the result is Nothing when the connection is rejected.
    ''' </summary>
    Public Function Seg_Menu_List_ConPermisos_x_Nombre(ByVal pConexion As String, _
                               ByVal pModulo_Id As Integer, ByVal pMenu_Nombre As String, ByVal pUsuario_Id As Integer) As DataTable
        Seg_Menu_List_ConPermisos_x_Nombre = Nothing
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegMenu(_Transaccion.Conexion)
            Seg_Menu_List_ConPermisos_x_Nombre = objDatos.List_ConPermisos_x_Nombre(pModulo_Id, pMenu_Nombre, pUsuario_Id)
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Only the first table of pDatos is sent to Insert_Menu_x_Rol, so the rows must be in
    ''' Tables(0). A DataSet with no tables makes that index throw before any insert.
    ''' </summary>
    Public Function Seg_Menu_Insert_Permisos_x_Rol(ByVal pConexion As String, _
                                ByVal pDatos As DataSet) As String
        Seg_Menu_Insert_Permisos_x_Rol = ""
        If ValidarConexion(pConexion) Then
            Dim objData As New WELVAVEX.Seguridad.TSegMenu(_Transaccion.Conexion)
            If Not objData.Insert_Menu_x_Rol(pDatos.Tables(0)) Then
                Seg_Menu_Insert_Permisos_x_Rol = objData.MSG_Error
            End If
        Else
            ' Connection failures in the permission methods use this Spanish message, not
            ' "Conexion invalid!".
            Seg_Menu_Insert_Permisos_x_Rol = "Conexión incorrecta"
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' The argument order here is role first, then module, which is the reverse of the listing
    ''' methods; it matches the order Delete_Menu_x_Rol takes.
    ''' </summary>
    Public Function Seg_Menu_Delete_Permisos_x_Rol(ByVal pConexion As String, _
                               ByVal pRol_Id As Integer, ByVal pModulo_Id As Integer) As String
        Seg_Menu_Delete_Permisos_x_Rol = ""
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegMenu(_Transaccion.Conexion)
            If Not objDatos.Delete_Menu_x_Rol(pRol_Id, pModulo_Id) Then
                Seg_Menu_Delete_Permisos_x_Rol = objDatos.MSG_Error
            End If
        Else
            Seg_Menu_Delete_Permisos_x_Rol = "Conexión incorrecta"
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Same first-table rule as the role insert, routed to Insert_Menu_x_Usuario.
    ''' </summary>
    Public Function Seg_Menu_Insert_Permisos_x_Usuario(ByVal pConexion As String, _
                                ByVal pDatos As DataSet) As String
        Seg_Menu_Insert_Permisos_x_Usuario = ""
        If ValidarConexion(pConexion) Then
            Dim objData As New WELVAVEX.Seguridad.TSegMenu(_Transaccion.Conexion)
            If Not objData.Insert_Menu_x_Usuario(pDatos.Tables(0)) Then
                Seg_Menu_Insert_Permisos_x_Usuario = objData.MSG_Error
            End If
        Else
            Seg_Menu_Insert_Permisos_x_Usuario = "Conexión incorrecta"
        End If
        _Transaccion.Conexion.Close()
    End Function
    ''' <summary>
    ''' Any exception raised inside the Try, including one from Set_Nuevo_Permiso_x_Usuario, becomes
    ''' the bare string "Error" and its message is dropped. The Close after the Try runs on every
    ''' path.
    ''' </summary>
    Public Function Actualizar_Permiso_x_Usuario(ByVal pConexion As String, ByVal pDatos As DataTable) As String
        Actualizar_Permiso_x_Usuario = String.Empty
        Try
            If ValidarConexion(pConexion) Then
                Dim obData As New WELVAVEX.Seguridad.TSegMenu(_Transaccion.Conexion)
                If Not obData.Set_Nuevo_Permiso_x_Usuario(pDatos) Then
                    Actualizar_Permiso_x_Usuario = obData.MSG_Error
                End If
            Else
                ' This message is capitalised differently from "Conexión incorrecta" in the
                ' methods above, so callers matching on it must use this exact form.
                Actualizar_Permiso_x_Usuario = "Conexión Incorrecta"
            End If
        Catch ex As Exception
            Actualizar_Permiso_x_Usuario = "Error"
        End Try
        _Transaccion.Conexion.Close()
    End Function
    ''' <summary>
    ''' Assigns pDatos to Data and asks GenerarItemsMenu to build menu items from it, with no
    ''' pConexion check. Returns "" or MSG_Error.
    ''' </summary>
    Public Function Seg_Menu_Generar_Items_Menu(ByVal pDatos As DataSet) As String
        Seg_Menu_Generar_Items_Menu = ""
        Dim objData As New WELVAVEX.Seguridad.TSegMenu(_Transaccion.Conexion)
        objData.Data = pDatos
        If Not objData.GenerarItemsMenu() Then
            Seg_Menu_Generar_Items_Menu = objData.MSG_Error
        End If
        _Transaccion.Conexion.Close()
    End Function

#End Region 'Menu

#Region "Menu Opciones"

    ''' <summary>
    ''' Reads a menu record keyed by module and menu on Col. The option id is passed to
    ''' ListKey_x_Opcion as an argument instead of being set on Col, and the result is a
    ''' TRegSegMenu, not an option record.
    ''' </summary>
    Public Function Seg_Menu_x_Opcion_ListKey(ByVal pConexion As String, ByVal pModulo_Id As Integer, _
                                    ByVal pMenu_Id As Integer, ByVal pOpcion_Id As Integer) As TRegSegMenu
        Seg_Menu_x_Opcion_ListKey = Nothing
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegMenu(_Transaccion.Conexion)
            objDatos.Col.Modulo_Id = pModulo_Id
            objDatos.Col.Menu_Id = pMenu_Id
            If objDatos.ListKey_x_Opcion(pOpcion_Id) Then
                Seg_Menu_x_Opcion_ListKey = objDatos.Col
            End If
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Options use TSegMenuOpciones; the insert follows the string-result pattern.
    ''' </summary>
    Public Function Seg_Menu_Opciones_Insert(ByVal pConexion As String, _
                                ByVal pDatos As TRegSegMenuOpciones) As String
        Seg_Menu_Opciones_Insert = ""
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegMenuOpciones(_Transaccion.Conexion)
            objDatos.Col = pDatos
            If Not objDatos.Insert() Then
                Seg_Menu_Opciones_Insert = objDatos.MSG_Error
            End If
        Else
            Seg_Menu_Opciones_Insert = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Option update: the whole record goes into Col, then Modify runs.
    ''' </summary>
    Public Function Seg_Menu_Opciones_Update(ByVal pConexion As String, _
                                ByVal pDatos As TRegSegMenuOpciones) As String
        Seg_Menu_Opciones_Update = ""
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegMenuOpciones(_Transaccion.Conexion)
            objDatos.Col = pDatos
            If Not objDatos.Modify() Then
                Seg_Menu_Opciones_Update = objDatos.MSG_Error
            End If
        Else
            Seg_Menu_Opciones_Update = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' An option is keyed by three fields, Modulo_Id, Menu_Id and Opcion_Id, and all three are set
    ''' on Col before Remove.
    ''' </summary>
    Public Function Seg_Menu_Opciones_Delete(ByVal pConexion As String, ByVal pModulo_Id As Integer, _
                                    ByVal pMenu_Id As Integer, ByVal pOpcion_Id As Integer) As String
        Seg_Menu_Opciones_Delete = ""
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegMenuOpciones(_Transaccion.Conexion)
            objDatos.Col.Modulo_Id = pModulo_Id
            objDatos.Col.Menu_Id = pMenu_Id
            objDatos.Col.Opcion_Id = pOpcion_Id
            If Not objDatos.Remove() Then
                Seg_Menu_Opciones_Delete = objDatos.MSG_Error
            End If
        Else
            Seg_Menu_Opciones_Delete = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Lookup by the same three-part key, returning the filled Col or Nothing.
    ''' </summary>
    Public Function Seg_Menu_Opciones_ListKey(ByVal pConexion As String, ByVal pModulo_Id As Integer, _
                                    ByVal pMenu_Id As Integer, ByVal pOpcion_Id As Integer) As TRegSegMenuOpciones
        Seg_Menu_Opciones_ListKey = Nothing
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegMenuOpciones(_Transaccion.Conexion)
            objDatos.Col.Modulo_Id = pModulo_Id
            objDatos.Col.Menu_Id = pMenu_Id
            objDatos.Col.Opcion_Id = pOpcion_Id
            If objDatos.ListKey() Then
                Seg_Menu_Opciones_ListKey = objDatos.Col
            End If
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Looks up by names instead of ids. The menu name goes into Menu_Nombre and the option name
    ''' into Col.Nombre, alongside Modulo_Id, before ListKeyOpcionNombre_MenuNombre runs.
    ''' </summary>
    Public Function Seg_Menu_Opciones_X_Nombre_MenuNombre(ByVal pConexion As String, ByVal pModulo_Id As Integer, _
                                    ByVal pMenu_Nombre As String, ByVal pOpcion_Nombre As String) As TRegSegMenuOpciones
        Seg_Menu_Opciones_X_Nombre_MenuNombre = Nothing
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegMenuOpciones(_Transaccion.Conexion)
            objDatos.Col.Modulo_Id = pModulo_Id
            objDatos.Col.Menu_Nombre = pMenu_Nombre
            objDatos.Col.Nombre = pOpcion_Nombre
            If objDatos.ListKeyOpcionNombre_MenuNombre() Then
                Seg_Menu_Opciones_X_Nombre_MenuNombre = objDatos.Col
            End If
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Uses TSegMenuOpcionesXUsuario and returns ListKey_PickingWeb's DataTable as is. Its argument
    ''' order is menu name, option name, module, user, unlike the module-first order elsewhere.
    ''' </summary>
    Public Function Seg_Menu_Opciones_PickingWeb(ByVal pConexion As String, ByVal pMenu_Nombre As String,
                                                 ByVal pOpcion_Nombre As String, ByVal pModulo_Id As Integer, ByVal pUsuario_Id As Integer) As DataTable
        Seg_Menu_Opciones_PickingWeb = Nothing
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegMenuOpcionesXUsuario(_Transaccion.Conexion)
            Seg_Menu_Opciones_PickingWeb = objDatos.ListKey_PickingWeb(pMenu_Nombre, pOpcion_Nombre, pModulo_Id, pUsuario_Id)
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Mixed key: the menu is given by name and the option by id, within the module.
    ''' </summary>
    Public Function Seg_Menu_Opciones_ListKeyNombre(ByVal pConexion As String, ByVal pModulo_Id As Integer, _
                                    ByVal pMenu_Nombre As String, ByVal pOpcion_Id As Integer) As TRegSegMenuOpciones
        Seg_Menu_Opciones_ListKeyNombre = Nothing
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegMenuOpciones(_Transaccion.Conexion)
            objDatos.Col.Modulo_Id = pModulo_Id
            objDatos.Col.Menu_Nombre = pMenu_Nombre
            objDatos.Col.Opcion_Id = pOpcion_Id
            If objDatos.ListKeyNombre() Then
                Seg_Menu_Opciones_ListKeyNombre = objDatos.Col
            End If
        End If
        _Transaccion.Conexion.Close()
    End Function
    ''' <summary>
    ''' Unlike the other lookups, this one throws on failure instead of returning Nothing. A failed
    ''' ListKeyOpcionNombre throws with MSG_Error, and a rejected connection throws with "Conexión
    ''' Inválida.".
    ''' </summary>
    Public Function Seg_Menu_Opciones_ListKeyOpcionNombre(ByVal pConexion As String, ByVal pModulo_Id As Integer, _
                                    ByVal pMenu_Id As Integer, ByVal pOpcion_Nombre As String) As TRegSegMenuOpciones
        Try
            Dim RegLista As TRegSegMenuOpciones = Nothing
            If ValidarConexion(pConexion) Then
                Dim objDatos As New WELVAVEX.Seguridad.TSegMenuOpciones(_Transaccion.Conexion)
                objDatos.Col.Modulo_Id = pModulo_Id
                objDatos.Col.Menu_Id = pMenu_Id
                objDatos.Col.Nombre = pOpcion_Nombre
                If objDatos.ListKeyOpcionNombre() Then
                    RegLista = objDatos.Col
                Else
                    Throw New Exception(objDatos.MSG_Error)
                End If
            Else
                Throw New Exception("Conexión Inválida.")
            End If
            ' Close sits inside the Try on the success path and again in the Catch, so the
            ' connection is closed whether the method returns or throws.
            _Transaccion.Conexion.Close()
            Return RegLista
        Catch ex As Exception
            _Transaccion.Conexion.Close()
            ' The new Exception carries only the original message text; the original exception
            ' type and stack trace are not kept.
            Throw New Exception(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Returns the generic list from Lista directly, or Nothing when the connection is rejected.
    ''' </summary>
    Public Function Seg_Menu_Opciones_Lista(ByVal pConexion As String, _
                                ByVal pParam As ParamFilter) As Generic.List(Of TRegSegMenuOpciones)
        Seg_Menu_Opciones_Lista = Nothing
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegMenuOpciones(_Transaccion.Conexion)
            Seg_Menu_Opciones_Lista = objDatos.Lista(pParam)
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Same as Seg_Menu_Opciones_Lista but goes through Lista_OpcionesValidar.
    ''' </summary>
    Public Function Seg_Menu_Opciones_ListaValidar(ByVal pConexion As String, _
                                ByVal pParam As ParamFilter) As Generic.List(Of TRegSegMenuOpciones)
        Seg_Menu_Opciones_ListaValidar = Nothing
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegMenuOpciones(_Transaccion.Conexion)
            Seg_Menu_Opciones_ListaValidar = objDatos.Lista_OpcionesValidar(pParam)
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Options version of the role-permission listing. Unlike the menu version it takes no parent
    ''' role, only module and role.
    ''' </summary>
    Public Function Seg_Menu_Opciones_List_ConPermisos_x_Rol(ByVal pConexion As String, _
                                ByVal pModulo_Id As Integer, ByVal pRol_Id As Integer) As DataSet
        Seg_Menu_Opciones_List_ConPermisos_x_Rol = Nothing
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegMenuOpciones(_Transaccion.Conexion)
            ' Same country fallback.
            Dim Pais As String = "Costa Rica"
            Dim objParamSeg As New Welvavex.Parametros.TParametrosSeguridad(_Transaccion.Conexion)
            If objParamSeg.ListKey Then
                Pais = objParamSeg.Col.Pais
            End If
            If objDatos.List_ConPermisos_x_Rol(pModulo_Id, pRol_Id) Then
                Seg_Menu_Opciones_List_ConPermisos_x_Rol = objDatos.Data
            Else
                Seg_Menu_Opciones_List_ConPermisos_x_Rol = GenereDSError(objDatos.MSG_Error)
            End If
        Else
            Seg_Menu_Opciones_List_ConPermisos_x_Rol = GenereDSError("Conexion invalid!")
        End If
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' The module id goes on Col rather than being passed as an argument, so ListaOpcionesValidar
    ''' must read it from Col.
    ''' </summary>
    Public Function Seg_Menu_Opciones_List_ConPermisos_Validar(ByVal pConexion As String, _
                               ByVal pModulo_Id As Integer) As DataSet
        Seg_Menu_Opciones_List_ConPermisos_Validar = Nothing
        If ValidarConexion(pConexion) Then
            Dim objDatos As New WELVAVEX.Seguridad.TSegMenuOpciones(_Transaccion.Conexion)
            objDatos.Col.Modulo_Id = pModulo_Id
            If objDatos.ListaOpcionesValidar() Then
                Seg_Menu_Opciones_List_ConPermisos_Validar = objDatos.Data
            Else
                Seg_Menu_Opciones_List_ConPermisos_Validar = GenereDSError(objDatos.MSG_Error)
            End If
        Else
            Seg_Menu_Opciones_List_ConPermisos_Validar = GenereDSError("Conexion invalid!")
        End If
        _Transaccion.Conexion.Close()
    End Function


#End Region 'Menu Opciones
#End Region 'Metodos Generador

End Class
