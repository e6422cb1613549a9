' Declares the WCF contract for a catalog service, with each member exposed as a request-reply
' operation and grouped in regions by the record type it reads or writes. Most operations take the
' pConexion string first and then one of three things: a TReg record to insert, update or save; a
' composite key of Integer or String ids, usually led by the company id, to delete or fetch one
' record; or a ParamFilter that returns many rows as a typed List, a DataSet or a DataTable. Every
' Insert, Update, Delete and Save returns a String, checks return a Boolean and counters an
' Integer. Some operations take a TRegSegUsuario record, a pllave or pLlave string, or nothing in
' place of pConexion. The contract keeps no state of its own, so every call carries all the keys
' it needs.
Imports System.ServiceModel
Imports WELVAVEX.AccesoTablas

''' <summary>
''' With no Name or Namespace argument, WCF publishes the contract under the interface name and its
''' default namespace. Endpoint configuration and generated proxies bind to that identity, so
''' renaming the interface or adding a namespace changes what every existing client must use. WCF
''' also names each operation after its method, and operation names must be unique within a
''' contract, so none of the members below can be overloaded.
''' </summary>
<ServiceContract()>
Public Interface IWCFCatalogo

    ''' <summary>
    ''' As a Sub with no IsOneWay setting, this is still request-reply. A client blocks until an
    ''' empty reply arrives, and an exception thrown by the implementation reaches the caller as an
    ''' error reply.
    ''' </summary>
    <OperationContract()>
    Sub DoWork()

#Region " TRegEmpresa "

    ''' <summary>
    ''' This is the only company write that takes both pConexion and a TRegSegUsuario. A caller
    ''' creating a company must supply the user record, while Empresa_Update below needs only
    ''' pConexion and the record. Over a channel the record is serialized, so changes the service
    ''' makes to pDatos never reach the caller except through the returned String.
    ''' </summary>
    <OperationContract()>
    Function Empresa_Insert(ByVal pConexion As String, ByVal pDatos As TRegEmpresa, ByVal pUsuario As TRegSegUsuario) As String
    <OperationContract()>
    Function Empresa_Update(ByVal pConexion As String, ByVal pDatos As TRegEmpresa) As String
    ''' <summary>
    ''' Delete and ListKey identify a company by one Integer. That same value leads the composite
    ''' keys of most other regions as pEmp_Id or pEmpId.
    ''' </summary>
    <OperationContract()>
    Function Empresa_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer) As String
    <OperationContract()>
    Function Empresa_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer) As TRegEmpresa
    ''' <summary>
    ''' No pConexion is passed here. Whatever the implementation needs besides the filter must come
    ''' from the TRegSegUsuario record or from the service itself.
    ''' </summary>
    <OperationContract()>
    Function Empresa_Lista(ByVal pUsuario As TRegSegUsuario, ByVal pParam As ParamFilter) As List(Of TRegEmpresa)
    ''' <summary>
    ''' The reply is an untyped DataSet, so its tables and columns are set by the implementation,
    ''' not by this contract. A client reading it depends on names the WSDL does not describe.
    ''' </summary>
    <OperationContract()>
    Function Empresa_ListCombo(ByVal pUsuario As TRegSegUsuario) As DataSet
#End Region
#Region "TRegAXBXS"

    ''' <summary>
    ''' The key has four parts in the order company, branch, warehouse, article, and the article id
    ''' is a String. WCF names message parts after parameters, so renaming pEmpId to match the
    ''' pEmp_Id spelling used elsewhere would change the wire format and break existing proxies,
    ''' even though VB callers would still compile.
    ''' </summary>
    <OperationContract()>
    Function AXBXS_ListKey(ByVal pConexion As String, ByVal pEmpId As Integer, ByVal pSucId As Integer, ByVal pBodegaId As Integer, ByVal pArticulo_Id As String) As TRegAXBXS
    ''' <summary>
    ''' Unlike AXBXS_ListKey this takes no branch id: only company, warehouse and article, in that
    ''' order.
    ''' </summary>
    <OperationContract()>
    Function AxB_Existencia(ByVal pConexion As String, ByVal pEmpId As Integer, ByVal pBodegaId As Integer, ByVal pArticuloId As String) As DataSet
#End Region
#Region " TRegParamEmpresa "
    ''' <summary>
    ''' A single Save stands where other regions have an Insert and Update pair, so the
    ''' implementation decides whether a row is new. The paired List returns one TRegParamEmpresa
    ''' for the company id, not a collection.
    ''' </summary>
    <OperationContract()>
    Function Parametro_Empresa_Save(ByVal pConexion As String, ByVal pDatos As TRegParamEmpresa) As String
    <OperationContract()>
    Function Parametro_Empresa_List(ByVal pConexion As String, ByVal pEmp_id As Integer) As TRegParamEmpresa
#End Region
#Region " TRegParamGenerales "
    ''' <summary>
    ''' These have no company or branch key at all. ParametroGeneral_List takes only pConexion and
    ''' returns a single record.
    ''' </summary>
    <OperationContract()>
    Function ParametroGeneral_Save(ByVal pConexion As String, ByVal pDatos As TRegParamGenerales) As String
    <OperationContract()>
    Function ParametroGeneral_List(ByVal pConexion As String) As TRegParamGenerales

#End Region
#Region " TRegParamSucursal "
    <OperationContract()>
    Function ParametroSucursal_Save(ByVal pConexion As String, ByVal pDatos As TRegParamSucursal) As String
    ''' <summary>
    ''' Branch parameters are keyed by company then branch, so (1, 4) asks for branch 4 of company
    ''' 1.
    ''' </summary>
    <OperationContract()>
    Function ParametroSucursal_List(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer) As TRegParamSucursal
    ''' <summary>
    ''' This sits in the branch parameter region but returns a TRegParamProveedor keyed by company
    ''' and provider id.
    ''' </summary>
    <OperationContract()>
    Function ParametroProveedor_List(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pProveedor_id As Integer) As TRegParamProveedor
#End Region

#Region " TRegNivel1 "
    ''' <summary>
    ''' The Nivel regions form nested keys. Each level's Delete and ListKey take every parent id
    ''' before their own: Nivel1 uses 2 integers (company, Nivel1), Nivel2 uses 3, Nivel3 uses 4 and
    ''' Nivel4 uses 5. A Nivel3 id alone therefore never identifies a row through this contract.
    ''' </summary>
    <OperationContract()>
    Function Nivel1_Insert(ByVal pConexion As String, ByVal pDatos As TRegNivel1) As String
    <OperationContract()>
    Function Nivel1_Update(ByVal pConexion As String, ByVal pDatos As TRegNivel1) As String
    ''' <summary>
    ''' The key is company then Nivel1 id. Swapping the two arguments still compiles because both
    ''' are Integer, but it addresses a different row.
    ''' </summary>
    <OperationContract()>
    Function Nivel1_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pNivel1_id As Integer) As String
    <OperationContract()>
    Function Nivel1_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pNivel1_id As Integer) As TRegNivel1
    ''' <summary>
    ''' List operations hand all selection to ParamFilter. Which of its members apply to Nivel1 rows
    ''' is decided by the implementation.
    ''' </summary>
    <OperationContract()>
    Function Nivel1_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegNivel1)
#End Region
#Region " TRegNivel2 "
    <OperationContract()>
    Function Nivel2_Insert(ByVal pConexion As String, ByVal pDatos As TRegNivel2) As String
    <OperationContract()>
    Function Nivel2_Update(ByVal pConexion As String, ByVal pDatos As TRegNivel2) As String
    ''' <summary>
    ''' The three integers run from outermost to innermost. For example, (1, 2, 5) names Nivel2 id 5
    ''' under Nivel1 id 2 of company 1.
    ''' </summary>
    <OperationContract()>
    Function Nivel2_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pNivel1_id As Integer, ByVal pNivel2_id As Integer) As String
    <OperationContract()>
    Function Nivel2_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pNivel1_id As Integer, ByVal pNivel2_id As Integer) As TRegNivel2
    <OperationContract()>
    Function Nivel2_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegNivel2)
#End Region
#Region " TRegNivel3 "
    <OperationContract()>
    Function Nivel3_Insert(ByVal pConexion As String, ByVal pDatos As TRegNivel3) As String
    <OperationContract()>
    Function Nivel3_Update(ByVal pConexion As String, ByVal pDatos As TRegNivel3) As String
    ''' <summary>
    ''' Four integers, ending with the Nivel3 id after company, Nivel1 and Nivel2.
    ''' </summary>
    <OperationContract()>
    Function Nivel3_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pNivel1_id As Integer, ByVal pNivel2_id As Integer, ByVal pNivel3_id As Integer) As String
    <OperationContract()>
    Function Nivel3_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pNivel1_id As Integer, ByVal pNivel2_id As Integer, ByVal pNivel3_id As Integer) As TRegNivel3
    <OperationContract()>
    Function Nivel3_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegNivel3)
#End Region
#Region " TRegNivel4 "
    <OperationContract()>
    Function Nivel4_Insert(ByVal pConexion As String, ByVal pDatos As TRegNivel4) As String
    <OperationContract()>
    Function Nivel4_Update(ByVal pConexion As String, ByVal pDatos As TRegNivel4) As String
    ''' <summary>
    ''' This is the deepest key in the region family at five integers. A caller must already hold
    ''' all four parent ids to remove a Nivel4 row.
    ''' </summary>
    <OperationContract()>
    Function Nivel4_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pNivel1_id As Integer, ByVal pNivel2_id As Integer, ByVal pNivel3_id As Integer, ByVal pNivel4_id As Integer) As String
    <OperationContract()>
    Function Nivel4_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pNivel1_id As Integer, ByVal pNivel2_id As Integer, ByVal pNivel3_id As Integer, ByVal pNivel4_id As Integer) As TRegNivel4
    ''' <summary>
    ''' This returns a typed List like the other Nivel lists. The client proxy may surface it as an
    ''' array or a list, depending on how the proxy was generated.
    ''' </summary>
    <OperationContract()>
    Function Nivel4_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegNivel4)

#End Region
#Region " Cliente_Frecuente "
    ''' <summary>
    ''' This takes only the company id and the pPlanFrec integer, with no client id. Whatever it
    ''' resets is chosen by those two values, and the String reply is the only outcome the caller
    ''' sees.
    ''' </summary>
    <OperationContract()>
    Function Cliente_Frecuente_Reiniciar(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pPlanFrec As Integer) As String
