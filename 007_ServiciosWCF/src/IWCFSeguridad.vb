' Declares the WCF contract for the security service. The ServiceContract interface below lists
' the operations a client proxy can call, and an implementing class supplies what each does. Most
' operations that maintain tables take a pConexion string first, then a TReg record from
' WELVAVEX.AccesoTablas, a key made of one or more integers, or a ParamFilter. Login,
' version-control and health operations take no pConexion. Insert, Update, Delete and Guardar
' calls answer with a String, ListKey calls with one TReg record, and List calls with a DataSet
' except Seg_Menu_Opciones_List.
Imports System.ServiceModel
Imports WELVAVEX.AccesoTablas

''' <summary>
''' No Name or Namespace is set, so WCF uses the interface name and its default namespace. Renaming
''' the interface, an operation or a parameter changes the actions and element names in the
''' messages, and clients built from the old metadata stop matching.
''' </summary>
<ServiceContract()>
Public Interface IWCFSeguridad

    ''' <summary>
    ''' GetData and GetDataUsingDataContract take neither pConexion nor any AccesoTablas record.
    ''' They work only with an Integer and with CompositeType.
    ''' </summary>
    <OperationContract()>
    Function GetData(ByVal value As Integer) As String

    <OperationContract()>
    Function GetDataUsingDataContract(ByVal composite As CompositeType) As CompositeType

    ''' <summary>
    ''' Takes no arguments and returns a Boolean. If the host cannot be reached, the proxy call
    ''' throws a communication or timeout exception rather than returning False.
    ''' </summary>
    <OperationContract()>
    Function Seguridad_Eco() As Boolean

    ''' <summary>
    ''' Unlike Seg_Usuario_Login, which takes its inputs as separate arguments and returns a
    ''' TRegSegUsuario, this one takes all its input as one String and answers with a String. Caller
    ''' and implementation must agree on the layout of both strings.
    ''' </summary>
    <OperationContract()>
    Function Seg_Usuario_Login_HandHeld(ByVal pCadena As String) As String

    ''' <summary>
    ''' The license is checked by company and branch integers alone, with no pConexion, so the
    ''' implementation picks its own data source.
    ''' </summary>
    <OperationContract()>
    Function Seg_Verificar_Licencia(ByVal pEmpresa As Integer, ByVal pSucursal As Integer) As String

    <OperationContract()>
    Function Parametros_Seguridad_Insert(ByVal pConexion As String, ByVal pDatos As TRegParamSeguridad) As String

    <OperationContract()>
    Function Parametros_Seguridad_Update(ByVal pConexion As String, ByVal pDatos As TRegParamSeguridad) As String

    <OperationContract()>
    Function Parametros_Seguridad_Delete(ByVal pConexion As String) As String

    ''' <summary>
    ''' Takes only pConexion and no id, so it yields one TRegParamSeguridad with no key to choose
    ''' among rows. Delete for this group has the same shape.
    ''' </summary>
    <OperationContract()>
    Function Parametros_Seguridad_ListKey(ByVal pConexion As String) As TRegParamSeguridad

    <OperationContract()>
    Function Parametros_Seguridad_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Seg_Modulo_Insert(ByVal pConexion As String, ByVal pDatos As TRegSegModulo) As String

    ''' <summary>
    ''' Insert takes a TRegSegModulo, but Update takes a whole DataSet, so callers must build a
    ''' different payload for each direction.
    ''' </summary>
    <OperationContract()>
    Function Seg_Modulo_Update(ByVal pConexion As String, ByVal pDatos As DataSet) As String

    <OperationContract()>
    Function Seg_Modulo_Delete(ByVal pConexion As String, ByVal pModulo_Id As Integer) As String

    ''' <summary>
    ''' A module is keyed by the single integer pModulo_Id. Menus, options, favorites and validation
    ''' log entries use it as the first part of their keys.
    ''' </summary>
    <OperationContract()>
    Function Seg_Modulo_ListKey(ByVal pConexion As String, ByVal pModulo_Id As Integer) As TRegSegModulo

    <OperationContract()>
    Function Seg_Modulo_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Both demo checks take only the module id, with no pConexion. This one answers with a String,
    ''' while Seg_Modulo_IsDemo answers with a Boolean.
    ''' </summary>
    <OperationContract()>
    Function Seg_Modulo_Verifica_Demo(ByVal pModulo_Id As Integer) As String

    <OperationContract()>
    Function Seg_Modulo_IsDemo(ByVal pModulo_Id As Integer) As Boolean

