' Declares the WCF service contract for the inventory service. Clients call each member as a
' remote operation through a generated proxy. Every operation except DoWork and Inventario_Eco
' takes pConexion as its first parameter, so each call carries its own connection string and the
' contract keeps no state between calls. List and report results come back as DataSet or
' DataTable, actions and checks as String or Boolean, and single entities as record types from the
' two imported namespaces. Operation names, parameter names and those record types are all part of
' the wire contract, so renaming or retyping any of them breaks clients built against it.
Imports System.ServiceModel
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.ControlBussness


''' <summary>
''' With no Name or Namespace given, the contract takes the interface name and WCF's default
''' namespace. Together with each method name these form the SOAP action of every operation, so
''' renaming the interface changes every action at once. WCF also needs each operation name to be
''' unique within the contract. Overloading a method name here would make the service host throw
''' when it opens, unless each overload gets its own Name on the attribute.
''' </summary>
<ServiceContract()>
Public Interface IWCFInventario

    ''' <summary>
    ''' DoWork is a Sub with no parameters, but IsOneWay is left at its default of False, so callers
    ''' still block until the empty reply arrives.
    ''' </summary>
    <OperationContract()>
    Sub DoWork()

#Region "Articulo"

    ''' <summary>
    ''' Returns a single typed TRegAXBXS rather than a DataSet, keyed by pEmpId, pSucId, pBodegaId
    ''' and a String article id. These parameter names have no underscore, unlike most of the
    ''' contract. Parameter names become message element names, so a client proxy must use exactly
    ''' these spellings.
    ''' </summary>
    <OperationContract()>
    Function Articulo_ListKey(pConexion As String, pEmpId As Integer, pSucId As Integer, pBodegaId As Integer, pArticulo_Id As String) As TRegAXBXS


    ''' <summary>
    ''' Returns the same TRegAXBXS type as Articulo_ListKey but takes no bodega id. Any change to
    ''' that record type therefore alters the reply of both operations.
    ''' </summary>
    <OperationContract()>
    Function Articulo_ListKeyXSucursal(pConexion As String, pEmpId As Integer, pSucId As Integer, pArticulo_Id As String) As TRegAXBXS

    ''' <summary>
    ''' Takes the same four inputs as Articulo_ListKeyXSucursal but answers with an untyped DataSet.
    ''' Only the table and column names inside the reply tie client and service together.
    ''' </summary>
    <OperationContract()>
    Function Articulo_DemeArtxTipoSucursal(pConexion As String, pEmpId As Integer, pSucId As Integer, pArticulo_Id As String) As DataSet

    ''' <summary>
    ''' Has exactly the same parameter list as Articulo_DemeArtxTipoSucursal. The two can only
    ''' coexist because their operation names differ.
    ''' </summary>
    <OperationContract()>
    Function Articulo_List(pConexion As String, pEmpId As Integer, pSucId As Integer, pArticulo_Id As String) As DataSet

#End Region

    ''' <summary>
    ''' Takes eighteen parameters. These include a Tipo_Pedido value, a DataSet pFormaPago, and
    ''' Double values pConsecutivo, pRedondeo and pCambioEfec, so every one of these types must be
    ''' serializable by WCF. The TRegArrayFacturas it returns is the same type that
    ''' Despacho_Enviar_Factura_Email accepts as pDetalle, so a client can pass this result straight
    ''' on to that operation.
    ''' </summary>
    <OperationContract()>
    Function Despacho_Facturar(pConexion As String, pEmp_id As Integer, pCedi_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pPedido_id As Long, pPedido_Tipo As Tipo_Pedido, pPreFactura_id As Long, pCliente_id As Integer, pTipoDoc As Integer, pUsuario_id As Integer, pFormaPago As DataSet, pConsecutivo As Double, pNombreCliente As String, pRedondeo As Double, pCambioEfec As Double, pSubDoc As Integer, pTienePermisoSuperarLimiteCredito As Boolean) As TRegArrayFacturas

    ''' <summary>
    ''' Takes a ParamFilter, so its criteria travel inside one serialized object. Adding a member to
    ''' ParamFilter changes the data for every operation that takes it, not just this one.
    ''' </summary>
    <OperationContract()>
    Function Articulo_Consulta_Compras(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Takes pPrefactura_Id As Integer, while Despacho_Facturar takes pPreFactura_id As Long. A
    ''' value above 2,147,483,647 that fits the Long parameter cannot be passed here. For example,
    ''' 3,000,000,000 would overflow when the client converts it to Integer.
    ''' </summary>
    <OperationContract()>
    Function Despacho_Enviar_Factura_Email(pConexion As String, pDetalle As TRegArrayFacturas, pParam As ParamFilter, pPrefactura_Id As Integer) As String

    ''' <summary>
    ''' Takes pEmp_Id, pSuc_Id and a String article id with no bodega id, and returns a DataSet.
    ''' </summary>
    <OperationContract()>
    Function BuscarArticulo_X_Relacion_Ubicacion(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pArticulo_Id As String) As DataSet

    <OperationContract()>
    Function Consulta_Transitos_X_Articulos(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Takes both the current pCliente_Id and a pCliente_Nuevo_Id. It returns only a Boolean, so a
    ''' caller learns success or failure but gets no message text.
    ''' </summary>
    <OperationContract()>
    Function Trasladar_Pedido_Cliente(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pUsuario_Id As Integer, pCliente_Id As Integer, pCliente_Nuevo_Id As Integer) As Boolean

    ''' <summary>
    ''' Takes an origin pair (pSuc_Id, pBodega_Id) and a destination pair (pSuc_Destino,
    ''' pBodega_Destino), plus pCantidadDias as an Integer day count.
    ''' </summary>
    <OperationContract()>
    Function Consulta_Articulos_Excesos(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pSuc_Destino As Integer, pBodega_Destino As Integer, pCantidadDias As Integer) As DataSet

    ''' <summary>
    ''' Takes pPrefactura_Id As Long, unlike the Integer used for the same name in
    ''' Despacho_Enviar_Factura_Email.
    ''' </summary>
    <OperationContract()>
    Function Retorna_Impuesto_Articulos(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPrefactura_Id As Long) As DataSet
#Region "Movimientos"

    ''' <summary>
    ''' The DataSet crosses the wire as a diffgram with its schema, so each row keeps its RowState
    ''' and original values. If a client calls AcceptChanges before sending, every row arrives
    ''' Unchanged.
    ''' </summary>
    <OperationContract()>
    Function Movimiento_Insert(pConexion As String, pDatos As DataSet) As String

    ''' <summary>
    ''' Takes the same DataSet shape as Movimiento_Insert. The diffgram row states reach the service
    ''' exactly as the client left them.
    ''' </summary>
    <OperationContract()>
    Function Movimiento_Update(pConexion As String, pDatos As DataSet) As String


    ''' <summary>
    ''' Deletes by pEmp_Id, pSuc_Id, pBodega_Id and pMov_Id, with no pTipo, whereas
    ''' Movimiento_ListKey also needs pTipo.
    ''' </summary>
    <OperationContract()>
    Function Movimiento_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pMov_Id As Integer) As String

    ''' <summary>
    ''' Adds pTipo to the four key values that Movimiento_Delete uses, so a movement read back here
    ''' must be identified by type as well.
    ''' </summary>
    <OperationContract()>
    Function Movimiento_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pTipo As Integer, pMov_Id As Integer) As DataSet
    ''' <summary>
    ''' Extends the key with an origin pair, pSuc_Origen and pBodega_Origen, and drops pTipo.
    ''' </summary>
    <OperationContract()>
    Function Movimiento_ListKeyRecepcion(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pMov_Id As Integer, pSuc_Origen As Integer, pBodega_Origen As Integer) As DataSet

    ''' <summary>
    ''' The article list travels as one String in pArticulos. Whatever separator or format the
    ''' client builds must match what the service expects, because WCF passes the text through
    ''' unchanged.
    ''' </summary>
    <OperationContract()>
    Function Movimiento_Validar_Traslados(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pArticulos As String) As DataSet

    ''' <summary>
    ''' Returns a DataSet filtered by the fields a caller sets in ParamFilter.
    ''' </summary>
    <OperationContract()>
    Function Movimiento_List(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' The date bounds are Date values and serialize as xs:dateTime, including their time of day
    ''' and Kind. A bound taken with a time part other than midnight arrives with that time.
    ''' </summary>
    <OperationContract()>
    Function Movimiento_ListaXFechas(pConexion As String, pEmpId As Integer, pSucId As Integer, pTipo As Integer, pEstado As String, pFechaDesde As Date, pFechaHasta As Date) As DataSet

    ''' <summary>
    ''' Takes exactly the parameters of Movimiento_ListaXFechas and is kept apart from it only by
    ''' its operation name.
    ''' </summary>
    <OperationContract()>
    Function Movimiento_ListaXFechasRecepcion(pConexion As String, pEmpId As Integer, pSucId As Integer, pTipo As Integer, pEstado As String, pFechaDesde As Date, pFechaHasta As Date) As DataSet

    ''' <summary>
    ''' Takes the whole movement as a DataSet and answers with a String.
    ''' </summary>
    <OperationContract()>
    Function Movimiento_Aplicar(pConexion As String, pMov As DataSet) As String

    ''' <summary>
    ''' Takes the same DataSet input as Movimiento_Aplicar. Both keep the diffgram row states
    ''' described for Movimiento_Insert.
    ''' </summary>
    <OperationContract()>
    Function Movimiento_Recibir(pConexion As String, pMov As DataSet) As String

    <OperationContract()>
    Function Movimiento_ConsultaMovimientos(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Takes only a ParamFilter, so which fields the caller must fill for this check is set by the
    ''' service, not by this signature.
    ''' </summary>
    <OperationContract()>
    Function Movimiento_Verifica_Disponibles(pConexion As String, pParam As ParamFilter) As DataSet

#End Region

#Region "Ajuste"

    ''' <summary>
    ''' dsAjuste is ByRef. WCF sends the DataSet in the request and returns the service's final
    ''' value of it in the reply alongside the String, and the client proxy then replaces its own
    ''' variable with that returned DataSet. The DataSet therefore crosses the wire twice per call.
    ''' </summary>
    <OperationContract()>
    Function Verificar_CantidadesAjuste(pConexion As String, ByRef dsAjuste As DataSet) As String

    ''' <summary>
    ''' Named for movements but grouped with adjustments. Regions only group the source and have no
    ''' effect on the contract.
    ''' </summary>
    <OperationContract()>
    Function Movimiento_ConsultarEstado(pConexion As String, pParam As ParamFilter) As DataSet


    ''' <summary>
    ''' Takes the same key set as Movimiento_ListKey (pEmpId, pSucId, pBodegaId, pTipo, pMov_Id),
    ''' spelled without underscores in the first three names.
    ''' </summary>
    <OperationContract()>
    Function Movimiento_ListaDatosResolucion(pConexion As String, pEmpId As Integer, pSucId As Integer, pBodegaId As Integer, pTipo As Integer, pMov_Id As Integer) As DataSet

    ''' <summary>
    ''' Takes the article list as a single String, like Movimiento_Validar_Traslados, plus
    ''' pObtieneExistencia, a Boolean switch sent with every call.
    ''' </summary>
    <OperationContract()>
    Function Movimiento_ValidaExcelMasivo(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pArticulos As String, pObtieneExistencia As Boolean) As DataSet

    ''' <summary>
    ''' Takes pAjusteId as its last key, so this list is tied to one adjustment rather than to an
    ''' article.
    ''' </summary>
    <OperationContract()>
    Function Articulo_CompuestoList(pConexion As String, pEmpId As Integer, pSucId As Integer, pBodegaId As Integer, pAjusteId As Integer) As DataSet

    ''' <summary>
    ''' Takes a DataSet and answers with a String, following the same insert pattern as
    ''' Movimiento_Insert.
    ''' </summary>
    <OperationContract()>
    Function Ajuste_Insert(pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function Ajuste_Update(pConexion As String, pDatos As DataSet) As String


    ''' <summary>
    ''' Deletes by pEmp_Id, pSuc_Id, pBodega_Id and pAjuste_Id as Integer.
    ''' </summary>
    <OperationContract()>
    Function Ajuste_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pAjuste_Id As Integer) As String

    ''' <summary>
    ''' Uses the same four-part key as Ajuste_Delete and returns a DataSet.
    ''' </summary>
    <OperationContract()>
    Function Ajuste_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pAjuste_Id As Integer) As DataSet


    <OperationContract()>
    Function Ajuste_List(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Takes pBodegaId besides the date range and pEstado, unlike Movimiento_ListaXFechas, which
    ''' takes pTipo instead.
    ''' </summary>
    <OperationContract()>
    Function Ajuste_ListaXFechas(pConexion As String, pEmpId As Integer, pSucId As Integer, pBodegaId As Integer, pEstado As String, pFechaDesde As Date, pFechaHasta As Date) As DataSet


    ''' <summary>
    ''' Takes the whole adjustment as a DataSet and answers with a String.
    ''' </summary>
    <OperationContract()>
    Function Ajuste_Aplicar(pConexion As String, pAjuste As DataSet) As String

    ''' <summary>
    ''' Takes a typed TRegAjusteCosto instead of a DataSet, so its members are fixed by that record
    ''' type rather than by table columns.
    ''' </summary>
    <OperationContract()>
    Function Ajuste_Costo_Insert(pConexion As String, pDatos As TRegAjusteCosto) As String

    <OperationContract()>
    Function Ajuste_Costo_Update(pConexion As String, pDatos As TRegAjusteCosto) As String


    ''' <summary>
    ''' The key here has no bodega id, and pAjuste_Id is a Long, while Ajuste_Delete uses an Integer
    ''' pAjuste_Id with a bodega id.
    ''' </summary>
    <OperationContract()>
    Function Ajuste_Costo_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pAjuste_Id As Long) As String

    ''' <summary>
    ''' Returns the TRegAjusteCosto type that Ajuste_Costo_Update and Ajuste_Costo_Aplicar accept,
    ''' so a record read here can be sent back to either.
    ''' </summary>
    <OperationContract()>
    Function Ajuste_Costo_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pAjuste_Id As Long) As TRegAjusteCosto


    <OperationContract()>
    Function Ajuste_Costo_List(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Takes pEstado and a date range but no bodega id.
    ''' </summary>
    <OperationContract()>
    Function Ajuste_Costo_List_X_Fecha(pConexion As String, pEmpId As Integer, pSucId As Integer, pEstado As String, pFechaDesde As Date, pFechaHasta As Date) As DataSet


    ''' <summary>
    ''' Takes the entire TRegAjusteCosto record rather than only its key.
    ''' </summary>
    <OperationContract()>
    Function Ajuste_Costo_Aplicar(pConexion As String, pAjuste As TRegAjusteCosto) As String

#End Region

#Region "Orden_Local"

    ''' <summary>
    ''' Takes a DataSet and answers with a String, the same insert pattern used across the contract.
    ''' </summary>
    <OperationContract()>
    Function Orden_Local_Insert(pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function Orden_Local_Update(pConexion As String, pDatos As DataSet) As String


    ''' <summary>
    ''' Deletes by four key values with no pTipo, while Orden_Local_ListKey and
    ''' Orden_Local_ListConteo both also take pTipo.
    ''' </summary>
    <OperationContract()>
    Function Orden_Local_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pOrden_Id As Integer) As String

    <OperationContract()>
    Function Orden_Local_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pOrden_Id As Integer, pTipo As Integer) As DataSet

    ''' <summary>
    ''' Takes exactly the parameters of Orden_Local_ListKey.
    ''' </summary>
    <OperationContract()>
    Function Orden_Local_ListConteo(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pOrden_Id As Integer, pTipo As Integer) As DataSet

    <OperationContract()>
    Function Orden_Local_List(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Returns a bare DataTable. Serializing a DataTable needs a TableName, so a returned table
    ''' without a name makes the call fail during serialization rather than inside the service.
    ''' </summary>
    <OperationContract()>
    Function Orden_Local_Estadistica_Venta(pConexion As String, pParam As ParamFilter) As DataTable

    ''' <summary>
    ''' Also returns a DataTable, so the same TableName rule applies.
    ''' </summary>
    <OperationContract()>
    Function Orden_Local_Estadistica_Venta_Detalle(pConexion As String, pParam As ParamFilter) As DataTable

    <OperationContract()>
    Function Orden_Local_Estadistica_Costo(pConexion As String, pParam As ParamFilter) As DataTable

    <OperationContract()>
    Function Orden_Local_Estadistica_Temporada(pConexion As String, pParam As ParamFilter) As DataTable

    ''' <summary>
    ''' Like the statistics operations, it returns a DataTable from a ParamFilter.
    ''' </summary>
    <OperationContract()>
    Function Orden_Local_Historico_Compras(pConexion As String, pParam As ParamFilter) As DataTable

    <OperationContract()>
    Function Orden_Local_ListXFechas(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pEstado As String, pFecha_Inicial As Date, pFecha_Final As Date) As DataSet

    ''' <summary>
    ''' Extends Orden_Local_ListXFechas with pProveedor and pOrden_Id.
    ''' </summary>
    <OperationContract()>
    Function Orden_Local_ListXFechas_Proveedor(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pEstado As String, pFecha_Inicial As Date, pFecha_Final As Date, pProveedor As Integer, pOrden_Id As Integer) As DataSet

    ''' <summary>
    ''' Takes a single DataSet. The bulk variant Orden_Local_Aplicar_Masivamente also takes
    ''' pUsuario_id and returns a DataSet instead of a String.
    ''' </summary>
    <OperationContract()>
    Function Orden_Local_Aplicar(pConexion As String, pDatos As DataSet) As String

    ''' <summary>
    ''' Returns a DataSet rather than a String, so results for many orders come back as rows.
    ''' </summary>
    <OperationContract()>
    Function Orden_Local_Aplicar_Masivamente(pConexion As String, pDatos As DataSet, pUsuario_id As Integer) As DataSet


    ''' <summary>
    ''' Mirrors Orden_Local_Aplicar_Masivamente in shape: a DataSet and pUsuario_id in, a DataSet
    ''' out.
    ''' </summary>
    <OperationContract()>
    Function Orden_Local_Anular_Masivamente(pConexion As String, pDatos As DataSet, pUsuario_id As Integer) As DataSet

    ''' <summary>
    ''' Takes pOrden_id and pUsuario_id as Long, while most other Orden_Local operations pass the
    ''' order id as an Integer.
    ''' </summary>
    <OperationContract()>
    Function Orden_Local_Anular(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pOrden_id As Long, pBodega_id As Integer, pUsuario_id As Long) As String

    ''' <summary>
    ''' Sends a TRegOrdenDetalle and receives one of the same type. The client works with the
    ''' returned copy, so its own instance stays unchanged.
    ''' </summary>
    <OperationContract()>
    Function Orden_Local_Scanea(pConexion As String, pRegDetalle As TRegOrdenDetalle) As TRegOrdenDetalle

    <OperationContract()>
    Function Orden_Local_SugerirArticulos(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Takes both a ParamFilter and a DataSet in one call.
    ''' </summary>
    <OperationContract()>
    Function Orden_Local_EnviarOrden(pConexion As String, pParam As ParamFilter, pDatos As DataSet) As String

    ''' <summary>
    ''' Takes pPreFactura_id as Long and a TRegInstruccionDespacho record, so that record type is
    ''' part of this operation's wire contract.
    ''' </summary>
    <OperationContract()>
    Function Orden_Local_Pedido_Web(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pPreFactura_id As Long, pCliente_Id As Integer, pRegInstruccionEnvio As TRegInstruccionDespacho, pUsuario_id As Integer) As String


    ''' <summary>
    ''' Takes the same four key values as Orden_Local_Delete.
    ''' </summary>
    <OperationContract()>
    Function Orden_Local_CantidadPendiente(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pOrden_Id As Integer) As DataSet

#End Region


#Region "Orden_Exterior"

    ''' <summary>
    ''' Takes a DataSet and answers with a String, like Orden_Local_Insert.
    ''' </summary>
    <OperationContract()>
    Function Orden_Exterior_Insert(pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function Orden_Exterior_Update(pConexion As String, pDatos As DataSet) As String


    ''' <summary>
    ''' Deletes by pEmp_Id, pSuc_Id and pOrden_Id with no bodega id, whereas
    ''' Orden_Exterior_Finalizar and Orden_Exterior_Anular both take pBodega_Id.
    ''' </summary>
    <OperationContract()>
    Function Orden_Exterior_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pOrden_Id As Integer) As String

    ''' <summary>
    ''' Uses the same three-part key as Orden_Exterior_Delete.
    ''' </summary>
    <OperationContract()>
    Function Orden_Exterior_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pOrden_Id As Integer) As DataSet

    <OperationContract()>
    Function Orden_Exterior_List(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Orden_Exterior_ListXFechas(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pEstado As String, pFecha_Inicial As Date, pFecha_Final As Date) As DataSet


    ''' <summary>
    ''' Takes pUsuario_Id as a separate parameter, whereas Orden_Local_Aplicar takes only the
    ''' DataSet.
    ''' </summary>
    <OperationContract()>
    Function Orden_Exterior_Aplicar(pConexion As String, pDatos As DataSet, pUsuario_Id As Integer) As String

    ''' <summary>
    ''' Returns a DataSet of results, matching Orden_Local_Aplicar_Masivamente in shape.
    ''' </summary>
    <OperationContract()>
    Function Orden_Exterior_Aplicar_Masivamente(pConexion As String, pDatos As DataSet, pUsuario_id As Integer) As DataSet

    <OperationContract()>
    Function Orden_Exterior_Anular_Masivamente(pConexion As String, pDatos As DataSet, pUsuario_id As Integer) As DataSet

    <OperationContract()>
    Function Orden_Exterior_Finalizar(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pOrden_Id As Integer) As String

    ''' <summary>
    ''' Takes pOrden_Id and pUsuario_Id as Integer, whereas Orden_Local_Anular takes both as Long.
    ''' </summary>
    <OperationContract()>
    Function Orden_Exterior_Anular(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pOrden_Id As Integer, pUsuario_Id As Integer) As String

    ''' <summary>
    ''' Shares the TRegOrdenDetalle type with Orden_Local_Scanea and Pedido_Articulo_Scaneo, so a
    ''' change to that record affects all three.
    ''' </summary>
    <OperationContract()>
    Function Orden_Exterior_Scaneo(pConexion As String, pRegDetalle As TRegOrdenDetalle) As TRegOrdenDetalle

    <OperationContract()>
    Function Orden_Exterior_SugerirArticulos(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Orden_Exterior_EnviarOrden(pConexion As String, pParam As ParamFilter, pDatos As DataSet) As String

    ''' <summary>
    ''' Takes a DataSet plus pUsuario_Id and answers with a String.
    ''' </summary>
    <OperationContract()>
    Function Orden_Exterior_Enviar_AlmFiscal(pConexion As String, pDatos As DataSet, pUsuario_Id As Integer) As String

#End Region


#Region "Calculo"

    ''' <summary>
    ''' Takes a DataSet and answers with a String.
    ''' </summary>
    <OperationContract()>
    Function Calculo_Insert(pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function Calculo_Update(pConexion As String, pDatos As DataSet) As String


    ''' <summary>
    ''' Deletes by pEmp_Id, pSuc_Id and pCalculo_Id only.
    ''' </summary>
    <OperationContract()>
    Function Calculo_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCalculo_Id As Integer) As String

    <OperationContract()>
    Function Calculo_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCalculo_Id As Integer) As DataSet

    <OperationContract()>
    Function Calculo_List(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Calculo_ListxFecha(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pEstado As String, pFechaInicial As Date, pFechaFinal As Date) As DataSet

    ''' <summary>
    ''' Takes pOrdenId, pCalculoId, pProveedorId and pBodega_Id together, mixing underscored and
    ''' plain names, and each must be spelled exactly this way by clients.
    ''' </summary>
    <OperationContract()>
    Function Calculo_Imprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pOrdenId As Integer, pCalculoId As Integer, pProveedorId As Integer, pBodega_Id As Integer) As DataSet

    ''' <summary>
    ''' Takes the DataSet to authorize and answers with a String.
    ''' </summary>
    <OperationContract()>
    Function Calculo_Autorizar(pConexion As String, pDatos As DataSet) As String

    ''' <summary>
    ''' Returns a TRegOrdenExteriorDetalle, looked up by a String article id together with
    ''' pOrden_Id.
    ''' </summary>
    <OperationContract()>
    Function Calculo_Scaneo(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pArticulo_Id As String, pOrden_Id As Integer) As TRegOrdenExteriorDetalle

    ''' <summary>
    ''' Takes pNauca_Id as a String and returns a typed TRegNauca.
    ''' </summary>
    <OperationContract()>
    Function Calculo_Valores_Nauca(pConexion As String, pEmp_Id As Integer, pNauca_Id As String) As TRegNauca

    ''' <summary>
    ''' Takes a DataSet rather than the TRegNauca that Calculo_Valores_Nauca returns, so a client
    ''' must move the values into a DataSet before sending them back.
    ''' </summary>
    <OperationContract()>
    Function Calculo_ModificaValoresNauca(pConexion As String, pDatos As DataSet) As String

#End Region


#Region "Calculo_Factura"

    ''' <summary>
    ''' Takes a typed TRegCalculoFactura.
    ''' </summary>
    <OperationContract()>
    Function Calculo_Factura_Insert(pConexion As String, pDatos As TRegCalculoFactura) As String

    <OperationContract()>
    Function Calculo_Factura_Update(pConexion As String, pDatos As TRegCalculoFactura) As String


    ''' <summary>
    ''' The key mixes a Long pCalculo_id with a String pFactura_id.
    ''' </summary>
    <OperationContract()>
    Function Calculo_Factura_Delete(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCalculo_id As Long, pFactura_id As String) As String

    ''' <summary>
    ''' Uses the same key as Calculo_Factura_Delete and returns the TRegCalculoFactura type accepted
    ''' by Calculo_Factura_Update.
    ''' </summary>
    <OperationContract()>
    Function Calculo_Factura_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCalculo_id As Long, pFactura_id As String) As TRegCalculoFactura


    <OperationContract()>
    Function Calculo_Factura_List(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Calculo_Factura_Locales_List(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Takes pCalculo_id as a key next to the DataSet, so the key travels separately from the data
    ''' rows.
    ''' </summary>
    <OperationContract()>
    Function Calculo_GuardarFacturas(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCalculo_id As Long, pDatos As DataSet) As String

    ''' <summary>
    ''' Uses pBoleta_id where Calculo_GuardarFacturas uses pCalculo_id; otherwise it has the same
    ''' shape.
    ''' </summary>
    <OperationContract()>
    Function Calculo_GuardarFacturas_Locales(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBoleta_id As Long, pDatos As DataSet) As String

    <OperationContract()>
    Function CalculoGasto_Externo(pConexion As String, pParam As ParamFilter) As DataSet


#End Region


#Region "Boleta_Local"

    ''' <summary>
    ''' Takes a DataSet and answers with a String.
    ''' </summary>
    <OperationContract()>
    Function Boleta_Local_Insert(pConexion As String, pDatos As DataSet) As String

    ''' <summary>
    ''' Takes a DataSet in the same shape as Boleta_Local_Insert.
    ''' </summary>
    <OperationContract()>
    Function Boleta_Local_Insert_Linea(pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function Boleta_Local_Update(pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function Boleta_Local_Modificar_Fact(pConexion As String, pDatos As DataSet) As String

    ''' <summary>
    ''' Removes by the boleta key plus a String pArticulo_Id.
    ''' </summary>
    <OperationContract()>
    Function Boleta_Local_Borrar_Linea(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer, pArticulo_Id As String) As String

    ''' <summary>
    ''' Besides the four-part boleta key, it also needs pProv_id, pAgencia_Id and pOrden_Id.
    ''' </summary>
    <OperationContract()>
    Function Boleta_Local_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer, pProv_id As Integer, pAgencia_Id As Integer, pOrden_Id As Integer) As String

    <OperationContract()>
    Function Boleta_Local_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer) As DataSet

    ''' <summary>
    ''' Takes exactly the parameters of Boleta_Local_ListKey.
    ''' </summary>
    <OperationContract()>
    Function Boleta_Local_Lista(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer) As DataSet

    ''' <summary>
    ''' Takes pNum_Factura as a String and pBoleta as an Integer, with pProv_Id placed before the
    ''' pEmp_Id and pSuc_Id pair.
    ''' </summary>
    <OperationContract()>
    Function Listar_Boletas_Factura(pConexion As String, pProv_Id As Integer, pEmp_Id As Integer, pSuc_Id As Integer, pNum_Factura As String, pBoleta As Integer) As DataSet

    <OperationContract()>
    Function Boleta_Local_List(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Boleta_Local_ListXFechas(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pEstado As String, pFecha_Inicial As Date, pFecha_Final As Date) As DataSet

    ''' <summary>
    ''' Looks up by pOrden_Id rather than by a boleta id.
    ''' </summary>
    <OperationContract()>
    Function List_Boletas_X_Orden_Local(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pOrden_Id As Integer) As DataSet

    ''' <summary>
    ''' Extends Boleta_Local_ListXFechas with pProveedor.
    ''' </summary>
    <OperationContract()>
    Function Boleta_Local_ListXFechas_Proveedor(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pEstado As String, pFecha_Inicial As Date, pFecha_Final As Date, pProveedor As Integer) As DataSet
    <OperationContract()>
    Function Boleta_Local_Obtener_Facturas(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Boleta_Local_Obtener_Facturas_Entrada_Inventario(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Takes only pEmp_Id after pConexion.
    ''' </summary>
    <OperationContract()>
    Function ObtenerListaImpuestos(pConexion As String, pEmp_Id As Integer) As DataSet

    ''' <summary>
    ''' Takes a generic pId, not a name specific to the boleta.
    ''' </summary>
    <OperationContract()>
    Function Boleta_Local_Obtiene_Estado(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pId As Integer) As String

    ''' <summary>
    ''' Sends and returns the same TRegCompraDirigidaDetalle type.
    ''' </summary>
    <OperationContract()>
    Function Compra_Dirigida_Scaneo(pConexion As String, pRegDetalle As TRegCompraDirigidaDetalle) As TRegCompraDirigidaDetalle

    ''' <summary>
    ''' The attribute is written without parentheses. In VB this is identical to
    ''' OperationContract().
    ''' </summary>
    <OperationContract>
    Function Determina_Equivalente(pConexion As String, pEmp_id As Integer, pArt_id As String) As String

    ''' <summary>
    ''' Takes twelve parameters, including the boleta key, order, provider, agency, pUsuario_Aplica,
    ''' the pMantenerTransito switch and a DataSet.
    ''' </summary>
    <OperationContract()>
    Function Boleta_Local_Aplicar(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer, pOrden_Id As Integer, pProv_Id As Integer, pAgencia_Id As Integer, pUsuario_Aplica As Integer, pMantenerTransito As Boolean, pDatos As DataSet) As String

    ''' <summary>
    ''' Takes the same parameters as Boleta_Local_Aplicar except pMantenerTransito.
    ''' </summary>
    <OperationContract()>
    Function Boleta_Local_Aplicar_Pendiente_Distribucion(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer, pOrden_Id As Integer, pProv_Id As Integer, pAgencia_Id As Integer, pUsuario_Aplica As Integer, pDatos As DataSet) As String

    ''' <summary>
    ''' Returns a DataSet, whereas Boleta_Exterior_Calcular returns a String for the same kind of
    ''' input.
    ''' </summary>
    <OperationContract()>
    Function Boleta_Local_Calcular(pConexion As String, pDatos As DataSet) As DataSet

    ''' <summary>
    ''' Takes pProv_id and a String pFactura with no pEmp_Id or pSuc_Id.
    ''' </summary>
    <OperationContract()>
    Function Boleta_Local_Verifica_Facturas_Duplicadas_Proveedor(pConexion As String, pProv_id As Integer, pFactura As String) As DataSet

    <OperationContract()>
    Function Boleta_Local_Actualizar_Fechas(pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function Boleta_Local_Actualizar_Datos_Factura_Proveedor(pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function Boleta_Local_Anular(pConexion As String, pDatos As DataSet) As String

    ''' <summary>
    ''' Returns a TRegBoletaLocalDetalle, looked up by article together with pOrden_Id,
    ''' pProveedor_Id and pAgencia_Id.
    ''' </summary>
    <OperationContract()>
    Function Boleta_Local_Scaneo(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pOrden_Id As Integer, pArticulo_Id As String, pProveedor_Id As Integer, pAgencia_Id As Integer) As TRegBoletaLocalDetalle

    <OperationContract()>
    Function Boleta_Local_ConsultaComprasArt(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Boleta_Local_Imprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer) As DataSet

    ''' <summary>
    ''' Takes pOrden_Id and pEstado in addition to the boleta key.
    ''' </summary>
    <OperationContract()>
    Function Boleta_Local_Imprimir_Facturas(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer, pOrden_Id As Integer, pEstado As String) As DataSet

    ''' <summary>
    ''' Takes pEstado but no pOrden_Id.
    ''' </summary>
    <OperationContract()>
    Function Boleta_Local_Imprimir_Diferencias(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer, pEstado As String) As DataSet
    <OperationContract()>
    Function Boleta_Local_Imprimir_Diferencias_Facturas(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer, pEstado As String) As DataSet
    ''' <summary>
    ''' Takes only pEmp_Id and pSuc_Id after pConexion.
    ''' </summary>
    <OperationContract()>
    Function Boleta_Local_Consultar_CEDI(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer) As DataSet

    ''' <summary>
    ''' Takes pPedido and pUsuario_Id as Long.
    ''' </summary>
    <OperationContract()>
    Function Boleta_Local_Crea_Orden_CEDI(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPedido As Long, pUsuario_Id As Long) As String
    <OperationContract()>
    Function Boleta_Local_Obtener_Descuentos(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Boleta_Local_Actualizar_Valores_Factura_Proveedor(pConexion As String, pDatos As DataSet) As String

    ''' <summary>
    ''' Takes a ParamFilter together with pBoleta_Id and a Boolean pEstadoBoletaAplicada, sent
    ''' beside the filter rather than inside it.
    ''' </summary>
    <OperationContract()>
    Function Boleta_Local_ListDetalle_ArticuloLote(pConexion As String, pParam As ParamFilter, pBoleta_Id As Integer, pEstadoBoletaAplicada As Boolean) As DataSet

    ''' <summary>
    ''' Despite its ListKey name, it returns only a Boolean for the full key, which ends in a String
    ''' pNumeroLote.
    ''' </summary>
    <OperationContract()>
    Function Boleta_Local_Detalle_Lote_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_id As Integer, pArticulo_Id As String, pNumeroLote As String) As Boolean

    ''' <summary>
    ''' Takes a whole TRegBoletaLocalDetalleLote.
    ''' </summary>
    <OperationContract()>
    Function Boleta_Local_Detalle_Lote_Insert(pConexion As String, pDatos As TRegBoletaLocalDetalleLote) As String

    <OperationContract()>
    Function Boleta_Local_Detalle_Lote_Update(pConexion As String, pDatos As TRegBoletaLocalDetalleLote) As String

    ''' <summary>
    ''' Deletes by passing the whole TRegBoletaLocalDetalleLote, not a key.
    ''' </summary>
    <OperationContract()>
    Function Boleta_Local_Detalle_Lote_Delete(pConexion As String, pDatos As TRegBoletaLocalDetalleLote) As String

#End Region

#Region "Boleta_Exterior"

    ''' <summary>
    ''' Takes a DataSet and answers with a String.
    ''' </summary>
    <OperationContract()>
    Function Boleta_Exterior_Insert(pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function Boleta_Exterior_Update(pConexion As String, pDatos As DataSet) As String


    ''' <summary>
    ''' Uses the same four-part key as Boleta_Local_ListKey.
    ''' </summary>
    <OperationContract()>
    Function Boleta_Exterior_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer) As String

    <OperationContract()>
    Function Boleta_Exterior_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer) As DataSet


    <OperationContract()>
    Function Boleta_Exterior_Lista(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer) As DataSet

    <OperationContract()>
    Function Boleta_Exterior_List(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Boleta_Exterior_ListXFechas(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pEstado As String, pFecha_Inicial As Date, pFecha_Final As Date) As DataSet

    ''' <summary>
    ''' Takes pEsConsignacion and pMantenerTransito as Booleans next to the DataSet.
    ''' </summary>
    <OperationContract()>
    Function Boleta_Exterior_Aplicar(pConexion As String, pDatos As DataSet, pEsConsignacion As Boolean, pMantenerTransito As Boolean) As String

    <OperationContract()>
    Function Boleta_Exterior_Calcular(pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function Boleta_Exterior_Anular(pConexion As String, pDatos As DataSet) As String

    ''' <summary>
    ''' Returns a TRegBoletaExteriorDetalle, looked up by pCalculo_Id, pConsolidad_Id and pOrden_Id
    ''' together with the article.
    ''' </summary>
    <OperationContract()>
    Function Boleta_Exterior_Scaneo(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCalculo_Id As Integer, pArticulo_Id As String, pConsolidad_Id As Integer, pOrden_Id As Integer) As TRegBoletaExteriorDetalle

    <OperationContract()>
    Function Boleta_Exterior_ConsultaComprasArt(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Boleta_Exterior_Imprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer) As DataSet

    ''' <summary>
    ''' Takes pEstado in addition to the boleta key.
    ''' </summary>
    <OperationContract()>
    Function Boleta_Exterior_Imprimir_Diferencias(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer, pEstado As String) As DataSet

#End Region

#Region "Operacion_Sucursal"
    ''' <summary>
    ''' Returns only a Boolean, while OperacionSucursal_Abierta, with the same key, returns the
    ''' whole TRegOperacionSucursal.
    ''' </summary>
    <OperationContract()>
    Function OperacionSucursalAbierta(pConexion As String, pEmpID As Integer, pSucID As Integer) As Boolean
    ''' <summary>
    ''' Takes a TRegOperacionSucursal and returns a Boolean, so no message text comes back.
    ''' </summary>
    <OperationContract()>
    Function OperacionSucursalAbrir(pConexion As String, pData As TRegOperacionSucursal) As Boolean
    ''' <summary>
    ''' Takes the same record type as OperacionSucursalAbrir but returns a String.
    ''' </summary>
    <OperationContract()>
    Function OperacionSucursalCerrar(pConexion As String, pData As TRegOperacionSucursal) As String
    ''' <summary>
    ''' Differs from OperacionSucursalAbierta only by an underscore. Operation names are matched
    ''' exactly, so each client proxy must call the right one.
    ''' </summary>
    <OperationContract()>
    Function OperacionSucursal_Abierta(pConexion As String, pEmp_ID As Integer, pSuc_ID As Integer) As TRegOperacionSucursal
#End Region

    ''' <summary>
    ''' The name starts in lower case. Operation names are case-sensitive on the wire, so clients
    ''' must match this spelling.
    ''' </summary>
    <OperationContract>
    Function obtenerPagoXTarjeta(pConexion As String, pEmpID As Integer, pSucID As Integer, pCajaID As Integer, pCierreId As Integer, pRetiroId As Integer) As DataSet
#Region "Operacion_Caja"
    ''' <summary>
    ''' Returns a Boolean for a whole pEmpID and pSucID pair, without a caja id.
    ''' </summary>
    <OperationContract()>
    Function OperacionCaja_CajasAbiertas(pConexion As String, pEmpID As Integer, pSucID As Integer) As Boolean

    <OperationContract()>
    Function OperacionCaja_List(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function OperacionCaja_ListOpenHold(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Takes a TRegCajaCierre and returns a String.
    ''' </summary>
    <OperationContract()>
    Function OperacionCaja_Cerrar(pConexion As String, pCajaCierre As TRegCajaCierre) As String

    ''' <summary>
    ''' Takes the same TRegCajaCierre as OperacionCaja_Cerrar, plus two Double amounts, pFaltante
    ''' and pFaltante_Permitido.
    ''' </summary>
    <OperationContract()>
    Function OperacionCaja_CerrarFaltante(pConexion As String, pCajaCierre As TRegCajaCierre, pFaltante As Double, pFaltante_Permitido As Double) As String

    ''' <summary>
    ''' pDatos is ByRef, so the TRegCajaRetiro is sent to the service and its returned value
    ''' replaces the client's copy after the call, along with the String result.
    ''' </summary>
    <OperationContract()>
    Function OperacionCaja_Retiro(pConexion As String, ByRef pDatos As TRegCajaRetiro, pModulo_Id As Integer) As String

    ''' <summary>
    ''' Returns the TRegCajaCierre type that OperacionCaja_Cerrar and OperacionCaja_Apertura accept.
    ''' </summary>
    <OperationContract()>
    Function OperacionCaja_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pCierre_id As Integer) As TRegCajaCierre

    <OperationContract()>
    Function OperacionCaja_Apertura(pConexion As String, pCajaCierre As TRegCajaCierre) As String

    ''' <summary>
    ''' Takes pUsuario_id in addition to the caja key and returns a TRegCajaCierre.
    ''' </summary>
    <OperationContract()>
    Function OperacionCaja_Abierta(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pUsuario_id As Integer) As TRegCajaCierre
#End Region

#Region "Retiro Caja"
    <OperationContract()>
    Function RetiroCaja_List(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Extends the caja cierre key with pRetiro_id and returns the same TRegCajaRetiro type that
    ''' OperacionCaja_Retiro takes by reference.
    ''' </summary>
    <OperationContract()>
    Function RetiroCaja_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pCierre_id As Integer, pRetiro_id As Integer) As TRegCajaRetiro

#End Region

#Region "OPERACIONES DE TRASLADO DE CAJA"
    ''' <summary>
    ''' Función para proceso automaticofaltante caja para Cierre de la misma
    ''' </summary>
    <OperationContract()>
    Function OperacionCaja_Almacenar_Caja_Faltante(pConexion As String, pCajaCierre As TRegCajaCierre, pFaltante As Double, pFaltante_Permitido As Double) As String
#End Region

#Region "Conteo_EntradaProductos"
    ''' <summary>
    ''' Takes no bodega id, whereas ConteoProductos_Existe_Sin_Aplicar takes one.
    ''' </summary>
    <OperationContract()>
    Function ConteoEntradaProductos_Existe_Sin_Aplicar(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pTipo As Integer, pConteo_id As Integer) As Boolean
#End Region


#Region "ConteoProductos"
    ''' <summary>
    ''' Takes the same parameters as ConteoProductos_Existe_Sin_Aplicar, and both return a Boolean.
    ''' </summary>
    <OperationContract()>
    Function ConteoProductos_Existe(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer) As Boolean

    ''' <summary>
    ''' Orders its key as pConteo_Id before pTipo, the reverse of most ConteoProductos operations.
    ''' </summary>
    <OperationContract()>
    Function Conteo_ObtenerEstado(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pConteo_Id As Integer, pTipo As Integer) As DataSet

    <OperationContract()>
    Function Conteo_ObtenerUsuarioAplica(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pConteo_Id As Integer) As DataSet

    ''' <summary>
    ''' Takes pCantidad as a Double and pEfecto as a String.
    ''' </summary>
    <OperationContract()>
    Function Conteo_WebUpdate(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pConteo_Id As Integer, pTipo As Integer, pArticulo_Id As String, pCantidad As Double, pEfecto As String) As String
    ''' <summary>
    ''' Takes pUsuarioAplica as an Integer next to the full count key.
    ''' </summary>
    <OperationContract()>
    Function ConteoProductos_Aplicar_Web(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer, pUsuarioAplica As Integer) As String

    ''' <summary>
    ''' Takes pTipo as a String here, whereas most count operations take it as an Integer.
    ''' </summary>
    <OperationContract()>
    Function ConteoProductos_ListaXFechasWeb(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pTipo As String, pEstado As String, pBodega As Integer, pFechaDesde As Date, pFechaHasta As Date) As DataSet

    <OperationContract()>
    Function ConteoProductos_ScaneaArticuloWeb(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pConteo_Id As Integer, pTipo As Integer, pArticulo_Id As String) As DataSet

    <OperationContract()>
    Function ConteoProductos_ObtenerPresentacionArticulo(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String) As DataSet

    ''' <summary>
    ''' Takes pFiltro as a String and pTipo_Id as an Integer.
    ''' </summary>
    <OperationContract()>
    Function Lista_Articulos_Busqueda_Toma_Fisica_Web(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pConteo_Id As Integer, pFiltro As String, pTipo_Id As Integer) As DataSet

    ''' <summary>
    ''' Takes fifteen parameters. These are the Conteo_WebUpdate inputs plus pBodega_Id,
    ''' pEquivalencia, pTipoPresentacion and three String position ids, pPosicion_X_Id,
    ''' pPosicion_Y_Id and pPosicion_Z_Id.
    ''' </summary>
    <OperationContract()>
    Function Conteo_WebUpdateUbicacion(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pConteo_Id As Integer, pTipo As Integer, pArticulo_Id As String, pCantidad As Double, pEfecto As String, pEquivalencia As Double, pTipoPresentacion As Integer, pPosicion_X_Id As String, pPosicion_Y_Id As String, pPosicion_Z_Id As String) As String

    <OperationContract()>
    Function ConteoProductos_Existe_Sin_Aplicar(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer) As Boolean

    ''' <summary>
    ''' Takes the whole TRegConteoProducto that ConteoProductos_ListKey returns.
    ''' </summary>
    <OperationContract()>
    Function ConteoProductos_Aplicar(pConexion As String, pDatos As TRegConteoProducto) As String

    <OperationContract()>
    Function ConteoProductos_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer) As TRegConteoProducto

    <OperationContract()>
    Function ConteoProductos_List(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Returns a TRegConteoProductoDetalle, the type that ConteoProductos_Modify_Detail and its
    ''' Mas_Uno variant take.
    ''' </summary>
    <OperationContract()>
    Function ConteoProductos_Scaneo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer, pArt_id As String) As TRegConteoProductoDetalle

    <OperationContract()>
    Function ConteoProductos_Imprimir(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer) As DataSet

    ''' <summary>
    ''' Takes no pTipo, while ConteoProductos_ListaXFechasXEstado adds one as a String.
    ''' </summary>
    <OperationContract()>
    Function ConteoProductos_ListaXFechas(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pEstado As String, pFechaDesde As Date, pFechaHasta As Date) As DataSet

    <OperationContract()>
    Function ConteoProductos_ListaXFechasXEstado(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pTipo As String, pEstado As String, pFechaDesde As Date, pFechaHasta As Date) As DataSet

    <OperationContract()>
    Function ConteoProductos_Modify_Detail(pConexion As String, pDatos As TRegConteoProductoDetalle) As String

    ''' <summary>
    ''' Takes the same TRegConteoProductoDetalle as ConteoProductos_Modify_Detail.
    ''' </summary>
    <OperationContract()>
    Function ConteoProductos_Modify_Detail_Mas_Uno(pConexion As String, pDatos As TRegConteoProductoDetalle) As String

    ''' <summary>
    ''' The payload travels as XML text inside a String parameter. WCF escapes it as character data,
    ''' so the service receives the text and must parse it itself.
    ''' </summary>
    <OperationContract()>
    Function ConteoProductos_Toma_Fisica(pConexion As String, pXML As String) As String

    <OperationContract()>
    Function ConteoProductos_Imprimir_Conteo_General(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer) As DataSet

    <OperationContract()>
    Function ConteoProductos_Imprimir_Conteo_Diferencia_Conteo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer) As DataSet

    <OperationContract()>
    Function ConteoProductos_Imprimir_Conteo_Diferencia_Saldo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer) As DataSet

    <OperationContract()>
    Function ConteoProductos_Imprimir_Diferencia_General(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer) As DataSet

    <OperationContract()>
    Function ConteoProductos_Imprimir_Conteo_Distribucion(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer) As DataSet


    <OperationContract()>
    Function ConteoProductos_Imprimir_Diferencia_Conteo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer) As DataSet

    <OperationContract()>
    Function ConteoProductos_Imprimir_Diferencia_Saldo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer) As DataSet

    ''' <summary>
    ''' Takes two Double ranges (pCantidad_Desde to pCantidad_Hasta and pCosto_Desde to
    ''' pCosto_Hasta) and pEsPrecio.
    ''' </summary>
    <OperationContract()>
    Function ConteoProductos_Imprimir_Valoracion_Diferencia(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer, pCantidad_Desde As Double, pCantidad_Hasta As Double, pCosto_Desde As Double, pCosto_Hasta As Double, pEsPrecio As Boolean) As DataSet
    ''' <summary>
    ''' Función para guardar cambios al detalle del conteo 12052020
    ''' </summary>
    ''' <param name="pConexion">Cadena de conexión</param>
    ''' <param name="pDatos">Colección de datos</param>
    ''' <param name="pUsuarioId">Identificador del Usuario que guarda los cambios</param>
    <OperationContract()>
    Function ConteoProductos_Guardar_Cambios_Detalle(pConexion As String, pDatos As DataSet, pUsuarioId As Integer) As String

    ''' <summary>
    ''' Takes the full count key and returns a String.
    ''' </summary>
    <OperationContract()>
    Function ConteoProductos_Inicializar_Existencia_Inicio(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer) As String


    <OperationContract()>
    Function ConteoProductos_Eliminar(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer) As String

    ''' <summary>
    ''' Takes only pEmp_id and an article id.
    ''' </summary>
    <OperationContract()>
    Function ConteoProductos_Verifica_Articulo_Hijo(pConexion As String, pEmp_id As Integer, pArticulo_Id As String) As String

    <OperationContract()>
    Function ConteoProductos_ConsultarEstado(pConexion As String, pParam As ParamFilter) As DataSet


#End Region


#Region "ConteoProductos_Distribucion_Bodega"

    ''' <summary>
    ''' Takes the full count key and returns a String.
    ''' </summary>
    <OperationContract()>
    Function ConteoProductos_VerificarSubConteos(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer) As String
    ''' <summary>
    ''' Extends the count key with pSubConteo_id and returns a TRegSubConteoEncabezado.
    ''' </summary>
    <OperationContract()>
    Function ConteoProductosDistribucion_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer, pSubConteo_id As Integer) As TRegSubConteoEncabezado

    <OperationContract()>
    Function ConteoProductosDistribucion_List(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Takes pUsuario_id next to the count key and returns a DataSet.
    ''' </summary>
    <OperationContract()>
    Function ConteoProductosDistribucion_Cargar(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer, pUsuario_id As Integer) As DataSet

    <OperationContract()>
    Function ConteoProductosDistribucion_Insert(pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function ConteoProductosDistribucion_GuardarDetalle(pConexion As String, pDatos As DataSet) As String

    ''' <summary>
    ''' Returns a TRegSubConteoDetalle, the type taken by the two
    ''' ConteoProductosDistribucion_Modify_Detail operations.
    ''' </summary>
    <OperationContract()>
    Function ConteoProductosDistribucion_Scaneo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer, pArt_id As String) As TRegSubConteoDetalle

    <OperationContract()>
    Function ConteoProductosDistribucion_Aplicar(pConexion As String, pDatos As DataSet) As String

    ''' <summary>
    ''' Takes the same parameters as ConteoProductosDistribucion_Cargar but returns a String.
    ''' </summary>
    <OperationContract()>
    Function ConteoProductosDistribucion_GuardarPorConteo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer, pUsuario_id As Integer) As String

    <OperationContract()>
    Function ConteoProductosDistribucion_Modify_Detail(pConexion As String, pDatos As TRegSubConteoDetalle) As String

    <OperationContract()>
    Function ConteoProductosDistribucion_Modify_Detail_Mas_Uno(pConexion As String, pDatos As TRegSubConteoDetalle) As String

    ''' <summary>
    ''' Extends ConteoProductosDistribucion_Scaneo with pSubConteo_id.
    ''' </summary>
    <OperationContract()>
    Function ConteoProductosDistribucion_Scaneo_SubConteo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer, pSubConteo_id As Integer, pArt_id As String) As TRegSubConteoDetalle

#End Region


#Region "Categoria_Conteo"

    <OperationContract()>
    Function Categoria_Conteo_ListaXFechas(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pEstado As String, pFechaDesde As Date, pFechaHasta As Date) As DataSet

    ''' <summary>
    ''' Takes a TRegCategoriaConteo as its key and returns the same type, so the whole record
    ''' crosses the wire in both directions.
    ''' </summary>
    <OperationContract()>
    Function Categoria_Conteo_ListKey(pConexion As String, pDatos As TRegCategoriaConteo) As TRegCategoriaConteo

    <OperationContract()>
    Function Categoria_Conteo_Insert(pConexion As String, pDatos As TRegCategoriaConteo) As String

    <OperationContract()>
    Function Categoria_Conteo_Modify(pConexion As String, pDatos As TRegCategoriaConteo) As String

#End Region
#Region "Pedido"

    ''' <summary>
    ''' The parameter name pContraseña contains a non-ASCII letter. It becomes the XML element name,
    ''' so client proxies must carry exactly that spelling.
    ''' </summary>
    <OperationContract()>
    Function Pedido_Asigna_Preparador(pConexion As String, pParam As ParamFilter, pUsuario As String, pContraseña As String) As String

    <OperationContract()>
    Function Pedido_Insert(pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function Pedido_Update(pConexion As String, pDatos As DataSet) As String

    ''' <summary>
    ''' Deletes by pEmp_Id, pSuc_Id and pPedido_Id.
    ''' </summary>
    <OperationContract()>
    Function Pedido_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer) As String

    <OperationContract()>
    Function Pedido_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer) As DataSet

    <OperationContract()>
    Function Pedido_ListPreFactura(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPrefactura_Id As Integer) As DataSet

    <OperationContract()>
    Function Pedido_List(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Takes pCedi_Id in the key position where most Pedido operations take pSuc_Id, followed by a
    ''' date range and pCliente_Id.
    ''' </summary>
    <OperationContract()>
    Function Pedido_Lista_Pendientes(pConexion As String, pEmp_Id As Integer, pCedi_Id As Integer, pFecha_Desde As Date, pFecha_Hasta As Date, pCliente_Id As Integer) As DataSet

    ''' <summary>
    ''' Takes pTransporte as a Boolean and pUsuario_Id with the pedido key.
    ''' </summary>
    <OperationContract()>
    Function Pedido_Despacho_PickingList(pConexion As String, pEmp_id As Integer, pSuc_Id As Integer, pPedido_Id As Integer, pTransporte As Boolean, pUsuario_Id As Integer) As DataSet
    ''' <summary>
    ''' Takes pSubPedido in addition to the pedido key.
    ''' </summary>
    <OperationContract()>
    Function ReimpresionPicking(pConexion As String, pEmp_id As Integer, pSuc_Id As Integer, pPedido_Id As Integer, pSubPedido As Integer) As DataSet

    ''' <summary>
    ''' Takes pCEDI_Id and returns a Boolean. Pedido_Cedi_Picking_Automatico takes a similar set of
    ''' inputs but returns a String.
    ''' </summary>
    <OperationContract()>
    Function GenerarPickingListAuto(pConexion As String, pEmp_id As Integer, pCEDI_Id As Integer, pUsuario_Id As Integer) As Boolean

    <OperationContract()>
    Function Pedido_NoDespachar(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer, pUsuario_id As Integer) As String

    <OperationContract()>
    Function Pedido_ArticuloEnCedi(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Returns the TRegOrdenDetalle type shared with the two order scan operations.
    ''' </summary>
    <OperationContract()>
    Function Pedido_Articulo_Scaneo(pConexion As String, pParam As ParamFilter) As TRegOrdenDetalle

    <OperationContract()>
    Function Pedido_Cedi_Existencia(pConexion As String, pParam As ParamFilter) As Boolean

    <OperationContract()>
    Function Pedido_Lista_x_Fechas(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Pedido_SugerirArticulos(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Takes pBodega_Id as a separate parameter next to the DataSet.
    ''' </summary>
    <OperationContract()>
    Function Pedido_Aplicar(pConexion As String, pDatos As DataSet, pBodega_Id As Integer) As String

    <OperationContract()>
    Function Pedido_Anular(pConexion As String, pEmp_Id As Integer, pSuc_id As Integer, pCedi_id As Integer, pBodega_Id As Integer, pPedido_Id As Integer, pUsuario_Id As Integer) As String

    ''' <summary>
    ''' Parameters named Param and pDataTable are element names on the wire. pDataTable is a
    ''' DataSet, not a DataTable, despite its name.
    ''' </summary>
    <OperationContract()>
    Function Pedido_Cedi_ValidaExcelMasivo(pConexion As String, Param As ParamFilter, pDataTable As DataSet, pTransito As Boolean, pComprometido As Boolean) As DataSet

    <OperationContract()>
    Function Pedido_Cedi_Picking_Automatico(pConexion As String, pEmp_Id As Integer, pCedi_id As Integer, pUsuario_Id As Integer) As String

    ''' <summary>
    ''' Takes pNumero_Anterior and pNumeroDoc_Id as Long.
    ''' </summary>
    <OperationContract()>
    Function Caja_Numero_Documento(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pUsuario_Id As Integer, pNumero_Anterior As Long, pNumeroDoc_Id As Long) As String

#End Region

    ''' <summary>
    ''' Takes pFactura_Id as an Integer, whereas Factura_ReHacer and Factura_Solo_Detalle_List take
    ''' the factura id as a Long.
    ''' </summary>
    <OperationContract()>
    Function Factura_Reimprimir(pConexion As String, pEmp_Id As Integer, pTipoDoc_id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Integer) As TRegFactura

    ''' <summary>
    ''' Takes the old and new factura ids, pOperacion_id, pCierre_id and pUsuario_id, all as Long.
    ''' </summary>
    <OperationContract()>
    Function Factura_ReHacer(pConexion As String, pEmp_id As Integer, pTipoDoc_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFactura_id As Long, pFactura_id_New As Long, pOperacion_id As Long, pCierre_id As Long, pUsuario_id As Long) As String

    <OperationContract()>
    Function Factura_Solo_Detalle_List(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pTipoDoc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataSet

    ''' <summary>
    ''' Returns a typed TRegDevolucion.
    ''' </summary>
    <OperationContract()>
    Function Devolucion_List_Nota(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFactura_id As Long) As TRegDevolucion

    <OperationContract()>
    Function PrefacProforma_Lista_Articulo_Promocion_Patrocinador(pConexion As String, pEmpID As Integer, pSucID As Integer, pUsuarioId As Integer, pClienteId As Integer) As DataSet

    ''' <summary>
    ''' Returns a Date produced by the service, so the value reflects the service's clock rather
    ''' than the client's.
    ''' </summary>
    <OperationContract()>
    Function Obtiene_FechaServer(pConexion As String) As Date


#Region "Compras Dirigidas"

    ''' <summary>
    ''' Takes a typed TRegCompraDirigida, while CompraDirigida_Insertar takes a DataSet. The two
    ''' must keep distinct names to coexist in one contract.
    ''' </summary>
    <OperationContract()>
    Function CompraDirigida_Insert(pConexion As String, pDatos As TRegCompraDirigida) As String

    <OperationContract()>
    Function CompraDirigida_Insertar(pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function CompraDirigida_Update(pConexion As String, pDatos As DataSet) As String


    ''' <summary>
    ''' Takes pCDirigida_Id as a Long.
    ''' </summary>
    <OperationContract()>
    Function CompraDirigida_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCDirigida_Id As Long) As String

    ''' <summary>
    ''' Returns the TRegCompraDirigida type that CompraDirigida_Insert and
    ''' Compra_Dirigida_Agregar_Articulo_Detalle accept.
    ''' </summary>
    <OperationContract()>
    Function CompraDirigida_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCDirigida_Id As Long) As TRegCompraDirigida

    <OperationContract()>
    Function CompraDirigidaXNumero(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCDirigida_Id As Long) As DataSet

    <OperationContract()>
    Function CompraDirigida_List(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function List_Detalle_Compra_Dirigida(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function List_Compra_Dirigida_Orden(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pOrden_Id As Integer) As DataSet

    ''' <summary>
    ''' Takes pCompra_Dirigida_Id as an Integer, while the ListKey and Delete operations use a Long
    ''' pCDirigida_Id.
    ''' </summary>
    <OperationContract()>
    Function List_Orden_Compra_Dirigida(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCompra_Dirigida_Id As Integer) As DataSet

    <OperationContract()>
    Function List_Detalle_Articulo_Compra_Dirigida(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Totales_Compra_Dirigida(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Takes a ParamFilter and returns a DataSet. CDirigida_Aplicar instead takes a DataSet and
    ''' returns a String.
    ''' </summary>
    <OperationContract()>
    Function Aplicar_Compra_Dirigida(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' The Boolean CrearOrden has no p prefix, and that exact name is what clients send.
    ''' </summary>
    <OperationContract()>
    Function CDirigida_Aplicar(pConexion As String, pDatos As DataSet, CrearOrden As Boolean) As String

    <OperationContract()>
    Function Anular_Compra_Dirigida(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Obtener_Encabezado_Compra_Dirigida(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Takes only a ParamFilter and returns a DataSet.
    ''' </summary>
    <OperationContract()>
    Function Eliminar_Articulo_Compra_Dirigida(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Compra_Dirigida_Agregar_Articulo_Detalle(pConexion As String, pCompraDirigida As TRegCompraDirigida) As String

    <OperationContract()>
    Function Verifica_Compra_Dirigida(pConexion As String, pDatos As DataSet) As String

#End Region
    <OperationContract()>
    Function OperacionCaja_ListCierres_X(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Takes pCadenaID between pEmp_id and pSuc_id.
    ''' </summary>
    <OperationContract()>
    Function obtenerDocumentosDeCierre(pConexion As String, pEmp_id As Integer, pCadenaID As Integer, pSuc_id As Integer, pCaja_Id As Integer, pCierre_id As Integer) As DataSet

    ''' <summary>
    ''' Has exactly the parameters of obtenerDocumentosDeCierre and is kept apart from it only by
    ''' its name.
    ''' </summary>
    <OperationContract()>
    Function obtenerDocumentosDeCierre_X(pConexion As String, pEmp_id As Integer, pCadenaID As Integer, pSuc_id As Integer, pCaja_Id As Integer, pCierre_id As Integer) As DataSet

    ''' <summary>
    ''' Takes pUsuario_id with the caja key and returns a String.
    ''' </summary>
    <OperationContract()>
    Function OperacionCaja_Cerrar_CierreZ(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_Id As Integer, pUsuario_id As Integer) As String

    <OperationContract()>
    Function OperacionCajaCierreZ_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pCierre_id As Integer) As DataSet

    <OperationContract()>
    Function OperacionCaja_ListCierres_Z(pConexion As String, pParam As ParamFilter) As DataSet


#Region "Cierre Z Mensual"
    ''' <summary>
    ''' Takes pAnio and pMes as separate Integers after the caja key and pUsuario_id.
    ''' </summary>
    <OperationContract()>
    Function OperacionCaja_Cerrar_CierreZMensual(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_Id As Integer, pUsuario_id As Integer, pAnio As Integer, pMes As Integer) As String

    <OperationContract()>
    Function OperacionCajaCierreZMensual_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pCierre_id As Integer) As DataSet

    ''' <summary>
    ''' Takes the same key as OperacionCajaCierreZMensual_ListKey.
    ''' </summary>
    <OperationContract()>
    Function OperacionCajaCierreZMensual_Tarjeta(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pCierre_id As Integer) As DataSet

    <OperationContract()>
    Function OperacionCajaCierreZMensual_Banco(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pCierre_id As Integer) As DataSet

    ''' <summary>
    ''' Returns a Boolean from a ParamFilter, whereas OperacionCaja_ListOpenHold returns a DataSet.
    ''' </summary>
    <OperationContract()>
    Function OperacionCaja_CajaOpenHold(pConexion As String, pParam As ParamFilter) As Boolean

#End Region

    <OperationContract()>
    Function OperacionCaja_ObtenerCierres_X(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function OperacionCaja_ObtenerCierres_Z(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function OperacionCaja_ObtenerCierres_Z_Mensual(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Returns a Boolean from a ParamFilter.
    ''' </summary>
    <OperationContract()>
    Function OperacionCaja_PendienteCierreZ(pConexion As String, pParam As ParamFilter) As Boolean

    ''' <summary>
    ''' Returns a DataTable selected by pDocumento, so the TableName rule for DataTable replies
    ''' applies.
    ''' </summary>
    <OperationContract()>
    Function Etiqueta_DatosImpresion(pConexion As String, pDocumento As String) As DataTable

    <OperationContract()>
    Function Etiqueta_DatosImpresionDet(pConexion As String, pDocumento As String) As DataTable

    <OperationContract()>
    Function DatosHablador(pConexion As String, pDocumento As String) As DataTable

    ''' <summary>
    ''' Returns a DataTable selected by a String pDocumento, like DatosHablador.
    ''' </summary>
    <OperationContract()>
    Function DatosHabladorDet(pConexion As String, pDocumento As String) As DataTable

    ''' <summary>
    ''' Takes pTexto, an Integer pFormato and a pTodosFormatos Boolean, and returns a
    ''' TRegDataMatrix.
    ''' </summary>
    <OperationContract()>
    Function Validar_DataMatrix(pConexion As String, pEmp_Id As Integer, pTexto As String, pFormato As Integer, pTodosFormatos As Boolean) As TRegDataMatrix

    ''' <summary>
    ''' Returns a TRegArticuloXBodegaXLote, selected by article and a String pLote_Numero.
    ''' </summary>
    <OperationContract()>
    Function AxB_Detalle_Lote(pConexion As String, pEmpId As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pArticulo_Id As String, pLote_Numero As String) As TRegArticuloXBodegaXLote

    ''' <summary>
    ''' Takes no parameters at all and returns a Boolean, so it can be called without a connection
    ''' string.
    ''' </summary>
    <OperationContract>
    Function Inventario_Eco() As Boolean
End Interface