#End Region
#Region " TRegSucursal "
    ''' <summary>
    ''' Branch creation takes a TRegSegUsuario where Update and Delete take pConexion. A client
    ''' editing branches must hold both kinds of value.
    ''' </summary>
    <OperationContract()>
    Function Sucursal_Insert(ByVal pUsuario As TRegSegUsuario, ByVal pDatos As TRegSucursal) As String
    <OperationContract()>
    Function Sucursal_Update(ByVal pConexion As String, ByVal pDatos As TRegSucursal) As String
    ''' <summary>
    ''' Branches are keyed by company then branch id, and those two integers also prefix the
    ''' warehouse key below.
    ''' </summary>
    <OperationContract()>
    Function Sucursal_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As String
    <OperationContract()>
    Function Sucursal_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As TRegSucursal
    ''' <summary>
    ''' This adds a third integer, pCadena_Id, after the two-part branch key. It returns the same
    ''' TRegSucursal shape as Sucursal_ListKey.
    ''' </summary>
    <OperationContract()>
    Function Sucursal_ListKey_Cadena(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCadena_Id As Integer) As TRegSucursal
    <OperationContract()>
    Function Sucursal_ListXEmpresa(ByVal pConexion As String, ByVal pEmp_Id As Integer) As DataSet
    ''' <summary>
    ''' The company-only and company-plus-zone lookups both answer with DataSets rather than
    ''' TRegSucursal lists, so their columns are not fixed by this contract.
    ''' </summary>
    <OperationContract()>
    Function Sucursal_ListXZona(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pZona_Id As Integer) As DataSet
    ''' <summary>
    ''' These two take the user record and a filter, with no pConexion. Their results come back as
    ''' DataSets.
    ''' </summary>
    <OperationContract()>
    Function Sucursal_List(ByVal pUsuario As TRegSegUsuario, ByVal pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function Sucursal_List_Cadena(ByVal pUsuario As TRegSegUsuario, ByVal pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function Sucursal_List_General_Cadena(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCadena_Id As Integer) As DataSet
    ''' <summary>
    ''' This takes the same three arguments as Sucursal_List_General_Cadena but returns typed
    ''' TRegSucursal records instead of a DataSet. Clients choose between the two by the shape they
    ''' need.
    ''' </summary>
    <OperationContract()>
    Function Sucursal_Lista_Todas_x_Cadena(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCadena_Id As Integer) As List(Of TRegSucursal)
    <OperationContract()>
    Function Sucursal_ListxTipoZona(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    ''' <summary>
    ''' This operation takes only the company and branch integers, with no pConexion or user
    ''' argument.
    ''' </summary>
    <OperationContract()>
    Function Sucursal_List_x_Tipo(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As DataSet
    <OperationContract()>
    Function Sucursal_ListSucCEDI(ByVal pUsuario As TRegSegUsuario, ByVal pParam As ParamFilter) As List(Of TRegSucursal)
    ''' <summary>
    ''' A pllave string takes the first position where most operations put pConexion. The same
    ''' pattern appears in the other pLlave operations of this region and in Bodega_ListXNiveles.
    ''' </summary>
    <OperationContract()>
    Function Sucursal_Lista(ByVal pllave As String, ByVal pParam As ParamFilter) As List(Of TRegSucursal)
    <OperationContract()>
    Function Sucursal_Lista_General_x_Cadena(ByVal pllave As String, ByVal pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function Sucursal_ListXUsuario(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegSucursal)
    <OperationContract()>
    Function SucursalXCEDI_Obtener_Localizacion(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function Sucursal_ListXCadena(ByVal pLlave As String, ByVal pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function Sucursal_ListXNiveles(ByVal pLlave As String, ByVal pParam As ParamFilter) As DataSet
    ''' <summary>
    ''' This passes a company id explicitly next to the filter. A client must keep the two
    ''' consistent itself, because the contract cannot tie pEmp_Id to any member of ParamFilter.
    ''' </summary>
    <OperationContract()>
    Function Sucursal_ListXNivelesReporte(ByVal pLlave As String, ByVal pParam As ParamFilter, ByVal pEmp_Id As Integer) As DataSet
    ''' <summary>
    ''' This pairs with SucursalXCEDI_Obtener_Localizacion: the client reads a DataSet, edits it and
    ''' sends it back here. The two agree only through the DataSet's table and column names, so
    ''' changing one side's schema without the other breaks the round trip.
    ''' </summary>
    <OperationContract()>
    Function SucursalXCEDI_Salvar_Localizacion(ByVal pConexion As String, ByVal pData As DataSet) As String
    <OperationContract()>
    Function Sucursal_Obtener_Vendedores(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    ''' <summary>
    ''' The branch is identified by the explicit pEmp_Id and pSuc_Id. The DataSet carries the seller
    ''' rows to store for that branch.
    ''' </summary>
    <OperationContract()>
    Function Sucursal_Guardar_Vendedores(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pDatos As DataSet) As String
    <OperationContract()>
    Function Sucursal_Obtener_Cedis_X_Sucursal(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As DataSet
    ''' <summary>
    ''' This operation takes eight arguments. After pConexion comes pCopiarEn, then the company, the
    ''' source branch and warehouse, the target branch and warehouse, and finally a TRegBodega
    ''' record. The source and target pairs are all Integer, so transposing them still compiles but
    ''' copies in the wrong direction.
    ''' </summary>
    <OperationContract()>
    Function Sucursal_Copiar_Informacion(ByVal pConexion As String, ByVal pCopiarEn As Integer, ByVal pEmp_Id As Integer, ByVal pSucOrigen_Id As Integer, ByVal pBodegaOrigen_Id As Integer, ByVal pSucDestino_Id As Integer, ByVal pBodegaDestino_Id As Integer, ByVal pRegBodega As TRegBodega) As String
    <OperationContract()>
    Function Sucursal_Lista_Excluyendo_Actual(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As DataSet
    <OperationContract()>
    Function Sucursal_Lista_Relacion_Cadena_Proveedor_CEDI(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As DataSet
    ''' <summary>
    ''' Each Lista_Relacion operation is paired with a Guardar_Relacion that takes the same company
    ''' and branch keys plus a DataSet. The saved DataSet is expected to follow the shape the
    ''' matching Lista returned.
    ''' </summary>
    <OperationContract()>
    Function Sucursal_Guardar_Relacion_Cadena_Proveedor(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pDatos As DataSet) As String
    <OperationContract()>
    Function Sucursal_Lista_Relacion_Sucursal_Cliente_CEDI(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As DataSet
    <OperationContract()>
    Function Sucursal_Guardar_Relacion_Sucursal_Cliente(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pDatos As DataSet) As String
    ''' <summary>
    ''' This answers with a single Integer rather than rows, computed from whatever ParamFilter
    ''' carries.
    ''' </summary>
    <OperationContract()>
    Function Sucursal_Consultar_Cliente_x_Cedi(ByVal pConexion As String, ByVal pParam As ParamFilter) As Integer
#End Region

#Region " TRegBodega "
    ''' <summary>
    ''' Warehouses carry a three-part key of company, branch and warehouse. For example, warehouse 3
    ''' of branch 2 in company 1 is (1, 2, 3) in Delete and ListKey.
    ''' </summary>
    <OperationContract()>
    Function Bodega_Insert(ByVal pConexion As String, ByVal pDatos As TRegBodega) As String
    <OperationContract()>
    Function Bodega_Update(ByVal pConexion As String, ByVal pDatos As TRegBodega) As String
    <OperationContract()>
    Function Bodega_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer) As String
    <OperationContract()>
    Function Bodega_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer) As TRegBodega
    <OperationContract()>
    Function Bodega_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegBodega)
    ''' <summary>
    ''' Bodega_List and Bodega_ListSucursal share one signature. Only the operation name, and thus
    ''' the action on the wire, tells the service which listing to build.
    ''' </summary>
    <OperationContract()>
    Function Bodega_ListSucursal(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegBodega)
    <OperationContract()>
    Function Bodega_ListXNiveles(ByVal pLlave As String, ByVal pParam As ParamFilter) As DataSet
#End Region

#Region " TRegCadena "
    ''' <summary>
    ''' Chains are keyed by company and chain id. pCadena_Id is the same value passed to the branch,
    ''' seller, chain-counter and authorizer-by-chain operations.
    ''' </summary>
    <OperationContract()>
    Function Cadena_Insert(ByVal pConexion As String, ByVal pDatos As TRegCadena) As String
    <OperationContract()>
    Function Cadena_Update(ByVal pConexion As String, ByVal pDatos As TRegCadena) As String
    <OperationContract()>
    Function Cadena_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCadena_Id As Integer) As String
    <OperationContract()>
    Function Cadena_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCadena_Id As Integer) As TRegCadena
    ''' <summary>
    ''' Unlike most List operations in this contract, Cadena_List returns a DataSet and not a typed
    ''' list of TRegCadena.
    ''' </summary>
    <OperationContract()>
    Function Cadena_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    ''' <summary>
    ''' VB ignores case, but WCF takes the operation name exactly as declared. Recasing this to
    ''' Cadena_List_ImagenFondo would compile unchanged yet alter the action clients send.
    ''' </summary>
    <OperationContract()>
    Function cadena_List_ImagenFondo(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function cadena_List_ImagenFondoPreventa(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    ''' <summary>
    ''' The three background-image queries share one signature. A client selects which one applies
    ''' only by the operation it calls.
    ''' </summary>
    <OperationContract()>
    Function Cadena_List_ImagenFondoDisplay(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
#End Region

#Region " TRegZona "
    ''' <summary>
    ''' Zones use the usual company-plus-id key. Sucursal_ListXZona consumes the same zone id.
    ''' </summary>
    <OperationContract()>
    Function Zona_Insert(ByVal pConexion As String, ByVal pDatos As TRegZona) As String
    <OperationContract()>
    Function Zona_Update(ByVal pConexion As String, ByVal pDatos As TRegZona) As String
    <OperationContract()>
    Function Zona_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pZona_Id As Integer) As String
    <OperationContract()>
    Function Zona_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pZona_Id As Integer) As TRegZona
    <OperationContract()>
    Function Zona_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegZona)
#End Region

#Region " TRegColor "
    ''' <summary>
    ''' Here the String reply is data, a color name, not the status string returned by writes.
    ''' </summary>
    <OperationContract()>
    Function Color_Nombre(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pColor_Id As Integer) As String
#End Region

#Region " TRegUnidad "
    ''' <summary>
    ''' Units follow the company-plus-id key used by most simple catalogs.
    ''' </summary>
    <OperationContract()>
    Function Unidad_Insert(ByVal pConexion As String, ByVal pDatos As TRegUnidad) As String
    <OperationContract()>
    Function Unidad_Update(ByVal pConexion As String, ByVal pDatos As TRegUnidad) As String
    <OperationContract()>
    Function Unidad_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pUnidad_Id As Integer) As String
    <OperationContract()>
    Function Unidad_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pUnidad_Id As Integer) As TRegUnidad
    <OperationContract()>
    Function Unidad_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegUnidad)
    ''' <summary>
    ''' This returns one TRegUnidad picked from the filter, while Unidad_ListKey needs an explicit
    ''' unit id.
    ''' </summary>
    <OperationContract()>
    Function Unidad_Obtener_Default(ByVal pConexion As String, ByVal pParam As ParamFilter) As TRegUnidad
    ''' <summary>
    ''' The unit type crosses as the TTipo_Unidad_Medida enum. Data contract serialization sends
    ''' enum members by name, and a numeric value that is not a declared member cannot be
    ''' serialized, so callers must pass defined values.
    ''' </summary>
    <OperationContract()>
    Function Unidad_Obtener_Nombre_Default(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipo As TTipo_Unidad_Medida) As String
    <OperationContract()>
    Function Unidad_Obtener_Lista_Unidades_x_Tipo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipo As TTipo_Unidad_Medida, ByVal pUnidad_Id As Integer) As DataSet
    ''' <summary>
    ''' Conversions are saved for one unit, identified by company and unit id. Their rows travel in
    ''' the DataSet, whose columns the contract does not define.
    ''' </summary>
    <OperationContract()>
    Function Unidad_Guardar_Conversion(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pUnidad_Id As Integer, ByVal pDatos As DataSet) As String
#End Region

#Region " TRegArticulo "
    ''' <summary>
    ''' pConexion and pSuc_Id have no ByVal keyword, but ByVal is VB's default, so this behaves like
    ''' the other declarations. It takes a whole TRegArticulo plus a branch id and answers with
    ''' rows.
    ''' </summary>
    <OperationContract()>
    Function Articulo_ListKey_Categoria(pConexion As String, ByVal pDatos As TRegArticulo, pSuc_Id As Integer) As DataSet
    <OperationContract()>
    Function Articulo_Insert(ByVal pConexion As String, ByVal pDatos As TRegArticulo) As String
    ''' <summary>
    ''' Insert and InsertarHijo take identical arguments. Which kind of article is created depends
    ''' only on the operation called.
    ''' </summary>
    <OperationContract()>
    Function Articulo_InsertarHijo(ByVal pConexion As String, ByVal pDatos As TRegArticulo) As String
    ''' <summary>
    ''' Articles are keyed by company plus a String id. The String reply here is a value, not a
    ''' write status. Articulo_Equivalente_Obtiene further down has the same parameters under a
    ''' separate name, since WCF cannot expose two operations with one name.
    ''' </summary>
    <OperationContract()>
    Function Articulo_Equivalente(ByVal pConexion As String, ByVal pEmpId As Integer, ByVal pArticuloId As String) As String
    <OperationContract()>
    Function Articulo_Update(ByVal pConexion As String, ByVal pDatos As TRegArticulo) As String
    <OperationContract()>
    Function Articulo_UpdateHijo(ByVal pConexion As String, ByVal pDatos As TRegArticulo) As String
    ''' <summary>
    ''' This, like UpdateHijo, takes the full article record rather than just a key. The record must
    ''' carry every field the implementation reads to find the rows it changes.
    ''' </summary>
    <OperationContract()>
    Function Articulo_DesligaHijo(ByVal pConexion As String, ByVal pDatos As TRegArticulo) As String
    <OperationContract()>
    Function Articulo_AsignadoAMenudeo(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pArticulo_id As String) As Boolean
    ''' <summary>
    ''' Article ids travel as String, so "007" and "7" are different values on the wire. Any
    ''' trimming or padding belongs to the implementation.
    ''' </summary>
    <OperationContract()>
    Function Articulo_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As String
    <OperationContract()>
    Function Articulo_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As TRegArticulo
    ''' <summary>
    ''' Unlike Articulo_ListKey, the physical-count variant takes a ParamFilter and returns a
    ''' DataSet rather than a TRegArticulo.
    ''' </summary>
    <OperationContract()>
    Function Articulo_ListKey_TomaFisica(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function Articulo_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function Articulo_ListaPrecios(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function Articulo_List_TomaFisica(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    ''' <summary>
    ''' Despite returning a single Integer, this is driven entirely by the filter. Clients receive a
    ''' number, not article rows.
    ''' </summary>
    <OperationContract()>
    Function Articulo_Obtener_Lista_Articulo_X_Temporada(ByVal pConexion As String, ByVal pParam As ParamFilter) As Integer
    ''' <summary>
    ''' Rows go in and rows come out for one company. The reply DataSet's shape need not match the
    ''' input's, as nothing in the contract links them.
    ''' </summary>
    <OperationContract()>
    Function Articulo_Indica_Existencia(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pDatos As DataSet) As DataSet
    <OperationContract()>
    Function Articulo_BuscarXNombre(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function Articulo_ListCompuestos(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    ''' <summary>
    ''' These pass a company id and a name next to the filter. The explicit pEmp_ID and pNombre are
    ''' separate message parts from whatever ParamFilter contains.
    ''' </summary>
    <OperationContract()>
    Function Articulo_ListNombreEmpresa(ByVal pConexion As String, ByVal pParam As ParamFilter, ByVal pEmp_ID As Integer, ByVal pNombre As String) As DataSet
    <OperationContract()>
    Function Articulo_ListNombreEmpresaProveedor(ByVal pConexion As String, ByVal pParam As ParamFilter, ByVal pEmp_ID As Integer, ByVal pNombre As String) As DataSet
    ''' <summary>
    ''' These three checks return Boolean. EsHijoValido takes an explicit company and article id,
    ''' where the other two read their subject from a ParamFilter.
    ''' </summary>
    <OperationContract()>
    Function Articulo_EsCompuesto(ByVal pConexion As String, ByVal pParam As ParamFilter) As Boolean
    <OperationContract()>
    Function Articulo_EsServicioExterno(ByVal pConexion As String, ByVal pParam As ParamFilter) As Boolean
    <OperationContract()>
    Function Articulo_EsHijoValido(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As Boolean
    ''' <summary>
    ''' pCopiarDatos is a String selector passed with the source article id and the new article id.
    ''' Both ids are Strings in the same company, so swapping them still compiles.
    ''' </summary>
    <OperationContract()>
    Function Articulo_CopiarDatos(ByVal pConexion As String, ByVal pCopiarDatos As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pNuevoArt_Id As String) As String
    <OperationContract()>
    Function Articulo_Valores_Defecto_Ficha(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCadena_Id As Integer) As DataSet
    ''' <summary>
    ''' This insert answers with a DataSet instead of the String status every other insert returns,
    ''' so its result is read as rows.
    ''' </summary>
    <OperationContract()>
    Function Ficha_Articulo_Insertar(ByVal pConexion As String, ByVal pDatos As DataSet) As DataSet
    ''' <summary>
    ''' The warranty update takes eight arguments: company, provider, category, subcategory, two
    ''' article ids as Strings and the number of days as an Integer.
    ''' </summary>
    <OperationContract()>
    Function Articulo_Actualizar_Dias_Garantia(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pProv_Id As Integer, ByVal pCategoria_Id As Integer, ByVal pSubcategoria As Integer, ByVal pArt1_Id As String, ByVal pArt2_id As String, ByVal pDias As Integer) As String
    ''' <summary>
    ''' Barcode validation needs no company id. It takes the code, a String type and a Boolean about
    ''' the check digit, and reports through the String reply.
    ''' </summary>
    <OperationContract()>
    Function Articulo_Validar_Codigo_Barra(ByVal pConexion As String, ByVal pCodigo As String, ByVal pTipo As String, ByVal pIncluyeDigitoValidador As Boolean) As String
    ''' <summary>
    ''' This produces the next code as a String from the company, a name and a String type.
    ''' </summary>
    <OperationContract()>
    Function Articulo_Obtener_Siguiente_Codigo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pNombre As String, ByVal pTipo As String) As String
    ''' <summary>
    ''' This operation and Articulo_ListaPrecios share a signature but are separate operations with
    ''' separate actions. A client must call the exact name it means.
    ''' </summary>
    <OperationContract()>
    Function Articulo_ListaPrecio(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function Articulo_Lista_Cambio_Precio(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    ''' <summary>
    ''' This write takes its data as a DataSet instead of a TReg record, so the columns it stores
    ''' are set by the implementation's reading of that DataSet.
    ''' </summary>
    <OperationContract()>
    Function Articulo_Insertar_Estadisticas_Venta_Diaria(ByVal pConexion As String, ByVal pDatos As DataSet) As String
    ''' <summary>
    ''' Houses, subcategories and providers each cross as one String while the category is a single
    ''' Integer. The format used to pack several values into those Strings is not fixed by this
    ''' contract.
    ''' </summary>
    <OperationContract()>
    Function Articulo_Obtener_Lista_Articulos_Lista_Precios(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCasas As String, ByVal pCategoria_Id As Integer, ByVal pSubcategorias As String, ByVal pProveedores As String, ByVal pNombre As String) As DataSet
    <OperationContract()>
    Function Articulo_Consultar_Articulo_Venta_CEDI(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function Articulo_Lista_Con_Especificacion_Uno(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pValor_Busqueda As String) As DataSet
    <OperationContract()>
    Function Articulo_Con_Especificacion_Uno(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pValor_Busqueda As String) As DataSet
    ''' <summary>
    ''' This extends the search of the two operations above with provider, agency and warehouse
    ''' integers, in that order after the search value.
    ''' </summary>
    <OperationContract()>
    Function Lista_Con_Especificacion_Uno_Proveedor_Agencia(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pValor_Busqueda As String, ByVal pProv_Id As Integer, ByVal pAgen_Id As Integer, ByVal pBodega As Integer) As DataSet
    <OperationContract()>
    Function Articulo_Info_Etiqueta(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As DataSet
#End Region

#Region " TRegArticuloImagen "
    ''' <summary>
    ''' Images are written from a TRegArticuloImagen record. Delete identifies an image by company,
    ''' article id and a path String, while ListKey uses a Long image id.
    ''' </summary>
    <OperationContract()>
    Function Articulo_Imagen_Insert(ByVal pConexion As String, ByVal pDatos As TRegArticuloImagen) As String
    <OperationContract()>
    Function Articulo_Imagen_Update(ByVal pConexion As String, ByVal pDatos As TRegArticuloImagen) As String
    <OperationContract()>
    Function Articulo_Imagen_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pImagen_Path As String) As String
    <OperationContract()>
    Function Articulo_Imagen_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pImagen_Id As Long) As TRegArticuloImagen
    <OperationContract()>
    Function Articulo_Imagen_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    ''' <summary>
    ''' The main image is chosen by a name String for a given company and article.
    ''' </summary>
    <OperationContract()>
    Function Articulo_Imagen_Actualizar_Principal(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pNombreImagen As String) As String
    <OperationContract()>
    Function Articulo_Imagen_Consultar(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pArticulo_Id As String) As DataSet
    ''' <summary>
    ''' The same four arguments as Articulo_Imagen_Consultar, but the reply is a typed list of
    ''' TRegArticuloImagen rather than a DataSet.
    ''' </summary>
    <OperationContract()>
    Function Articulo_ConsultarImagen(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pArticulo_Id As String) As List(Of TRegArticuloImagen)
#End Region

#Region " TRegTipoMovimiento "
    ''' <summary>
    ''' Inventory movement types use the company-plus-id key. The three list operations below differ
    ''' only in the shape or subset they return.
    ''' </summary>
    <OperationContract()>
    Function Tipo_Mov_Inventario_Insert(ByVal pConexion As String, ByVal pDatos As TRegTipoMovimiento) As String
    <OperationContract()>
    Function Tipo_Mov_Inventario_Update(ByVal pConexion As String, ByVal pDatos As TRegTipoMovimiento) As String
    <OperationContract()>
    Function Tipo_Mov_Inventario_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipo_Id As Integer) As String
    <OperationContract()>
    Function Tipo_Mov_Inventario_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipo_Id As Integer) As TRegTipoMovimiento
    <OperationContract()>
    Function Tipo_Mov_Inventario_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegTipoMovimiento)
    <OperationContract()>
    Function Tipo_Mov_Inventario_List_TipoSuma(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function Tipo_Mov_Inventario_List_TipoSinCosto(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
#End Region

#Region " TRegCategoriaProveedor "
    ''' <summary>
    ''' Provider categories use company and category id. Their subcategories in the next region add
    ''' a third integer.
    ''' </summary>
    <OperationContract()>
    Function Categoria_Proveedor_Insert(ByVal pConexion As String, ByVal pDatos As TRegCategoriaProveedor) As String
    <OperationContract()>
    Function Categoria_Proveedor_Update(ByVal pConexion As String, ByVal pDatos As TRegCategoriaProveedor) As String
    <OperationContract()>
    Function Categoria_Proveedor_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCategoria_Id As Integer) As String
    <OperationContract()>
    Function Categoria_Proveedor_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCategoria_Id As Integer) As TRegCategoriaProveedor
    <OperationContract()>
    Function Categoria_Proveedor_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegCategoriaProveedor)