#Region "Menu"
    <OperationContract()>
    Function Seg_Menu_Insert(ByVal pConexion As String, ByVal pDatos As TRegSegMenu) As String

    <OperationContract()>
    Function Seg_Menu_Update(ByVal pConexion As String, ByVal pDatos As TRegSegMenu) As String

    ''' <summary>
    ''' Menus are keyed by module id plus menu id, as Delete and ListKey show. Insert and Update
    ''' carry that key inside TRegSegMenu.
    ''' </summary>
    <OperationContract()>
    Function Seg_Menu_Delete(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer) As String

    <OperationContract()>
    Function Seg_Menu_ListKey(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer) As TRegSegMenu

    <OperationContract()>
    Function Seg_Menu_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Seg_Menu_List_ConFavoritos(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pRol_Id As Integer) As DataSet

    ''' <summary>
    ''' The role-permission list takes a parent role and a role, while the user variant takes a role
    ''' and a user. Parameter names such as pUsaurio_Id are message element names, so they must stay
    ''' as they are for existing clients.
    ''' </summary>
    <OperationContract()>
    Function Seg_Menu_List_Con_Permisos_x_Rol(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pRol_Padre As Integer, ByVal pRol_Id As Integer) As DataSet

    <OperationContract()>
    Function Seg_Menu_List_Con_Permisos_x_Usuario(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pRol_Id As Integer, ByVal pUsaurio_Id As Integer) As DataSet

    ''' <summary>
    ''' Permissions travel as a DataSet, so many rows go in one call. These signatures do not fix
    ''' the DataSet's tables or columns; caller and implementation must agree on them.
    ''' </summary>
    <OperationContract()>
    Function Seg_Menu_Insert_Permisos_x_Rol(ByVal pConexion As String, ByVal pDatos As DataSet) As String

    <OperationContract()>
    Function Seg_Menu_Insert_Permisos_x_Usuario(ByVal pConexion As String, ByVal pDatos As DataSet) As String

    ''' <summary>
    ''' Takes only a DataSet and no pConexion, so every input comes inside that DataSet.
    ''' </summary>
    <OperationContract()>
    Function Seg_Menu_Generar_Items_Menu(ByVal pDatos As DataSet) As String

#End Region

#Region "OpcionesMenu"
    <OperationContract()>
    Function Seg_Menu_Opciones_Insert(ByVal pConexion As String, ByVal pDatos As TRegSegMenuOpciones) As String

    <OperationContract()>
    Function Seg_Menu_Opciones_Update(ByVal pConexion As String, ByVal pDatos As TRegSegMenuOpciones) As String

    ''' <summary>
    ''' Options are keyed by three integers: module, menu and option.
    ''' </summary>
    <OperationContract()>
    Function Seg_Menu_Opciones_Delete(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pOpcion_Id As Integer) As String

    <OperationContract()>
    Function Seg_Menu_Opciones_ListKey(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pOpcion_Id As Integer) As TRegSegMenuOpciones

    ''' <summary>
    ''' Three lookups replace ids with names. This one takes menu and option names, the next takes a
    ''' menu name with an option id, and the third takes a menu id with an option name. All three
    ''' still require the module id.
    ''' </summary>
    <OperationContract()>
    Function Seg_Menu_Opciones_ListKeyNombre_MenuNombre(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Nombre As String, ByVal pOpcion_Nombre As String) As TRegSegMenuOpciones

    <OperationContract()>
    Function Seg_Menu_Opciones_ListKeyNombre(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Nombre As String, ByVal pOpcion_Id As Integer) As TRegSegMenuOpciones

    <OperationContract()>
    Function Seg_Menu_Opciones_ListKeyOpcionNombre(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pOpcion_Nombre As String) As TRegSegMenuOpciones

    ''' <summary>
    ''' Returns List(Of TRegSegMenuOpciones) instead of a DataSet. Proxies generated from metadata
    ''' usually surface it as an array unless configured for collection types.
    ''' </summary>
    <OperationContract()>
    Function Seg_Menu_Opciones_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegSegMenuOpciones)

    <OperationContract()>
    Function Seg_Menu_Opciones_List_Con_Permisos_x_Rol(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pRol_Id As Integer) As DataSet

    <OperationContract()>
    Function Seg_Menu_Opciones_List_Con_Permisos_x_Usuario(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pRol_Id As Integer, ByVal pUsaurio_Id As Integer) As DataSet

    <OperationContract()>
    Function Seg_Menu_Opciones_Insert_Permisos_x_Rol(ByVal pConexion As String, ByVal pDatos As DataSet) As String

    <OperationContract()>
    Function Seg_Menu_Opciones_Insert_Permisos_x_Usuario(ByVal pConexion As String, ByVal pDatos As DataSet) As String

    ''' <summary>
    ''' Lista_Validar returns a DataSet for one module, and Actualizar_Validar accepts a DataSet
    ''' back. Both sides must use the same table layout.
    ''' </summary>
    <OperationContract()>
    Function Seg_Menu_Opciones_Lista_Validar(ByVal pConexion As String, ByVal pModulo_Id As Integer) As DataSet

    <OperationContract()>
    Function Seg_Menu_Opciones_Actualizar_Validar(ByVal pConexion As String, ByVal pDatos As DataSet) As String

