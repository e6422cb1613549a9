' Exposes the IWCFSeguridad WCF contract by relaying most operations to a new
' WELVAVEX.ControlBussness.TSeguridad object, or to TCatalogo for a few, passing the arguments in
' order and returning the result unchanged. The class declares no fields, so no state is shared
' between calls and nothing here enforces an order in which clients call operations. Most table
' groups follow one shape: Insert, Update, Delete, ListKey, and a List that takes a ParamFilter,
' usually with a pConexion string first, while the login, token and version operations take none.
' The plain relays catch nothing, so their exceptions reach clients as WCF error replies. The
' string-returning login wrappers, Health_Check and URL_Dashboard_App instead catch exceptions and
' return the message as ordinary text, and a few methods do local work such as building a
' pipe-separated login reply or packing three DataTables into a DataSet.
Imports System.ServiceModel.Activation


''' <summary>
''' Required mode means the service only activates when the host turns on ASP.NET compatibility in
''' its WCF configuration, and WCF refuses to open it otherwise; with it on, requests run through
''' the ASP.NET pipeline, so HttpContext is available to code called from here.
''' </summary>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Required)>
Public Class WCFSeguridad
    Implements IWCFSeguridad

    ''' <summary>
    ''' Formats the integer into a fixed English sentence, so 5 gives "You entered: 5"; no business
    ''' object is involved.
    ''' </summary>
    Public Function GetData(ByVal value As Integer) As String Implements IWCFSeguridad.GetData
        Return String.Format("You entered: {0}", value)
    End Function

    ''' <summary>
    ''' Works on the received instance itself: a null argument raises ArgumentNullException named
    ''' "composite", which WCF returns to the client as an error reply, and when BoolValue is set
    ''' "Suffix" is appended to StringValue before that same object goes back, so "abc" returns as
    ''' "abcSuffix".
    ''' </summary>
    Public Function GetDataUsingDataContract(ByVal composite As CompositeType) As CompositeType Implements IWCFSeguridad.GetDataUsingDataContract
        If composite Is Nothing Then
            Throw New ArgumentNullException("composite")
        End If
        ' When BoolValue is False the object is returned with no change.
        If composite.BoolValue Then
            composite.StringValue += "Suffix"
        End If
        Return composite
    End Function

    ''' <summary>
    ''' Takes company and branch ids and no pConexion, unlike the table operations below; both ids
    ''' go to TSeguridad in the same order and its string reply is returned as is.
    ''' </summary>
    Function Seg_Verificar_Licencia(ByVal pEmpresa As Integer, ByVal pSucursal As Integer) As String Implements IWCFSeguridad.Seg_Verificar_Licencia
        ' A TSeguridad is created for this one call and dropped afterwards, the pattern the other
        ' relays follow too, so concurrent requests never share an instance from this class.
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Verificar_Licencia(pEmpresa, pSucursal)

    End Function

    ''' <summary>
    ''' In this group, insert and update take a TRegParamSeguridad record, while delete and ListKey
    ''' take only pConexion, so the caller supplies no key to pick a row.
    ''' </summary>
    Function Parametros_Seguridad_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegParamSeguridad) As String Implements IWCFSeguridad.Parametros_Seguridad_Insert
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Parametros_Seguridad_Insert(pConexion, pDatos)
    End Function

    Function Parametros_Seguridad_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegParamSeguridad) As String Implements IWCFSeguridad.Parametros_Seguridad_Update
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Parametros_Seguridad_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Takes no key beyond pConexion, and the reply string from TSeguridad is passed back
    ''' unchanged.
    ''' </summary>
    Function Parametros_Seguridad_Delete(ByVal pConexion As String) As String Implements IWCFSeguridad.Parametros_Seguridad_Delete
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Parametros_Seguridad_Delete(pConexion)
    End Function

    ''' <summary>
    ''' Returns one TRegParamSeguridad from pConexion alone, whereas the List operation below adds a
    ''' ParamFilter and returns a DataSet.
    ''' </summary>
    Function Parametros_Seguridad_ListKey(ByVal pConexion As String) As WELVAVEX.AccesoTablas.TRegParamSeguridad Implements IWCFSeguridad.Parametros_Seguridad_ListKey
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Parametros_Seguridad_ListKey(pConexion)
    End Function

    ''' <summary>
    ''' The ParamFilter is forwarded untouched and is neither checked nor defaulted here, so a
    ''' filter the client sends as null reaches TSeguridad as Nothing.
    ''' </summary>
    Function Parametros_Seguridad_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFSeguridad.Parametros_Seguridad_List
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Parametros_Seguridad_List(pConexion, pParam)
    End Function

#Region "Módulo"

    ''' <summary>
    ''' Insert takes a typed TRegSegModulo but Update takes a whole DataSet, so the two writes for
    ''' modules expect different shapes from the client.
    ''' </summary>
    Function Seg_Modulo_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegModulo) As String Implements IWCFSeguridad.Seg_Modulo_Insert
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad
        Return Tseguridad.Seg_Modulo_Insert(pConexion, pDatos)
    End Function

    Function Seg_Modulo_Update(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String Implements IWCFSeguridad.Seg_Modulo_Update
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad
        Return Tseguridad.Seg_Modulo_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Deletion and ListKey for modules are keyed by pModulo_Id alone.
    ''' </summary>
    Function Seg_Modulo_Delete(ByVal pConexion As String, ByVal pModulo_Id As Integer) As String Implements IWCFSeguridad.Seg_Modulo_Delete
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad
        Return Tseguridad.Seg_Modulo_Delete(pConexion, pModulo_Id)
    End Function

    Function Seg_Modulo_ListKey(ByVal pConexion As String, ByVal pModulo_Id As Integer) As WELVAVEX.AccesoTablas.TRegSegModulo Implements IWCFSeguridad.Seg_Modulo_ListKey
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad
        Return Tseguridad.Seg_Modulo_ListKey(pConexion, pModulo_Id)
    End Function

    Function Seg_Modulo_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFSeguridad.Seg_Modulo_List
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad
        Return Tseguridad.Seg_Modulo_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The contract name Seg_Modulo_Verifica_Demo maps to TSeguridad.Seg_Verificar_Demo, a
    ''' different name, so searching for the contract name will not find the business method.
    ''' </summary>
    Public Function Seg_Modulo_Verifica_Demo(ByVal pModulo_Id As Integer) As String Implements IWCFSeguridad.Seg_Modulo_Verifica_Demo
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad
        Return Tseguridad.Seg_Verificar_Demo(pModulo_Id)
    End Function

    ''' <summary>
    ''' Returns a Boolean from TSeguridad.Seg_Modulo_IsDemo, whereas the operation above relays a
    ''' string, and neither of them takes pConexion.
    ''' </summary>
    Function Seg_Modulo_IsDemo(ByVal pModulo_Id As Integer) As Boolean Implements IWCFSeguridad.Seg_Modulo_IsDemo
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad
        Return Tseguridad.Seg_Modulo_IsDemo(pModulo_Id)
    End Function


#End Region

#Region "Menú"

    ''' <summary>
    ''' Menu delete and ListKey need both pModulo_Id and pMenu_Id, passed in that order, so callers
    ''' must always send the module along with the menu id.
    ''' </summary>
    Function Seg_Menu_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegMenu) As String Implements IWCFSeguridad.Seg_Menu_Insert
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_Insert(pConexion, pDatos)
    End Function

    Function Seg_Menu_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegMenu) As String Implements IWCFSeguridad.Seg_Menu_Update
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_Update(pConexion, pDatos)
    End Function

    Function Seg_Menu_Delete(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer) As String Implements IWCFSeguridad.Seg_Menu_Delete
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_Delete(pConexion, pModulo_Id, pMenu_Id)
    End Function

    Function Seg_Menu_ListKey(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer) As WELVAVEX.AccesoTablas.TRegSegMenu Implements IWCFSeguridad.Seg_Menu_ListKey
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_ListKey(pConexion, pModulo_Id, pMenu_Id)
    End Function

    Function Seg_Menu_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFSeguridad.Seg_Menu_List
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_List(pConexion, pParam)
    End Function

    Function Seg_Menu_List_ConFavoritos(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pRol_Id As Integer) As System.Data.DataSet Implements IWCFSeguridad.Seg_Menu_List_ConFavoritos
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_List_ConFavoritos(pConexion, pModulo_Id, pRol_Id)

    End Function

    ''' <summary>
    ''' The contract name contains Con_Permisos, while the business method is
    ''' Seg_Menu_List_ConPermisos_x_Rol without that underscore; all four arguments keep their
    ''' order, with pRol_Padre before pRol_Id.
    ''' </summary>
    Function Seg_Menu_List_Con_Permisos_x_Rol(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pRol_Padre As Integer, ByVal pRol_Id As Integer) As System.Data.DataSet Implements IWCFSeguridad.Seg_Menu_List_Con_Permisos_x_Rol
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_List_ConPermisos_x_Rol(pConexion, pModulo_Id, pRol_Padre, pRol_Id)
    End Function

    ''' <summary>
    ''' Same mapping as the role variant but ends with the user id; pUsaurio_Id is forwarded as the
    ''' fourth argument, after pRol_Id, under its own spelling.
    ''' </summary>
    Function Seg_Menu_List_Con_Permisos_x_Usuario(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pRol_Id As Integer, ByVal pUsaurio_Id As Integer) As System.Data.DataSet Implements IWCFSeguridad.Seg_Menu_List_Con_Permisos_x_Usuario
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_List_ConPermisos_x_Usuario(pConexion, pModulo_Id, pRol_Id, pUsaurio_Id)
    End Function

    ''' <summary>
    ''' The role and user permission inserts take a DataSet rather than a record, so one call can
    ''' carry many rows; the two matching option operations further down have the same shape.
    ''' </summary>
    Function Seg_Menu_Insert_Permisos_x_Rol(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String Implements IWCFSeguridad.Seg_Menu_Insert_Permisos_x_Rol
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_Insert_Permisos_x_Rol(pConexion, pDatos)
    End Function

    Function Seg_Menu_Insert_Permisos_x_Usuario(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String Implements IWCFSeguridad.Seg_Menu_Insert_Permisos_x_Usuario
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_Insert_Permisos_x_Usuario(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Takes no pConexion, and the DataSet is the only input forwarded.
    ''' </summary>
    Function Seg_Menu_Generar_Items_Menu(ByVal pDatos As System.Data.DataSet) As String Implements IWCFSeguridad.Seg_Menu_Generar_Items_Menu
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_Generar_Items_Menu(pDatos)
    End Function