#End Region

#Region " TRegSubCategoriaProv "
    <OperationContract()>
    Function SubCategoria_Proveedor_Insert(ByVal pConexion As String, ByVal pDatos As TRegSubCategoriaProv) As String
    <OperationContract()>
    Function SubCategoria_Proveedor_Update(ByVal pConexion As String, ByVal pDatos As TRegSubCategoriaProv) As String
    ''' <summary>
    ''' Subcategories are keyed by company, category and subcategory, so a subcategory id has
    ''' meaning only within its category.
    ''' </summary>
    <OperationContract()>
    Function SubCategoria_Proveedor_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCategoria_Id As Integer, ByVal pSubCategoria_Id As Integer) As String
    <OperationContract()>
    Function SubCategoria_Proveedor_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCategoria_Id As Integer, ByVal pSubCategoria_Id As Integer) As TRegSubCategoriaProv
    <OperationContract()>
    Function SubCategoria_Proveedor_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegSubCategoriaProv)
#End Region

#Region " TRegProveedor "
    ''' <summary>
    ''' Providers are keyed by company and provider id, and the provider contact region reuses that
    ''' pair as its prefix.
    ''' </summary>
    <OperationContract()>
    Function Proveedor_Insert(ByVal pConexion As String, ByVal pDatos As TRegProveedor) As String
    <OperationContract()>
    Function Proveedor_Update(ByVal pConexion As String, ByVal pDatos As TRegProveedor) As String
    <OperationContract()>
    Function Proveedor_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pProv_Id As Integer) As String
    <OperationContract()>
    Function Proveedor_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pProv_Id As Integer) As TRegProveedor
    ''' <summary>
    ''' This returns a single provider like Proveedor_ListKey, but the key carries a chain id
    ''' between the company and the provider.
    ''' </summary>
    <OperationContract()>
    Function Proveedor_Detalle_Cadena(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCadena_Id As Integer, ByVal pProv_Id As Integer) As TRegProveedor
    <OperationContract()>
    Function Proveedor_ListXEmpresa(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function Proveedor_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegProveedor)
    ''' <summary>
    ''' This search takes a free String value with the company id and returns rows instead of
    ''' records.
    ''' </summary>
    <OperationContract()>
    Function Proveedor_Lista_x_Id_Nombre(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pValor As String) As DataSet
