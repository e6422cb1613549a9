' Declares the WCF service contract for the call-center and delivery operations, one request-reply
' operation per member. Most record families share one shape. Insert and Update take a typed
' record, Delete and ListKey take the key parts as separate ids, and List returns an untyped
' DataSet filtered either by a ParamFilter or by four separate filter values. Every operation
' except DoWork takes the connection argument first, so each call names its own data source.
' Writes return a String and ListKey returns the typed record, while Cotizacion takes and returns
' DataSets instead of a typed record.
Imports System.ServiceModel
Imports WELVAVEX.ControlBussness
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Operation names must be unique within a ServiceContract, so any overload added here needs its
''' own Name in OperationContract; the Entity_Action naming keeps the current names distinct.
''' </summary>
<ServiceContract()>
Public Interface IWCFExpress

    ''' <summary>
    ''' DoWork takes no connection argument or anything else and returns nothing.
    ''' </summary>
    <OperationContract()>
    Sub DoWork()

    <OperationContract()>
    Function CallCenter_Insert(ByVal pConexion As String, ByVal pDatos As TRegCallCenter) As String

    <OperationContract()>
    Function CallCenter_Update(ByVal pConexion As String, ByVal pDatos As TRegCallCenter) As String

    ''' <summary>
    ''' CallCenter Delete and ListKey take the key in the same order, pEmp_id then pCC_id, so a
    ''' record read with CallCenter_ListKey(conn, 1, 4) is removed with CallCenter_Delete(conn, 1,
    ''' 4).
    ''' </summary>
    <OperationContract()>
    Function CallCenter_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer _
                                                        , ByVal pCC_id As Integer) As String

    <OperationContract()>
    Function CallCenter_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer _
                                                         , ByVal pCC_id As Integer) As TRegCallCenter

    ''' <summary>
    ''' This List shape, shared with Color_List, passes pEmpresa, a pTipoFiltro code, pId and
    ''' pNombre as separate values instead of a ParamFilter.
    ''' </summary>
    <OperationContract()>
    Function CallCenter_List(ByVal pConexion As String _
                          , ByVal pEmpresa As Integer _
                          , ByVal pTipoFiltro As Integer _
                          , ByVal pId As Integer _
                          , ByVal pNombre As String) As DataSet

    ''' <summary>
    ''' CallCenter_ListaXEmpresa is the only read in this contract that returns a typed list,
    ''' List(Of TRegCallCenter), instead of a DataSet.
    ''' </summary>
    <OperationContract()>
    Function CallCenter_ListaXEmpresa(ByVal pConexion As String, ByVal pEmpresaId As Integer) As List(Of TRegCallCenter)

    <OperationContract()>
    Function CallCenter_X_ZonaEntrega_Insert(ByVal pConexion As String, ByVal pDatos As TRegCallCenter_X_ZonaEntrega) As String

    <OperationContract()>
    Function CallCenter_X_ZonaEntrega_Update(ByVal pConexion As String, ByVal pDatos As TRegCallCenter_X_ZonaEntrega) As String

    ''' <summary>
    ''' This record is keyed by three ids, in the order pEmp_id, pCC_id, pZona_id, for both Delete
    ''' and ListKey.
    ''' </summary>
    <OperationContract()>
    Function CallCenter_X_ZonaEntrega_Delete(ByVal pConexion As String _
                                           , ByVal pEmp_id As Integer _
                                           , ByVal pCC_id As Integer _
                                           , ByVal pZona_id As Integer) As String

    <OperationContract()>
    Function CallCenter_X_ZonaEntrega_ListKey(ByVal pConexion As String _
                                            , ByVal pEmp_id As Integer _
                                            , ByVal pCC_id As Integer _
                                            , ByVal pZona_id As Integer) As TRegCallCenter_X_ZonaEntrega

    <OperationContract()>
    Function CallCenter_X_ZonaEntrega_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet


    ''' <summary>
    ''' Cotizacion_Insert and Cotizacion_Update take a whole DataSet rather than a typed record, so
    ''' only the implementation fixes which tables and columns must be present. A DataSet is
    ''' serialized as XML together with its schema.
    ''' </summary>
    <OperationContract()>
    Function Cotizacion_Insert(ByVal pConexion As String, ByVal pDatos As DataSet) As String

    <OperationContract()>
    Function Cotizacion_Update(ByVal pConexion As String, ByVal pDatos As DataSet) As String

    ''' <summary>
    ''' A quote is keyed by four Integers, pEmp_Id, pSuc_Id, pBodega_Id and pCotizacion_Id, in that
    ''' order in Delete, ListKey and CotizacionDetalle_ListKey alike.
    ''' </summary>
    <OperationContract()>
    Function Cotizacion_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pCotizacion_Id As Integer) As String

    <OperationContract()>
    Function Cotizacion_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pCotizacion_Id As Integer) As DataSet

    ''' <summary>
    ''' With the same four key values, Cotizacion_ListKey returns a DataSet, while this operation
    ''' returns one TRegCotizacionDetalle record.
    ''' </summary>
    <OperationContract()>
    Function CotizacionDetalle_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pCotizacion_Id As Integer) As TRegCotizacionDetalle

    <OperationContract()>
    Function Cotizacion_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Cotizacion_EnviarCotizacion is the only operation here that takes both a ParamFilter and a
    ''' DataSet.
    ''' </summary>
    <OperationContract()>
    Function Cotizacion_EnviarCotizacion(ByVal pConexion As String, ByVal pParam As ParamFilter, ByVal pDatos As DataSet) As String

    <OperationContract()>
    Function Color_Insert(ByVal pConexion As String, ByVal pDatos As TRegColor) As String

    <OperationContract()>
    Function Color_Update(ByVal pConexion As String, ByVal pDatos As TRegColor) As String

    ''' <summary>
    ''' Color follows the CallCenter shape: the key is pEmp_Id then pColor_Id, and Color_List uses
    ''' the four separate filter values.
    ''' </summary>
    <OperationContract()>
    Function Color_Delete(ByVal pConexion As String _
                        , ByVal pEmp_Id As Integer _
                        , ByVal pColor_Id As Integer) As String

    <OperationContract()>
    Function Color_ListKey(ByVal pConexion As String _
                         , ByVal pEmp_Id As Integer _
                         , ByVal pColor_Id As Integer) As TRegColor

    <OperationContract()>
    Function Color_List(ByVal pConexion As String _
                          , ByVal pEmpresa As Integer _
                          , ByVal pTipoFiltro As Integer _
                          , ByVal pId As Integer _
                          , ByVal pNombre As String) As DataSet

    <OperationContract()>
    Function Exp_Parametros_Insert(ByVal pConexion As String, ByVal pDatos As TRegParametroCallCenter) As String

    <OperationContract()>
    Function Exp_Parametros_Update(ByVal pConexion As String, ByVal pDatos As TRegParametroCallCenter) As String

    ''' <summary>
    ''' Exp_Parametros is keyed like CallCenter, by pEmp_id and pCC_Id, carries a
    ''' TRegParametroCallCenter record, and filters its List with ParamFilter.
    ''' </summary>
    <OperationContract()>
    Function Exp_Parametros_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCC_Id As Integer) As String

    <OperationContract()>
    Function Exp_Parametros_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCC_Id As Integer) As TRegParametroCallCenter

    <OperationContract()>
    Function Exp_Parametros_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet


    <OperationContract()>
    Function Exp_Sucursal_x_Zona_Insert(ByVal pConexion As String, ByVal pDatos As TRegSucursalZona) As String

    <OperationContract()>
    Function Exp_Sucursal_x_Zona_Update(ByVal pConexion As String, ByVal pDatos As TRegSucursalZona) As String

    ''' <summary>
    ''' The key order here is pEmp_id, pSuc_id, pCC_Id, pZona_id, while Exp_Zona uses pEmp_Id,
    ''' pCC_id, pZona_id. Exp_Zona_Delete(conn, 1, 2, 3) means pCC_id 2, but
    ''' Exp_Sucursal_x_Zona_Delete(conn, 1, 2, 3, 4) means pSuc_id 2 and pCC_Id 3.
    ''' </summary>
    <OperationContract()>
    Function Exp_Sucursal_x_Zona_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCC_Id As Integer, ByVal pZona_id As Integer) As String

    <OperationContract()>
    Function Exp_Sucursal_x_Zona_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCC_Id As Integer, ByVal pZona_id As Integer) As TRegSucursalZona

    <OperationContract()>
    Function Exp_Sucursal_x_Zona_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' ObtenerListaSucursalesXZona reads a DataSet through ParamFilter. SalvarListaSucursalesXZona
    ''' takes a DataSet and receives pEmpId, pCallCenter_Id and pZonaId as separate arguments
    ''' alongside it.
    ''' </summary>
    <OperationContract()>
    Function Exp_Sucursal_x_Zona_ObtenerListaSucursalesXZona(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Exp_Sucursal_x_Zona_SalvarListaSucursalesXZona(ByVal pConexion As String, ByVal pData As DataSet, ByVal pEmpId As Integer, ByVal pCallCenter_Id As Integer, ByVal pZonaId As Integer) As String

    <OperationContract()>
    Function Exp_Tiempo_Insert(ByVal pConexion As String, ByVal pDatos As TRegTiempo) As String

    <OperationContract()>
    Function Exp_Tiempo_Update(ByVal pConexion As String, ByVal pDatos As TRegTiempo) As String

    ''' <summary>
    ''' Exp_Tiempo is keyed by pEmp_id and a String pEstatus_Id, the only String key part in this
    ''' contract.
    ''' </summary>
    <OperationContract()>
    Function Exp_Tiempo_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pEstatus_Id As String) As String

    <OperationContract()>
    Function Exp_Tiempo_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pEstatus_Id As String) As TRegTiempo

    <OperationContract()>
    Function Exp_Tiempo_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet


    <OperationContract()>
    Function Exp_Tipo_Reclamo_Insert(ByVal pConexion As String, ByVal pDatos As TRegTipoReclamo) As String

    <OperationContract()>
    Function Exp_Tipo_Reclamo_Update(ByVal pConexion As String, ByVal pDatos As TRegTipoReclamo) As String

    ''' <summary>
    ''' Exp_Tipo_Reclamo and Exp_Repartidor use Int64 for their own id while the other key parts
    ''' stay Integer, so those ids may exceed 2,147,483,647.
    ''' </summary>
    <OperationContract()>
    Function Exp_Tipo_Reclamo_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pTipo_id As Int64) As String

    <OperationContract()>
    Function Exp_Tipo_Reclamo_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pTipo_id As Int64) As TRegTipoReclamo

    <OperationContract()>
    Function Exp_Tipo_Reclamo_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Exp_Zona_Insert(ByVal pConexion As String, ByVal pDatos As TRegExp_Zona) As String

    <OperationContract()>
    Function Exp_Zona_Update(ByVal pConexion As String, ByVal pDatos As TRegExp_Zona) As String

    <OperationContract()>
    Function Exp_Zona_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCC_id As Integer, ByVal pZona_id As Integer) As String

    <OperationContract()>
    Function Exp_Zona_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCC_id As Integer, ByVal pZona_id As Integer) As TRegExp_Zona

    <OperationContract()>
    Function Exp_Zona_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Exp_Repartidor_Insert(ByVal pConexion As String, ByVal pDatos As TRegRepartidor) As String

    <OperationContract()>
    Function Exp_Repartidor_Update(ByVal pConexion As String, ByVal pDatos As TRegRepartidor) As String

    ''' <summary>
    ''' Exp_Repartidor is keyed in the order pEmp_id, pCC_Id, pRepartidor_Id.
    ''' </summary>
    <OperationContract()>
    Function Exp_Repartidor_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCC_Id As Integer, ByVal pRepartidor_Id As Int64) As String

    <OperationContract()>
    Function Exp_Repartidor_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCC_Id As Integer, ByVal pRepartidor_Id As Int64) As TRegRepartidor

    <OperationContract()>
    Function Exp_Repartidor_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Exp_Repartidor_Asignado_Orden is the only operation here that returns a Boolean, a yes or no
    ''' answer for the ParamFilter it receives.
    ''' </summary>
    <OperationContract()>
    Function Exp_Repartidor_Asignado_Orden(ByVal pConexion As String, ByVal pParam As ParamFilter) As Boolean

    <OperationContract()>
    Function Sucursal_Apoyo_Insert(ByVal pConexion As String, ByVal pDatos As TRegSucursal_Apoyo) As String

    <OperationContract()>
    Function Sucursal_Apoyo_Update(ByVal pConexion As String, ByVal pDatos As TRegSucursal_Apoyo) As String

    ''' <summary>
    ''' Sucursal_Apoyo puts pZona_id before pSuc_id, the reverse of Exp_Sucursal_x_Zona. For
    ''' Sucursal_Apoyo_Delete(conn, 1, 5, 12), pZona_id is 5 and pSuc_id is 12.
    ''' </summary>
    <OperationContract()>
    Function Sucursal_Apoyo_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pZona_id As Integer, ByVal pSuc_id As Integer) As String

    <OperationContract()>
    Function Sucursal_Apoyo_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pZona_id As Integer, ByVal pSuc_id As Integer) As TRegSucursal_Apoyo

    <OperationContract()>
    Function Sucursal_Apoyo_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet


    <OperationContract()>
    Function Subzona_Entrega_Insert(ByVal pConexion As String, ByVal pDatos As TRegSubzona_Entrega) As String

    <OperationContract()>
    Function Subzona_Entrega_Update(ByVal pConexion As String, ByVal pDatos As TRegSubzona_Entrega) As String

    ''' <summary>
    ''' Subzona_Entrega is keyed in the order pEmp_id, pZona_id, pSubzona_id.
    ''' </summary>
    <OperationContract()>
    Function Subzona_Entrega_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pZona_id As Integer, ByVal pSubzona_id As Integer) As String

    <OperationContract()>
    Function Subzona_Entrega_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pZona_id As Integer, ByVal pSubzona_id As Integer) As TRegSubzona_Entrega

    <OperationContract()>
    Function Subzona_Entrega_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet


    ''' <summary>
    ''' Visual Basic treats OperationContract without parentheses the same as OperationContract(),
    ''' so these Ubicacion operations are exposed like the rest.
    ''' </summary>
    <OperationContract>
    Function Ubicacion_List(ByVal pConexion As String _
                       , ByVal pParam As ParamFilter) As DataSet

    <OperationContract>
    Function Ubicacion_Insert(ByVal pConexion As String _
                       , ByVal pDatos As TRegUbicacion) As String

    ''' <summary>
    ''' Ubicacion spells its keys pEmp_ID and pUbicacion_ID. Parameter names become case-sensitive
    ''' XML element names in the message, so this capitalisation must match what clients send.
    ''' </summary>
    <OperationContract>
    Function Ubicacion_Delete(ByVal pConexion As String _
                        , ByVal pEmp_ID As Integer _
                        , ByVal pUbicacion_ID As Integer) As String

    <OperationContract>
    Function Ubicacion_ListKey(ByVal pConexion As String _
                         , ByVal pEmp_ID As Integer _
                         , ByVal pUbicacion_ID As Integer) As TRegUbicacion

    <OperationContract()>
    Function Zona_Entrega_Insert(ByVal pConexion As String, ByVal pDatos As TRegZona_Entrega) As String

    <OperationContract()>
    Function Zona_Entrega_Update(ByVal pConexion As String, ByVal pDatos As TRegZona_Entrega) As String

    ''' <summary>
    ''' Zona_Entrega is keyed only by pEmp_id and pZona_id, without the pCC_id that Exp_Zona takes,
    ''' so the two zone families are addressed differently.
    ''' </summary>
    <OperationContract()>
    Function Zona_Entrega_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pZona_id As Integer) As String

    <OperationContract()>
    Function Zona_Entrega_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pZona_id As Integer) As TRegZona_Entrega

    ''' <summary>
    ''' Like most List operations here, this returns an untyped DataSet, so callers read columns by
    ''' name, and a column change in the implementation is not caught when the client compiles.
    ''' </summary>
    <OperationContract()>
    Function Zona_Entrega_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

End Interface
