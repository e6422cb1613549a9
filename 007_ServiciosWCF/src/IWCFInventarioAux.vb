' Declares the request-reply operations a WCF service exposes for the Despacho, Guia, Boleta,
' PrefacProforma, Calculo_Precios, Distribucion, Dev_Proveedor, Pedidos_Esp, Cola_Picking and
' related record groups. Every operation except DoWork takes a String pConexion first. Most then
' take one of three things: the parts of a composite Integer or Long key, a ParamFilter for list
' queries, or a whole typed record or DataSet for writes. Reads return a DataSet, a TRegDataSet or
' a typed record, and most writes and state changes return a String. The interface holds no state,
' and the contract enforces no order of calls, so nothing here stops a client from calling an
' Aplicar operation before the matching Insert. Being Friend, the interface is visible only inside
' its own assembly.
Imports System.ServiceModel
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.ControlBussness
''' <summary>
''' Only members marked OperationContract are exposed, and each name, parameter order and parameter
''' type is part of the published contract. Renaming an operation, reordering its parameters or
''' retyping one (for example Integer to Long) breaks clients generated against it until they are
''' regenerated.
''' </summary>
<ServiceContract()>
Friend Interface IWCFInventarioAux

    ''' <summary>
    ''' A Sub without IsOneWay is still request-reply, so the caller waits for the reply and
    ''' receives any fault. It belongs to the contract like every other member, and removing it
    ''' changes the contract.
    ''' </summary>
    <OperationContract()>
    Sub DoWork()

#Region "Interface Auxiliar asignada a la linea 4"

#Region "Despacho"
    ''' <summary>
    ''' This operation and Despacho_Consulta_Lotes_Relacionados take the key as company, branch,
    ''' CEDI. The other Despacho keyed operations use company, CEDI, branch. Every part is Integer,
    ''' so a swapped order is not caught at compile time.
    ''' </summary>
    <OperationContract()>
     Function Despacho_ActualizarBanderaImpresion(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCEDI_id As Integer, pPedido As Integer, pSubPedido As Integer) As String
    ''' <summary>
    ''' DataSet values carry their own schema, so this contract does not check their table and
    ''' column names. A change in the tables a query returns reaches clients only at run time.
    ''' </summary>
    <OperationContract()>
    Function Despacho_ObtenerXFechas(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCEDI_id As Integer, pEstado As String, pFecha_Inicial As Date, pFecha_Final As Date) As DataSet
    ''' <summary>
    ''' The header travels as a typed TRegDespacho and the lines as a separate DataSet. The two are
    ''' independent parameters, so the contract does not check that the detail rows belong to the
    ''' header's key.
    ''' </summary>
    <OperationContract()>
    Function Despacho_Update(pConexion As String, pDatos As TRegDespacho, pDetalle As DataSet) As String
    ''' <summary>
    ''' Filter criteria travel inside ParamFilter, so a new filter is a change to ParamFilter rather
    ''' than to this signature. The result is a TRegDataSet, not the plain DataSet most list
    ''' operations return.
    ''' </summary>
    <OperationContract()>
    Function Despacho_List(pConexion As String, pParam As ParamFilter) As TRegDataSet
    ''' <summary>
    ''' This has exactly the same parameter list and return type as Despacho_ListKey below, so a
    ''' client that calls one in place of the other gets no type error and only different rows.
    ''' </summary>
    <OperationContract()>
    Function Despacho_ListKey_Auditoria(pConexion As String, pEmp_Id As Integer, pCedi_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer, pSubPedido_Id As Integer) As DataSet
    <OperationContract()>
    Function Despacho_ListKey(pConexion As String, pEmp_Id As Integer, pCedi_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer, pSubPedido_Id As Integer) As DataSet
    ''' <summary>
    ''' pUsuario_id and pSubDocNC are adjacent Integer parameters, so swapping them compiles. This
    ''' is the one Despacho operation that returns a TRegFactura.
    ''' </summary>
    <OperationContract()>
    Function Despacho_Aplicar(pConexion As String, pEmp_Id As Integer, pCedi_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer, pSubPedido_Id As Integer, pUsuario_id As Integer, pSubDocNC As Integer) As TRegFactura
    ''' <summary>
    ''' Articles are identified by a String here and in every other operation that takes an article
    ''' id, while every other key part in the call is numeric.
    ''' </summary>
    <OperationContract()>
    Function Despacho_Consultar_Articulo(pConexion As String, pEmp_Id As Integer, pCedi_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer, pSubPedido_Id As Integer, pArticulo_Id As String) As TRegDespachoDetalle
    ''' <summary>
    ''' The key has company and branch but no CEDI, and pCadena_Id comes after the date range. Both
    ''' dates are plain Date values, so the contract does not require the start to be before the
    ''' end.
    ''' </summary>
    <OperationContract()>
    Function Despacho_Lista_x_Fechas(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pFecha_Inicial As Date, pfecha_Final As Date, pCadena_Id As Integer) As DataSet
    <OperationContract()>
    Function Despacho_Imprimir(pConexion As String, pEmp_Id As Integer, pCedi_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer, pSubpedido_Id As Integer) As DataSet
    ''' <summary>
    ''' This shares its first six parameters with the other keyed Despacho operations and adds the
    ''' activating user last.
    ''' </summary>
    <OperationContract()>
    Function Despacho_Activar(pConexion As String, pEmp_Id As Integer, pCedi_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer, pSubPedido_Id As Integer, pUsuario_Activa As Integer) As String
    ''' <summary>
    ''' The signature matches Despacho_Activar parameter for parameter, so only the operation name
    ''' tells the two state changes apart.
    ''' </summary>
    <OperationContract()>
    Function Despacho_NODesp_Documento(pConexion As String, pEmp_Id As Integer, pCedi_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer, pSubPedido_Id As Integer, pUsuario_Id As Integer) As String
    ''' <summary>
    ''' CEDI is passed outside the ParamFilter, as its own trailing parameter.
    ''' </summary>
    <OperationContract()>
    Function Despacho_ListaSubpedidos(pConexion As String, pParam As ParamFilter, pCedi_id As Integer) As DataSet
    ''' <summary>
    ''' This returns a TRegDespacho, the same type Despacho_Update takes as pDatos.
    ''' </summary>
    <OperationContract()>
    Function Despacho_ListaDetalleSubPedido(pConexion As String, pEmp_Id As Integer, pCedi_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer, pSubPedido_Id As Integer) As TRegDespacho
    ''' <summary>
    ''' psubPedidoDestino is ByRef, so WCF sends its final value back in the reply and the caller
    ''' reads the destination subpedido from it. Changing it to ByVal removes that value from the
    ''' response, and the client gets no compile error.
    ''' </summary>
    <OperationContract()>
    Function Despacho_AplicarRedistribucion(pConexion As String, pDs As DataSet, pUsuario_id As Integer, ByRef psubPedidoDestino As Integer) As String
    ''' <summary>
    ''' Here the key uses pCaja_Id where other Despacho operations use a branch, and there is no
    ''' branch parameter at all.
    ''' </summary>
    <OperationContract()>
    Function Despacho_Consultar_Cola_Facturacion(pConexion As String, pEmp_id As Integer, pCedi_id As Integer, pCaja_Id As Integer, pDesde As Date, pHasta As Date) As DataSet
    ''' <summary>
    ''' This is the same query shape without a date range, so it returns no rows filtered by pDesde
    ''' or pHasta.
    ''' </summary>
    <OperationContract()>
    Function Despacho_Consultar_Cola_Facturacion_Pendientes(pConexion As String, pEmp_id As Integer, pCedi_id As Integer, pCaja_Id As Integer) As DataSet
    ''' <summary>
    ''' This has the same parameter list as Despacho_Consultar_Cola_Facturacion, so a client can
    ''' call the wrong one without a compile error.
    ''' </summary>
    <OperationContract()>
    Function Despacho_Consultar_Cola_Facturacion_Facturado(pConexion As String, pEmp_id As Integer, pCedi_id As Integer, pCaja_Id As Integer, pDesde As Date, pHasta As Date) As DataSet
    ''' <summary>
    ''' The key leads with a Long consecutive number and a String invoice type, then company and
    ''' branch. pTipoFactura is free text here, not the tipoFactura enumeration the PrefacProforma
    ''' operations use, so an unknown value is not rejected during deserialization.
    ''' </summary>
    <OperationContract()>
     Function Despacho_Actualizar_Estado_Factura(pConexion As String, pConsecutivo As Long, pTipoFactura As String, pEmp_Id As Integer, pSuc_Id As Integer) As String
    ''' <summary>
    ''' ByVal is the Visual Basic default, so writing it explicitly changes nothing on the wire.
    ''' </summary>
    <OperationContract()>
    Function DespachoXRuta(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function Obtener_Detalle_Pedido(pConexion As String, ByVal pParam As ParamFilter) As DataSet
    ''' <summary>
    ''' The parameter order is impresor then cola origen. Impresor_Automatico_Picking_List below
    ''' takes them in the reverse order, and both are Integer, so a copied call compiles with the
    ''' values swapped.
    ''' </summary>
    <OperationContract()>
    Function Despacho_Impresor_Automatico(pConexion As String, pEmp_id As Integer, pCedi_id As Integer, pImpresor_id As Integer, pCola_Origen As Integer) As TRegListaOf
    ''' <summary>
    ''' The return type is TRegListaPickingOf, a different type from the TRegListaOf that
    ''' Despacho_Impresor_Automatico returns.
    ''' </summary>
    <OperationContract()>
    Function Impresor_Automatico_Picking_List(pConexion As String, pEmp_id As Integer, pCedi_id As Integer, pSuc_id As Integer, pCola_Origen As Integer, pImpresor_id As Integer) As TRegListaPickingOf
    ''' <summary>
    ''' The pedido here is Long, while most Despacho operations take pedido as Integer. For example,
    ''' 3,000,000,000 fits this parameter but exceeds Integer's maximum of 2,147,483,647.
    ''' </summary>
    <OperationContract()>
    Function Despacho_NoFacturar(pConexion As String, pEmp_id As Integer, pCedi_id As Integer, pSuc_id As Integer, pPedido_id As Long) As String
    <OperationContract()>
    Function Despacho_Lista_Encabezado(pConexion As String, pEmp_Id As Integer, pCedi_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer, pSubpedido_Id As Integer) As DataSet
    ''' <summary>
    ''' List criteria come in ParamFilter, but pedido and subpedido are passed separately beside it.
    ''' </summary>
    <OperationContract()>
    Function Despacho_Lista_ArticuloLote(pConexion As String, pParam As ParamFilter, pPedido_Id As Integer, pSubPedido_Id As Integer) As DataSet
    ''' <summary>
    ''' A DataSet and a typed lot record arrive together, and the contract does not require them to
    ''' describe the same lines.
    ''' </summary>
    <OperationContract()>
    Function Despacho_Detalle_Lote_Insert(pConexion As String, pDatos As DataSet, pDetalleLote As TRegDespachoDetalleLote) As String
    <OperationContract()>
    Function Despacho_Consulta_Lotes_Relacionados(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCedi_Id As Integer, pPedido_Id As Integer, pSubPedido_Id As Integer) As DataSet
#End Region

#Region "Guia"
    ''' <summary>
    ''' Guia records are written as a whole TRegGuia, and Guia_ListKey returns the same type.
    ''' </summary>
    <OperationContract()>
    Function Guia_Insert(pConexion As String, pDatos As TRegGuia) As String
    <OperationContract()>
     Function Guia_Update(pConexion As String, pDatos As TRegGuia) As String
    ''' <summary>
    ''' A guia is keyed by company and guia id only, with no branch or CEDI.
    ''' Guia_Obtener_Devoluciones is the one Guia operation that also takes CEDI.
    ''' </summary>
    <OperationContract()>
     Function Guia_Delete(pConexion As String, pEmp_id As Integer, pGuia_id As Integer) As String
    <OperationContract()>
     Function Guia_ListKey(pConexion As String, pEmp_id As Integer, pGuia_id As Integer) As TRegGuia
    <OperationContract()>
     Function Guia_List(pConexion As String, pParam As ParamFilter) As DataSet
    <OperationContract()>
     Function Guia_Aplicar(pConexion As String, pEmp_id As Integer, pGuia_id As Integer, pUsuario_id As Integer) As String
    ''' <summary>
    ''' This takes the guia key twice, once as pEmp_id and pGuia_id and once inside pDatos, and the
    ''' contract does not require the two to match. dsDevoluciones lacks the p prefix, and its name
    ''' is still part of the message.
    ''' </summary>
    <OperationContract()>
     Function Guia_Liquidar(pConexion As String, pEmp_id As Integer, pGuia_id As Integer, pDatos As TRegGuia, pCaja As Integer, pUsuario As Integer, pBodega As Integer, dsDevoluciones As DataSet) As String
    <OperationContract()>
     Function Guia_Imprimir(pConexion As String, pEmp_Id As Integer, pGuia_Id As Integer) As DataSet
    <OperationContract()>
     Function Guia_Lista_x_Fechas(pConexion As String, pEmp_Id As Integer, pFecha_Inicial As Date, pFecha_Final As Date) As DataSet
    ''' <summary>
    ''' This takes the same guia, record and returns DataSet as Guia_Liquidar but has no caja or
    ''' bodega parameter, and the user comes last.
    ''' </summary>
    <OperationContract()>
     Function Guia_Guardar_Liquidacion(pConexion As String, pEmp_id As Integer, pGuia_id As Integer, pDatos As TRegGuia, dsDevoluciones As DataSet, pUsuario_Id As Integer) As String
    ''' <summary>
    ''' The key order is company, guia, then CEDI.
    ''' </summary>
    <OperationContract()>
     Function Guia_Obtener_Devoluciones(pConexion As String, pEmp_Id As Integer, pGuia_Id As Integer, pCedi_Id As Integer) As DataSet
#End Region

#Region "Devolucion Boletas"
    ''' <summary>
    ''' Insert, Update, Aplicar and AplicarRecibidoProveedor in this group all take just pConexion
    ''' and a DataSet, so the operation name alone decides what is done with the same rows.
    ''' </summary>
    <OperationContract()>
     Function Boleta_Cedi_Insert(pConexion As String, pDatos As DataSet) As String
    <OperationContract()>
     Function Boleta_Cedi_Update(pConexion As String, pDatos As DataSet) As String
    ''' <summary>
    ''' The Delete key adds pPedido_Id after the boleta id, but Boleta_Cedi_ListKey reads the same
    ''' boleta without it.
    ''' </summary>
    <OperationContract()>
     Function Boleta_Cedi_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer, pPedido_Id As Integer) As String
    <OperationContract()>
     Function Boleta_Cedi_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer) As DataSet
    <OperationContract()>
     Function Boleta_Cedi_List(pConexion As String, pParam As ParamFilter) As DataSet
    <OperationContract()>
     Function Boleta_Cedi_Aplicar(pConexion As String, pDatos As DataSet) As String
    <OperationContract()>
     Function Boleta_Cedi_AplicarRecibidoProveedor(pConexion As String, pDatos As DataSet) As String
    ''' <summary>
    ''' Date and DateTime are the same type in Visual Basic, so these parameters serialize exactly
    ''' like the Date parameters in the other operations.
    ''' </summary>
    <OperationContract()>
     Function Boleta_Cedi_ListXFechas(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pEstado As String, pFecha_Inicial As DateTime, pFecha_Final As DateTime) As DataSet
    ''' <summary>
    ''' The key order is company, branch, CEDI, pedido, subpedido, and the result is a String, not a
    ''' DataSet.
    ''' </summary>
    <OperationContract()>
     Function Boleta_Cedi_ConsultaPedido(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCedi_Id As Integer, pPedido_Id As Integer, pSubPedido_Id As Integer) As String
#End Region

#Region "PrefacProforma"

    ''' <summary>
    ''' tipoFactura is serialized by member name, so client and service need the same set of
    ''' members. A value the receiving side does not define fails deserialization.
    ''' </summary>
    <OperationContract()>
    Function PrefacProforma_Insert(pConexion As String, pDatos As DataSet, pTipo As tipoFactura) As String
    ''' <summary>
    ''' This takes the same DataSet and tipoFactura as PrefacProforma_Insert plus a start date and a
    ''' comment.
    ''' </summary>
    <OperationContract()>
    Function PrefacProformaWeb_Insert(pConexion As String, pDatos As DataSet, pTipo As tipoFactura, ByVal pFechaInicio As Date, pComentario As String) As String
    <OperationContract()>
    Function GuardaVisitaCliente(pConexion As String, pRegPrefactura_Web_Bitacora As TRegPrefactura_Web_Bitacora) As String
    ''' <summary>
    ''' Company, branch, user and client form the key here, in PrefacturaWeb_Delete and in
    ''' PrefacProformaWeb_UltimoArticulo.
    ''' </summary>
    <OperationContract()>
    Function PrefacProformaWeb_Verifica(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pUsuario_Id As Integer, pCliente_Id As Integer) As DataSet
    ''' <summary>
    ''' This has the same parameter list as PrefacProforma_Determinar_Articulos, including category,
    ''' so the two differ only by name.
    ''' </summary>
    <OperationContract()>
     Function PrefacProforma_Cargar_Articulo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pArt_id As String, pCliente_id As Integer, pCategoria_Id As Integer) As DataSet
    <OperationContract()>
    Function PrefacProformaWeb_VerificaExistencias(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pUsuario_Id As Integer, pCliente_Id As Integer) As DataSet
    ''' <summary>
    ''' Credit is looked up by company and client only, with no branch or user.
    ''' </summary>
    <OperationContract()>
    Function PrefacProformaWeb_VerificaCreditoCliente(pConexion As String, pEmp_Id As Integer, pCliente_Id As Integer) As DataSet
    ''' <summary>
    ''' Insert, Update and Delete_Detalle all take the whole TRegPrefactura_Web, and only
    ''' PrefacturaWeb_Delete takes key parts instead.
    ''' </summary>
    <OperationContract()>
     Function PrefacturaWeb_Insert(pConexion As String, pPrefactura_Web As TRegPrefactura_Web) As String
    <OperationContract()>
     Function PrefacturaWeb_Update(pConexion As String, pPrefactura_Web As TRegPrefactura_Web) As String
    <OperationContract()>
     Function PrefacturaWeb_Delete_Detalle(pConexion As String, pPrefactura_Web As TRegPrefactura_Web) As String
    ''' <summary>
    ''' Parameter names become the element names in the message, so these unprefixed names are part
    ''' of the wire format like the p-prefixed ones elsewhere. Renaming them breaks callers built
    ''' against the current contract.
    ''' </summary>
    <OperationContract()>
     Function PrefacturaWeb_Delete(pConexion As String, Emp_Id As Integer, Suc_Id As Integer, Usuario_Id As Integer, Cliente_Id As Integer) As String
    <OperationContract()>
     Function PrefacProforma_Update(pConexion As String, pDatos As DataSet, pTipo As tipoFactura) As String
    <OperationContract()>
     Function PrefacProforma_Picking(pConexion As String, pDatos As DataSet, pBodega_Id As Integer) As String
    ''' <summary>
    ''' pDescomprometer_Repuestos is a plain Boolean, so a client that omits it in a loosely built
    ''' message sends False.
    ''' </summary>
    <OperationContract()>
     Function PrefacProforma_Facturar(pConexion As String, pDatos As DataSet, pBodega_Id As Integer, pDescomprometer_Repuestos As Boolean) As String
    ''' <summary>
    ''' This takes both a prefactura id and a proforma id along with pTipo, and the contract does
    ''' not say which one applies for a given tipo.
    ''' </summary>
    <OperationContract()>
     Function PrefacProforma_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPrefactura_Id As Integer, pTipo As tipoFactura, pProforma_Id As Integer) As String
    <OperationContract()>
     Function PrefacProforma_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPrefactura_Id As Integer, pTipo As tipoFactura) As DataSet
    <OperationContract()>
     Function PrefacProforma_List(pConexion As String, pParam As ParamFilter, pTipo As tipoFactura) As DataSet
    <OperationContract()>
     Function PrefacProforma_Verifica_Disponibles(pConexion As String, pParam As ParamFilter) As DataSet
    ''' <summary>
    ''' pCantidad is Integer, so quantities can only be whole numbers through this operation. For
    ''' example, 2.5 cannot be passed.
    ''' </summary>
    <OperationContract()>
     Function PrefacProforma_Determinar_Articulo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pArt_id As String, pCliente_id As Integer, pCantidad As Integer) As TRegFacturaLinea
    ''' <summary>
    ''' The trailing underscore keeps this name distinct from PrefacProforma_Determinar_Articulo.
    ''' WCF will not open a contract that has two operations with the same name, so an overload here
    ''' would need an explicit Name on OperationContract.
    ''' </summary>
    <OperationContract()>
    Function PrefacProforma_Determinar_Articulo_(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pArt_id As String, pCliente_id As Integer, pCantidad As Integer, pMostrarArtsConError As Boolean, pForma_Pago_Descuento As Integer, pForma_Pago_Tarjeta_Id As Integer) As TRegFacturaLinea
    ''' <summary>
    ''' This returns a DataSet of articles, while the singular Determinar_Articulo operations return
    ''' a single TRegFacturaLinea.
    ''' </summary>
    <OperationContract()>
    Function PrefacProforma_Determinar_Articulos(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pArt_id As String, pCliente_id As Integer, pCategoria_Id As Integer) As DataSet
    <OperationContract()>
    Function PrefacProforma_Determinar_Articulos_Sugeridos(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pArt_id As String, pCliente_id As Integer) As DataSet
    ''' <summary>
    ''' Bodega comes last here, after user and client. In the other article lookups it is the third
    ''' key part.
    ''' </summary>
    <OperationContract()>
    Function PrefacProforma_Obtener_Articulos_Temporales(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pUsuario_id As Integer, pCliente_id As Integer, pBod_id As Integer) As DataSet
    ''' <summary>
    ''' Tax detail is resolved without a bodega or quantity, from company, branch, article and
    ''' client alone.
    ''' </summary>
    <OperationContract()>
    Function PrefacProforma_Determinar_Detalle_Impuestos(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pArt_id As String, pCliente_id As Integer) As DataSet
    ''' <summary>
    ''' The total is a Double, which cannot hold most decimal fractions exactly. For example, 0.1 is
    ''' stored as a close approximation. The key order is company, CEDI, prefactura, branch, pedido.
    ''' </summary>
    <OperationContract()>
    Function PrefacProforma_Monto_Total_Facturar(pConexion As String, pEmp_id As Integer, pCedi_id As Integer, pPrefactura_id As Integer, pSuc_id As Integer, ByVal pPedido_Id As Integer) As Double
    <OperationContract()>
    Function PrefacProforma_Imprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pProforma_Id As Integer) As DataSet
    ''' <summary>
    ''' Only this promotion lookup takes a quantity. Determinar_Articulo_Promocion_Patrocinador keys
    ''' on article alone.
    ''' </summary>
    <OperationContract()>
    Function Determinar_Articulo_Promocion(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pArt_id As String, pCantidad As Integer) As TRegFacturaPromocion
    <OperationContract()>
     Function Determinar_Articulo_Promocion_Patrocinador(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pArt_id As String) As TRegPromocionPatrocinador
    ''' <summary>
    ''' This has the same parameter list as PrefacProforma_Monto_Total_Facturar but is a separate
    ''' operation under its own name. A client bound to one is not served by the other.
    ''' </summary>
    <OperationContract()>
     Function Monto_Total_Facturar(pConexion As String, pEmp_id As Integer, pCedi_id As Integer, pPrefactura_id As Integer, pSuc_id As Integer, pPedido_Id As Integer) As Double
    <OperationContract()>
     Function PrefacProforma_Aplicar_Proforma(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pProforma_Id As Integer, pUsuario_Id As Integer) As String
    ''' <summary>
    ''' After pTipo come seven Integer parameters in a row, so any two can be swapped without a
    ''' compile error.
    ''' </summary>
    <OperationContract()>
    Function PrefacProforma_Inserta_para_PedidoWeb(pConexion As String, pDatos As DataSet, pTipo As tipoFactura, pPedidoweb_Id As Integer, pPedidoSuc_Id As Integer, pCantidad_Lineas As Integer, pProv_Id As Integer, pAgencia_Id As Integer, pUsuario_Id As Integer) As String
    <OperationContract()>
     Function PrefacProforma_Enviar_Email(pConexion As String, pDatos As DataSet, pParam As ParamFilter) As String
    ''' <summary>
    ''' The answer comes back as a String, not a Boolean, so callers compare text.
    ''' </summary>
    <OperationContract()>
    Function PrefacProforma_Tiene_Pedido_Web_Asociado(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPrefactura_Id As Integer) As String
    ''' <summary>
    ''' Locking records pUsuario_Usa, but PrefacProforma_Desbloquear takes no user, so the contract
    ''' does not tie an unlock to the user who locked.
    ''' </summary>
    <OperationContract()>
    Function PrefacProforma_Bloquear(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPrefactura_Id As Integer, pUsuario_Usa As Integer) As String
    <OperationContract()>
    Function PrefacProforma_Desbloquear(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPrefactura_Id As Integer) As String
    ''' <summary>
    ''' Locked prefacturas are listed by company only, across all branches.
    ''' </summary>
    <OperationContract()>
    Function PrefacProforma_Lista_Bloqueadas(pConexion As String, pEmp_Id As Integer) As DataSet
    <OperationContract()>
    Function Determinar_Articulos_Promocion_Patrocinador(pConexion As String, pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function PrefacProformaWeb_UltimoArticulo(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pUsuario_Id As Integer, pCliente_Id As Integer) As DataSet

#End Region


#Region "Calculo_Precio"
    <OperationContract()>
    Function Calculo_Precios_Ext_Update(pConexion As String, pDatos As DataSet) As String
    ''' <summary>
    ''' The user id is Long here and in Calculo_Precios_Local_Aplicar, while most other operations
    ''' take a user id as Integer. It also comes before pDatos, unlike most operations, where the
    ''' data comes first.
    ''' </summary>
    <OperationContract()>
    Function Calculo_Precios_Ext_Aplicar(pConexion As String, pUsuario_id As Long, pDatos As DataSet) As String
    ''' <summary>
    ''' The Ext record is keyed by pCalculo_id, while the Local record is keyed by pBoleta_id.
    ''' </summary>
    <OperationContract()>
    Function Calculo_Precios_Ext_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCalculo_id As Integer) As DataSet
    ''' <summary>
    ''' Only the Ext list takes pEstado, and Calculo_Precios_Local_List filters by ParamFilter
    ''' alone.
    ''' </summary>
    <OperationContract()>
    Function Calculo_Precios_Ext_List(pConexion As String, pParam As ParamFilter, pEstado As String) As DataSet
    <OperationContract()>
     Function Calculo_Precios_Local_Update(pConexion As String, pDatos As DataSet) As String
    <OperationContract()>
     Function Calculo_Precios_Local_Aplicar(pConexion As String, pUsuario_id As Long, pDatos As DataSet) As String
    <OperationContract()>
     Function Calculo_Precios_Local_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBoleta_id As Integer) As DataSet
    <OperationContract()>
     Function Calculo_Precios_Local_List(pConexion As String, pParam As ParamFilter) As DataSet