#End Region

#Region " TRegProveedorContacto "
    <OperationContract()>
    Function Proveedor_Contacto_Insert(ByVal pConexion As String, ByVal pDatos As TRegProveedorContacto) As String
    <OperationContract()>
    Function Proveedor_Contacto_Update(ByVal pConexion As String, ByVal pDatos As TRegProveedorContacto) As String
    ''' <summary>
    ''' Contacts need company, provider and contact ids, in that order.
    ''' </summary>
    <OperationContract()>
    Function Proveedor_Contacto_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pProv_Id As Integer, ByVal pContacto_Id As Integer) As String
    <OperationContract()>
    Function Proveedor_Contacto_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pProv_Id As Integer, ByVal pContacto_Id As Integer) As TRegProveedorContacto
    <OperationContract()>
    Function Proveedor_Contacto_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
#End Region

#Region " TRegCasa "
    ''' <summary>
    ''' Houses use company plus house id, and Casa_ListaEcommerce further down lists them per
    ''' company without pConexion.
    ''' </summary>
    <OperationContract()>
    Function Casa_Insert(ByVal pConexion As String, ByVal pDatos As TRegCasa) As String
    <OperationContract()>
    Function Casa_Update(ByVal pConexion As String, ByVal pDatos As TRegCasa) As String
    <OperationContract()>
    Function Casa_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCasa_Id As Integer) As String
    <OperationContract()>
    Function Casa_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCasa_Id As Integer) As TRegCasa
    <OperationContract()>
    Function Casa_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegCasa)
#End Region

#Region " TRegCentroCompra "
    <OperationContract()>
    Function CentroCompra_Insert(ByVal pConexion As String, ByVal pDatos As TRegCentroCompra) As String
    <OperationContract()>
    Function CentroCompra_Update(ByVal pConexion As String, ByVal pDatos As TRegCentroCompra) As String
    ''' <summary>
    ''' Purchase centers are keyed by company and pCC_ID. The localization operations below take the
    ''' same two ids.
    ''' </summary>
    <OperationContract()>
    Function CentroCompra_Delete(ByVal pConexion As String, ByVal pEmp_ID As Integer, ByVal pCC_ID As Integer) As String
    <OperationContract()>
    Function CentroCompra_ListKey(ByVal pConexion As String, ByVal pEmp_ID As Integer, ByVal pCC_ID As Integer) As TRegCentroCompra
    <OperationContract()>
    Function CentroCompra_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function CentroCompra_Obtener_Localizacion(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    ''' <summary>
    ''' The save carries company, center id, a DataSet and a Boolean flag. The DataSet is meant to
    ''' come back in the shape CentroCompra_Obtener_Localizacion produced.
    ''' </summary>
    <OperationContract()>
    Function CentroCompra_Salvar_Localizacion(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCC_ID As Integer, ByVal pData As DataSet, ByVal pSucCEDI As Boolean) As String
    <OperationContract()>
    Function CentroCompra_Obtener_CEDIsAsociados(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
#End Region
#Region " TRegCategoriaArticulo "
    ''' <summary>
    ''' Article categories use company plus category id, and the subcategory region below nests
    ''' under that pair.
    ''' </summary>
    <OperationContract()>
    Function CategoriaArticulo_Insert(ByVal pConexion As String, ByVal pDatos As TRegCategoriaArticulo) As String
    <OperationContract()>
    Function CategoriaArticulo_Update(ByVal pConexion As String, ByVal pDatos As TRegCategoriaArticulo) As String
    <OperationContract()>
    Function CategoriaArticulo_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCategoria_Id As Integer) As String
    <OperationContract()>
    Function CategoriaArticulo_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCategoria_Id As Integer) As TRegCategoriaArticulo
    <OperationContract()>
    Function CategoriaArticulo_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegCategoriaArticulo)
    ''' <summary>
    ''' A second listing returns the same TRegCategoriaArticulo type. Which categories appear
    ''' depends on the filter handling behind this operation.
    ''' </summary>
    <OperationContract()>
    Function CategoriaExistencias_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegCategoriaArticulo)
#End Region

#Region " TRegSubCategoriaArt "
    <OperationContract()>
    Function SubCategoriaArt_Insert(ByVal pConexion As String, ByVal pDatos As TRegSubCategoriaArt) As String
    <OperationContract()>
    Function SubCategoriaArt_Update(ByVal pConexion As String, ByVal pDatos As TRegSubCategoriaArt) As String
    ''' <summary>
    ''' Article subcategories need company, category and subcategory ids. Swapping the two inner
    ''' integers compiles but addresses another row.
    ''' </summary>
    <OperationContract()>
    Function SubCategoriaArt_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCategoria_Id As Integer, ByVal pSubCategoria_Id As Integer) As String
    <OperationContract()>
    Function SubCategoriaArt_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCategoria_Id As Integer, ByVal pSubCategoria_Id As Integer) As TRegSubCategoriaArt
    ''' <summary>
    ''' The numbered ListKey variants add a ParamFilter after the three-part key. Its missing ByVal
    ''' keyword still means ByVal in VB.
    ''' </summary>
    <OperationContract()>
    Function SubCategoriaArt2_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCategoria_Id As Integer, ByVal pSubCategoria_Id As Integer, pParam As ParamFilter) As TRegSubCategoriaArt
    <OperationContract()>
    Function SubCategoriaArt3_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCategoria_Id As Integer, ByVal pSubCategoria_Id As Integer, pParam As ParamFilter) As TRegSubCategoriaArt
    <OperationContract()>
    Function SubCategoriaArt4_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCategoria_Id As Integer, ByVal pSubCategoria_Id As Integer, pParam As ParamFilter) As TRegSubCategoriaArt
    <OperationContract()>
    Function SubCategoriaArt_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegSubCategoriaArt)
    ''' <summary>
    ''' The numbered lists all return TRegSubCategoriaArt. Only the operation name distinguishes the
    ''' levels they read.
    ''' </summary>
    <OperationContract()>
    Function SubCategoria2Art_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegSubCategoriaArt)
    <OperationContract()>
    Function SubCategoria3Art_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegSubCategoriaArt)
    <OperationContract()>
    Function SubCategoria4Art_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegSubCategoriaArt)
    ''' <summary>
    ''' The company id here is named pEmpresa. Its wire name differs from pEmp_Id, and clients
    ''' generated from the metadata must use it as written.
    ''' </summary>
    <OperationContract()>
    Function SubCategoriaArt_ListCategoriaSubCategoria(ByVal pConexion As String, ByVal pEmpresa As Integer) As DataSet
#End Region

#Region " TRegDepartamento "
    ''' <summary>
    ''' Departments use the company-plus-id key. Departamento_Lista_General returns all of a
    ''' company's rows without a filter.
    ''' </summary>
    <OperationContract()>
    Function Departamento_Insert(ByVal pConexion As String, ByVal pDatos As TRegDepartamento) As String
    <OperationContract()>
    Function Departamento_Update(ByVal pConexion As String, ByVal pDatos As TRegDepartamento) As String
    <OperationContract()>
    Function Departamento_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pDepto_Id As Integer) As String
    <OperationContract()>
    Function Departamento_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pDepto_Id As Integer) As TRegDepartamento
    <OperationContract()>
    Function Departamento_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegDepartamento)
    <OperationContract()>
    Function Departamento_Lista_General(ByVal pConexion As String, ByVal pEmp_Id As Integer) As List(Of TRegDepartamento)
#End Region

#Region " TRegVendedor "
    ''' <summary>
    ''' Sellers are keyed by company and seller id. The ListKey variants below add a chain or a
    ''' branch.
    ''' </summary>
    <OperationContract()>
    Function Vendedor_Insert(ByVal pConexion As String, ByVal pDatos As TRegVendedor) As String
    <OperationContract()>
    Function Vendedor_Update(ByVal pConexion As String, ByVal pDatos As TRegVendedor) As String
    <OperationContract()>
    Function Vendedor_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pVendedor_Id As Integer) As String
    <OperationContract()>
    Function Vendedor_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pVendedor_Id As Integer) As TRegVendedor
    <OperationContract()>
    Function Vendedor_ListKey_Cadena(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCadena_Id As Integer, ByVal pVendedor_Id As Integer) As TRegVendedor
    <OperationContract()>
    Function Vendedor_ListKeyActivo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pVendedor_Id As Integer) As TRegVendedor
    ''' <summary>
    ''' The argument order here is company, seller, branch, whereas branch lookups elsewhere put the
    ''' branch before other ids. Because all three are Integer, a positional mix-up compiles.
    ''' </summary>
    <OperationContract()>
    Function Vendedor_ListKey_X_Sucursal(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pVendedor_Id As Integer, ByVal pSuc_Id As Integer) As TRegVendedor
    <OperationContract()>
    Function Vendedor_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegVendedor)
    <OperationContract()>
    Function Vendedor_ListActivos(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegVendedor)
    <OperationContract()>
    Function Vendedor_ListSucursalActivo_Buscar(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    ''' <summary>
    ''' This list takes an explicit company and branch instead of a ParamFilter.
    ''' </summary>
    <OperationContract()>
    Function Vendedor_ListSucursal(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_ID As Integer) As List(Of TRegVendedor)
    <OperationContract()>
    Function Vendedor_x_Sucursal_Buscar(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
#End Region

#Region " TRegTipoDocumento "
    ''' <summary>
    ''' Document types follow the company-plus-id key.
    ''' </summary>
    <OperationContract()>
    Function TipoDocumento_Insert(ByVal pConexion As String, ByVal pDatos As TRegTipoDocumento) As String
    <OperationContract()>
    Function TipoDocumento_Update(ByVal pConexion As String, ByVal pDatos As TRegTipoDocumento) As String
    <OperationContract()>
    Function TipoDocumento_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipo_Id As Integer) As String
    <OperationContract()>
    Function TipoDocumento_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipo_Id As Integer) As TRegTipoDocumento
    <OperationContract()>
    Function TipoDocumento_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegTipoDocumento)
#End Region

#Region " TRegTipo_Articulo "
    ''' <summary>
    ''' Article types follow the same key. Other operations pass the type id as a plain Integer, as
    ''' in Genera_Archivo_Texto.
    ''' </summary>
    <OperationContract()>
    Function Tipo_Articulo_Insert(ByVal pConexion As String, ByVal pDatos As TRegTipo_Articulo) As String
    <OperationContract()>
    Function Tipo_Articulo_Update(ByVal pConexion As String, ByVal pDatos As TRegTipo_Articulo) As String
    <OperationContract()>
    Function Tipo_Articulo_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipo_Articulo_Id As Integer) As String
    <OperationContract()>
    Function Tipo_Articulo_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipo_Articulo_Id As Integer) As TRegTipo_Articulo
    <OperationContract()>
    Function Tipo_Articulo_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegTipo_Articulo)
    ''' <summary>
    ''' This returns a DataSet, not a file. The DateTime argument keeps its Kind when serialized, so
    ''' a local time and a UTC time with the same clock reading reach the service as different
    ''' values.
    ''' </summary>
    <OperationContract()>
    Function Genera_Archivo_Texto(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pSucursal As Integer, ByVal pFecha As DateTime, ByVal pTipoArticulo As Integer) As DataSet
    <OperationContract()>
    Function Tipo_Articulo_ListXEmpresa(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
#End Region
#Region " TRegBanco "
    <OperationContract()>
    Function Banco_Insert(ByVal pConexion As String, ByVal pDatos As TRegBanco) As String
    <OperationContract()>
    Function Banco_Update(ByVal pConexion As String, ByVal pDatos As TRegBanco) As String
    <OperationContract()>
    Function Banco_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pBanco_Id As Integer) As String
    <OperationContract()>
    Function Banco_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pBanco_Id As Integer) As TRegBanco
    <OperationContract()>
    Function Banco_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegBanco)
    ''' <summary>
    ''' Chain comes before company here, the reverse of most operations, and both are Integer.
    ''' Passing them in the usual order compiles but swaps their meaning.
    ''' </summary>
    <OperationContract()>
    Function Bancos_ListaFAS(ByVal pConexion As String, ByVal pCadena_Id As Integer, ByVal pEmp_id As Integer) As List(Of TRegBanco)