#End Region

#Region "Rol"
    <OperationContract()>
    Function Seg_Rol_Insert(ByVal pConexion As String, ByVal pDatos As TRegSegRol) As String

    <OperationContract()>
    Function Seg_Rol_Update(ByVal pConexion As String, ByVal pDatos As TRegSegRol) As String

    ''' <summary>
    ''' Roles are keyed by the single integer pRol_Id.
    ''' </summary>
    <OperationContract()>
    Function Seg_Rol_Delete(ByVal pConexion As String, ByVal pRol_Id As Integer) As String

    <OperationContract()>
    Function Seg_Rol_ListKey(ByVal pConexion As String, ByVal pRol_Id As Integer) As TRegSegRol

    <OperationContract()>
    Function Seg_Rol_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Child roles are selected by a parent-level integer rather than by a role id.
    ''' </summary>
    <OperationContract()>
    Function Seg_Rol_List_Hijos(ByVal pConexion As String, ByVal pNivel_Padre As Integer) As DataSet

    <OperationContract()>
    Function Seg_Rol_Localizaciones(ByVal pConexion As String, ByVal pRol_Id As Integer) As DataSet

    ''' <summary>
    ''' The role id is passed as its own argument next to the DataSet of locations.
    ''' </summary>
    <OperationContract()>
    Function Seg_Rol_Modificar_Localizaciones(ByVal pConexion As String, ByVal pDatos As DataSet, ByVal pRol_Id As Integer) As String
#End Region

#Region "Usuario"
    ''' <summary>
    ''' Unlike Update, Insert also takes a module id outside the TRegSegUsuario record.
    ''' </summary>
    <OperationContract()>
    Function Seg_Usuario_Insert(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pDatos As TRegSegUsuario) As String

    <OperationContract()>
    Function Seg_Usuario_Update(ByVal pConexion As String, ByVal pDatos As TRegSegUsuario) As String

    <OperationContract()>
    Function Seg_Usuario_Delete(ByVal pConexion As String, ByVal pUsuario_Id As Integer) As String

    <OperationContract()>
    Function Seg_Usuario_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Takes the same ParamFilter as Seg_Usuario_List but returns typed TRegSegUsuario records
    ''' instead of a DataSet.
    ''' </summary>
    <OperationContract()>
    Function Seg_Usuario_Lista_Usuarios(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegSegUsuario)

    ''' <summary>
    ''' Parameters written without ByVal are still passed by value in VB.NET, so this signature
    ''' behaves like its neighbours.
    ''' </summary>
    <OperationContract()>
    Function Seg_Usuario_Login_Agente(ByVal pModulo_Id As Integer, pEmp_Id As Integer, pLogin As String, pPassword As String) As TRegSegUsuario

    ''' <summary>
    ''' Login variants: PV adds a validation type, company and branch, Huella replaces login and
    ''' password with a fingerprint string, and Licencia adds pMaskAdress. None of them takes
    ''' pConexion, and each returns a TRegSegUsuario.
    ''' </summary>
    <OperationContract()>
    Function Seg_Usuario_Login_PV(ByVal pModulo_Id As Integer, ByVal pLogin As String, ByVal pPassword As String, ByVal pTipoValidacion As Integer, ByVal pEmp_id As Integer, pSuc_id As Integer) As TRegSegUsuario

    <OperationContract()>
    Function Seg_Usuario_Login_Huella(ByVal pModulo_Id As Integer, ByVal pHuella As String, ByVal pTipoValidacion As Integer, ByVal pEmp_id As Integer, pSuc_id As Integer) As TRegSegUsuario

    <OperationContract()>
    Function Seg_Usuario_Login_Licencia(ByVal pModulo_Id As Integer, ByVal pLogin As String, ByVal pPassword As String, ByVal pTipoValidacion As Integer, ByVal pEmp_id As Integer, pSuc_id As Integer, pMaskAdress As String) As TRegSegUsuario

    <OperationContract()>
    Function Seg_PV_Valida_Acceso_Transaccional_Administrativo(pConexion As String, pUsuario_Id As Integer, pMenu_id As Integer) As String

    ''' <summary>
    ''' Builds a menu from user, role and module ids alone, with no pConexion, and returns a
    ''' DataSet.
    ''' </summary>
    <OperationContract()>
    Function Seg_Usuario_Generar_Menu(ByVal pUsuarioId As Integer, ByVal pRolId As Integer, ByVal pModuloId As Integer) As DataSet

    <OperationContract()>
    Function Seg_Usuario_Lista_ConRoles(ByVal pConexion As String, ByVal pNivel_Padre As Integer) As DataSet

    <OperationContract()>
    Function Seg_Usuario_Consultar_Nombre(pConexion As String, pUsuario As Integer) As String

    'funciones para validar opciones
    <OperationContract()>
    Function Seg_Usuario_Validar_Opcion2(ByVal pConexion As String, ByVal pOpcion As TRegSegBitacoraValidacionOpcion) As TRegSegUsuario

    ''' <summary>
    ''' Validar_Opcion2, this one and Validar_Opcion_Cadena all take the same
    ''' TRegSegBitacoraValidacionOpcion and return a TRegSegUsuario. Seg_Usuario_Validar_Opcion
    ''' instead takes module, menu, option, login and password separately.
    ''' </summary>
    <OperationContract()>
    Function Seg_Usuario_Validar_OpcionSucursal(ByVal pConexion As String, ByVal pOpcion As TRegSegBitacoraValidacionOpcion) As TRegSegUsuario

    <OperationContract()>
    Function Seg_Usuario_Validar_Opcion_Cadena(ByVal pConexion As String, ByVal pOpcion As TRegSegBitacoraValidacionOpcion) As TRegSegUsuario

    <OperationContract()>
    Function Seg_Usuario_Validar_Opcion(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pOpcion_Id As Integer, ByVal pLogin As String, ByVal pPassword As String) As TRegSegUsuario

    ''' <summary>
    ''' Takes the current password along with the new one. The Usuario_Especifico variant below
    ''' takes only the login and the new password.
    ''' </summary>
    <OperationContract()>
    Function Seg_Usuario_Cambiar_Password(ByVal pLogin As String, ByVal pPassword As String, ByVal pNuevoPassword As String) As String

    <OperationContract()>
    Function Seg_Usuario_Cambiar_Password_Usuario_Especifico(ByVal pLogin As String, ByVal pNuevoPassword As String) As String

    <OperationContract()>
    Function Seg_Usuario_Localizaciones(ByVal pConexion As String, ByVal pRol_Id As Integer, ByVal pUsuario_Id As Integer) As DataSet

    ''' <summary>
    ''' Has the same shape as the role version: a DataSet of locations plus the owner's id as a
    ''' separate argument.
    ''' </summary>
    <OperationContract()>
    Function Seg_Usuario_Modificar_Localizaciones(ByVal pConexion As String, ByVal pDatos As DataSet, ByVal pUsuario_Id As Integer) As String

    ''' <summary>
    ''' Creates an offline token from module and user ids, with no pConexion, and returns it as a
    ''' String.
    ''' </summary>
    <OperationContract()>
    Function Seg_Usuario_Crear_Token_OffLine(ByVal pModulo_Id As Integer, ByVal pUsuario_Id As Integer) As String

    <OperationContract()>
    Function Seg_Usuario_Seleccionar_Usuario_Permisos_Facturacion(ByVal pConexion As String) As DataSet

    <OperationContract()>
    Function Seg_Usuario_Actualizar_Usuario_Huellas(ByVal pConexion As String, ByVal pUsuario As Integer, pHuella1 As String, ByVal pHuella2 As String) As String

    <OperationContract()>
    Function Seg_Usuario_Lista_Usuarios_Huella(ByVal pConexion As String) As DataSet

    <OperationContract()>
    Function Seg_Usuario_Valida_Existencia(pConexion As String, pUsuario_Login As String) As DataSet

    ''' <summary>
    ''' Both existence checks return a DataSet rather than a Boolean. The fingerprint variant also
    ''' takes the password.
    ''' </summary>
    <OperationContract()>
    Function Seg_Usuario_Valida_ExistenciaHuella(pConexion As String, pUsuario_Login As String, pUsuario_Password As String) As DataSet