#End Region

#Region "Devoluciones"
    ''' <summary>
    ''' A return is inserted from a DataSet with no separate key parameters.
    ''' </summary>
    <OperationContract()>
     Function Devolucion_Insert(pConexion As String, pDatos As DataSet) As String
    ''' <summary>
    ''' TTipoDoc is serialized by member name like tipoFactura, so both sides need the same set of
    ''' members.
    ''' </summary>
    <OperationContract()>
     Function Factura_ListKey(pConexion As String, pEmp_Id As Integer, pTipoDoc_id As TTipoDoc, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataSet
    ''' <summary>
    ''' pFactura_Id is Integer here but Long in Factura_ListKey. For example, a factura number of
    ''' 3,000,000,000 can be read only through Factura_ListKey.
    ''' </summary>
    <OperationContract()>
     Function Factura_ListKey_SinVerficarSaldo(pConexion As String, pEmp_Id As Integer, pTipoDoc_id As TTipoDoc, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Integer) As DataSet

    <OperationContract()>
    Function Factura_List(pConexion As String, pParam As ParamFilter) As DataSet
    <OperationContract()>
     Function Devolucion_Lista_x_Fechas(pConexion As String, pParam As ParamFilter) As DataSet
    <OperationContract()>
     Function Devolucion_Imprimir_Nota_Credito(pConexion As String, pParam As ParamFilter) As DataSet
#End Region

#Region "Distribucion"
    ''' <summary>
    ''' Insert, Update and Aplicar all take one whole TRegDistribucion, so only the operation name
    ''' tells them apart.
    ''' </summary>
    <OperationContract()>
     Function Distribucion_Insert(pConexion As String, pDatos As TRegDistribucion) As String
    <OperationContract()>
     Function Distribucion_Update(pConexion As String, pDatos As TRegDistribucion) As String
    <OperationContract()>
     Function Distribucion_Aplicar(pConexion As String, pDatos As TRegDistribucion) As String
    ''' <summary>
    ''' Delete is keyed by company, branch and distribution, but Distribucion_ListKey also needs
    ''' pBodega_Id.
    ''' </summary>
    <OperationContract()>
     Function Distribucion_Delete(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pDist_id As Integer) As String
    <OperationContract()>
     Function Distribucion_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pDist_id As Integer, pBodega_Id As Integer) As DataSet
    <OperationContract()>
     Function Distribucion_List(pConexion As String, pParam As ParamFilter) As DataSet
    <OperationContract()>
     Function Distribucion_Cargar_Boleta(pConexion As String, pParam As ParamFilter) As DataSet
    <OperationContract()>
     Function Distribucion_Cargar(pConexion As String, pParam As ParamFilter) As DataSet
    <OperationContract()>
     Function Distribucion_Verifica_Articulos_Excel(pConexion As String, pParam As ParamFilter, pDsArticulos As DataSet) As DataSet
    ''' <summary>
    ''' This takes a typed TRegDistribucion, while Pedido_ValidarDisponibleCEDI takes a DataSet.
    ''' Both return a DataSet.
    ''' </summary>
    <OperationContract()>
   Function Distribucion_ValidarDisponibleCEDI(pConexion As String, pDatos As TRegDistribucion) As DataSet
#End Region

#Region "Devolucion Proveedor"

    <OperationContract()>
     Function Dev_Proveedor_Insert(pConexion As String, pDatos As TRegDevolucionProveedor) As String
    <OperationContract()>
     Function Dev_Proveedor_Update(pConexion As String, pDatos As TRegDevolucionProveedor) As String
    ''' <summary>
    ''' The devolucion id is Long here and in ListKey, but Dev_Proveedor_Imprimir takes it as
    ''' Integer under the name pDev_Id.
    ''' </summary>
    <OperationContract()>
     Function Dev_Proveedor_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pDevolucion_Id As Long) As String
    ''' <summary>
    ''' The record goes in and a record of the same type comes back, so a caller reads the refreshed
    ''' values from the return value, not from pDev.
    ''' </summary>
    <OperationContract()>
     Function Dev_Proveedor_refrescarExistencias(pConexion As String, pDev As TRegDevolucionProveedor) As TRegDevolucionProveedor
    <OperationContract()>
     Function Dev_Proveedor_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pDevolucion_Id As Long) As TRegDevolucionProveedor
    <OperationContract()>
     Function Dev_Proveedor_List(pConexion As String, pParam As ParamFilter) As DataSet
    <OperationContract()>
     Function Dev_Proveedor_Aplicar(pConexion As String, pDatos As TRegDevolucionProveedor) As String
    <OperationContract()>
     Function Dev_Proveedor_Imprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pDev_Id As Integer) As DataSet
    ''' <summary>
    ''' A scan is addressed by a boleta id plus an article String, not by the devolucion id the
    ''' other operations in this group use.
    ''' </summary>
    <OperationContract()>
     Function Dev_Proveedor_Scaneo(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer, pArticulo_Id As String) As DataSet
#End Region

#Region "Ajuste_Detalle_Composicion"
    ''' <summary>
    ''' pAjuste is a Double, while the other composition operations use a Long pAjuste_Id.
    ''' </summary>
    <OperationContract()>
    Function Ajuste_Detalle_Composicion_Insert(pConexion As String, pEmp_Id As Integer, pSuc_id As Integer, pAjuste As Double, pDatos As DataSet) As String
    <OperationContract()>
     Function Articulo_Composicion_Actual_Update(pConexion As String, pDatos As TRegAjuste_Prod_Detalle_Comp) As String
    ''' <summary>
    ''' The key is company, article, primario and ajuste, with no branch.
    ''' Articulo_Composicion_Actual_ListKey reads by company and ajuste only.
    ''' </summary>
    <OperationContract()>
     Function Articulo_Composicion_Actual_Delete(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pPrimario_Id As String, pAjuste_Id As Long) As String
    <OperationContract()>
     Function Articulo_Composicion_Actual_ListKey(pConexion As String, pEmp_Id As Integer, pAjuste_Id As Long) As TRegAjuste_Prod_Detalle_Comp
    <OperationContract()>
     Function Ajuste_Detalle_Composicion_List(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pAjuste_Id As Long) As DataSet