#End Region

#Region "Menú Opciones"
    ''' <summary>
    ''' Menu option operations are keyed by three ids, module, menu and option, and delete and
    ''' ListKey pass them in that order.
    ''' </summary>
    Function Seg_Menu_Opciones_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegMenuOpciones) As String Implements IWCFSeguridad.Seg_Menu_Opciones_Insert
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_Opciones_Insert(pConexion, pDatos)
    End Function

    Function Seg_Menu_Opciones_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegMenuOpciones) As String Implements IWCFSeguridad.Seg_Menu_Opciones_Update
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_Opciones_Update(pConexion, pDatos)
    End Function

    Function Seg_Menu_Opciones_Delete(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pOpcion_Id As Integer) As String Implements IWCFSeguridad.Seg_Menu_Opciones_Delete
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_Opciones_Delete(pConexion, pModulo_Id, pMenu_Id, pOpcion_Id)
    End Function

    Function Seg_Menu_Opciones_ListKey(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pOpcion_Id As Integer) As WELVAVEX.AccesoTablas.TRegSegMenuOpciones Implements IWCFSeguridad.Seg_Menu_Opciones_ListKey
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_Opciones_ListKey(pConexion, pModulo_Id, pMenu_Id, pOpcion_Id)
    End Function
    ''' <summary>
    ''' Looks up an option by both menu name and option name within pModulo_Id, and is routed to
    ''' Seg_Menu_Opciones_X_Nombre_MenuNombre, whose name differs from the contract's.
    ''' </summary>
    Function Seg_Menu_Opciones_ListKeyNombre_MenuNombre(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Nombre As String, ByVal pOpcion_Nombre As String) As WELVAVEX.AccesoTablas.TRegSegMenuOpciones Implements IWCFSeguridad.Seg_Menu_Opciones_ListKeyNombre_MenuNombre
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_Opciones_X_Nombre_MenuNombre(pConexion, pModulo_Id, pMenu_Nombre, pOpcion_Nombre)
    End Function
    ''' <summary>
    ''' Uses a mixed key: the menu by name, the option by numeric id, both within pModulo_Id.
    ''' </summary>
    Function Seg_Menu_Opciones_ListKeyNombre(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Nombre As String, ByVal pOpcion_Id As Integer) As WELVAVEX.AccesoTablas.TRegSegMenuOpciones Implements IWCFSeguridad.Seg_Menu_Opciones_ListKeyNombre
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_Opciones_ListKeyNombre(pConexion, pModulo_Id, pMenu_Nombre, pOpcion_Id)
    End Function

    ''' <summary>
    ''' The reverse mix of the method above: the menu by numeric id, the option by name.
    ''' </summary>
    Function Seg_Menu_Opciones_ListKeyOpcionNombre(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pOpcion_Nombre As String) As WELVAVEX.AccesoTablas.TRegSegMenuOpciones Implements IWCFSeguridad.Seg_Menu_Opciones_ListKeyOpcionNombre
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_Opciones_ListKeyOpcionNombre(pConexion, pModulo_Id, pMenu_Id, pOpcion_Nombre)
    End Function

    ''' <summary>
    ''' Unlike most List operations in this class, this one returns a typed List of
    ''' TRegSegMenuOpciones instead of a DataSet, and it is routed to Seg_Menu_Opciones_Lista.
    ''' </summary>
    Function Seg_Menu_Opciones_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegSegMenuOpciones) Implements IWCFSeguridad.Seg_Menu_Opciones_List
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_Opciones_Lista(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The role variant takes module and role only; the user variant below adds pUsaurio_Id after
    ''' pRol_Id.
    ''' </summary>
    Function Seg_Menu_Opciones_List_Con_Permisos_x_Rol(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pRol_Id As Integer) As System.Data.DataSet Implements IWCFSeguridad.Seg_Menu_Opciones_List_Con_Permisos_x_Rol
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_Opciones_List_ConPermisos_x_Rol(pConexion, pModulo_Id, pRol_Id)
    End Function

    Function Seg_Menu_Opciones_List_Con_Permisos_x_Usuario(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pRol_Id As Integer, ByVal pUsaurio_Id As Integer) As System.Data.DataSet Implements IWCFSeguridad.Seg_Menu_Opciones_List_Con_Permisos_x_Usuario
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_Opciones_List_ConPermisos_x_Usuario(pConexion, pModulo_Id, pRol_Id, pUsaurio_Id)
    End Function

    Function Seg_Menu_Opciones_Insert_Permisos_x_Rol(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String Implements IWCFSeguridad.Seg_Menu_Opciones_Insert_Permisos_x_Rol
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_Opciones_Insert_Permisos_x_Rol(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Fills the third and fourth arguments of the business call with literal zeros, so callers of
    ''' this contract cannot send other values for them; changing what is passed there means
    ''' changing this line.
    ''' </summary>
    Function Seg_Menu_Opciones_Insert_Permisos_x_Usuario(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String Implements IWCFSeguridad.Seg_Menu_Opciones_Insert_Permisos_x_Usuario
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_Opciones_Insert_Permisos_x_Usuario(pConexion, pDatos, 0, 0)
    End Function

    ''' <summary>
    ''' Routed to Seg_Menu_Opciones_ListaValidar, and its companion below to
    ''' Seg_Menu_Opciones_ActualizarValidar; both business names drop the underscore before Validar.
    ''' </summary>
    Function Seg_Menu_Opciones_Lista_Validar(ByVal pConexion As String, ByVal pModulo_Id As Integer) As System.Data.DataSet Implements IWCFSeguridad.Seg_Menu_Opciones_Lista_Validar
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_Opciones_ListaValidar(pConexion, pModulo_Id)
    End Function

    Function Seg_Menu_Opciones_Actualizar_Validar(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String Implements IWCFSeguridad.Seg_Menu_Opciones_Actualizar_Validar
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_Opciones_ActualizarValidar(pConexion, pDatos)
    End Function

#End Region

#Region "Rol"

    ''' <summary>
    ''' Role operations take a TRegSegRol record for insert and update and the role id alone for
    ''' delete and ListKey.
    ''' </summary>
    Function Seg_Rol_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegRol) As String Implements IWCFSeguridad.Seg_Rol_Insert
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Rol_Insert(pConexion, pDatos)
    End Function

    Function Seg_Rol_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegRol) As String Implements IWCFSeguridad.Seg_Rol_Update
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Rol_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The delete is forwarded to Seg_Rol_Delete_Cascada rather than to a method named
    ''' Seg_Rol_Delete, so the contract name does not show which business method runs.
    ''' </summary>
    Function Seg_Rol_Delete(ByVal pConexion As String, ByVal pRol_Id As Integer) As String Implements IWCFSeguridad.Seg_Rol_Delete
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Rol_Delete_Cascada(pConexion, pRol_Id)
    End Function

    Function Seg_Rol_ListKey(ByVal pConexion As String, ByVal pRol_Id As Integer) As WELVAVEX.AccesoTablas.TRegSegRol Implements IWCFSeguridad.Seg_Rol_ListKey
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Rol_ListKey(pConexion, pRol_Id)
    End Function

    Function Seg_Rol_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFSeguridad.Seg_Rol_List
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Rol_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Takes a parent level rather than a role id, and returns the DataSet from Seg_Rol_List_Hijos.
    ''' </summary>
    Function Seg_Rol_List_Hijos(ByVal pConexion As String, ByVal pNivel_Padre As Integer) As System.Data.DataSet Implements IWCFSeguridad.Seg_Rol_List_Hijos
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Rol_List_Hijos(pConexion, pNivel_Padre)
    End Function

    ''' <summary>
    ''' Reads through Seg_Rol_Obtener_Localizacion, while the write below goes to
    ''' Seg_Rol_Modificar_Localizacion, so reads and writes of role locations use different business
    ''' names.
    ''' </summary>
    Function Seg_Rol_Localizaciones(ByVal pConexion As String, ByVal pRol_Id As Integer) As System.Data.DataSet Implements IWCFSeguridad.Seg_Rol_Localizaciones
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Rol_Obtener_Localizacion(pConexion, pRol_Id)
    End Function

    ''' <summary>
    ''' The DataSet comes before pRol_Id, the same order Seg_Usuario_Modificar_Localizaciones uses
    ''' with pUsuario_Id.
    ''' </summary>
    Function Seg_Rol_Modificar_Localizaciones(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet, ByVal pRol_Id As Integer) As String Implements IWCFSeguridad.Seg_Rol_Modificar_Localizaciones
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Rol_Modificar_Localizacion(pConexion, pDatos, pRol_Id)
    End Function

#End Region

#Region "usuario"

    ''' <summary>
    ''' Unlike Update, Insert also takes pModulo_Id, placed between pConexion and pDatos in both the
    ''' contract and the business call.
    ''' </summary>
    Function Seg_Usuario_Insert(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegUsuario) As String Implements IWCFSeguridad.Seg_Usuario_Insert
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Usuario_Insert(pConexion, pModulo_Id, pDatos)
    End Function

    Function Seg_Usuario_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegUsuario) As String Implements IWCFSeguridad.Seg_Usuario_Update
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Usuario_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Forwards to Seg_Usuario_Delete_Seguridad_Licencias, not to a method named
    ''' Seg_Usuario_Delete.
    ''' </summary>
    Function Seg_Usuario_Delete(ByVal pConexion As String, ByVal pUsuario_Id As Integer) As String Implements IWCFSeguridad.Seg_Usuario_Delete
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad
        Return Tseguridad.Seg_Usuario_Delete_Seguridad_Licencias(pConexion, pUsuario_Id)
    End Function

    Function Seg_Usuario_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFSeguridad.Seg_Usuario_List
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Usuario_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Takes the same ParamFilter as Seg_Usuario_List but returns a typed List of TRegSegUsuario
    ''' instead of a DataSet.
    ''' </summary>
    Function Seg_Usuario_Lista_Usuarios(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegSegUsuario) Implements IWCFSeguridad.Seg_Usuario_Lista_Usuarios
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Usuario_Lista_Usuarios(pConexion, pParam)
    End Function

    ''' <summary>
    ''' None of the login operations takes pConexion; each variant adds its own inputs and returns
    ''' the TRegSegUsuario from the TSeguridad method of the same name.
    ''' </summary>
    Function Seg_Usuario_Login(ByVal pModulo_Id As Integer, ByVal pLogin As String, ByVal pPassword As String, ByVal pTipoValidacion As Integer) As WELVAVEX.AccesoTablas.TRegSegUsuario Implements IWCFSeguridad.Seg_Usuario_Login
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Usuario_Login(pModulo_Id, pLogin, pPassword, pTipoValidacion)
    End Function

    ''' <summary>
    ''' The agent login puts pEmp_Id before login and password, whereas Seg_Usuario_Login_PV puts
    ''' the company and branch ids last.
    ''' </summary>
    Function Seg_Usuario_Login_Agente(ByVal pModulo_Id As Integer, ByVal pEmp_Id As Integer, ByVal pLogin As String, ByVal pPassword As String) As WELVAVEX.AccesoTablas.TRegSegUsuario Implements IWCFSeguridad.Seg_Usuario_Login_Agente
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Usuario_Login_Agente(pModulo_Id, pEmp_Id, pLogin, pPassword)
    End Function

    ''' <summary>
    ''' Adds company and branch ids after pTipoValidacion, and the six arguments reach the business
    ''' call in the same order.
    ''' </summary>
    Function Seg_Usuario_Login_PV(ByVal pModulo_Id As Integer, ByVal pLogin As String, ByVal pPassword As String, ByVal pTipoValidacion As Integer, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer) As WELVAVEX.AccesoTablas.TRegSegUsuario Implements IWCFSeguridad.Seg_Usuario_Login_PV
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Usuario_Login_PV(pModulo_Id, pLogin, pPassword, pTipoValidacion, pEmp_id, pSuc_id)
    End Function

    'TASK #15196: APP Registro Ventas - 01 Nov 2022
    Function Seg_Usuario_Login_Huella(ByVal pModulo_Id As Integer, ByVal pHuella As String, ByVal pTipoValidacion As Integer, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer) As WELVAVEX.AccesoTablas.TRegSegUsuario Implements IWCFSeguridad.Seg_Usuario_Login_Huella
        ' Takes the pHuella string where the other logins take login and password; the remaining
        ' arguments follow the order of Seg_Usuario_Login_PV.
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad
        Return Tseguridad.Seg_Usuario_Login_Huella(pModulo_Id, pHuella, pTipoValidacion, pEmp_id, pSuc_id)
    End Function
    'FIN TASK #15196: APP Registro Ventas - 01 Nov 2022

    Function Seg_Usuario_Login_Licencia(ByVal pModulo_Id As Integer, ByVal pLogin As String, ByVal pPassword As String, ByVal pTipoValidacion As Integer, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pMaskAdress As String) As WELVAVEX.AccesoTablas.TRegSegUsuario Implements IWCFSeguridad.Seg_Usuario_Login_Licencia
        ' Takes the same arguments as Seg_Usuario_Login_PV plus pMaskAdress appended last, all
        ' forwarded in order.
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Usuario_Login_Licencia(pModulo_Id, pLogin, pPassword, pTipoValidacion, pEmp_id, pSuc_id, pMaskAdress)
    End Function

    ''' <summary>
    ''' Takes user and menu ids along with pConexion and returns the business method's string
    ''' unchanged; contract and business names match.
    ''' </summary>
    Function Seg_PV_Valida_Acceso_Transaccional_Administrativo(ByVal pConexion As String, ByVal pUsuario_Id As Integer, ByVal pMenu_id As Integer) As String Implements IWCFSeguridad.Seg_PV_Valida_Acceso_Transaccional_Administrativo
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad
        Return Tseguridad.Seg_PV_Valida_Acceso_Transaccional_Administrativo(pConexion, pUsuario_Id, pMenu_id)
    End Function

    ''' <summary>
    ''' Takes no pConexion, and the ids go through in user, role, module order.
    ''' </summary>
    Function Seg_Usuario_Generar_Menu(ByVal pUsuarioId As Integer, ByVal pRolId As Integer, ByVal pModuloId As Integer) As System.Data.DataSet Implements IWCFSeguridad.Seg_Usuario_Generar_Menu
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad
        Return Tseguridad.Seg_Usuario_Generar_Menu(pUsuarioId, pRolId, pModuloId)
    End Function

    ''' <summary>
    ''' Takes a parent level, as Seg_Rol_List_Hijos does; the ConRolesPorEmpresa variant further
    ''' down adds pEmpresa after it.
    ''' </summary>
    Function Seg_Usuario_Lista_ConRoles(ByVal pConexion As String, ByVal pNivel_Padre As Integer) As System.Data.DataSet Implements IWCFSeguridad.Seg_Usuario_Lista_ConRoles
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Usuario_Lista_ConRoles(pConexion, pNivel_Padre)
    End Function

    ''' <summary>
    ''' pUsuario is an integer id even though it lacks the _Id suffix used by the other parameters.
    ''' </summary>
    Function Seg_Usuario_Consultar_Nombre(ByVal pConexion As String, ByVal pUsuario As Integer) As String Implements IWCFSeguridad.Seg_Usuario_Consultar_Nombre
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad
        Return Tseguridad.Seg_Usuario_Consultar_Nombre(pConexion, pUsuario)
    End Function

    ''' <summary>
    ''' The contract name ends in 2, but the call goes to the form of Seg_Usuario_Validar_Opcion
    ''' that takes a TRegSegBitacoraValidacionOpcion record, not the six-argument form used by the
    ''' Seg_Usuario_Validar_Opcion contract below.
    ''' </summary>
    Function Seg_Usuario_Validar_Opcion2(ByVal pConexion As String, ByVal pOpcion As WELVAVEX.AccesoTablas.TRegSegBitacoraValidacionOpcion) As WELVAVEX.AccesoTablas.TRegSegUsuario Implements IWCFSeguridad.Seg_Usuario_Validar_Opcion2
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Usuario_Validar_Opcion(pConexion, pOpcion)
    End Function
    ''' <summary>
    ''' Takes the same record as the method above but is routed to
    ''' Seg_Usuario_Validar_OpcionSucursal.
    ''' </summary>
    Function Seg_Usuario_Validar_OpcionSucursal(ByVal pConexion As String, ByVal pOpcion As WELVAVEX.AccesoTablas.TRegSegBitacoraValidacionOpcion) As WELVAVEX.AccesoTablas.TRegSegUsuario Implements IWCFSeguridad.Seg_Usuario_Validar_OpcionSucursal
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Usuario_Validar_OpcionSucursal(pConexion, pOpcion)
    End Function

    Function Seg_Usuario_Validar_Opcion_Cadena(ByVal pConexion As String, ByVal pOpcion As WELVAVEX.AccesoTablas.TRegSegBitacoraValidacionOpcion) As WELVAVEX.AccesoTablas.TRegSegUsuario Implements IWCFSeguridad.Seg_Usuario_Validar_Opcion_Cadena
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Usuario_Validar_Opcion_Cadena(pConexion, pOpcion)
    End Function

    ''' <summary>
    ''' Takes login and password together with module, menu and option ids, and all six arguments go
    ''' through in order.
    ''' </summary>
    Function Seg_Usuario_Validar_Opcion(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pOpcion_Id As Integer, ByVal pLogin As String, ByVal pPassword As String) As WELVAVEX.AccesoTablas.TRegSegUsuario Implements IWCFSeguridad.Seg_Usuario_Validar_Opcion
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad
        Return Tseguridad.Seg_Usuario_Validar_Opcion(pConexion, pModulo_Id, pMenu_Id, pOpcion_Id, pLogin, pPassword)
    End Function

    ''' <summary>
    ''' Requires the current password along with the new one, whereas the variant below changes a
    ''' password from the login alone.
    ''' </summary>
    Function Seg_Usuario_Cambiar_Password(ByVal pLogin As String, ByVal pPassword As String, ByVal pNuevoPassword As String) As String Implements IWCFSeguridad.Seg_Usuario_Cambiar_Password
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Usuario_Cambiar_Password(pLogin, pPassword, pNuevoPassword)
    End Function

    ''' <summary>
    ''' Takes only the login and the new password: no current password and no pConexion.
    ''' </summary>
    Function Seg_Usuario_Cambiar_Password_Usuario_Especifico(ByVal pLogin As String, ByVal pNuevoPassword As String) As String Implements IWCFSeguridad.Seg_Usuario_Cambiar_Password_Usuario_Especifico
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Usuario_Cambiar_Password_Usuario_Especifico(pLogin, pNuevoPassword)
    End Function

    ''' <summary>
    ''' Reading a user's locations needs both pRol_Id and pUsuario_Id, and the call goes to
    ''' Seg_Usuario_Obtener_Localizacion.
    ''' </summary>
    Function Seg_Usuario_Localizaciones(ByVal pConexion As String, ByVal pRol_Id As Integer, ByVal pUsuario_Id As Integer) As System.Data.DataSet Implements IWCFSeguridad.Seg_Usuario_Localizaciones
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Usuario_Obtener_Localizacion(pConexion, pRol_Id, pUsuario_Id)
    End Function

    ''' <summary>
    ''' Writes through Seg_Usuario_Modificar_Localizacion and takes only pUsuario_Id with the
    ''' DataSet, even though the read above also needs the role id.
    ''' </summary>
    Function Seg_Usuario_Modificar_Localizaciones(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet, ByVal pUsuario_Id As Integer) As String Implements IWCFSeguridad.Seg_Usuario_Modificar_Localizaciones
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Usuario_Modificar_Localizacion(pConexion, pDatos, pUsuario_Id)
    End Function

    ''' <summary>
    ''' Takes no pConexion; the token string is whatever TSeguridad returns for the module and user
    ''' ids.
    ''' </summary>
    Function Seg_Usuario_Crear_Token_OffLine(ByVal pModulo_Id As Integer, ByVal pUsuario_Id As Integer) As String Implements IWCFSeguridad.Seg_Usuario_Crear_Token_OffLine
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Usuario_Crear_Token_OffLine(pModulo_Id, pUsuario_Id)
    End Function

    ''' <summary>
    ''' Takes only pConexion, with no filter or key.
    ''' </summary>
    Function Seg_Usuario_Seleccionar_Usuario_Permisos_Facturacion(ByVal pConexion As String) As System.Data.DataSet Implements IWCFSeguridad.Seg_Usuario_Seleccionar_Usuario_Permisos_Facturacion
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Usuario_Seleccionar_Usuario_Permisos_Facturacion(pConexion)
    End Function

    ''' <summary>
    ''' Sends two Huella strings for one user in a single call, whereas
    ''' Seg_Usuario_Actualizar_Huellas further down takes one pHuellaD string and no user id.
    ''' </summary>
    Function Seg_Usuario_Actualizar_Usuario_Huellas(ByVal pConexion As String, ByVal pUsuario As Integer, ByVal pHuella1 As String, ByVal pHuella2 As String) As String Implements IWCFSeguridad.Seg_Usuario_Actualizar_Usuario_Huellas
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Usuario_Actualizar_Usuario_Huellas(pConexion, pUsuario, pHuella1, pHuella2)
    End Function

    ''' <summary>
    ''' Takes no filter beyond pConexion and returns a DataSet.
    ''' </summary>
    Function Seg_Usuario_Lista_Usuarios_Huella(ByVal pConexion As String) As System.Data.DataSet Implements IWCFSeguridad.Seg_Usuario_Lista_Usuarios_Huella
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Usuario_Lista_Usuarios_Huella(pConexion)
    End Function

    ''' <summary>
    ''' Returns a DataSet rather than a Boolean, with the login string as the only key.
    ''' </summary>
    Function Seg_Usuario_Valida_Existencia(ByVal pConexion As String, ByVal pUsuario_Login As String) As System.Data.DataSet Implements IWCFSeguridad.Seg_Usuario_Valida_Existencia
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Usuario_Valida_Existencia(pConexion, pUsuario_Login)
    End Function

    ''' <summary>
    ''' Same as the method above but also sends the password, and the business name has an extra
    ''' underscore: Seg_Usuario_Valida_Existencia_Huella.
    ''' </summary>
    Function Seg_Usuario_Valida_ExistenciaHuella(ByVal pConexion As String, ByVal pUsuario_Login As String, ByVal pUsuario_Password As String) As System.Data.DataSet Implements IWCFSeguridad.Seg_Usuario_Valida_ExistenciaHuella
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Usuario_Valida_Existencia_Huella(pConexion, pUsuario_Login, pUsuario_Password)
    End Function

    ''' <summary>
    ''' Fetches one TRegSegUsuario by numeric id, whereas Seg_Usuario_Consulta_Login below looks one
    ''' up by name.
    ''' </summary>
    Function Seg_Usuario_ListKey(ByVal pConexion As String, ByVal pUsuario_Id As Integer) As WELVAVEX.AccesoTablas.TRegSegUsuario Implements IWCFSeguridad.Seg_Usuario_ListKey
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Usuario_ListKey(pConexion, pUsuario_Id)
    End Function

    Function Seg_Usuario_Consulta_Login(ByVal pConexion As String, ByVal pNombreUsuario As String) As WELVAVEX.AccesoTablas.TRegSegUsuario Implements IWCFSeguridad.Seg_Usuario_Consulta_Login
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Usuario_Consulta_Login(pConexion, pNombreUsuario)
    End Function

    ''' <summary>
    ''' Adds pEmpresa after the parameters of Seg_Usuario_Lista_ConRoles.
    ''' </summary>
    Function Seg_Usuario_Lista_ConRolesPorEmpresa(ByVal pConexion As String, ByVal pNivel_Padre As Integer, ByVal pEmpresa As Integer) As System.Data.DataSet Implements IWCFSeguridad.Seg_Usuario_Lista_ConRolesPorEmpresa
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Usuario_Lista_ConRolesPorEmpresa(pConexion, pNivel_Padre, pEmpresa)
    End Function

    ''' <summary>
    ''' Takes no pConexion and returns a full TRegSegUsuario for a module and login.
    ''' </summary>
    Function Seg_Usuario_Obtiene_Token_Temporal(ByVal pModulo_Id As Integer, ByVal pLogin As String) As WELVAVEX.AccesoTablas.TRegSegUsuario Implements IWCFSeguridad.Seg_Usuario_Obtiene_Token_Temporal
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Usuario_Obtiene_Token_Temporal(pModulo_Id, pLogin)
    End Function

    ''' <summary>
    ''' Both permission checks take module and menu ids; this one also takes pRol_Id, while the
    ''' _Rol_Usuario variant below takes no role id.
    ''' </summary>
    Function Seg_Usuario_Permiso_Modulo(ByVal pConexion As String, ByVal pModulo As Integer, ByVal pMenu As Integer, ByVal pRol_Id As Integer, ByVal pUsuario_Id As Integer) As String Implements IWCFSeguridad.Seg_Usuario_Permiso_Modulo
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Usuario_Permiso_Modulo(pConexion, pModulo, pMenu, pRol_Id, pUsuario_Id)
    End Function

    Function Seg_Usuario_Permiso_Modulo_Rol_Usuario(ByVal pConexion As String, ByVal pModulo As Integer, ByVal pMenu As Integer, ByVal pUsuario_Id As Integer) As String Implements IWCFSeguridad.Seg_Usuario_Permiso_Modulo_Rol_Usuario
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Usuario_Permiso_Modulo_Rol_Usuario(pConexion, pModulo, pMenu, pUsuario_Id)
    End Function

    ''' <summary>
    ''' All nine arguments go through unchanged and in order; pDocumento_Id is a string while every
    ''' other id here is an integer, and no pConexion is sent.
    ''' </summary>
    Function LDCODE_Validar_Codigo_Doble_Factor(ByVal pCodigoDF As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pUsuario_Id As Integer, ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pOpcion_Id As Integer, ByVal pTipo_Aprobacion_Uso As Integer, ByVal pDocumento_Id As String) As WELVAVEX.AccesoTablas.TRegValidacionDobleFactor Implements IWCFSeguridad.LDCODE_Validar_Codigo_Doble_Factor
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.LDCODE_Validar_Codigo_Doble_Factor(pCodigoDF, pEmp_Id, pSuc_Id, pUsuario_Id, pModulo_Id, pMenu_Id, pOpcion_Id, pTipo_Aprobacion_Uso, pDocumento_Id)
    End Function

    ''' <summary>
    ''' Enabling takes only the user id, while disabling below also takes pUsuario_Id_Deshabilita as
    ''' a second id.
    ''' </summary>
    Function Seg_Usuario_Habilitar_Cuenta(ByVal pConexion As String, ByVal pUsuario_Id As Integer) As String Implements IWCFSeguridad.Seg_Usuario_Habilitar_Cuenta
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad
        Return Tseguridad.Seg_Usuario_Habilitar_Cuenta(pConexion, pUsuario_Id)
    End Function

    Function Seg_Usuario_Deshabilitar_Cuenta(ByVal pConexion As String, ByVal pUsuario_Id As Integer, ByVal pUsuario_Id_Deshabilita As Integer) As String Implements IWCFSeguridad.Seg_Usuario_Deshabilitar_Cuenta
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad
        Return Tseguridad.Seg_Usuario_Deshabilitar_Cuenta(pConexion, pUsuario_Id, pUsuario_Id_Deshabilita)
    End Function

#End Region

#Region "Menú por Rol"

    ''' <summary>
    ''' Deleting a menu-by-role row needs module, menu and role ids in that order, while listing
    ''' uses a ParamFilter.
    ''' </summary>
    Function Seg_Menu_x_Rol_Delete(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pRol_Id As Integer) As String Implements IWCFSeguridad.Seg_Menu_x_Rol_Delete
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_x_Rol_Delete(pConexion, pModulo_Id, pMenu_Id, pRol_Id)
    End Function

    Function Seg_Menu_x_Rol_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFSeguridad.Seg_Menu_x_Rol_List
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_x_Rol_List(pConexion, pParam)
    End Function

#End Region

#Region "Parámetros de Licencia"

#End Region

#Region "Seg_Horario"

    ''' <summary>
    ''' Besides record-level insert and update, this group has Seg_Horario_Guardar, which takes a
    ''' whole DataSet in one call.
    ''' </summary>
    Function Seg_Horario_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegHorario) As String Implements IWCFSeguridad.Seg_Horario_Insert
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Horario_Insert(pConexion, pDatos)
    End Function

    Function Seg_Horario_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegHorario) As String Implements IWCFSeguridad.Seg_Horario_Update
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Horario_Update(pConexion, pDatos)
    End Function

    Function Seg_Horario_Delete(ByVal pConexion As String, ByVal pHorario_Id As Integer) As String Implements IWCFSeguridad.Seg_Horario_Delete
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Horario_Delete(pConexion, pHorario_Id)
    End Function

    Function Seg_Horario_ListKey(ByVal pConexion As String, ByVal pHorario_Id As Integer) As WELVAVEX.AccesoTablas.TRegSegHorario Implements IWCFSeguridad.Seg_Horario_ListKey
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Horario_ListKey(pConexion, pHorario_Id)
    End Function

    Function Seg_Horario_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFSeguridad.Seg_Horario_List
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Horario_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Takes a DataSet rather than a TRegSegHorario, so one call can carry several rows.
    ''' </summary>
    Function Seg_Horario_Guardar(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String Implements IWCFSeguridad.Seg_Horario_Guardar
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Horario_Guardar(pConexion, pDatos)
    End Function

#End Region

#Region "Seg_Horario_Detalle"

    ''' <summary>
    ''' Detail rows are written as TRegSegHorarioDetalle records, and their delete and ListKey below
    ''' use a three-part key.
    ''' </summary>
    Function Seg_Horario_Detalle_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegHorarioDetalle) As String Implements IWCFSeguridad.Seg_Horario_Detalle_Insert
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Horario_Detalle_Insert(pConexion, pDatos)
    End Function

    Function Seg_Horario_Detalle_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegHorarioDetalle) As String Implements IWCFSeguridad.Seg_Horario_Detalle_Update
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Horario_Detalle_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The key order is pHorario_Id, pHorario_Dia, pHora_Entrada; because pHora_Entrada is a Date,
    ''' its whole value, time part included, is forwarded to the business call.
    ''' </summary>
    Function Seg_Horario_Detalle_Delete(ByVal pConexion As String, ByVal pHorario_Id As Integer, ByVal pHorario_Dia As Integer, ByVal pHora_Entrada As Date) As String Implements IWCFSeguridad.Seg_Horario_Detalle_Delete
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Horario_Detalle_Delete(pConexion, pHorario_Id, pHorario_Dia, pHora_Entrada)
    End Function

    Function Seg_Horario_Detalle_ListKey(ByVal pConexion As String, ByVal pHorario_Id As Integer, ByVal pHorario_Dia As Integer, ByVal pHora_Entrada As Date) As WELVAVEX.AccesoTablas.TRegSegHorarioDetalle Implements IWCFSeguridad.Seg_Horario_Detalle_ListKey
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Horario_Detalle_ListKey(pConexion, pHorario_Id, pHorario_Dia, pHora_Entrada)
    End Function

    Function Seg_Horario_Detalle_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFSeguridad.Seg_Horario_Detalle_List
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Horario_Detalle_List(pConexion, pParam)
    End Function

#End Region

#Region "Seg_Password_Hitorico"

    ''' <summary>
    ''' For password history, delete and ListKey take pHistoria_Id and pUsuario_Id together, in that
    ''' order.
    ''' </summary>
    Function Seg_Password_Historico_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegPasswordHistorico) As String Implements IWCFSeguridad.Seg_Password_Historico_Insert
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Password_Historico_Insert(pConexion, pDatos)
    End Function

    Function Seg_Password_Historico_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegPasswordHistorico) As String Implements IWCFSeguridad.Seg_Password_Historico_Update
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Password_Historico_Update(pConexion, pDatos)
    End Function

    Function Seg_Password_Historico_Delete(ByVal pConexion As String, ByVal pHistoria_Id As Integer, ByVal pUsuario_Id As Integer) As String Implements IWCFSeguridad.Seg_Password_Historico_Delete
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Password_Historico_Delete(pConexion, pHistoria_Id, pUsuario_Id)
    End Function

    Function Seg_Password_Historico_ListKey(ByVal pConexion As String, ByVal pHistoria_Id As Integer, ByVal pUsuario_Id As Integer) As WELVAVEX.AccesoTablas.TRegSegPasswordHistorico Implements IWCFSeguridad.Seg_Password_Historico_ListKey
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Password_Historico_ListKey(pConexion, pHistoria_Id, pUsuario_Id)
    End Function

    Function Seg_Password_Historico_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFSeguridad.Seg_Password_Historico_List
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Password_Historico_List(pConexion, pParam)
    End Function

#End Region

#Region "Seg_Bitacora_Validacion_Opcion"

    ''' <summary>
    ''' Rows in this group are written as TRegSegBitacoraValidacionOpcion records, the same type the
    ''' Validar_Opcion operations above take.
    ''' </summary>
    Function Seg_Bitacora_Validacion_Opcion_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegBitacoraValidacionOpcion) As String Implements IWCFSeguridad.Seg_Bitacora_Validacion_Opcion_Insert
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Bitacora_Validacion_Opcion_Insert(pConexion, pDatos)
    End Function

    Function Seg_Bitacora_Validacion_Opcion_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegBitacoraValidacionOpcion) As String Implements IWCFSeguridad.Seg_Bitacora_Validacion_Opcion_Update
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Bitacora_Validacion_Opcion_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The key has five parts, module, menu, option, user and pFecha_Validacion, forwarded in that
    ''' order with the Date passed exactly as received.
    ''' </summary>
    Function Seg_Bitacora_Validacion_Opcion_Delete(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pOpcion_Id As Integer, ByVal pUsuario_Id As Integer, ByVal pFecha_Validacion As Date) As String Implements IWCFSeguridad.Seg_Bitacora_Validacion_Opcion_Delete
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Bitacora_Validacion_Opcion_Delete(pConexion, pModulo_Id, pMenu_Id, pOpcion_Id, pUsuario_Id, pFecha_Validacion)
    End Function

    Function Seg_Bitacora_Validacion_Opcion_ListKey(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pOpcion_Id As Integer, ByVal pUsuario_Id As Integer, ByVal pFecha_Validacion As Date) As WELVAVEX.AccesoTablas.TRegSegBitacoraValidacionOpcion Implements IWCFSeguridad.Seg_Bitacora_Validacion_Opcion_ListKey
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Bitacora_Validacion_Opcion_ListKey(pConexion, pModulo_Id, pMenu_Id, pOpcion_Id, pUsuario_Id, pFecha_Validacion)
    End Function

    Function Seg_Bitacora_Validacion_Opcion_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFSeguridad.Seg_Bitacora_Validacion_Opcion_List
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Bitacora_Validacion_Opcion_List(pConexion, pParam)
    End Function

#End Region

#Region "Seg_Menu_Favoritos"

    ''' <summary>
    ''' Favourites rows are keyed by module, menu and user ids for delete and ListKey.
    ''' </summary>
    Function Seg_Menu_Favoritos_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegMenuFavoritos) As String Implements IWCFSeguridad.Seg_Menu_Favoritos_Insert
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_Favoritos_Insert(pConexion, pDatos)
    End Function

    Function Seg_Menu_Favoritos_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSegMenuFavoritos) As String Implements IWCFSeguridad.Seg_Menu_Favoritos_Update
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_Favoritos_Update(pConexion, pDatos)
    End Function

    Function Seg_Menu_Favoritos_Delete(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pUsuario_Id As Integer) As String Implements IWCFSeguridad.Seg_Menu_Favoritos_Delete
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_Favoritos_Delete(pConexion, pModulo_Id, pMenu_Id, pUsuario_Id)
    End Function

    Function Seg_Menu_Favoritos_ListKey(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pUsuario_Id As Integer) As WELVAVEX.AccesoTablas.TRegSegMenuFavoritos Implements IWCFSeguridad.Seg_Menu_Favoritos_ListKey
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_Favoritos_ListKey(pConexion, pModulo_Id, pMenu_Id, pUsuario_Id)
    End Function

    Function Seg_Menu_Favoritos_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFSeguridad.Seg_Menu_Favoritos_List
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_Favoritos_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The contract name ConsultarFavoritos maps to Seg_Menu_Favoritos_Lista_x_Usuario, which takes
    ''' module and user ids.
    ''' </summary>
    Function Seg_Menu_Favoritos_ConsultarFavoritos(ByVal pConexion As String, ByVal pModulo_Id As Integer, ByVal pUsuario_Id As Integer) As System.Data.DataSet Implements IWCFSeguridad.Seg_Menu_Favoritos_ConsultarFavoritos
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_Favoritos_Lista_x_Usuario(pConexion, pModulo_Id, pUsuario_Id)
    End Function

    ''' <summary>
    ''' Saves a DataSet in one call, alongside the record-level insert and update above.
    ''' </summary>
    Function Seg_Menu_Favoritos_Guardar(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String Implements IWCFSeguridad.Seg_Menu_Favoritos_Guardar
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        Return Tseguridad.Seg_Menu_Favoritos_Guardar(pConexion, pDatos)
    End Function

#End Region

#Region "Funciones Sin Servicio"

    ''' <summary>
    ''' Version checks take a module id, a machine name and a DataSet, return a TRegSegVersion, and
    ''' need no pConexion.
    ''' </summary>
    Function Seg_Control_Version(ByVal pModulo_id As Integer, ByVal pMachineName As String, ByVal pDatos As System.Data.DataSet) As WELVAVEX.AccesoTablas.TRegSegVersion Implements IWCFSeguridad.Seg_Control_Version
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad
        Return Tseguridad.Seg_Control_Version(pModulo_id, pMachineName, pDatos)
    End Function

    ''' <summary>
    ''' Adds company and branch ids after the DataSet, in that order.
    ''' </summary>
    Function Seg_Control_Version_Sucursal(ByVal pModulo_id As Integer, ByVal pMachineName As String, ByVal pDatos As System.Data.DataSet, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer) As WELVAVEX.AccesoTablas.TRegSegVersion Implements IWCFSeguridad.Seg_Control_Version_Sucursal
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad
        Return Tseguridad.Seg_Control_Version_Sucursal(pModulo_id, pMachineName, pDatos, pEmp_id, pSuc_id)
    End Function

    ''' <summary>
    ''' Takes the same arguments as Seg_Control_Version but is routed to Seg_Control_Version_Con_Id.
    ''' </summary>
    Function Seg_Control_Version_Con_Id(ByVal pModulo_id As Integer, ByVal pMachineName As String, ByVal pDatos As System.Data.DataSet) As WELVAVEX.AccesoTablas.TRegSegVersion Implements IWCFSeguridad.Seg_Control_Version_Con_Id
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad
        Return Tseguridad.Seg_Control_Version_Con_Id(pModulo_id, pMachineName, pDatos)
    End Function

    ''' <summary>
    ''' Receives three separate DataTables instead of a DataSet and packs them into a new DataSet
    ''' before forwarding, so the business method gets a DataSet as the other version checks do.
    ''' </summary>
    Function Seg_Control_Version_Sucursal_Con_Id(ByVal pModulo_id As Integer, ByVal pMachineName As String, ByVal Tabla1 As System.Data.DataTable, ByVal Tabla2 As System.Data.DataTable, ByVal Tabla3 As System.Data.DataTable, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer) As WELVAVEX.AccesoTablas.TRegSegVersion Implements IWCFSeguridad.Seg_Control_Version_Sucursal_Con_Id
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad

        ' DataTableCollection.Add keeps insertion order, so Tabla1, Tabla2 and Tabla3 land at
        ' indexes 0, 1 and 2; Add throws if a table already belongs to another DataSet or if two
        ' tables share a name, and nothing here catches that.
        Dim ld_dataset As New DataSet
        ld_dataset.Tables.Add(Tabla1)
        ld_dataset.Tables.Add(Tabla2)
        ld_dataset.Tables.Add(Tabla3)

        Return Tseguridad.Seg_Control_Version_Sucursal_Con_Id(pModulo_id, pMachineName, ld_dataset, pEmp_id, pSuc_id)

    End Function

    Function Seg_Control_Version_Sucursal_Con_Prueba(ByVal pLIsta As System.Collections.Generic.List(Of String)) As WELVAVEX.AccesoTablas.TRegSegVersion Implements IWCFSeguridad.Seg_Control_Version_Sucursal_Con_Prueba


        Return Nothing
    End Function

    ''' <summary>
    ''' Takes a single TRegSegModulo with no pConexion and returns the business string.
    ''' </summary>
    Function Seg_Modulo_Actualizar_Version(ByVal pRegSegModulo As WELVAVEX.AccesoTablas.TRegSegModulo) As String Implements IWCFSeguridad.Seg_Modulo_Actualizar_Version
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad
        Return Tseguridad.Seg_Modulo_Actualizar_Version(pRegSegModulo)
    End Function

    ''' <summary>
    ''' This and the DatosActualiza operations below take no pConexion; they work from company,
    ''' branch and module ids or from a TRegDatosActualizador record, and this one is routed to
    ''' Seg_Modulo_Datos_Actualizador, which has an extra underscore.
    ''' </summary>
    Function Seg_Modulo_DatosActualizador(ByVal pEmp_Id As Integer, ByVal pSuc_id As Integer, ByVal pModulo_id As Integer) As WELVAVEX.AccesoTablas.TRegDatosActualizador Implements IWCFSeguridad.Seg_Modulo_DatosActualizador
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad
        Return Tseguridad.Seg_Modulo_Datos_Actualizador(pEmp_Id, pSuc_id, pModulo_id)
    End Function

    Function Seg_Modulo_DatosActualiza_LimpiarForzado(ByVal pEmp_Id As Integer, ByVal pSuc_id As Integer, ByVal pModulo_id As Integer) As Boolean Implements IWCFSeguridad.Seg_Modulo_DatosActualiza_LimpiarForzado

        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad
        Return Tseguridad.Seg_Modulo_DatosActualiza_LimpiarForzado(pEmp_Id, pSuc_id, pModulo_id)
    End Function

    ''' <summary>
    ''' Takes a whole TRegDatosActualizador and returns a Boolean, as does AsignarxSucursal below.
    ''' </summary>
    Function Seg_Modulo_DatosActualiza_AsignarTodo(ByVal pRegDatosActualizador As WELVAVEX.AccesoTablas.TRegDatosActualizador) As Boolean Implements IWCFSeguridad.Seg_Modulo_DatosActualiza_AsignarTodo
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad
        Return Tseguridad.Seg_Modulo_DatosActualiza_AsignarTodo(pRegDatosActualizador)
    End Function

    ''' <summary>
    ''' Takes company and branch only, with no module id, and returns one TRegDatosActualizador.
    ''' </summary>
    Function Seg_Modulo_DatosActualiza_ListSucursal(ByVal pEmp_Id As Integer, ByVal pSuc_id As Integer) As WELVAVEX.AccesoTablas.TRegDatosActualizador Implements IWCFSeguridad.Seg_Modulo_DatosActualiza_ListSucursal
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad
        Return Tseguridad.Seg_Modulo_DatosActualiza_ListSucursal(pEmp_Id, pSuc_id)
    End Function

    Function Seg_Modulo_DatosActualiza_AsignarxSucursal(ByVal pRegDatosActualizador As WELVAVEX.AccesoTablas.TRegDatosActualizador) As Boolean Implements IWCFSeguridad.Seg_Modulo_DatosActualiza_AsignarxSucursal
        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad
        Return Tseguridad.Seg_Modulo_DatosActualiza_AsignarxSucursal(pRegDatosActualizador)
    End Function

    Function Seg_Modulo_DatosActualiza_AsignarForzado(ByVal pEmp_Id As Integer, ByVal pSuc_id As Integer, ByVal pModulo_id As Integer) As Boolean Implements IWCFSeguridad.Seg_Modulo_DatosActualiza_AsignarForzado

        Dim Tseguridad = New WELVAVEX.ControlBussness.TSeguridad
        Return Tseguridad.Seg_Modulo_DatosActualiza_AsignarForzado(pEmp_Id, pSuc_id, pModulo_id)

    End Function

    ''' <summary>
    ''' Uses TCatalogo rather than TSeguridad, created inline for this call; the eight arguments go
    ''' through in order.
    ''' </summary>
    Function Msg_Message_Save(ByVal pEmp_ID As Integer, ByVal pSuc_ID As Integer, ByVal pCaja_ID As Integer, ByVal pModulo_Id As Integer, ByVal pFecha As Date, ByVal pCodigo As String, ByVal pDescripcion As String, ByVal pDescripcion_Full As String) As String Implements IWCFSeguridad.Msg_Message_Save
        Return (New WELVAVEX.ControlBussness.TCatalogo).Msg_Message_Save(pEmp_ID, pSuc_ID, pCaja_ID, pModulo_Id, pFecha, pCodigo, pDescripcion, pDescripcion_Full)
    End Function

    ''' <summary>
    ''' Always passes False as the fourth argument of Bitacora_OnLine_Insert; clients that need True
    ''' must call Bitacora_OnLine_Insert_ConParam, which fills it from pActivar_Bitacora.
    ''' </summary>
    Function Bitacora_OnLine_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegPVBitacoraOnLine, ByVal pPVOffLine As Integer) As String Implements IWCFSeguridad.Bitacora_OnLine_Insert
        Return (New WELVAVEX.ControlBussness.TSeguridad).Bitacora_OnLine_Insert(pConexion, pDatos, pPVOffLine, False)
    End Function

    Function Bitacora_OnLine_Insert_ConParam(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegPVBitacoraOnLine, ByVal pPVOffLine As Integer, ByVal pActivar_Bitacora As Boolean) As String Implements IWCFSeguridad.Bitacora_OnLine_Insert_ConParam
        Return (New WELVAVEX.ControlBussness.TSeguridad).Bitacora_OnLine_Insert(pConexion, pDatos, pPVOffLine, pActivar_Bitacora)
    End Function

    ''' <summary>
    ''' Update takes a DataSet, unlike Insert, which takes a TRegPVBitacoraOnLine record.
    ''' </summary>
    Function Bitacora_OnLine_Update(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String Implements IWCFSeguridad.Bitacora_OnLine_Update
        Return (New WELVAVEX.ControlBussness.TSeguridad).Bitacora_OnLine_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Takes only pConexion, with no key.
    ''' </summary>
    Function Bitacora_OnLine_Delete(ByVal pConexion As String) As String Implements IWCFSeguridad.Bitacora_OnLine_Delete
        Return (New WELVAVEX.ControlBussness.TSeguridad).Bitacora_OnLine_Delete(pConexion)
    End Function

    ''' <summary>
    ''' Keyed by company, branch and pCaja_Id, in that order.
    ''' </summary>
    Function Bitacora_OnLine_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer) As WELVAVEX.AccesoTablas.TRegPVBitacoraOnLine Implements IWCFSeguridad.Bitacora_OnLine_ListKey
        Return (New WELVAVEX.ControlBussness.TSeguridad).Bitacora_OnLine_ListKey(pConexion, pEmp_Id, pSuc_Id, pCaja_Id)
    End Function

    Function Bitacora_OnLine_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFSeguridad.Bitacora_OnLine_List
        Return (New WELVAVEX.ControlBussness.TSeguridad).Bitacora_OnLine_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Sucursal_OffLine rows are keyed by company and branch ids for delete and ListKey.
    ''' </summary>
    Function Sucursal_OffLine_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSucursalOffLine) As String Implements IWCFSeguridad.Sucursal_OffLine_Insert
        Return (New WELVAVEX.ControlBussness.TSeguridad).Sucursal_OffLine_Insert(pConexion, pDatos)
    End Function

    Function Sucursal_OffLine_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegSucursalOffLine) As String Implements IWCFSeguridad.Sucursal_OffLine_Update
        Return (New WELVAVEX.ControlBussness.TSeguridad).Sucursal_OffLine_Update(pConexion, pDatos)
    End Function

    Function Sucursal_OffLine_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer) As String Implements IWCFSeguridad.Sucursal_OffLine_Delete
        Return (New WELVAVEX.ControlBussness.TSeguridad).Sucursal_OffLine_Delete(pConexion, pEmp_id, pSuc_id)
    End Function

    Function Sucursal_OffLine_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer) As WELVAVEX.AccesoTablas.TRegSucursalOffLine Implements IWCFSeguridad.Sucursal_OffLine_ListKey
        Return (New WELVAVEX.ControlBussness.TSeguridad).Sucursal_OffLine_ListKey(pConexion, pEmp_id, pSuc_id)
    End Function

    Function Sucursal_OffLine_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFSeguridad.Sucursal_OffLine_List
        Return (New WELVAVEX.ControlBussness.TSeguridad).Sucursal_OffLine_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Returns a Boolean for a company and branch pair, whereas Sucursal_OffLine_ListKey above
    ''' returns the full record for the same pair.
    ''' </summary>
    Function ConsultaSucursalOffline(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As Boolean Implements IWCFSeguridad.ConsultaSucursalOffline
        Return (New WELVAVEX.ControlBussness.TSeguridad).ConsultaSucursalOffline(pConexion, pEmp_Id, pSuc_Id)
    End Function

    ''' <summary>
    ''' Takes no arguments and has no Try, so a failure inside Seguridad_Eco reaches the client as a
    ''' WCF error reply rather than as False.
    ''' </summary>
    Function Seguridad_Eco() As Boolean Implements IWCFSeguridad.Seguridad_Eco

        Return (New WELVAVEX.ControlBussness.TSeguridad).Seguridad_Eco

    End Function

    ''' <summary>
    ''' The client sends module id, login and password as one pipe-separated string and gets one
    ''' string back: "Nombre|Llave|Usuario_Id" on success, the record's Mensaje when it holds text,
    ''' or "Credenciales Incorrectas." when no record comes back.
    ''' </summary>
    Function Seg_Usuario_Login_HandHeld(ByVal pCadena As String) As String Implements IWCFSeguridad.Seg_Usuario_Login_HandHeld
        '21/01/2021 Creada para HandingHelp
        Dim LResultado As String = ""
        ' The splitting is inside the Try as well, so a null pCadena, or one with fewer than three
        ' fields, lands in the Catch and comes back as error text.
        Try
            Dim TSeguridad As New WELVAVEX.ControlBussness.TSeguridad
            Dim RegSegUsuario As WELVAVEX.AccesoTablas.TRegSegUsuario
            ' The same string is split once per field; "3|user1|pw" yields "3", "user1" and "pw",
            ' any fourth or later field is ignored, and Modulo_id stays a String.
            Dim Modulo_id As String = pCadena.Split("|")(0)
            Dim Login As String = pCadena.Split("|")(1)
            Dim PassWord As String = pCadena.Split("|")(2)

            ' Passes three arguments, leaving out the pTipoValidacion that the Seg_Usuario_Login
            ' contract operation sends.
            RegSegUsuario = TSeguridad.Seg_Usuario_Login(Modulo_id, Login, PassWord)


            If Not IsNothing(RegSegUsuario) Then
                ' A record whose Mensaje is empty counts as success; otherwise the message alone
                ' is returned, so the caller gets either the three fields or the message text.
                If RegSegUsuario.Mensaje = "" Then
                    ' With Nombre "Caja 1", Llave "K" and Usuario_Id 7 the reply is "Caja 1|K|7",
                    ' and the client splits on the same pipe character to read them back.
                    LResultado = RegSegUsuario.Nombre & "|" & RegSegUsuario.Llave & "|" & RegSegUsuario.Usuario_Id
                Else
                    LResultado = RegSegUsuario.Mensaje.ToString()
                End If
            Else
                LResultado = "Credenciales Incorrectas."
            End If
            Return LResultado

        Catch ex As Exception
            ' The reply is a leading space, this fixed prefix and the exception message, returned
            ' as an ordinary string, so clients have to inspect the text rather than catch an
            ' error.
            LResultado = " Error Consumiendo Seg_Usuario_Login_HandHelp " & ex.Message
            Return LResultado
        End Try

    End Function
    ''' <summary>
    ''' The TSeguridad instance is created before the Try, so only exceptions thrown by Health_Check
    ''' itself become message text; an exception while constructing it reaches the client as a WCF
    ''' error reply.
    ''' </summary>
    Function Health_Check() As String Implements IWCFSeguridad.Health_Check
        Dim LResultado As String = ""
        Dim ldTseguridad As New WELVAVEX.ControlBussness.TSeguridad

        Try

            ' On success the business string is returned as is; on failure the bare exception
            ' message comes back with no prefix, so both arrive as plain strings.
            Return ldTseguridad.Health_Check()

        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Performs the same three-argument login as Seg_Usuario_Login_HandHeld, but from separate
    ''' parameters and with a narrower reply that never includes the name, key or id.
    ''' </summary>
    Function Seg_Usuario_Login_App(ByVal pModulo As Integer, ByVal pLogin As String, ByVal pPassword As String) As String Implements IWCFSeguridad.Seg_Usuario_Login_App
        '21/01/2021 Creada para HandingHelp
        Dim LResultado As String = ""
        Try
            Dim TSeguridad As WELVAVEX.ControlBussness.TSeguridad = New WELVAVEX.ControlBussness.TSeguridad
            Dim RegSegUsuario As WELVAVEX.AccesoTablas.TRegSegUsuario

            RegSegUsuario = TSeguridad.Seg_Usuario_Login(pModulo, pLogin, pPassword)


            If Not IsNothing(RegSegUsuario) Then
                ' Unlike the HandHeld variant, this one does not check whether Mensaje is empty:
                ' whatever it holds is the whole reply, and a Nothing Mensaje makes ToString
                ' throw, which the Catch turns into error text.
                LResultado = RegSegUsuario.Mensaje.ToString()
            Else
                LResultado = "Credenciales Incorrectas."
            End If

            Return LResultado

        Catch ex As Exception
            ' Follows the same error-text convention as the HandHeld login, with this method's
            ' name in the prefix.
            LResultado = " Error Consumiendo Seg_Usuario_Login_App " & ex.Message
            Return LResultado
        End Try

    End Function

    ''' <summary>
    ''' Reads URL_SITE_DASHBOARD through TCatalogo and has three outcomes: the URL, an empty string
    ''' when no record or no URL comes back, or "Error: " followed by the exception message.
    ''' </summary>
    Function URL_Dashboard_App() As String Implements IWCFSeguridad.URL_Dashboard_App
        Dim TCatalogo As WELVAVEX.ControlBussness.TCatalogo = New WELVAVEX.ControlBussness.TCatalogo
        ' The New record made here is replaced by the lookup's result, which may be Nothing; the
        ' check below handles that case.
        Dim RegParamGenerales As New WELVAVEX.AccesoTablas.TRegParamGenerales
        Dim Resultado As String = ""

        Try
            RegParamGenerales = TCatalogo.ParametroGeneral_List_Dashboard_App()
            ' AndAlso short-circuits, so URL_SITE_DASHBOARD is read only when a record came back;
            ' a Nothing or empty value leaves Resultado as "".
            If Not IsNothing(RegParamGenerales) AndAlso Not String.IsNullOrEmpty(RegParamGenerales.URL_SITE_DASHBOARD) Then
                Resultado = RegParamGenerales.URL_SITE_DASHBOARD
            End If

        Catch ex As Exception
            Resultado = "Error: " & ex.Message.ToString()
        End Try

        Return Resultado
    End Function

    ''' <summary>
    ''' In-process callers who omit pHuella pass an empty string; the handle and reader-type
    ''' integers and both Huella strings are forwarded in order.
    ''' </summary>
    Function Seg_Usuario_Valida_Huella(ByVal pConexion As String, ByVal pHandleToInt32 As Integer, ByVal pTipoLector As Integer, ByVal pHuella2 As String, Optional ByVal pHuella As String = "") As WELVAVEX.AccesoTablas.TRegHuellaDigital Implements IWCFSeguridad.Seg_Usuario_Valida_Huella
        Return (New WELVAVEX.ControlBussness.TSeguridad).Seg_Usuario_Valida_Huella(pConexion, pHandleToInt32, pTipoLector, pHuella2, pHuella)
    End Function

    ''' <summary>
    ''' Has the same signature as Seg_Usuario_Valida_Huella but is routed to Empleado_Valida_Huella,
    ''' so the user and employee checks share one argument order.
    ''' </summary>
    Function Empleado_Valida_Huella(ByVal pConexion As String, ByVal pHandleToInt32 As Integer, ByVal pTipoLector As Integer, ByVal pHuella2 As String, Optional ByVal pHuella As String = "") As WELVAVEX.AccesoTablas.TRegHuellaDigital Implements IWCFSeguridad.Empleado_Valida_Huella
        Return (New WELVAVEX.ControlBussness.TSeguridad).Empleado_Valida_Huella(pConexion, pHandleToInt32, pTipoLector, pHuella2, pHuella)
    End Function

    ''' <summary>
    ''' Takes one pHuellaD string and no id, and forwards it to Seg_Usuario_Actualiza_Huellas, whose
    ''' business name reads Actualiza rather than Actualizar.
    ''' </summary>
    Function Seg_Usuario_Actualizar_Huellas(ByVal pConexion As String, ByVal pHuellaD As String) As String Implements IWCFSeguridad.Seg_Usuario_Actualizar_Huellas
        Return (New WELVAVEX.ControlBussness.TSeguridad).Seg_Usuario_Actualiza_Huellas(pConexion, pHuellaD)
    End Function

    ''' <summary>
    ''' The employee counterpart of the method above, routed to Seg_Empleado_Actualiza_Huellas.
    ''' </summary>
    Function Seg_Empleado_Actualizar_Huellas(ByVal pConexion As String, ByVal pHuellaD As String) As String Implements IWCFSeguridad.Seg_Empleado_Actualizar_Huellas
        Return (New WELVAVEX.ControlBussness.TSeguridad).Seg_Empleado_Actualiza_Huellas(pConexion, pHuellaD)
    End Function

    'SC-10645
    Function Seg_Valida_Huella_Empleado(ByVal pConexion As String, ByVal pHuella As String) As WELVAVEX.AccesoTablas.TRegHuellaDigital Implements IWCFSeguridad.Seg_Valida_Huella_Empleado
        ' Checks an employee by pHuella alone through Valida_Huella_Empleado, without the handle
        ' or reader type that Empleado_Valida_Huella takes.
        Return (New WELVAVEX.ControlBussness.TSeguridad).Valida_Huella_Empleado(pConexion, pHuella)
    End Function

    ''' <summary>
    ''' Passes company, branch, cashier user and pDF_Id in that order, and the business string comes
    ''' back unchanged.
    ''' </summary>
    Function LDCODE_Validar_Codigo_Switch_Autonomo_Tradicional(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pUsuario_Cajero As Integer, ByVal pDF_Id As Integer) As String Implements IWCFSeguridad.LDCODE_Validar_Codigo_Switch_Autonomo_Tradicional
        Return (New WELVAVEX.ControlBussness.TSeguridad).LDCODE_Validar_Codigo_Switch_Autonomo_Tradicional(pConexion, pEmp_Id, pSuc_Id, pUsuario_Cajero, pDF_Id)
    End Function

#End Region

End Class