#End Region

#Region "MenuxRol"
    ''' <summary>
    ''' The menu-to-role link is keyed by module, menu and role ids. Only Delete and List are
    ''' declared for it.
    ''' </summary>
    <OperationContract()>
    Function Seg_Menu_x_Rol_Delete(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pRol_Id As Integer) As String

    <OperationContract()>
    Function Seg_Menu_x_Rol_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

#End Region

#Region "Horario"
    <OperationContract()>
    Function Seg_Horario_Insert(ByVal pConexion As String, ByVal pDatos As TRegSegHorario) As String

    <OperationContract()>
    Function Seg_Horario_Update(ByVal pConexion As String, ByVal pDatos As TRegSegHorario) As String

    ''' <summary>
    ''' Schedules use a single integer key, and Guardar accepts a whole DataSet.
    ''' </summary>
    <OperationContract()>
    Function Seg_Horario_Delete(ByVal pConexion As String, ByVal pHorario_Id As Integer) As String

    <OperationContract()>
    Function Seg_Horario_ListKey(ByVal pConexion As String, ByVal pHorario_Id As Integer) As TRegSegHorario

    <OperationContract()>
    Function Seg_Horario_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Seg_Horario_Guardar(ByVal pConexion As String, ByVal pDatos As DataSet) As String

    <OperationContract()>
    Function Seg_Horario_Detalle_Insert(ByVal pConexion As String, ByVal pDatos As TRegSegHorarioDetalle) As String

    <OperationContract()>
    Function Seg_Horario_Detalle_Update(ByVal pConexion As String, ByVal pDatos As TRegSegHorarioDetalle) As String

    ''' <summary>
    ''' A schedule detail is keyed by schedule id, day number and entry time. The DateTime is part
    ''' of the key, so callers must pass it along with the integers.
    ''' </summary>
    <OperationContract()>
    Function Seg_Horario_Detalle_Delete(ByVal pConexion As String, ByVal pHorario_Id As Integer, ByVal pHorario_Dia As Integer, ByVal pHora_Entrada As DateTime) As String

    <OperationContract()>
    Function Seg_Horario_Detalle_ListKey(ByVal pConexion As String, ByVal pHorario_Id As Integer, ByVal pHorario_Dia As Integer, ByVal pHora_Entrada As DateTime) As TRegSegHorarioDetalle

    <OperationContract()>
    Function Seg_Horario_Detalle_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

#End Region

#Region "PasswordHistorico"
    <OperationContract()>
    Function Seg_Password_Historico_Insert(ByVal pConexion As String, ByVal pDatos As TRegSegPasswordHistorico) As String

    <OperationContract()>
    Function Seg_Password_Historico_Update(ByVal pConexion As String, ByVal pDatos As TRegSegPasswordHistorico) As String

    ''' <summary>
    ''' A history entry is keyed by history id together with user id.
    ''' </summary>
    <OperationContract()>
    Function Seg_Password_Historico_Delete(ByVal pConexion As String, ByVal pHistoria_Id As Integer, ByVal pUsuario_Id As Integer) As String

    <OperationContract()>
    Function Seg_Password_Historico_ListKey(ByVal pConexion As String, ByVal pHistoria_Id As Integer, ByVal pUsuario_Id As Integer) As TRegSegPasswordHistorico

    <OperationContract()>
    Function Seg_Password_Historico_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