#End Region

#Region "Tiempos"
    ''' <summary>
    ''' Beyond the record, this takes module, menu name and option, which the plain Insert and
    ''' Update do not.
    ''' </summary>
    <OperationContract()>
    Function Inv_Despacho_Tiempo_Cambiar(pConexion As String, pDatos As TRegDespachoTiempo, pModulo_Id As Integer, pMenu_Nombre As String, pOpcion_Id As Integer) As String
    <OperationContract()>
    Function Inv_Despacho_Tiempo_Insert(pConexion As String, pDatos As TRegDespachoTiempo) As String
    <OperationContract()>
     Function Inv_Despacho_Tiempo_Update(pConexion As String, pDatos As TRegDespachoTiempo) As String
    ''' <summary>
    ''' The pedido, subpedido and detalle parts of this key are Long, while the Despacho operations
    ''' use Integer for pedido and subpedido. A value above the Integer range fits here but not
    ''' there.
    ''' </summary>
    <OperationContract()>
     Function Inv_Despacho_Tiempo_Delete(pConexion As String, pEmp_Id As Integer, pCEDI_Id As Integer, pSuc_Id As Integer, pPedido_Id As Long, pSubPedido_Id As Long, pDetalle_Id As Long) As String
    ''' <summary>
    ''' This uses the same six-part key as Inv_Despacho_Tiempo_Delete, in the same order.
    ''' </summary>
    <OperationContract()>
     Function Inv_Despacho_Tiempo_ListKey(pConexion As String, pEmp_Id As Integer, pCEDI_Id As Integer, pSuc_Id As Integer, pPedido_Id As Long, pSubPedido_Id As Long, pDetalle_Id As Long) As TRegDespachoTiempo
    <OperationContract()>
     Function Inv_Despacho_Tiempo_List(pConexion As String, pParam As ParamFilter) As DataSet
