' WCF contract for querying articles and maintaining their images and suggested articles, with
' lookups of companies, branches, general parameters and news with their branch locations. Most
' operations take the connection argument first. Keyed reads return single records, and
' ParamFilter-driven lists return either a DataSet or a typed List. Writes return a String. Record
' types from WELVAVEX.AccesoTablas travel across the service, so they must stay serializable for
' WCF.
Imports System.ServiceModel
Imports WELVAVEX.AccesoTablas
''' <summary>
''' Declared without an access modifier, so the interface is Friend and visible only inside its own
''' assembly.
''' </summary>
<ServiceContract()>
Interface IWCFConsultaArticulo

    <OperationContract()>
    Sub DoWork()

    <OperationContract()>
    Function Articulo_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As TRegArticulo

    <OperationContract()>
    Function Articulo_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet


    <OperationContract()>
    Function Articulo_Imagen_Insert(ByVal pConexion As String, ByVal pDatos As TRegArticuloImagen) As String

    <OperationContract()>
    Function Articulo_Imagen_Update(ByVal pConexion As String, ByVal pDatos As TRegArticuloImagen) As String

    ''' <summary>
    ''' Insert and update take the whole image record. Delete instead identifies the image by
    ''' company, article and path, not by the numeric image id used in Articulo_Imagen_ListKey.
    ''' </summary>
    <OperationContract()>
    Function Articulo_Imagen_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pImagen_Path As String) As String

    <OperationContract()>
    Function Articulo_Imagen_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pImagen_Id As Long) As TRegArticuloImagen

    <OperationContract()>
    Function Articulo_Imagen_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    ''' <summary>
    ''' Identifies the image by its name, unlike the other image operations, which use an id or a
    ''' path.
    ''' </summary>
    <OperationContract()>
    Function Articulo_Imagen_Actualizar_Principal(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pNombreImagen As String) As String

    <OperationContract()>
    Function Articulo_Imagen_Consultar(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pArticulo_Id As String) As DataSet

    ''' <summary>
    ''' Insert takes a ParamFilter as well as the record. Delete keys on the article paired with the
    ''' suggested article code.
    ''' </summary>
    <OperationContract()>
    Function Articulo_Sugerido_Insert(pConexion As String, pDatos As TRegArticuloSugerido, pParam As ParamFilter) As String

    <OperationContract()>
    Function Articulo_Sugerido_Delete(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pArticulo_Sugerido As String) As String

    <OperationContract()>
    Function Articulo_Sugerido_List(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' These Inicial operations and ParametroGeneral_List_Inicial take no connection argument, so
    ''' they can be called without one.
    ''' </summary>
    <OperationContract()>
    Function Empresa_List_Inicial(ByVal pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Takes a user record in place of the connection argument and returns typed branch records
    ''' rather than a DataSet.
    ''' </summary>
    <OperationContract()>
    Function Sucursal_List(ByVal pUsuario As TRegSegUsuario, ByVal pParam As ParamFilter) As List(Of TRegSucursal)

    <OperationContract()>
    Function Sucursal_List_Inicial(ByVal pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Sucursal_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As TRegSucursal

    <OperationContract()>
    Function ParametroGeneral_List(ByVal pConexion As String) As TRegParamGenerales

    <OperationContract()>
    Function ParametroGeneral_List_Inicial() As TRegParamGenerales

    ''' <summary>
    ''' Locations arrive as a DataSet, while Noticias_Obtener_Localizacion returns them as typed
    ''' TRegNoticiaSucursal records.
    ''' </summary>
    <OperationContract()>
    Function Noticias_Salvar_Localizaciones(ByVal pConexion As String, ByVal pData As DataSet) As String

    <OperationContract()>
    Function Noticias_Obtener_Localizacion(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegNoticiaSucursal)

    <OperationContract()>
    Function Noticias_ListKey(ByVal pConexion As String, pEmp_id As Integer, pNoticia_id As Integer) As TRegNoticias

    <OperationContract()>
    Function Noticias_Insert(pConexion As String, ByVal pDatos As TRegNoticias) As String

    <OperationContract()>
    Function Noticias_Update(pConexion As String, ByVal pDatos As TRegNoticias) As String

    <OperationContract()>
    Function Noticias_Delete(pConexion As String, ByVal pEmp_id As Integer, ByVal pNoticias_id As Long) As String

    <OperationContract()>
    Function Noticias_List(pConexion As String, pParam As ParamFilter) As List(Of TRegNoticias)

End Interface