#End Region

#Region "Bitacora_ValidacionOpcion"
    <OperationContract()>
    Function Seg_Bitacora_Validacion_Opcion_Insert(ByVal pConexion As String, ByVal pDatos As TRegSegBitacoraValidacionOpcion) As String

    <OperationContract()>
    Function Seg_Bitacora_Validacion_Opcion_Update(ByVal pConexion As String, ByVal pDatos As TRegSegBitacoraValidacionOpcion) As String

    ''' <summary>
    ''' A validation log entry is keyed by five values: module, menu, option and user ids plus the
    ''' validation DateTime.
    ''' </summary>
    <OperationContract()>
    Function Seg_Bitacora_Validacion_Opcion_Delete(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pOpcion_Id As Integer, ByVal pUsuario_Id As Integer, ByVal pFecha_Validacion As DateTime) As String

    <OperationContract()>
    Function Seg_Bitacora_Validacion_Opcion_ListKey(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pOpcion_Id As Integer, ByVal pUsuario_Id As Integer, ByVal pFecha_Validacion As DateTime) As TRegSegBitacoraValidacionOpcion

    <OperationContract()>
    Function Seg_Bitacora_Validacion_Opcion_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

#End Region

#Region "Seg_Menu_Favoritos"
    <OperationContract()>
    Function Seg_Menu_Favoritos_Insert(ByVal pConexion As String, ByVal pDatos As TRegSegMenuFavoritos) As String

    <OperationContract()>
    Function Seg_Menu_Favoritos_Update(ByVal pConexion As String, ByVal pDatos As TRegSegMenuFavoritos) As String

    ''' <summary>
    ''' Favorites are keyed by module, menu and user. ConsultarFavoritos drops the menu to list a
    ''' user's favorites per module, and Guardar takes a DataSet.
    ''' </summary>
    <OperationContract()>
    Function Seg_Menu_Favoritos_Delete(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pUsuario_Id As Integer) As String

    <OperationContract()>
    Function Seg_Menu_Favoritos_ListKey(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pUsuario_Id As Integer) As TRegSegMenuFavoritos

    <OperationContract()>
    Function Seg_Menu_Favoritos_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Seg_Menu_Favoritos_ConsultarFavoritos(ByVal pConexion As String, pModulo_Id As Integer, pUsuario_Id As Integer) As DataSet

    <OperationContract()>
    Function Seg_Menu_Favoritos_Guardar(ByVal pConexion As String, ByVal pDatos As DataSet) As String