#End Region

#Region " TRegTarjeta "
    ''' <summary>
    ''' Cards use company plus card id. The ranges in the next region add one more integer.
    ''' </summary>
    <OperationContract()>
    Function Tarjeta_Insert(ByVal pConexion As String, ByVal pDatos As TRegTarjeta) As String
    <OperationContract()>
    Function Tarjeta_Update(ByVal pConexion As String, ByVal pDatos As TRegTarjeta) As String
    <OperationContract()>
    Function Tarjeta_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTarjeta_Id As Integer) As String
    <OperationContract()>
    Function Tarjeta_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTarjeta_Id As Integer) As TRegTarjeta
    <OperationContract()>
    Function Tarjeta_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegTarjeta)
    ''' <summary>
    ''' This lists by filter as a DataSet. Tarjeta_ListaActivaxAutorizador_Lista near the end takes
    ''' the same arguments and returns typed TRegTarjeta records.
    ''' </summary>
    <OperationContract()>
    Function Tarjeta_ListaActivaxAutorizador(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
#End Region

#Region " TRegTarjetaRango "
    <OperationContract()>
    Function TarjetaRango_Insert(ByVal pConexion As String, ByVal pDatos As TRegTarjetaRango) As String
    <OperationContract()>
    Function TarjetaRango_Update(ByVal pConexion As String, ByVal pDatos As TRegTarjetaRango) As String
    ''' <summary>
    ''' Ranges are keyed by company, card and a range id named pId.
    ''' </summary>
    <OperationContract()>
    Function TarjetaRango_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTarjeta_Id As Integer, ByVal pId As Integer) As String
    <OperationContract()>
    Function TarjetaRango_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTarjeta_Id As Integer, ByVal pId As Integer) As TRegTarjetaRango
    <OperationContract()>
    Function TarjetaRango_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegTarjetaRango)
    ''' <summary>
    ''' TarjetaRango_List and TarjetaRango_Lista take the same filter. One returns typed records and
    ''' the other a DataSet.
    ''' </summary>
    <OperationContract()>
    Function TarjetaRango_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
#End Region


#Region " TRegPais "
    ''' <summary>
    ''' Countries use company plus country id, and Pais_List answers with a DataSet.
    ''' </summary>
    <OperationContract()>
    Function Pais_Insert(ByVal pConexion As String, ByVal pDatos As TRegPais) As String
    <OperationContract()>
    Function Pais_Update(ByVal pConexion As String, ByVal pDatos As TRegPais) As String
    <OperationContract()>
    Function Pais_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPais_Id As Integer) As String
    <OperationContract()>
    Function Pais_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPais_Id As Integer) As TRegPais
    <OperationContract()>
    Function Pais_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
#End Region
#Region " TRegAduana "
    ''' <summary>
    ''' Customs offices follow the company-plus-id key with a typed list.
    ''' </summary>
    <OperationContract()>
    Function Aduana_Insert(ByVal pConexion As String, ByVal pDatos As TRegAduana) As String
    <OperationContract()>
    Function Aduana_Update(ByVal pConexion As String, ByVal pDatos As TRegAduana) As String
    <OperationContract()>
    Function Aduana_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAduana_Id As Integer) As String
    <OperationContract()>
    Function Aduana_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAduana_Id As Integer) As TRegAduana
    <OperationContract()>
    Function Aduana_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegAduana)
#End Region

#Region " TRegTipoSucursal "
    ''' <summary>
    ''' Branch types follow the company-plus-id key.
    ''' </summary>
    <OperationContract()>
    Function TipoSucursal_Insert(ByVal pConexion As String, ByVal pDatos As TRegTipoSucursal) As String
    <OperationContract()>
    Function TipoSucursal_Update(ByVal pConexion As String, ByVal pDatos As TRegTipoSucursal) As String
    <OperationContract()>
    Function TipoSucursal_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoSucursal_Id As Integer) As String
    <OperationContract()>
    Function TipoSucursal_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoSucursal_Id As Integer) As TRegTipoSucursal
    <OperationContract()>
    Function TipoSucursal_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegTipoSucursal)
#End Region

#Region "TRegTesoreria"
    ''' <summary>
    ''' Here the user is a plain Integer, not a TRegSegUsuario. The branch selection and the filter
    ''' both travel as Strings whose format the contract does not fix.
    ''' </summary>
    <OperationContract()>
    Function Tesoreria_Sucursal_List(ByVal pConexion As String, ByVal pUsuario As Integer, ByVal pSucursales As String, ByVal pFiltro As String) As DataSet
    <OperationContract()>
    Function Tesoreria_Localizacion_List(ByVal pConexion As String, ByVal pUsuario As Integer) As DataSet
    <OperationContract()>
    Function Tesoreria_Valores_List(ByVal pConexion As String, ByVal pUsuario As Integer) As DataSet
    <OperationContract()>
    Function Tesoreria_Proyeccion_Meta_List(ByVal pConexion As String, ByVal pUsuario As Integer) As DataSet
    <OperationContract()>
    Function Tesoreria_Proyeccion_List(ByVal pConexion As String, ByVal pUsuario As Integer) As DataSet
    <OperationContract()>
    Function Tesoreria_Retiros_List(ByVal pConexion As String, ByVal pUsuario As Integer) As DataSet
    <OperationContract()>
    Function Tesoreria_MontoMaximo_List(ByVal pConexion As String, ByVal pUsuario As Integer) As DataSet
    ''' <summary>
    ''' This treasury query takes only pConexion, with no user id.
    ''' </summary>
    <OperationContract()>
    Function Tesoreria_UbicacionDefecto(ByVal pConexion As String) As DataSet
#End Region

