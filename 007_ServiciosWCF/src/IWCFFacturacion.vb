' Declares the WCF service contract that clients call for article lookup and pricing, invoices,
' layaways, returns, receipts, cash-register openings, closings and withdrawals, stored-value
' cards and external service transactions. Nearly every operation takes the string pConexion
' first, then integer keys such as pEmp_Id, pSuc_Id and pCaja_Id, and answers with a DataSet,
' DataTable, String, Boolean or one of the TReg record types reached through the imported
' namespaces. Every operation is request-reply, so the client waits until the service returns or
' faults. The contract declares no session or call-order rules, so any sequencing must travel in
' the keys and data each call carries.
Imports System.ServiceModel
Imports System.Data
Imports WELVAVEX.AccesoTablas

''' <summary>
''' With no Name or Namespace given, the published contract name is the interface name under the
''' default namespace, so renaming the interface changes the wire contract and client proxies must
''' be regenerated.
''' </summary>
<ServiceContract()>
Public Interface IWCFFacturacion


    ''' <summary>
    ''' An OperationContract with no arguments takes its action from the method name and its message
    ''' elements from the parameter names, so renaming either breaks clients built from an older
    ''' proxy even though everything still compiles.
    ''' </summary>
    <OperationContract()>
    Function Buscar_Articulo_Regalia(pConexion As String, pEmpId As Integer, pSucId As Integer, pArticulo_Id As String) As String

    ''' <summary>
    ''' A bare DataTable result must carry a non-empty TableName, because the serializer refuses to
    ''' write an unnamed table and the call then faults instead of returning.
    ''' </summary>
    <OperationContract()>
    Function Verificar_FactTieneApartadoEnCola(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataTable

    ''' <summary>
    ''' DoWork has no parameters and no result, yet IsOneWay is not set, so the caller still blocks
    ''' for the reply and sees any fault the service raises.
    ''' </summary>
    <OperationContract()>
    Sub DoWork()

    ''' <summary>
    ''' DataSet results travel as XML together with their schema, so wire cost grows with the rows
    ''' returned; the client gets its own copy, and edits to it never reach the service.
    ''' </summary>
    <OperationContract()>
    Function Alerta_Escaneo(pConexion As String, pEmpID As Integer, pSucID As Integer, pArtId As String) As DataSet

    ''' <summary>
    ''' pCantidad is Double here and in Articulo_Scaneo, but Determinar_Articulo_Promocion takes an
    ''' Integer quantity, so a quantity such as 1.5 cannot be passed unchanged to the promotion
    ''' operation.
    ''' </summary>
    <OperationContract()>
    Function Determinar_Articulo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pArt_id As String, pCliente_id As Integer, pCantidad As Double, pForma_Pago_Descuento As Integer, pForma_Pago_Tarjeta_Id As Integer, pTarjeta_Id As Integer, pMonederoTarj_Id As String, pFactura_Clase As Integer, pFactura_Clase_Llave As Long, pFactura_Tipo As Long) As TRegFacturaLinea

    ''' <summary>
    ''' Compared with Determinar_Articulo, this takes pUrl_Lealtad, pTipo_Tarjeta_Lealtad and
    ''' pTarjeta_Lealtad in place of pTarjeta_Id and pMonederoTarj_Id, and its pFacturaTipo is
    ''' Integer where Determinar_Articulo's pFactura_Tipo is Long.
    ''' </summary>
    <OperationContract()>
    Function Articulo_Scaneo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pUrl_Lealtad As String, pArt_id As String, pCliente_id As Integer, pCantidad As Double, pForma_Pago_Descuento As Integer, pForma_Pago_Tarjeta_Id As Integer, pTipo_Tarjeta_Lealtad As Integer, pTarjeta_Lealtad As String, pFactura_Clase As Integer, pFactura_Clase_Llave As Long, pFacturaTipo As Integer) As TRegFacturaLinea

    <OperationContract()>
    Function Determina_Promocion_Patrocinador_XML(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pArt_id As String) As TRegPromocionPatrocinador

    <OperationContract()>
    Function Determinar_Articulo_Promocion(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pArt_id As String, pCantidad As Integer) As TRegFacturaPromocion

    ''' <summary>
    ''' pDia is a separate string alongside pFecha, so nothing in the contract keeps the two
    ''' consistent; a caller can send a date and a day text that disagree.
    ''' </summary>
    <OperationContract()>
    Function GetVideoActivo(pConexion As String, pEmpID As Integer, pSucID As Integer, pFecha As DateTime, pDia As String) As TRegVideo

    <OperationContract()>
    Function GetListScaneoNombre(pConexion As String, pEmpID As Integer, pSucID As Integer, pBodID As Integer, pArtNombre As String) As DataSet

    ''' <summary>
    ''' This and GetListArtNombre_ImpCliente_Activo_Venta have identical parameter lists, so only
    ''' the operation name distinguishes them and calling the wrong one produces no compile error.
    ''' </summary>
    <OperationContract()>
    Function GetListArtNombre_ImpCliente(pConexion As String, pEmpID As Integer, pSucID As Integer, pBodID As Integer, pArtNombre As String, pCliente_id As Integer) As DataSet

    <OperationContract()>
    Function GetListArtNombre_ImpCliente_Activo_Venta(pConexion As String, pEmpID As Integer, pSucID As Integer, pBodID As Integer, pArtNombre As String, pCliente_id As Integer) As DataSet

    ''' <summary>
    ''' The four lookups taking pVer_Incentivos share the same key layout, but
    ''' Buscar_GrupoSustitutoEquiv_Articulo keys by a Long pSustituto_Id where the others take a
    ''' String article id.
    ''' </summary>
    <OperationContract()>
    Function Buscar_Articulo_Info_Basica(pConexion As String, pEmpID As Integer, pSucID As Integer, pBodID As Integer, pArtNombre As String, pCliente_id As Integer, pVer_Incentivos As Boolean) As DataSet

    <OperationContract()>
    Function Buscar_Articulo_Info_Sustituto_Sugerido(pConexion As String, pEmpID As Integer, pSucID As Integer, pBodID As Integer, pArticulo_Id As String, pCliente_id As Integer, pVer_Incentivos As Boolean) As DataSet

    <OperationContract()>
    Function Consulta_Precios(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pArt_id As String, pCliente_id As Integer) As TRegFacturaLinea

    <OperationContract()>
    Function Consulta_Detalle_PrecioXArticulo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pArt_id As String, pCliente_id As Integer) As TRegFacturaLinea

    <OperationContract()>
    Function Consulta_UbicacionYExistencia(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pArt_id As String) As DataSet

    <OperationContract()>
    Function Buscar_Articulos_Variaciones(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pArt_id_Principal As String) As DataSet

    <OperationContract()>
    Function Buscar_GrupoSustitutoEquiv_Articulo(pConexion As String, pEmpID As Integer, pSucID As Integer, pBodID As Integer, pSustituto_Id As Long, pCliente_id As Integer, pVer_Incentivos As Boolean) As DataSet

    <OperationContract()>
    Function Buscar_Articulo_Info_Sugerido(pConexion As String, pEmpID As Integer, pSucID As Integer, pBodID As Integer, pArticulo_Id As String, pCliente_id As Integer, pVer_Incentivos As Boolean) As DataSet

    ''' <summary>
    ''' Record and DataSet inputs reach the service as serialized copies, so values the service
    ''' fills into them never flow back; the caller learns the outcome only through the String
    ''' result.
    ''' </summary>
    <OperationContract()>
    Function BitacoraGeneral_Insert(pConexion As String, pDatos As TRegBitacoraGeneral) As String

    ''' <summary>
    ''' A DataSet input does not describe its tables in the contract, so client and implementation
    ''' must agree on table and column names themselves, and a mismatch surfaces only at run time.
    ''' </summary>
    <OperationContract()>
    Function Liquidar_Orden_Express(pConexion As String, pDatos As DataSet) As String

    ''' <summary>
    ''' pUsuario is a String here, whereas Aparatado_anular takes pUsuario as Long and the Z-closing
    ''' operations take pUsuario_id as Integer, so the same user identifier needs a different
    ''' conversion per operation.
    ''' </summary>
    <OperationContract()>
    Function Eliminar_Orden_Express(pConexion As String, pEmpresa As Integer, pCallCenter As Integer, pOrden_Id As Long, pUsuario As String) As String

    <OperationContract()>
    Function Devolucion_Insert(pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function Devolucion_List_Nota(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFactura_id As Long) As TRegDevolucion

    <OperationContract()>
    Function Devolucion_Reimprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pTipoDoc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As TRegFactura

    <OperationContract()>
    Function Devolucion_Apartado_Insert(pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function Devolucion_Apartado_List_Nota(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFactura_id As Long) As TRegDevolucion

    ''' <summary>
    ''' Here pCaja_Id comes before pTipoDocumento, while Devolucion_Reimprimir takes pTipoDoc_Id
    ''' right after pEmp_Id; since all keys are Integer, copying the argument order from one call to
    ''' the other compiles cleanly but sends values to the wrong parameters.
    ''' </summary>
    <OperationContract()>
    Function Devolucion_Apartado_Reimprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pTipoDocumento As Integer, pFactura_Id As Long) As TRegFactura

    <OperationContract()>
    Function Factura_DevolverSeries(pConexion As String, pSeries As DataSet) As String

    <OperationContract()>
    Function Factura_CambiarSeries(pConexion As String, pSeries As DataSet) As String

    ''' <summary>
    ''' Unlike Factura_DevolverSeries and Factura_CambiarSeries, which return a String, verification
    ''' returns a DataSet and uses pEsCambio to distinguish the exchange case.
    ''' </summary>
    <OperationContract()>
    Function Factura_verificaSeries(pConexion As String, pSeries As DataSet, pEsCambio As Boolean) As DataSet

    <OperationContract()>
    Function Factura_Insert(pConexion As String, pDatos As DataSet) As String

    ''' <summary>
    ''' pPreventa_Id is passed beside the DataSet rather than inside it, so the caller must keep
    ''' both consistent.
    ''' </summary>
    <OperationContract()>
    Function Regalia_Insert(pConexion As String, pDatos As DataSet, pPreventa_Id As Long) As String

    <OperationContract()>
    Function Factura_Agregar_Vale_Venta(pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function Factura_Agregar_Servicio_Domicilio(pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function Factura_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As TRegFactura

    ''' <summary>
    ''' ParamFilter is passed by value, so any field the service changes while filtering is not seen
    ''' by the caller.
    ''' </summary>
    <OperationContract()>
    Function Factura_List_Consumo(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Factura_List_For_Dev(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Factura_List_For_Dev_CR(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Factura_List_For_Busqueda(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Factura_List_Orden_Repartidor(pConexion As String, pEmp_id As Integer, pCC_Id As Integer, pRepartidor_Id As Integer, pServicio_id As Integer) As DataSet

    <OperationContract()>
    Function Factura_List_Express(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Factura_List_Dev(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' This takes pSuc_Id before pTipoDoc_Id, the reverse of Verificar_FactTieneApartadoEnCola and
    ''' Verificar_FacturaTieneDevolucion, which put pTipoDoc_Id second; with all keys Integer, a
    ''' swapped call still compiles.
    ''' </summary>
    <OperationContract()>
    Function Factura_Detalle_List_Apartado(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pTipoDoc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataSet

    <OperationContract()>
    Function Apartado_Obtiene_Articulos(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataSet

    <OperationContract()>
    Function Recibo_ListaAbono(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataTable

    <OperationContract()>
    Function Factura_Detalle_List(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pTipoDoc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataSet

    ''' <summary>
    ''' Factura_Reimprimir has no document-type parameter; Factura_Reimprimir_Con_Tipo takes
    ''' pTipoFact as TTipoDoc rather than an Integer, so that type must be serializable and known to
    ''' both sides.
    ''' </summary>
    <OperationContract()>
    Function Factura_Reimprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As TRegFactura

    <OperationContract()>
    Function Factura_Reimprimir_Regalia(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pRegalia_Id As Long) As TRegFactura

    <OperationContract()>
    Function Factura_Reimprimir_Con_Tipo(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pTipoFact As TTipoDoc, pFactura_Id As Long) As TRegFactura

    <OperationContract()>
    Function Factura_Credito_Reimprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As TRegFactura

    <OperationContract()>
    Function Factura_Consultar_Datos_Despacho_Facturacion(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pBodega_Id As Integer, pFactura_Id As Long) As DataSet

    <OperationContract()>
    Function Factura_Consultar_Factura_Para_ValeDomicilio(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataSet

    ''' <summary>
    ''' Returns a Boolean, so a client cannot tell an absent invoice from one without a voucher
    ''' unless the service faults.
    ''' </summary>
    <OperationContract()>
    Function Factura_Consultar_Factura_Si_TieneVale(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As Boolean

    <OperationContract()>
    Function Factura_ImprimirValeEntrega(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataSet

    <OperationContract()>
    Function Factura_ImprimirServicioDomicilio(pConexion As String, pEmp_Id As Integer, pCC_Id As Integer, pOrden_Id As Long) As DataSet

    ''' <summary>
    ''' Obtiene_FechaServer needs pConexion, while Factura_Fecha_Server takes no arguments at all,
    ''' so the two can be called in different situations.
    ''' </summary>
    <OperationContract()>
    Function Obtiene_FechaServer(pConexion As String) As DateTime

    <OperationContract()>
    Function Insertar_Bitacora_Local_Recarga(pConexion As String, pDatosBitacoraLocal As DataTable) As String

    ''' <summary>
    ''' pFactura_Id is Integer here, as are the invoice keys of Factura_ServExterno_ListKey,
    ''' Actualiza_Factura_ServExterno_OnLine and Factura_ServExterno_Impresion, while most other
    ''' operations use Long; a Long id of 3,000,000,000 exceeds Int32.MaxValue (2,147,483,647) and
    ''' VB raises OverflowException on the client before any message is sent.
    ''' </summary>
    <OperationContract()>
    Function Obtiene_Estado_Bitacora_Local_Linea(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Integer) As String

    <OperationContract()>
    Function Obtiene_Datos_ServExterno_Bitacora_Local(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer, pServicio_Id As Integer, pSuc_Id As Integer) As DataTable

    <OperationContract()>
    Function Factura_ListKey_Union(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As TRegFactura

    <OperationContract()>
    Function Factura_ListKey_OnLine(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataSet

    <OperationContract()>
    Function Factura_ServExterno_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Integer) As DataSet

    <OperationContract()>
    Function Factura_Fecha_Server() As DateTime

    <OperationContract()>
    Function Actualiza_Factura_ServExterno_OnLine(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_ServExterno As Integer) As Boolean

    <OperationContract()>
    Function Factura_ServExterno_Impresion(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_ServExterno As Integer) As DataSet

    ''' <summary>
    ''' The Date parameters are DateTime values, so their Kind travels with them; pNumero and
    ''' pFiltroBusqueda are free strings whose accepted values the contract does not restrict.
    ''' </summary>
    <OperationContract()>
    Function Obtiene_Transacciones_ServicioExterno(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pFechaDesde As Date, pFechaHasta As Date, pNumero As String, pFiltroBusqueda As String, pAutorizador_Id As Integer) As DataTable

    ''' <summary>
    ''' The four Imprimir_ServicioExterno operations share one key layout; only the BN variant adds
    ''' pReimpresion, so a reprint flag cannot be passed to the others.
    ''' </summary>
    <OperationContract()>
    Function Imprimir_ServicioExterno_Alo(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataTable

    <OperationContract()>
    Function Imprimir_ServicioExterno_BN(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long, pReimpresion As Boolean) As DataTable

    <OperationContract()>
    Function Imprimir_ServicioExterno_TeleDolar(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataTable

    <OperationContract()>
    Function Imprimir_ServicioExterno_Local(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataTable

    <OperationContract()>
    Function Factura_ListKey_Devolucion(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataSet

    ''' <summary>
    ''' Answers with a single Integer rather than a table of rows.
    ''' </summary>
    <OperationContract()>
    Function Obtiene_Transacciones_EnLinea_SinAnular(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pCierre_Id As Integer, pOperacion_Id As Integer, pFecha As DateTime) As Integer

    <OperationContract()>
    Function Factura_ConsultarDetalle(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As TRegFactura

    <OperationContract()>
    Function Verificar_FacturaTieneDevolucion(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataTable

    <OperationContract()>
    Function Verificar_FacturaTieneDevolucionNotaReconocimiento(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataTable

    <OperationContract()>
    Function Apartado_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As TRegApartado

    <OperationContract()>
    Function Apartado_Insert(pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function Apartado_Update_Vence(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long, pEsModuloPV As Boolean) As String

    ''' <summary>
    ''' Takes only the connection, so the caller cannot narrow which expired layaways are listed;
    ''' the selection rests wholly with the service.
    ''' </summary>
    <OperationContract()>
    Function Apartado_List_Vencidos(pConexion As String) As DataTable

    <OperationContract()>
    Function Recibo_Insert(pConexion As String, pDatos As DataSet) As String

    ''' <summary>
    ''' Recibo_Reimprimir and Apartado_Reimprimir put pTipoDocumento last, after pFactura_Id, unlike
    ''' the operations that place the document type near the front.
    ''' </summary>
    <OperationContract()>
    Function Recibo_Reimprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long, pTipoDocumento As Integer) As TRegFactura

    <OperationContract()>
    Function Apartado_Reimprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long, pTipoDocumento As Integer) As TRegFactura

    <OperationContract()>
    Function Apartado_Buscar_x_Filtros(pConexion As String, pEmp_Id As Integer, pCadena_Id As Integer, pSuc_Id As Integer, pTipo_Filtro As String, pFiltro As String) As DataSet

    <OperationContract()>
    Function Aparatado_anular(pConexion As String, pEmp_Id As Integer, pTipo_doc_id As Integer, pSuc_Id As Integer, pCaja_id As Integer, pFactura_id As Long, pUsuario As Long, pDatos As DataSet) As String

    <OperationContract()>
    Function Factura_Detalle_List_ApartadoEncabezado(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pTipoDoc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataSet

    <OperationContract()>
    Function BuscarArticulo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pArt_id As String) As TRegArticulo

    ''' <summary>
    ''' Tipo_Busqueda lacks the p prefix, and that exact name becomes the message element, so
    ''' clients must use it as written.
    ''' </summary>
    <OperationContract()>
    Function BuscarArticulo_OtrasSucursales(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pArticulo_Id As String, Tipo_Busqueda As Integer) As DataSet

    <OperationContract()>
    Function BuscarArticulo_X_Relacion_Ubicacion(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pArticulo_Id As String) As DataSet

    <OperationContract()>
    Function Obtiene_Descuentos_Articulo(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pArticulo_Id As String, pCliente_Id As Integer, pForma_Pago_Descuento As Integer, pForma_Pago_Tarjeta_Id As Integer) As TRegFacturaDescuento

    <OperationContract()>
    Function OperacionSucursal_Abierta(pConexion As String, pEmpID As Integer, pSucID As Integer) As TRegOperacionSucursal

    <OperationContract()>
    Function OperacionCaja_Insertar(pConexion As String, pCajaCierre As TRegCajaCierre) As String

    ''' <summary>
    ''' The misspelled-looking pFecg_Desde and pFech_Hasta are also wire element names; correcting
    ''' them would break existing proxies.
    ''' </summary>
    <OperationContract()>
    Function ObtenerCierres_Caja(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_Id As Integer, pCierre_Id As Integer, pFecg_Desde As DateTime, pFech_Hasta As DateTime, pTipo_Busqueda As Boolean) As DataSet

    <OperationContract()>
    Function OperacionCaja_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pCierre_id As Integer) As TRegCajaCierre

    ''' <summary>
    ''' OperacionCaja_Cerrar returns Boolean while OperacionCaja_Insertar and
    ''' OperacionCaja_ActEstado return String; since TRegCajaCierre is sent by value, a client must
    ''' call OperacionCaja_ListKey again to see state the service changed.
    ''' </summary>
    <OperationContract()>
    Function OperacionCaja_Cerrar(pConexion As String, pCajaCierre As TRegCajaCierre) As Boolean

    <OperationContract()>
    Function OperacionCaja_Retiro(pConexion As String, pDatos As TRegCajaRetiro) As String

    <OperationContract()>
    Function Insertar_Caja_Cierre_Bitacora(pConexion As String, pCajaCierre As TRegCajaCierre) As Boolean

    <OperationContract()>
    Function OperacionCaja_ActEstado(pConexion As String, pCajaCierre As TRegCajaCierre) As String

    <OperationContract()>
    Function obtenerDocumentosDeCierre(pConexion As String, pEmp_id As Integer, pCadenaID As Integer, pSuc_id As Integer, pCaja_Id As Integer, pCierre_id As Integer) As DataSet

    <OperationContract()>
    Function RetiroCaja_List(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function RetiroCaja_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pCierre_id As Integer, pRetiro_id As Integer) As TRegCajaRetiro

    ''' <summary>
    ''' Shortage amounts are Double, so values such as 0.1 are not exact in binary and comparisons
    ''' between pFaltante and pFaltante_Permitido can differ by a tiny fraction.
    ''' </summary>
    <OperationContract()>
    Function OperacionCaja_Almacenar_Caja_Faltante(pConexion As String, pCajaCierre As TRegCajaCierre, pFaltante As Double, pFaltante_Permitido As Double) As String

    <OperationContract()>
    Function OperacionCaja_Validar_Retiro_Diversificado(pConexion As String, pDatos As TRegCajaRetiro) As String

    <OperationContract()>
    Function obtenerDocumentosDeCierre_X(pConexion As String, pEmp_id As Integer, pCadenaID As Integer, pSuc_id As Integer, pCaja_Id As Integer, pCierre_id As Integer) As DataSet

    <OperationContract()>
    Function OperacionCajaCierreZ_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pCierre_id As Integer) As DataSet

    <OperationContract()>
    Function OperacionCajaCierreZMensual_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pCierre_id As Integer) As DataSet

    <OperationContract()>
    Function OperacionCaja_Cerrar_CierreZ(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_Id As Integer, pUsuario_id As Integer, pFechaCierre As DateTime) As String

    <OperationContract()>
    Function OperacionCaja_Validar_Cierres(pConexion As String, pDatos As DataSet) As String

    ''' <summary>
    ''' The monthly Z closing is keyed by pAnio and pMes instead of a date; nothing in the contract
    ''' limits pMes to 1 through 12.
    ''' </summary>
    <OperationContract()>
    Function OperacionCaja_Cerrar_CierreZMensual(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_Id As Integer, pUsuario_id As Integer, pAnio As Integer, pMes As Integer) As String

    <OperationContract()>
    Function OperacionCajaCierreZMensual_Tarjeta(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pCierre_id As Integer) As DataSet

    <OperationContract()>
    Function OperacionCajaCierreZMensual_Banco(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pCierre_id As Integer) As DataSet

    <OperationContract()>
    Function OperacionCaja_PendienteCierreZ(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_Id As Integer) As Boolean

    ''' <summary>
    ''' DateTime is a value type, so this operation cannot return Nothing as an empty marker; in VB
    ''' Nothing becomes DateTime.MinValue, which the client must treat as a real value unless both
    ''' sides agree otherwise.
    ''' </summary>
    <OperationContract()>
    Function OperacionCaja_ObtenerMinimaFechaAperturaCierres(pConexion As String, pParam As ParamFilter) As DateTime

    <OperationContract()>
    Function Monedero_Tarjeta_Verificar(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pUser_id As Integer, pMonederoTarj_id As String) As TRegMonederoTarjeta

    ''' <summary>
    ''' Same parameter list as Monedero_Tarjeta_Verificar, so only the operation name decides which
    ''' verification runs.
    ''' </summary>
    <OperationContract()>
    Function Monedero_Tarjeta_VerificarPantallaFP(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pUser_id As Integer, pMonederoTarj_id As String) As TRegMonederoTarjeta

    <OperationContract()>
    Function Monedero_Tarjeta_Obtiene_MontoAcumulado_24Horas(pConexion As String, pEmp_Id As Integer, pMonederoTarj_Id As String) As DataSet

    <OperationContract()>
    Function Monedero_Tarjeta_Verificar_MonederoTieneMov(pConexion As String, pEmp_Id As Integer, pMonederoTarj_Id As String) As Boolean

    <OperationContract()>
    Function PV_Barra_Opcion_Insert(pConexion As String, pDatos As TRegBarra_Opcion) As String

    <OperationContract()>
    Function PV_Barra_Opcion_Update(pConexion As String, pDatos As TRegBarra_Opcion) As String

    ''' <summary>
    ''' Barra_Opcion entries are deleted and fetched by the string pNombre alone, so names act as
    ''' the key.
    ''' </summary>
    <OperationContract()>
    Function PV_Barra_Opcion_Delete(pConexion As String, pNombre As String) As String

    <OperationContract()>
    Function PV_Barra_Opcion_ListKey(pConexion As String, pNombre As String) As TRegBarra_Opcion

    <OperationContract()>
    Function PV_Barra_Opcion_List(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function PV_Barra_Opcion_ListaDependencia(pConexion As String, pNombre As String) As DataSet

    ''' <summary>
    ''' pAccion is free text; the contract does not restrict which actions are accepted, so client
    ''' and service must agree on the values.
    ''' </summary>
    <OperationContract()>
    Function PV_Barra_Opcion_OrdenarDependencia(pConexion As String, pPadre As String, pNombre As String, pAccion As String) As String

    <OperationContract()>
    Function PV_Preventa_Barra_Opcion_OrdenarDependencia(pConexion As String, pPadre As String, pNombre As String, pAccion As String) As String

    <OperationContract()>
    Function PV_Preventa_Barra_Opcion_ListaDependencia(pConexion As String, pNombre As String) As DataSet

    <OperationContract()>
    Function sckTarjeta_Insert(pConexion As String, pDatos As TRegsckTarjeta_Autorizada) As String

    <OperationContract()>
    Function sckTarjeta_Update(pConexion As String, pDatos As TRegsckTarjeta_Autorizada) As String

    <OperationContract()>
    Function sckTarjeta_Modifica_Estado(pConexion As String, pDatos As TRegsckTarjeta_Autorizada) As String

    ''' <summary>
    ''' The date range arrives as Strings rather than DateTime, so the text format is not fixed by
    ''' the contract and must match what the service parses.
    ''' </summary>
    <OperationContract()>
    Function sckVouchers_Lista(pConexion As String, pEmp_Id As Integer, pSucursal As Integer, pCaja_Id As Integer, pBusqueda As Integer, pFactura As Integer, pReferencia As String, pFechaDesde As String, pFechaHasta As String) As DataSet

    <OperationContract()>
    Function INV_Cola_Picking_Insert(pConexion As String, pDatos As TRegCola_Picking) As String

    <OperationContract()>
    Function Obtiene_FormasPago_Tarjeta(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataSet

    ''' <summary>
    ''' pPago_Aprovacion is a String, so leading zeros or letters in the approval value are kept as
    ''' sent.
    ''' </summary>
    <OperationContract()>
    Function Anulacion_FormaPago_Tarjeta(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long, pTipo_Id As Integer, pPago_Aprovacion As String) As String

    <OperationContract()>
    Function Factura_Relacion_Express(pConexion As String, pDs As DataSet, pUsuario_Id As Integer) As String

    ''' <summary>
    ''' Facturacion_Eco takes no arguments and no connection, so it can be called without selecting
    ''' any database.
    ''' </summary>
    <OperationContract()>
    Function Facturacion_Eco() As Boolean

    <OperationContract()>
    Function Caja_Cierre_Autorizador_Cierre_Insert(pConexion As String, pDatos As TRegCajaCierreAutorizadorCierre) As String

    <OperationContract()>
    Function Caja_Cierre_Autorizador_Cierre_Update(pConexion As String, pDatos As TRegCajaCierreAutorizadorCierre) As String

    ''' <summary>
    ''' pFormato selects one format and pTodosFormatos is a separate flag, so the contract allows
    ''' both to be set at once.
    ''' </summary>
    <OperationContract()>
    Function Validar_DataMatrix(pConexion As String, pEmp_Id As Integer, pTexto As String, pFormato As Integer, pTodosFormatos As Boolean) As TRegDataMatrix

    ''' <summary>
    ''' OperationContract without parentheses is the same attribute as with empty parentheses.
    ''' </summary>
    <OperationContract>
    Function AxB_Detalle_Lote(pConexion As String, pEmpId As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pArticulo_Id As String, pLote_Numero As String) As TRegArticuloXBodegaXLote

    <OperationContract>
    Function Consulta_Lote_Articulo(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pArticulo_Id As String, pLote_Id As String) As TRegLoteArticulo

    ''' <summary>
    ''' The discount comes back as a Double, so callers comparing or summing it inherit binary
    ''' floating-point rounding.
    ''' </summary>
    <OperationContract>
    Function Articulo_Obtener_Mejor_Descuento(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pArticulo As String) As Double

End Interface