#End Region

#Region "Inv_SP Pedidos Especiales"
    ''' <summary>
    ''' Anular, Aplicar, Insert and Update here all take only a DataSet. Names use both Pedido_Esp
    ''' and Pedidos_Esp, and each must be called exactly as declared.
    ''' </summary>
    <OperationContract()>
     Function Pedido_Esp_Anular(pConexion As String, pDatos As DataSet) As String
    <OperationContract()>
     Function Pedido_Esp_Aplicar(pConexion As String, pDatos As DataSet) As String
    <OperationContract()>
     Function Pedidos_Esp_Insert(pConexion As String, pDatos As DataSet) As String
    <OperationContract()>
     Function Pedidos_Esp_Update(pConexion As String, pDatos As DataSet) As String
    ''' <summary>
    ''' The pedido is Long and the key has no CEDI, only company and branch.
    ''' </summary>
    <OperationContract()>
     Function Pedidos_Esp_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPedido_Id As Long) As String
    <OperationContract()>
     Function Pedidos_Esp_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPedido_Id As Long) As DataSet
    <OperationContract()>
     Function Pedidos_Esp_List(pConexion As String, pParam As ParamFilter) As DataSet
    <OperationContract()>
     Function Pedidos_Esp_ListXProveedor(pConexion As String, pParam As ParamFilter) As DataSet
    <OperationContract()>
     Function Pedido_Esp_Lista_x_Fechas(pConexion As String, pParam As ParamFilter) As DataSet
#End Region

#Region "DEPOSITOS Y RETIROS"
    ''' <summary>
    ''' This is one of the few list operations that returns a TRegDataSet instead of a DataSet.
    ''' </summary>
    <OperationContract()>
   Function Deposito_Retiros_Aplicados(pConexion As String, pParam As ParamFilter) As TRegDataSet

    <OperationContract()>
    Function Deposito_Insert(pConexion As String, pDatos As TRegDepositoRetiro) As String

    ''' <summary>
    ''' An insert that returns a TRegDataSet rather than a String.
    ''' </summary>
    <OperationContract()>
    Function Deposito_AjusteManual_Insert(pConexion As String, pDatos As TRegDepositoAjusteManual) As TRegDataSet

    ''' <summary>
    ''' This reports its outcome as a Boolean, so no message text comes back.
    ''' </summary>
    <OperationContract()>
    Function Insertar_Caja_Cierre_Bitacora(pConexion As String, pCajaCierre As TRegCajaCierre) As Boolean