#Region " TRegAutorizadorServicio "
    ''' <summary>
    ''' This region declares Update, ListKey and List but no Insert or Delete, so authorizer rows
    ''' cannot be created or removed through this contract.
    ''' </summary>
    <OperationContract()>
    Function Autorizador_Servicio_Update(ByVal pConexion As String, ByVal pDatos As TRegAutorizadorServicio) As String
    <OperationContract()>
    Function Autorizador_Servicio_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipo_Id As Integer) As TRegAutorizadorServicio
    <OperationContract()>
    Function Autorizador_Servicio_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegAutorizadorServicio)
    ''' <summary>
    ''' This takes only pConexion and returns every row the implementation selects.
    ''' </summary>
    <OperationContract()>
    Function Autorizador_Servicio_List_WinServices(ByVal pConexion As String) As DataSet
#End Region

#Region " TRegAutorizadorServicioXSucursal "
    <OperationContract()>
    Function Autorizador_Servicio_x_Sucursal_Insert(ByVal pConexion As String, ByVal pDatos As TRegAutorizadorServicioXSucursal) As String
    <OperationContract()>
    Function Autorizador_Servicio_x_Sucursal_Update(ByVal pConexion As String, ByVal pDatos As TRegAutorizadorServicioXSucursal) As String
    ''' <summary>
    ''' Per-branch settings are keyed by company, authorizer and branch, in that order.
    ''' </summary>
    <OperationContract()>
    Function Autorizador_Servicio_x_Sucursal_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAutorizador_Id As Integer, ByVal pSuc_Id As Integer) As String
    <OperationContract()>
    Function Autorizador_Servicio_x_Sucursal_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAutorizador_Id As Integer, ByVal pSuc_Id As Integer) As TRegAutorizadorServicioXSucursal
    <OperationContract()>
    Function Autorizador_Servicio_x_Sucursal_ListAutorizador(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    ''' <summary>
    ''' Bulk changes arrive as one DataSet with no separate key arguments, so each row must carry
    ''' its own identifying values.
    ''' </summary>
    <OperationContract()>
    Function Autorizador_Servicio_x_Sucursal_ModifyList(ByVal pConexion As String, ByVal pAutorizador As DataSet) As String
#End Region

#Region " TRegAutorizadorServicioXCadena "
    <OperationContract()>
    Function Autorizador_Servicio_x_Cadena_Insert(ByVal pConexion As String, ByVal pDatos As TRegAutorizadorServicioXCadena) As String
    <OperationContract()>
    Function Autorizador_Servicio_x_Cadena_Update(ByVal pConexion As String, ByVal pDatos As TRegAutorizadorServicioXCadena) As String
    ''' <summary>
    ''' Per-chain settings are keyed by company, authorizer and chain.
    ''' </summary>
    <OperationContract()>
    Function Autorizador_Servicio_x_Cadena_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAutorizador_Id As Integer, ByVal pCadena_Id As Integer) As String
    <OperationContract()>
    Function Autorizador_Servicio_x_Cadena_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAutorizador_Id As Integer, ByVal pCadena_Id As Integer) As TRegAutorizadorServicioXCadena
    <OperationContract()>
    Function Autorizador_Servicio_x_Cadena_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegAutorizadorServicioXCadena)
    ''' <summary>
    ''' This drops the chain id and uses company and authorizer only, but still returns a single
    ''' record.
    ''' </summary>
    <OperationContract()>
    Function Autorizador_Servicio_x_Cadena_ListKey_WinServices(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAutorizador_Id As Integer) As TRegAutorizadorServicioXCadena
#End Region

#Region " TRegAutorizadorServicioBitacora "
    <OperationContract()>
    Function Autorizador_Servicio_Bitacora_Insert(ByVal pConexion As String, ByVal pDatos As TRegAutorizadorServicioBitacora) As String
    <OperationContract()>
    Function Autorizador_Servicio_Bitacora_Update(ByVal pConexion As String, ByVal pDatos As TRegAutorizadorServicioBitacora) As String
    ''' <summary>
    ''' The log is keyed by company and authorizer alone, with no entry id in Delete or ListKey.
    ''' </summary>
    <OperationContract()>
    Function Autorizador_Servicio_Bitacora_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAutorizador_Id As Integer) As String
    <OperationContract()>
    Function Autorizador_Servicio_Bitacora_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAutorizador_Id As Integer) As TRegAutorizadorServicioBitacora
    <OperationContract()>
    Function Autorizador_Servicio_Bitacora_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
#End Region

#Region " TRegServicioExterno "
    ''' <summary>
    ''' External services are written from a full TRegServicioExterno record. Delete also takes the
    ''' record, so its key fields must be filled in.
    ''' </summary>
    <OperationContract()>
    Function ServicioExterno_Insert(ByVal pConexion As String, ByVal pDatos As TRegServicioExterno) As String
    <OperationContract()>
    Function ServicioExterno_Update(ByVal pConexion As String, ByVal pDatos As TRegServicioExterno) As String

    <OperationContract()>
    Function ServicioExterno_ActualizarImagen(ByVal pConexion As String, ByVal pDatos As TRegServicioExterno) As String

    <OperationContract()>
    Function ServicioExterno_Delete(ByVal pConexion As String, ByVal pDatos As TRegServicioExterno) As String
    ''' <summary>
    ''' A service is looked up by company, authorizer and type id.
    ''' </summary>
    <OperationContract()>
    Function ServicioExterno_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAutorizador_Id As Integer, ByVal pTipo_Id As Integer) As TRegServicioExterno
    <OperationContract()>
    Function ServicioExterno_CargarArticulo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As DataSet
    <OperationContract()>
    Function ServicioExterno_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function ServicioExterno_ListConciliacion(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function ServicioExternoTipo_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function ServicioExterno_ValidaTipoDocumento(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function ServicioExternoArticulo_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function ServicioExternoList_Activos(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function ServicioExterno_ListServicioEmpresa(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' This update reports with a Boolean instead of the String the other writes in this region
    ''' return.
    ''' </summary>
    <OperationContract()>
    Function ServicioExterno_ActualizacionWinServices(ByVal pConexion As String, ByVal pDatos As TRegServicioExterno) As Boolean

#End Region

#Region "TRegServicio_Externo_Tipo"

    <OperationContract()>
    Function Servicio_Externo_Tipo_Insert(ByVal pConexion As String, ByVal pDatos As TRegServicio_Externo_Tipo) As String

    <OperationContract()>
    Function Servicio_Externo_Tipo_Update(ByVal pConexion As String, ByVal pDatos As TRegServicio_Externo_Tipo) As String

    ''' <summary>
    ''' Types are deleted by passing the whole record, while lookup uses company and type id.
    ''' </summary>
    <OperationContract()>
    Function Servicio_Externo_Tipo_Delete(ByVal pConexion As String, ByVal pDatos As TRegServicio_Externo_Tipo) As String

    <OperationContract()>
    Function Servicio_Externo_Tipo_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipo_Id As Integer) As TRegServicio_Externo_Tipo

    <OperationContract()>
    Function Servicio_Externo_Tipo_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegServicio_Externo_Tipo)

#End Region

#Region " TRegServicioExternoComision "
    <OperationContract()>
    Function ServicioExternoComision_Insert(ByVal pConexion As String, ByVal pDatos As TRegServicioExternoComision) As String
    <OperationContract()>
    Function ServicioExternoComision_Update(ByVal pConexion As String, ByVal pDatos As TRegServicioExternoComision) As String
    <OperationContract()>
    Function ServicioExternoComision_Delete(ByVal pConexion As String, ByVal pDatos As TRegServicioExternoComision) As String
    ''' <summary>
    ''' Commissions need four integers: company, authorizer, service and commission id.
    ''' </summary>
    <OperationContract()>
    Function ServicioExternoComision_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAutorizador_Id As Integer, ByVal pServicio_Id As Integer, ByVal pComision_id As Integer) As TRegServicioExternoComision
    <OperationContract()>
    Function ServicioExternoComision_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    ''' <summary>
    ''' Validation answers with rows, not a Boolean. The caller reads the outcome from the returned
    ''' DataSet.
    ''' </summary>
    <OperationContract()>
    Function ServicioExternoComision_ValidarRango(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function ServicioExternoComision_ListServicio(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAutorizador_Id As Integer, ByVal pServicio_Id As Integer) As DataSet
#End Region

#Region "TRegServicioExternoLlaveConsulta"

    <OperationContract()>
    Function ServicioExternoLlaveConsulta_Insert(ByVal pConexion As String, ByVal pDatos As TRegServicioExternoLlaveConsulta) As String
    <OperationContract()>
    Function ServicioExternoLlaveConsulta_Update(ByVal pConexion As String, ByVal pDatos As TRegServicioExternoLlaveConsulta) As String
    <OperationContract()>
    Function ServicioExternoLlaveConsulta_Delete(ByVal pConexion As String, ByVal pDatos As TRegServicioExternoLlaveConsulta) As String
    ''' <summary>
    ''' Lookup keys need company, authorizer, service and key id. The Lista operation below uses
    ''' only the first three to return all keys of one service.
    ''' </summary>
    <OperationContract()>
    Function ServicioExternoLlaveConsulta_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAutorizador_Id As Integer, ByVal pServicio_Id As Integer, ByVal pServicioLlave_Id As Integer) As TRegServicioExternoLlaveConsulta

    <OperationContract()>
    Function ServicioExternoLlaveConsulta_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function ServicioExternoLlaveConsulta_Lista(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAutorizador_Id As Integer, ByVal pServicio_Id As Integer) As DataSet

    ''' <summary>
    ''' Like the other WinServices update, this reports with a Boolean.
    ''' </summary>
    <OperationContract()>
    Function ServicioExternoLlaveConsulta_ActualizacionWinServices(ByVal pConexion As String, ByVal pDatos As TRegServicioExternoLlaveConsulta) As Boolean

#End Region

#Region "TRegServicioExternoBitacoraActualizacion"
    <OperationContract()>
    Function ServicioExternoBitacoraActualizacion_Insert(ByVal pConexion As String, ByVal pDatos As TRegServicioExternoBitacoraActualizacion) As String
    <OperationContract()>
    Function ServicioExternoBitacoraActualizacion_Update(ByVal pConexion As String, ByVal pDatos As TRegServicioExternoBitacoraActualizacion) As String
    <OperationContract()>
    Function ServicioExternoBitacoraActualizacion_Delete(ByVal pConexion As String, ByVal pDatos As TRegServicioExternoBitacoraActualizacion) As String
    ''' <summary>
    ''' The update log is keyed by pBitacora_Id alone, without a company id.
    ''' </summary>
    <OperationContract()>
    Function ServicioExternoBitacoraActualizacion_ListKey(ByVal pConexion As String, ByVal pBitacora_Id As Integer) As TRegServicioExternoBitacoraActualizacion

    <OperationContract()>
    Function ServicioExternoBitacoraActualizacion_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

#End Region

#Region " Cadena Contador "
    ''' <summary>
    ''' The counter is selected by company, chain and a String key, and comes back as an Integer.
    ''' The contract fixes only that type; whether two concurrent callers can get the same value
    ''' depends on the implementation.
    ''' </summary>
    <OperationContract()>
    Function Cadena_Contador_Siguiente(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCadena_Id As Integer, ByVal pLlave As String) As Integer
#End Region