#End Region

#Region "VersionesClientes"
    ''' <summary>
    ''' Each version check takes the module id and machine name. The Sucursal variants add company
    ''' and branch, and the Con_Id variant keeps this exact signature.
    ''' </summary>
    <OperationContract()>
    Function Seg_Control_Version(pModulo_id As Integer, ByVal pMachineName As String, ByVal pDatos As DataSet) As TRegSegVersion

    <OperationContract()>
    Function Seg_Control_Version_Sucursal(pModulo_id As Integer, ByVal pMachineName As String, ByVal pDatos As DataSet, pEmp_id As Integer, pSuc_id As Integer) As TRegSegVersion

    <OperationContract()>
    Function Seg_Control_Version_Con_Id(pModulo_id As Integer, ByVal pMachineName As String, ByVal pDatos As DataSet) As TRegSegVersion

    ''' <summary>
    ''' Takes three separate DataTables instead of one DataSet. Each DataTable needs a TableName, or
    ''' WCF cannot serialize it.
    ''' </summary>
    <OperationContract()>
    Function Seg_Control_Version_Sucursal_Con_Id(pModulo_id As Integer, ByVal pMachineName As String, Tabla1 As DataTable, Tabla2 As DataTable, Tabla3 As DataTable, pEmp_id As Integer, pSuc_id As Integer) As TRegSegVersion

    ''' <summary>
    ''' Carries its whole input as a List(Of String), with no module, machine or branch argument.
    ''' </summary>
    <OperationContract()>
    Function Seg_Control_Version_Sucursal_Con_Prueba(ByVal pLIsta As List(Of String)) As TRegSegVersion

    <OperationContract()>
    Function Seg_Modulo_Actualizar_Version(pRegSegModulo As TRegSegModulo) As String

    <OperationContract()>
    Function Seg_Modulo_DatosActualizador(pEmp_Id As Integer, pSuc_id As Integer, pModulo_id As Integer) As TRegDatosActualizador

    ''' <summary>
    ''' LimpiarForzado and AsignarForzado share the key of company, branch and module and answer
    ''' with a Boolean. AsignarTodo and AsignarxSucursal instead take a whole TRegDatosActualizador.
    ''' </summary>
    <OperationContract()>
    Function Seg_Modulo_DatosActualiza_LimpiarForzado(pEmp_Id As Integer, pSuc_id As Integer, pModulo_id As Integer) As Boolean

    <OperationContract()>
    Function Seg_Modulo_DatosActualiza_AsignarTodo(pRegDatosActualizador As TRegDatosActualizador) As Boolean

    <OperationContract()>
    Function Seg_Modulo_DatosActualiza_ListSucursal(pEmp_Id As Integer, pSuc_id As Integer) As TRegDatosActualizador

    <OperationContract()>
    Function Seg_Modulo_DatosActualiza_AsignarxSucursal(pRegDatosActualizador As TRegDatosActualizador) As Boolean

    <OperationContract()>
    Function Seg_Modulo_DatosActualiza_AsignarForzado(pEmp_Id As Integer, pSuc_id As Integer, pModulo_id As Integer) As Boolean
#End Region

#Region "Mensajes"
    ''' <summary>
    ''' Date is the VB alias of DateTime, so pFecha crosses the wire like the other DateTime
    ''' parameters.
    ''' </summary>
    <OperationContract()>
    Function Msg_Message_Save(pEmp_ID As Integer, pSuc_ID As Integer, pCaja_ID As Integer, pModulo_Id As Integer, pFecha As Date, pCodigo As String, pDescripcion As String, pDescripcion_Full As String) As String
#End Region


    <OperationContract()>
    Function Seg_Usuario_ListKey(ByVal pConexion As String, ByVal pUsuario_Id As Integer) As TRegSegUsuario

    ''' <summary>
    ''' Base login: module, login, password and validation type, with no company, branch or
    ''' pConexion.
    ''' </summary>
    <OperationContract()>
    Function Seg_Usuario_Login(ByVal pModulo_Id As Integer, ByVal pLogin As String, ByVal pPassword As String, ByVal pTipoValidacion As Integer) As TRegSegUsuario

    <OperationContract()>
    Function Seg_Usuario_Consulta_Login(pConexion As String, ByVal pNombreUsuario As String) As TRegSegUsuario

    <OperationContract()>
    Function Seg_Usuario_Lista_ConRolesPorEmpresa(pConexion As String, pNivel_Padre As Integer, pEmpresa As Integer) As DataSet

    ''' <summary>
    ''' Issues a temporary token from the module id and login alone, with no password argument.
    ''' </summary>
    <OperationContract()>
    Function Seg_Usuario_Obtiene_Token_Temporal(pModulo_Id As Integer, pLogin As String) As TRegSegUsuario

    ''' <summary>
    ''' Permiso_Modulo takes a role and a user, while Permiso_Modulo_Rol_Usuario takes only the
    ''' user.
    ''' </summary>
    <OperationContract()>
    Function Seg_Usuario_Permiso_Modulo(pConexion As String, pModulo As Integer, pMenu As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As String

    <OperationContract()>
    Function Seg_Usuario_Permiso_Modulo_Rol_Usuario(pConexion As String, pModulo As Integer, pMenu As Integer, pUsuario_Id As Integer) As String

    ''' <summary>
    ''' The document id is a String here, while every other identifier in this call is an Integer.
    ''' </summary>
    <OperationContract()>
    Function LDCODE_Validar_Codigo_Doble_Factor(pCodigoDF As String, pEmp_Id As Integer, pSuc_Id As Integer, pUsuario_Id As Integer, pModulo_Id As Integer, pMenu_Id As Integer, pOpcion_Id As Integer, pTipo_Aprobacion_Uso As Integer, pDocumento_Id As String) As TRegValidacionDobleFactor

    <OperationContract()>
    Function Seg_Usuario_Habilitar_Cuenta(pConexion As String, pUsuario_Id As Integer) As String

    ''' <summary>
    ''' Disabling an account also records a second user id, for the user who performs it; enabling
    ''' takes only the target user.
    ''' </summary>
    <OperationContract()>
    Function Seg_Usuario_Deshabilitar_Cuenta(pConexion As String, pUsuario_Id As Integer, pUsuario_Id_Deshabilita As Integer) As String

#Region "Seg_PVBitacora_OnLine"
    <OperationContract()>
    Function Bitacora_OnLine_Insert(pConexion As String, pDatos As TRegPVBitacoraOnLine, pPVOffLine As Integer) As String

    ''' <summary>
    ''' Takes the same inputs as Bitacora_OnLine_Insert plus a Boolean pActivar_Bitacora.
    ''' </summary>
    <OperationContract()>
    Function Bitacora_OnLine_Insert_ConParam(pConexion As String, pDatos As TRegPVBitacoraOnLine, pPVOffLine As Integer, pActivar_Bitacora As Boolean) As String

    <OperationContract()>
    Function Bitacora_OnLine_Update(pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function Bitacora_OnLine_Delete(pConexion As String) As String

    ''' <summary>
    ''' Online log rows are read by company, branch and register, although Delete takes only
    ''' pConexion.
    ''' </summary>
    <OperationContract()>
    Function Bitacora_OnLine_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer) As TRegPVBitacoraOnLine

    <OperationContract()>
    Function Bitacora_OnLine_List(pConexion As String, pParam As ParamFilter) As DataSet
#End Region


#Region "Sucursal_OffLine"
    <OperationContract()>
    Function Sucursal_OffLine_Insert(pConexion As String, pDatos As TRegSucursalOffLine) As String

    <OperationContract()>
    Function Sucursal_OffLine_Update(pConexion As String, pDatos As TRegSucursalOffLine) As String

    <OperationContract()>
    Function Sucursal_OffLine_Delete(pConexion As String, pEmp_id As Integer, pSuc_id As Integer) As String

    ''' <summary>
    ''' Offline branches are keyed by company and branch. ConsultaSucursalOffline takes the same key
    ''' and answers with a Boolean.
    ''' </summary>
    <OperationContract()>
    Function Sucursal_OffLine_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer) As TRegSucursalOffLine

    <OperationContract()>
    Function Sucursal_OffLine_List(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function ConsultaSucursalOffline(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer) As Boolean
#End Region

    ''' <summary>
    ''' Unlike the other logins, this one answers with a String instead of a TRegSegUsuario.
    ''' </summary>
    <OperationContract()>
    Function Seg_Usuario_Login_App(pModulo As Integer, pLogin As String, pPassword As String) As String

    <OperationContract()>
    Function URL_Dashboard_App() As String

    ''' <summary>
    ''' WSDL does not carry VB Optional defaults, so proxies generated from metadata treat pHuella
    ''' as a normal argument. Only callers compiled against this interface get the default filled
    ''' in.
    ''' </summary>
    <OperationContract()>
    Function Seg_Usuario_Valida_Huella(pConexion As String, pHandleToInt32 As Integer, pTipoLector As Integer, pHuella2 As String, Optional pHuella As String = "") As TRegHuellaDigital

    <OperationContract()>
    Function Empleado_Valida_Huella(pConexion As String, pHandleToInt32 As Integer, pTipoLector As Integer, pHuella2 As String, Optional pHuella As String = "") As TRegHuellaDigital

    <OperationContract()>
    Function Seg_Empleado_Actualizar_Huellas(pConexion As String, pHuellaD As String) As String

    <OperationContract()>
    Function Seg_Usuario_Actualizar_Huellas(pConexion As String, pHuellaD As String) As String

    ''' <summary>
    ''' Takes only pConexion and one fingerprint string, without the handle and reader type used by
    ''' Empleado_Valida_Huella.
    ''' </summary>
    <OperationContract()>
    Function Seg_Valida_Huella_Empleado(pConexion As String, ByVal pHuella As String) As TRegHuellaDigital

    ''' <summary>
    ''' Takes no arguments and returns a String. An unreachable host raises a proxy exception
    ''' instead of returning a value.
    ''' </summary>
    <OperationContract()>
    Function Health_Check() As String


    ''' <summary>
    ''' Takes company, branch, cashier user and an integer pDF_Id, and answers with a String.
    ''' </summary>
    <OperationContract()>
    Function LDCODE_Validar_Codigo_Switch_Autonomo_Tradicional(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pUsuario_Cajero As Integer, ByVal pDF_Id As Integer) As String

End Interface