#End Region

#Region "APLICACIONES"

#Region "Inv_SP Demanda"
    ''' <summary>
    ''' Insert takes company and branch beside a DataSet, but Inv_Demanda_Update takes a typed
    ''' TRegDemanda.
    ''' </summary>
    <OperationContract()>
    Function Inv_Demanda_Insert(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pDatos As DataSet) As String
    <OperationContract()>
    Function Inv_Demanda_Update(pConexion As String, pDatos As TRegDemanda) As String
    ''' <summary>
    ''' Demanda is addressed by pDemanda_Id alone, with no company or branch in the key. The other
    ''' keyed Delete and ListKey operations here all include one.
    ''' </summary>
    <OperationContract()>
    Function Inv_Demanda_Delete(pConexion As String, pDemanda_Id As Long) As String
    <OperationContract()>
    Function Inv_Demanda_ListKey(pConexion As String, pDemanda_Id As Long) As TRegDemanda
    <OperationContract()>
    Function Inv_Demanda_List(pConexion As String, pParam As ParamFilter) As DataSet
#End Region

#Region "Inv_SP ColaPicking"
    <OperationContract()>
    Function INV_Cola_Picking_Insert(pConexion As String, pDatos As TRegCola_Picking) As String
    <OperationContract()>
    Function INV_Cola_Picking_Update(pConexion As String, pDatos As TRegCola_Picking) As String
    ''' <summary>
    ''' The queue key has seven parts, all Integer except the Long pedido, so a misordered call
    ''' usually still compiles.
    ''' </summary>
    <OperationContract()>
    Function INV_Cola_Picking_Delete(pConexion As String, pEmp_id As Integer, pCedi_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pCola_TipoDoc As Integer, pCola_Origen As Integer, pPedido_id As Long) As String
    <OperationContract()>
    Function INV_Cola_Picking_ListKey(pConexion As String, pEmp_id As Integer, pCedi_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pCola_TipoDoc As Integer, pCola_Origen As Integer, pPedido_id As Long) As TRegCola_Picking
    <OperationContract()>
    Function INV_Cola_Picking_List(pConexion As String, pParam As ParamFilter) As DataSet