#Region " TRegVendedorxUsuario "
    <OperationContract()>
    Function Vendedor_x_Usuario_Insert(ByVal pConexion As String, ByVal pDatos As TRegVendedorxUsuario) As String
    <OperationContract()>
    Function Vendedor_x_Usuario_Update(ByVal pConexion As String, ByVal pDatos As TRegVendedorxUsuario) As String
    ''' <summary>
    ''' Seller-per-user links are keyed by the user id alone, with no company in the key.
    ''' </summary>
    <OperationContract()>
    Function Vendedor_x_Usuario_Delete(ByVal pConexion As String, ByVal pUsuario_Id As Integer) As String
    <OperationContract()>
    Function Vendedor_x_Usuario_ListKey(ByVal pConexion As String, ByVal pUsuario_Id As Integer) As TRegVendedorxUsuario
    <OperationContract()>
    Function Vendedor_x_Usuario_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
#End Region

#Region " TRegFacturaObservacionCustom "
    <OperationContract()>
    Function FacturaObservacionCustom_Insert(ByVal pConexion As String, ByVal pDatos As TRegFacturaObservacionCustom) As String
    <OperationContract()>
    Function FacturaObservacionCustom_Update(ByVal pConexion As String, ByVal pDatos As TRegFacturaObservacionCustom) As String
    ''' <summary>
    ''' Custom observations are keyed by company, observation and custom id.
    ''' </summary>
    <OperationContract()>
    Function FacturaObservacionCustom_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pObserv_Id As Integer, ByVal pObserv_Custom_Id As Integer) As String
    <OperationContract()>
    Function FacturaObservacionCustom_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pObserv_Id As Integer, ByVal pObserv_Custom_Id As Integer) As TRegFacturaObservacionCustom
    <OperationContract()>
    Function FacturaObservacionCustom_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
#End Region

#Region " TRegFacturaObservacion "
    <OperationContract()>
    Function FacturaObservacion_Insert(ByVal pConexion As String, ByVal pDatos As TRegFacturaObservacion) As String
    ''' <summary>
    ''' The Multiple variants take the record plus a role id and a user id. Their first two
    ''' parameters omit ByVal, which VB treats as ByVal anyway.
    ''' </summary>
    <OperationContract()>
    Function FacturaObservacion_InsertMultiple(pConexion As String, pDatos As TRegFacturaObservacion, ByVal pRol_id As Integer, ByVal pUsuario_id As Integer) As String
    <OperationContract()>
    Function FacturaObservacion_Update(ByVal pConexion As String, ByVal pDatos As TRegFacturaObservacion) As String
    <OperationContract()>
    Function FacturaObservacion_UpdateMultiple(pConexion As String, pDatos As TRegFacturaObservacion, ByVal pRol_Id As Integer, ByVal pUsuario_id As Integer) As String
    <OperationContract()>
    Function FacturaObservacion_Delete(ByVal pConexion As String, ByVal pObserv_Id As Integer) As String
    <OperationContract()>
    Function FacturaObservacion_ListKey(ByVal pConexion As String, ByVal pObserv_Id As Integer) As TRegFacturaObservacion
    ''' <summary>
    ''' Besides the filter, this takes pObservaciones as one String. How several observations are
    ''' packed into it is not fixed here.
    ''' </summary>
    <OperationContract()>
    Function FacturaObservacion_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter, ByVal pObservaciones As String) As DataSet
    ''' <summary>
    ''' This returns typed TRegObservacionGrupo records, and the next operation takes a
    ''' TRegObservacionXGrupos record as its input.
    ''' </summary>
    <OperationContract()>
    Function GetListFacturaObservacion_Grupo(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegObservacionGrupo)
    <OperationContract()>
    Function FacturaObservacion_ListKey_x_Grupo(ByVal pConexion As String, ByVal pDatos As TRegObservacionXGrupos) As DataSet
    ''' <summary>
    ''' The Boolean answer comes from an order number and an observation id passed together.
    ''' </summary>
    <OperationContract()>
    Function FacturaObservacion_VerificarOrden(ByVal pConexion As String, ByVal pOrden As Integer, ByVal pObserv_Id As Integer) As Boolean
    ''' <summary>
    ''' Custom observation rows travel as a DataSet along with role and user ids, like the Multiple
    ''' writes above.
    ''' </summary>
    <OperationContract()>
    Function FacturaObservacion_ActualizarFacturaObservacionCustom(ByVal pConexion As String, ByVal pDatos As DataSet, ByVal pRolId As Integer, ByVal pUsuarioId As Integer) As String
    <OperationContract()>
    Function FacturaObservacion_ListMenu(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
#End Region

    ''' <summary>
    ''' This column list stands outside any region but follows the pConexion-plus-filter pattern.
    ''' </summary>
    <OperationContract()>
    Function FacturaObservacionColumna_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

#Region "Tipos de Observaciones"
    ''' <summary>
    ''' This returns TTipoRestriccionFacturaObservacion, a dedicated type, rather than a String or
    ''' rows.
    ''' </summary>
    <OperationContract()>
    Function Cliente_TipoObservacion_Obtener_Restriccion(ByVal pConexion As String, ByVal pParam As ParamFilter) As TTipoRestriccionFacturaObservacion
    <OperationContract()>
    Function Cliente_TipoObservacionGrupo(ByVal pConexion As String, ByVal pParam As ParamFilter) As Integer
#End Region

    ''' <summary>
    ''' This takes no arguments and returns a Boolean, so a client can call it before it has any
    ''' pConexion value or company id.
    ''' </summary>
    <OperationContract()>
    Function Catalogo_Eco() As Boolean

#Region " TRegCategoriaFavoritos "
    <OperationContract()>
    Function CategoriaFavoritos_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegCategoriaFavoritos)
#End Region

#Region " ArticuloFavoritos "
    ''' <summary>
    ''' A DataTable returned over WCF must have its TableName set, or serialization fails before the
    ''' reply is sent.
    ''' </summary>
    <OperationContract()>
    Function ArticuloFavoritos_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataTable
    ''' <summary>
    ''' The signature continues onto the next line after a trailing comma, which VB accepts without
    ''' an underscore. The nine arguments are company, branch, warehouse, client, category, client
    ''' type, client price, and a maximum discount sent as a String.
    ''' </summary>
    <OperationContract()>
    Function ArticuloFavoritos_PrecioArticulo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pCliente_Id As Integer,
                                             ByVal pCategoria_Id As Integer, ByVal pTipo_Cliente_Id As Integer, ByVal pCliente_Precio As Integer, ByVal pDescuento_Maximo_Venta As String) As List(Of TConsultaPrecioArticulo)
    ''' <summary>
    ''' Despite its name, this answers with a DataTable rather than a Boolean, so the same TableName
    ''' rule applies.
    ''' </summary>
    <OperationContract()>
    Function ArticuloFavoritos_HayDefinidos(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataTable
#End Region

#Region "API"


    ''' <summary>
    ''' The operations in this region take only a company id, or nothing, and no pConexion. The data
    ''' source is chosen inside the service.
    ''' </summary>
    <OperationContract()>
    Function Articulo_ListaEcommerce(ByVal pEmp_Id As Integer) As List(Of TRegArticulo)

    ''' <summary>
    ''' This takes no arguments at all and returns every company the implementation selects.
    ''' </summary>
    <OperationContract()>
    Function Empresa_ListaEcommerce() As List(Of TRegEmpresa)

    <OperationContract()>
    Function Sucursal_ListaEcommerce(ByVal pEmp_Id As Integer) As List(Of TRegSucursal)

    <OperationContract()>
    Function Casa_ListaEcommerce(ByVal pEmp_Id As Integer) As List(Of TRegCasa)

    <OperationContract()>
    Function Marca_ListaEcommerce(ByVal pEmp_Id As Integer) As List(Of TRegMarca)

    <OperationContract()>
    Function Departamento_ListaEcommerce(ByVal pEmp_Id As Integer) As List(Of TRegDepartamento)

    <OperationContract()>
    Function CategoriaArticulo_ListaEcommerce(ByVal pEmp_Id As Integer) As List(Of TRegCategoriaArticulo)

    <OperationContract()>
    Function ArticuloCaracteristicas_ListaEcommerce(ByVal pEmp_Id As Integer) As List(Of TRegArticuloCaracteristicas)

    <OperationContract()>
    Function ArticuloPregFrecuentes_ListaEcommerce(ByVal pEmp_Id As Integer) As List(Of TRegArticuloPregFrecuentes)

    <OperationContract()>
    Function ArticuloImagen_ListaEcommerce(ByVal pEmp_Id As Integer) As List(Of TRegArticuloImagen)

    <OperationContract()>
    Function ArticuloSugerido_ListaEcommerce(ByVal pEmp_Id As Integer) As List(Of TRegArticuloSugerido)

    <OperationContract()>
    Function ArticuloXSucursal_ListaEcommerce(ByVal pEmp_Id As Integer) As List(Of TRegArticuloXSucursal)

    ''' <summary>
    ''' Only the first two Nivel levels have a company-wide listing here, each returning its typed
    ''' record list.
    ''' </summary>
    <OperationContract()>
    Function Nivel1_ListaEcommerce(ByVal pEmp_Id As Integer) As List(Of TRegNivel1)

    <OperationContract()>
    Function Nivel2_ListaEcommerce(ByVal pEmp_Id As Integer) As List(Of TRegNivel2)

#End Region

#Region " TRegFE_Identificacion_Tributaria "
    ''' <summary>
    ''' This record is keyed by a String pFE_Id instead of integers. Identificacion_FE further down
    ''' exposes the same types under different operation names.
    ''' </summary>
    <OperationContract()>
    Function FEIdentificacionTributaria_Insert(ByVal pConexion As String, ByVal pDatos As TRegFE_Identificacion_Tributaria) As String
    <OperationContract()>
    Function FEIdentificacionTributaria_Update(ByVal pConexion As String, ByVal pDatos As TRegFE_Identificacion_Tributaria) As String
    <OperationContract()>
    Function FEIdentificacionTributaria_ListKey(ByVal pConexion As String, ByVal pFE_Id As String) As TRegFE_Identificacion_Tributaria
#End Region

#Region "TRegCajaResolucion"
    <OperationContract()>
    Function CajaResolucion_Insert(ByVal pConexion As String, ByVal pDatos As TRegCajaResolucion) As String

    ''' <summary>
    ''' Active and pending lookups take the same five arguments: company, branch, register, and a
    ''' String subtype last. They differ only by operation name.
    ''' </summary>
    <OperationContract()>
    Function CajaResolucionActiva_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pSubDoc_Tipo_Consecutivo As String) As TRegCajaResolucion

    <OperationContract()>
    Function CajaResolucionPendiente_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pSubDoc_Tipo_Consecutivo As String) As TRegCajaResolucion

    ''' <summary>
    ''' Both initialization operations add a Long detail id and report through a Boolean.
    ''' </summary>
    <OperationContract()>
    Function CajaResolucion_Inicializa(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pSubDoc_Tipo_Consecutivo As String, ByVal pDetalle_id As Long) As Boolean

    <OperationContract()>
    Function CajaResolucion_InicializaVencida(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pSubDoc_Tipo_Consecutivo As String, ByVal pDetalle_id As Long) As Boolean


#End Region

    ''' <summary>
    ''' The four Buscar operations share one shape: pConexion, company, branch, warehouse, a search
    ''' key, a client id and an incentives flag. They differ in the key, which is an article id, an
    ''' article name, or a Long substitute id.
    ''' </summary>
    <OperationContract()>
    Function Buscar_Articulo_Info_Sustituto_Sugerido(ByVal pConexion As String, ByVal pEmpID As Integer, ByVal pSucID As Integer, ByVal pBodID As Integer,
                                                     ByVal pArticulo_Id As String, pCliente_id As Integer, ByVal pVer_Incentivos As Boolean) As DataSet

    <OperationContract()>
    Function Buscar_Articulo_Info_Basica(ByVal pConexion As String, ByVal pEmpID As Integer, ByVal pSucID As Integer, ByVal pBodID As Integer,
                                         ByVal pArtNombre As String, pCliente_id As Integer, ByVal pVer_Incentivos As Boolean) As DataSet

    <OperationContract()>
    Function Buscar_Articulo_Info_Sugerido(ByVal pConexion As String, ByVal pEmpID As Integer, ByVal pSucID As Integer, ByVal pBodID As Integer,
                                           ByVal pArticulo_Id As String, pCliente_id As Integer, ByVal pVer_Incentivos As Boolean) As DataSet

    ''' <summary>
    ''' Here the key is a Long, so substitute ids wider than Integer pass intact.
    ''' </summary>
    <OperationContract()>
    Function Buscar_GrupoSustitutoEquiv_Articulo(ByVal pConexion As String, ByVal pEmpID As Integer, ByVal pSucID As Integer, ByVal pBodID As Integer,
                                             ByVal pSustituto_Id As Long, pCliente_id As Integer, ByVal pVer_Incentivos As Boolean) As DataSet

#Region "TRegProveedorCedixCadena"
    ''' <summary>
    ''' The operation name crosses the wire exactly as spelled, so clients call it with this
    ''' spelling. It is keyed by company, CEDI and chain.
    ''' </summary>
    <OperationContract()>
    Function ProveeedorCedixCadena_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCedi_Id As Integer, ByVal pCadena_Id As Integer) As TRegProveedorCedixCadena
#End Region

#Region "TRegArticuloSustituto"

    ''' <summary>
    ''' Substitutes come back as a typed list selected by the filter.
    ''' </summary>
    <OperationContract()>
    Function Articulo_Sustituto_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegArticuloSustituto)

#End Region

#Region "TCrearAfiliado"

    ''' <summary>
    ''' Relationship records are keyed by a single pId, with no company. The Titular lookup below
    ''' takes nothing but pConexion.
    ''' </summary>
    <OperationContract()>
    Function AfiliadoParentesco_ListKey(ByVal pConexion As String, ByVal pId As Integer) As TRegAfiliadoParentesco

    <OperationContract()>
    Function AfiliadoParentesco_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegAfiliadoParentesco)

    <OperationContract()>
    Function AfiliadoParentesco_ListKey_Titular(ByVal pConexion As String) As TRegAfiliadoParentesco

#End Region

#Region "TAxS"
    ''' <summary>
    ''' This takes a single String and returns a String, with neither pConexion nor a company id.
    ''' </summary>
    <OperationContract()>
    Function AXS_ListKey_HandHeld(ByVal pCadena As String) As String
#End Region

#Region " TRegLaboratorio_Descuento "
    ''' <summary>
    ''' Lab discounts are keyed by the lab id alone. The chain variant below adds pCadena_Id.
    ''' </summary>
    <OperationContract()>
    Function LaboratorioDescuento_ListKey(ByVal pConexion As String, ByVal pLaboratorio_Id As Integer) As TRegLaboratorioDescuentoVenta

    <OperationContract()>
    Function LaboratorioDescuento_Lista_DescConCasa(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegLaboratorioDescuentoVenta)

    <OperationContract()>
    Function LaboratorioXCadena_ListKey_Cliente(ByVal pConexion As String, ByVal pLaboratorio_Id As Integer, ByVal pCadena_Id As Integer) As TRegLaboratorioDescuentoVentaCadena
#End Region

#Region " TRegTarjeta "
    ''' <summary>
    ''' This has the same arguments as Tarjeta_ListaActivaxAutorizador but returns typed TRegTarjeta
    ''' records.
    ''' </summary>
    <OperationContract()>
    Function Tarjeta_ListaActivaxAutorizador_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegTarjeta)
#End Region

#Region " Articulo Equivalente - Obtiene "
    <OperationContract()>
    Function Articulo_Equivalente_Obtiene(ByVal pConexion As String, ByVal pEmpId As Integer, ByVal pArticuloId As String) As String
#End Region

#Region "Tabla Identificacion_FE"
    ''' <summary>
    ''' This takes the same record type and String key as the FEIdentificacionTributaria operations,
    ''' but as separate operations with their own actions.
    ''' </summary>
    <OperationContract()>
    Function Identificacion_FE_Insert(ByVal pConexion As String, ByVal pDatos As TRegFE_Identificacion_Tributaria) As String

    <OperationContract()>
    Function Identificacion_FE_Update(ByVal pConexion As String, ByVal pDatos As TRegFE_Identificacion_Tributaria) As String

    <OperationContract()>
    Function Identificacion_FE_ListKey(ByVal pConexion As String, ByVal pFE_Id As String) As TRegFE_Identificacion_Tributaria
#End Region

#Region "Tabla TRegReceptor"
    ''' <summary>
    ''' Receptors are keyed by a String pFE_Id.
    ''' </summary>
    <OperationContract()>
    Function Receptor_Insert(ByVal pConexion As String, ByVal pDatos As TRegReceptor) As String

    <OperationContract()>
    Function Receptor_Update(ByVal pConexion As String, ByVal pDatos As TRegReceptor) As String

    <OperationContract()>
    Function Receptor_ListKey(ByVal pConexion As String, ByVal pFE_Id As String) As TRegReceptor

#End Region

#Region " TRegReceptor "

    ''' <summary>
    ''' This takes the same key as Receptor_ListKey, and returns the same type.
    ''' </summary>
    <OperationContract()>
    Function Receptor_ListKey_Con_Formato(ByVal pConexion As String, ByVal pFE_Id As String) As TRegReceptor

#End Region


    ''' <summary>
    ''' The document number travels as a String with the company and a DateTime, and the verdict
    ''' comes back as a String.
    ''' </summary>
    <OperationContract()>
    Function FacturacionElectronica_Exoneracion_Verifica_Datos(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pNumeroDocumento As String, ByVal pFecha As DateTime) As String

#Region "TRegFormato_Identificacion"
    ''' <summary>
    ''' Identification formats are keyed by company and format id.
    ''' </summary>
    <OperationContract()>
    Function FormatoIdent_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pFormato_id As Integer) As TRegFormatoIdentificacion
#End Region

#Region "TRegFormato_Identificacion"
    <OperationContract()>
    Function FormatoIdent_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
#End Region

#Region "TRegTipo_Identificacion"
    ''' <summary>
    ''' Identification types take company and a second integer named pFormato_id.
    ''' </summary>
    <OperationContract()>
    Function TipoIdent_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pFormato_id As Integer) As TRegTipo_Identificacion
#End Region

#Region "TRegTipo_Identificacion"
    <OperationContract()>
    Function TipoIdent_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
#End Region

#Region " TRegTipo_Exoneracion "
    <OperationContract()>
    Function Tipo_Exoneracion_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
#End Region

    ''' <summary>
    ''' Lots are keyed by company, a String article id and a String lot.
    ''' </summary>
    <OperationContract()>
    Function ArticuloLote_ListDetalle(ByVal pConexion As String, ByVal pEmpresa_Id As Integer, ByVal pArticulo_Id As String, ByVal pLote As String) As TRegArticuloLote

    <OperationContract()>
    Function Obtener_Serie_Datamatrix(ByVal pConexion As String, ByVal pEmpId As Integer, ByVal pId_Articulo As String, ByVal pLote As String) As DataSet

    ''' <summary>
    ''' The text is checked against one format, or against every format when pTodosFormatos is True.
    ''' The result comes back as a TRegDataMatrix record.
    ''' </summary>
    <OperationContract()>
    Function Validar_DataMatrix(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTexto As String, ByVal pFormato As Integer, ByVal pTodosFormatos As Boolean) As TRegDataMatrix

#Region " TRegLoteArticulo "
    ''' <summary>
    ''' This signature also continues after a trailing comma. The lot key is company, branch,
    ''' warehouse, article and lot id, with the last two as Strings.
    ''' </summary>
    <OperationContract()>
    Function Consulta_Lote_Articulo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pArticulo_Id As String,
                                    ByVal pLote_Id As String) As TRegLoteArticulo
#End Region

#Region " TRegArticuloXBodegaXLote "
    ''' <summary>
    ''' This lot detail uses the same five-part key as Consulta_Lote_Articulo but returns
    ''' TRegArticuloXBodegaXLote.
    ''' </summary>
    <OperationContract()>
    Function AxB_Detalle_Lote(ByVal pConexion As String, ByVal pEmpId As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pArticulo_Id As String, ByVal pLote_Numero As String) As TRegArticuloXBodegaXLote

#End Region

#Region "Formato_DataMatrix"
    ''' <summary>
    ''' pInterno is a Boolean switch passed with the company id. The DataTable reply needs a
    ''' TableName to serialize.
    ''' </summary>
    <OperationContract()>
    Function ListarFormato_DataMatrix(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pInterno As Boolean) As DataTable
#End Region

#Region " TRegFormatoDatamatrix "
    ''' <summary>
    ''' This takes nothing and returns TRegFormatoDataMatrix, so that type appears in the service
    ''' metadata and in generated proxies.
    ''' </summary>
    <OperationContract()>
    Function Referencia_Objetos_Formatos_Datamatrix() As TRegFormatoDataMatrix
#End Region

#Region " TRegFormatoDatamatrixDetalle "
    ''' <summary>
    ''' The detail type is published to proxies the same way, through a parameterless operation that
    ''' returns it.
    ''' </summary>
    <OperationContract()>
    Function Referencia_Objetos_Formatos_Datamatrix_Detalle() As TRegFormatoDatamatrixDetalle
#End Region

#Region "ArticuloFactAuto"


    ''' <summary>
    ''' The two self-service lists share one signature: pConexion, company, branch and an article
    ''' String. They return the same TRegArticuloFactAuto type and differ only by name.
    ''' </summary>
    <OperationContract()>
    Function Lista_Articulo_Fact_Autogestion(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, ByVal pArticulo As String) As List(Of TRegArticuloFactAuto)

    <OperationContract()>
    Function Lista_Sugeridos_Autogestion(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, ByVal pArticulo As String) As List(Of TRegArticuloFactAuto)
#End Region

End Interface