#End Region

#Region "Inv_SP Cola_Picking_Impresor"
    <OperationContract()>
    Function INV_Cola_Picking_Impresor_Insert(pConexion As String, pDatos As TRegCola_Picking_Impresor) As String
    <OperationContract()>
    Function INV_Cola_Picking_Impresor_Update(pConexion As String, pDatos As TRegCola_Picking_Impresor) As String
    ''' <summary>
    ''' The printer queue key is the Cola_Picking key with pImpresor_id appended at the end.
    ''' </summary>
    <OperationContract()>
    Function INV_Cola_Picking_Impresor_Delete(pConexion As String, pEmp_id As Integer, pCedi_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pCola_TipoDoc As Integer, pCola_Origen As Integer, pPedido_id As Long, pImpresor_id As Integer) As String
    <OperationContract()>
    Function INV_Cola_Picking_Impresor_ListKey(pConexion As String, pEmp_id As Integer, pCedi_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pCola_TipoDoc As Integer, pCola_Origen As Integer, pPedido_id As Long, pImpresor_id As Integer) As TRegCola_Picking_Impresor
    <OperationContract()>
    Function INV_Cola_Picking_Impresor_List(pConexion As String, pParam As ParamFilter) As DataSet
#End Region

#Region "Inv_SP Guia_Cliente_Encabezado"
    <OperationContract()>
    Function Inv_Guia_Cliente_Encabezado_Insert(pConexion As String, pDatos As TRegGuiaClienteEncabezado) As String
    <OperationContract()>
    Function Inv_Guia_Cliente_Encabezado_Update(pConexion As String, pDatos As TRegGuiaClienteEncabezado) As String
    ''' <summary>
    ''' Guia cliente records are keyed by company, branch and a Long guia id.
    ''' Inv_Guia_Transportista_Encabezado uses the same key shape.
    ''' </summary>
    <OperationContract()>
    Function Inv_Guia_Cliente_Encabezado_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pGuia_Id As Long) As String
    <OperationContract()>
    Function Inv_Guia_Cliente_Encabezado_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pGuia_Id As Long) As TRegGuiaClienteEncabezado
    <OperationContract()>
    Function Inv_Guia_Cliente_Encabezado_List(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Inv_Guia_Cliente_Encabezado_Consultar(pConexion As String, pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function Inv_Guia_Cliente_Encabezado_ConsultarDocumentos(pConexion As String, pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function Inv_Guia_Cliente_Encabezado_Imprimir(pConexion As String, pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function Inv_Guia_Cliente_Encabezado_ConsultarDocumentosRecibo(pConexion As String, pParam As ParamFilter) As DataSet
    ''' <summary>
    ''' The two String arrays are independent parameters, and the contract does not require them to
    ''' have the same length or order. Nothing and an empty array arrive as different values.
    ''' </summary>
    <OperationContract()>
    Function Inv_Guia_Cliente_Encabezado_Liquidar_Guias(pConexion As String, pGuiaTransportista() As String, pGuiaCliente() As String, pParam As ParamFilter) As String
    <OperationContract()>
    Function Inv_Guia_Cliente_Encabezado_ConsultarDocumentosDetalle(pConexion As String, pParam As ParamFilter) As DataSet
    ''' <summary>
    ''' DesAplicar takes the whole record rather than the key.
    ''' </summary>
    <OperationContract()>
    Function Inv_Guia_Cliente_Encabezado_DesAplicar(pConexion As String, pDatos As TRegGuiaClienteEncabezado) As String
    ''' <summary>
    ''' This returns a String for a guia cliente key, not a record or DataSet.
    ''' </summary>
    <OperationContract()>
    Function Inv_Guia_Cliente_Encabezado_ObtenerGuiaTransportista(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pGuia_Id As Long) As String
#End Region

#Region "Inv_SP Guia_Transportista_Encabezado"
    <OperationContract()>
    Function Inv_Guia_Transportista_Encabezado_Insert(pConexion As String, pDatos As TRegGuiaTransportistaEncabezado) As String
    <OperationContract()>
    Function Inv_Guia_Transportista_Encabezado_Update(pConexion As String, pDatos As TRegGuiaTransportistaEncabezado) As String
    <OperationContract()>
    Function Inv_Guia_Transportista_Encabezado_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pGuia_Id As Long) As String
    <OperationContract()>
    Function Inv_Guia_Transportista_Encabezado_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pGuia_Id As Long) As TRegGuiaTransportistaEncabezado
    <OperationContract()>
    Function Inv_Guia_Transportista_Encabezado_List(pConexion As String, pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function Inv_Guia_Transportista_Encabezado_Consultar(pConexion As String, pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function Inv_Guia_Transportista_Encabezado_ConsultarDocumentos(pConexion As String, pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function Inv_Guia_Transportista_Encabezado_Imprimir(pConexion As String, pParam As ParamFilter) As DataSet
    ''' <summary>
    ''' This mirrors Inv_Guia_Cliente_Encabezado_DesAplicar, taking the whole transportista record.
    ''' </summary>
    <OperationContract()>
     Function Inv_Guia_Transportista_Encabezado_DesAplicar(pConexion As String, pDatos As TRegGuiaTransportistaEncabezado) As String
    <OperationContract()>
    Function Inv_Guia_Transportista_Encabezado_ConsultarXCliente(pConexion As String, pParam As ParamFilter) As DataSet
#End Region

#Region "Sugerido"
    <OperationContract()>
    Function Sugerido_ListXEstado_Monitoreo(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Sugerido_ListMonitoreoDetalle(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Unlike the other Sugerido operations, this returns a Boolean, so its reply carries no rows.
    ''' </summary>
    <OperationContract()>
   Function Sugerido_ListMonitoreoDetallePendiente(pConexion As String, pParam As ParamFilter) As Boolean

    ''' <summary>
    ''' Apply and Anular take only a ParamFilter and return a String, with no typed record.
    ''' </summary>
    <OperationContract()>
    Function Sugerido_AplicarSugeridoDistribucionProveedor(pConexion As String, pParam As ParamFilter) As String

    <OperationContract()>
    Function Sugerido_AnularSugeridoDistribucionProveedor(pConexion As String, pParam As ParamFilter) As String

    ''' <summary>
    ''' The key order is company, CEDI, branch and a Long pedido, and the result is a String.
    ''' </summary>
    <OperationContract()>
    Function Sugerido_ConsultarCola(pConexion As String, pEmp_Id As Integer, pCEDI_Id As Integer, pSuc_Id As Integer, pPedido_Id As Long) As String
#End Region

#Region "Inv_List_FactPendientesEntrega"
    ''' <summary>
    ''' Pending deliveries come back as a TRegDataSet, while Inv_Insert_FactPendientesEntrega takes
    ''' a typed TRegFacturaPendiente.
    ''' </summary>
    <OperationContract()>
    Function Inv_List_FactPendientesEntrega(pConexion As String, pParam As ParamFilter) As TRegDataSet
    <OperationContract()>
    Function Inv_Insert_FactPendientesEntrega(pConexion As String, pDatos As TRegFacturaPendiente) As String
#End Region

#Region "Validacion Maximo"
    ''' <summary>
    ''' The maximum check takes the order rows as a DataSet plus a bodega and returns a DataSet, not
    ''' a pass or fail flag.
    ''' </summary>
    <OperationContract()>
    Function Pedido_ValidarMaximoXArticulo(pConexion As String, pDatos As DataSet, pBodega_Id As Integer) As DataSet

    ''' <summary>
    ''' This takes the same DataSet as Pedido_ValidarMaximoXArticulo but no bodega.
    ''' </summary>
    <OperationContract()>
    Function Pedido_ValidarDisponibleCEDI(pConexion As String, pDatos As DataSet) As DataSet
#End Region

#End Region

#End Region

End Interface
