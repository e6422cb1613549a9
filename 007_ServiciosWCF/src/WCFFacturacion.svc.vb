' Implements the IWCFFacturacion service contract as a thin relay: almost every operation builds a
' new WELVAVEX.ControlBussness.TFacturacion and returns whatever the matching method on it
' returns, passing the caller's pConexion string along unchanged. INV_Cola_Picking_Insert goes to
' TInventario, and Validar_DataMatrix, AxB_Detalle_Lote and Consulta_Lote_Articulo go to
' TCatalogo. DoWork, Factura_Fecha_Server and Facturacion_Eco answer without touching the business
' layer. The class keeps no fields, so calls share no state here and this code imposes no call
' order; any sequence such as opening a cash operation before closing it is enforced, if at all,
' below this layer. No operation catches or reshapes anything, so results and exceptions reach the
' WCF caller as the business layer produced them.
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports WELVAVEX

''' <summary>
''' Required means the host must run with ASP.NET compatibility mode enabled
''' (aspNetCompatibilityEnabled on serviceHostingEnvironment); with it off WCF refuses to activate
''' the service, and with it on each call runs through the ASP.NET pipeline with HttpContext
''' available.
''' </summary>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Required)>
Public Class WCFFacturacion
    Implements IWCFFacturacion


    ''' <summary>
    ''' The body is empty, so a call returns at once with no effect on data and no use of a
    ''' connection string.
    ''' </summary>
    Public Sub DoWork() Implements IWCFFacturacion.DoWork

    End Sub

#Region "Entiddes Facturacion"
    ''' <summary>
    ''' The Double comes straight from TFacturacion; this layer applies no rounding, bounds or
    ''' default, so whatever value the business layer yields for an article with no discount is what
    ''' the caller sees.
    ''' </summary>
    Public Function Articulo_Obtener_Mejor_Descuento(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pArticulo As String) As Double Implements IWCFFacturacion.Articulo_Obtener_Mejor_Descuento
        Return New WELVAVEX.ControlBussness.TFacturacion().Articulo_Obtener_Mejor_Descuento(pConexion, pEmp_Id, pSuc_Id, pArticulo)
    End Function
    ''' <summary>
    ''' Parameter names here (pEmpId, pSucId, pArticulo_Id) differ from the neighbouring operations,
    ''' but they are forwarded in declared order; the String result is returned untouched.
    ''' </summary>
    Public Function Buscar_Articulo_Regalia(pConexion As String, pEmpId As Integer, pSucId As Integer, pArticulo_Id As String) As String Implements IWCFFacturacion.Buscar_Articulo_Regalia
        Return New WELVAVEX.ControlBussness.TFacturacion().Buscar_Articulo_Regalia(pConexion, pEmpId, pSucId, pArticulo_Id)
    End Function
    ''' <summary>
    ''' Keyed by company, branch and article; the DataSet is handed back as built, so an empty
    ''' result arrives as whatever empty shape the business layer returns.
    ''' </summary>
    Public Function Alerta_Escaneo(pConexion As String, pEmpID As Integer, pSucID As Integer, pArtId As String) As DataSet Implements IWCFFacturacion.Alerta_Escaneo
        Return New WELVAVEX.ControlBussness.TFacturacion().Alerta_Escaneo(pConexion, pEmpID, pSucID, pArtId)
    End Function
    ''' <summary>
    ''' Fourteen arguments go through positionally; since many are Integer, swapping two still
    ''' compiles, so any change to this signature must be mirrored exactly in the contract and in
    ''' TFacturacion.Determinar_Articulo. pCantidad is Double, so fractional quantities reach the
    ''' business layer, and pFactura_Tipo is Long.
    ''' </summary>
    Public Function Determinar_Articulo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pArt_id As String, pCliente_id As Integer, pCantidad As Double, pForma_Pago_Descuento As Integer, pForma_Pago_Tarjeta_Id As Integer, pTarjeta_Id As Integer, pMonederoTarj_Id As String, pFactura_Clase As Integer, pFactura_Clase_Llave As Long, pFactura_Tipo As Long) As WELVAVEX.AccesoTablas.TRegFacturaLinea Implements IWCFFacturacion.Determinar_Articulo
        ' A fresh TFacturacion per call means nothing computed for a previous line of the same
        ' sale is cached here; each line is determined from the arguments and the database alone.
        Return New WELVAVEX.ControlBussness.TFacturacion().Determinar_Articulo(pConexion, pEmp_id, pSuc_id, pBod_id, pArt_id, pCliente_id, pCantidad, pForma_Pago_Descuento, pForma_Pago_Tarjeta_Id, pTarjeta_Id, pMonederoTarj_Id, pFactura_Clase, pFactura_Clase_Llave, pFactura_Tipo)
    End Function
    ''' <summary>
    ''' Shares the return type of Determinar_Articulo but takes pUrl_Lealtad plus
    ''' pTipo_Tarjeta_Lealtad and pTarjeta_Lealtad in place of pTarjeta_Id and pMonederoTarj_Id, and
    ''' pFacturaTipo is Integer here rather than Long; fifteen arguments are forwarded in declared
    ''' order.
    ''' </summary>
    Public Function Articulo_Scaneo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pUrl_Lealtad As String, pArt_id As String, pCliente_id As Integer, pCantidad As Double, pForma_Pago_Descuento As Integer, pForma_Pago_Tarjeta_Id As Integer, pTipo_Tarjeta_Lealtad As Integer, pTarjeta_Lealtad As String, pFactura_Clase As Integer, pFactura_Clase_Llave As Long, pFacturaTipo As Integer) As WELVAVEX.AccesoTablas.TRegFacturaLinea Implements IWCFFacturacion.Articulo_Scaneo
        Return New WELVAVEX.ControlBussness.TFacturacion().Articulo_Scaneo(pConexion, pEmp_id, pSuc_id, pBod_id, pUrl_Lealtad, pArt_id, pCliente_id, pCantidad, pForma_Pago_Descuento, pForma_Pago_Tarjeta_Id, pTipo_Tarjeta_Lealtad, pTarjeta_Lealtad, pFactura_Clase, pFactura_Clase_Llave, pFacturaTipo)
    End Function
    ''' <summary>
    ''' Looks up a TRegPromocionPatrocinador by company, branch and article only, with no quantity
    ''' or customer, so the answer cannot vary by who buys or how many.
    ''' </summary>
    Public Function Determina_Promocion_Patrocinador_XML(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pArt_id As String) As WELVAVEX.AccesoTablas.TRegPromocionPatrocinador Implements IWCFFacturacion.Determina_Promocion_Patrocinador_XML
        Return New WELVAVEX.ControlBussness.TFacturacion().Determina_Promocion_Patrocinador_XML(pConexion, pEmp_id, pSuc_id, pArt_id)
    End Function
    ''' <summary>
    ''' pCantidad is Integer here, unlike the Double in Determinar_Articulo, so only whole
    ''' quantities can be asked about through this operation.
    ''' </summary>
    Public Function Determinar_Articulo_Promocion(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pArt_id As String, pCantidad As Integer) As WELVAVEX.AccesoTablas.TRegFacturaPromocion Implements IWCFFacturacion.Determinar_Articulo_Promocion
        Return New WELVAVEX.ControlBussness.TFacturacion().Determinar_Articulo_Promocion(pConexion, pEmp_id, pSuc_id, pArt_id, pCantidad)
    End Function
    ''' <summary>
    ''' pFecha and pDia travel separately; nothing here derives the day string from the date, so the
    ''' business layer receives them exactly as the client sent them.
    ''' </summary>
    Public Function GetVideoActivo(pConexion As String, pEmpID As Integer, pSucID As Integer, pFecha As DateTime, pDia As String) As WELVAVEX.AccesoTablas.TRegVideo Implements IWCFFacturacion.GetVideoActivo
        Return New WELVAVEX.ControlBussness.TFacturacion().GetVideoActivo(pConexion, pEmpID, pSucID, pFecha, pDia)
    End Function
    ''' <summary>
    ''' Searches by article name text (pArtNombre) within a company, branch and warehouse; no
    ''' trimming or wildcard handling happens in this layer.
    ''' </summary>
    Public Function GetListScaneoNombre(pConexion As String, pEmpID As Integer, pSucID As Integer, pBodID As Integer, pArtNombre As String) As DataSet Implements IWCFFacturacion.GetListScaneoNombre
        Return New WELVAVEX.ControlBussness.TFacturacion().GetListScaneoNombre(pConexion, pEmpID, pSucID, pBodID, pArtNombre)
    End Function
    ''' <summary>
    ''' Same search inputs as GetListScaneoNombre plus pCliente_id, which lets the business layer
    ''' shape the result per customer.
    ''' </summary>
    Public Function GetListArtNombre_ImpCliente(pConexion As String, pEmpID As Integer, pSucID As Integer, pBodID As Integer, pArtNombre As String, pCliente_id As Integer) As DataSet Implements IWCFFacturacion.GetListArtNombre_ImpCliente
        Return New WELVAVEX.ControlBussness.TFacturacion().GetListArtNombre_ImpCliente(pConexion, pEmpID, pSucID, pBodID, pArtNombre, pCliente_id)
    End Function
    ''' <summary>
    ''' Takes the same arguments as GetListArtNombre_ImpCliente but calls a separate business
    ''' method, so the two can return different rows for identical input.
    ''' </summary>
    Public Function GetListArtNombre_ImpCliente_Activo_Venta(pConexion As String, pEmpID As Integer, pSucID As Integer, pBodID As Integer, pArtNombre As String, pCliente_id As Integer) As DataSet Implements IWCFFacturacion.GetListArtNombre_ImpCliente_Activo_Venta
        Return New WELVAVEX.ControlBussness.TFacturacion().GetListArtNombre_ImpCliente_Activo_Venta(pConexion, pEmpID, pSucID, pBodID, pArtNombre, pCliente_id)
    End Function
    ''' <summary>
    ''' pVer_Incentivos is passed through as given; whether incentive data appears in the DataSet
    ''' depends only on that flag and the business layer.
    ''' </summary>
    Public Function Buscar_Articulo_Info_Basica(pConexion As String, pEmpID As Integer, pSucID As Integer, pBodID As Integer, pArtNombre As String, pCliente_id As Integer, pVer_Incentivos As Boolean) As DataSet Implements IWCFFacturacion.Buscar_Articulo_Info_Basica
        Return New WELVAVEX.ControlBussness.TFacturacion().Buscar_Articulo_Info_Basica(pConexion, pEmpID, pSucID, pBodID, pArtNombre, pCliente_id, pVer_Incentivos)
    End Function
    ''' <summary>
    ''' Identical parameter list to Buscar_Articulo_Info_Sugerido but forwarded to a different
    ''' business method; keep the two distinct when editing the contract.
    ''' </summary>
    Public Function Buscar_Articulo_Info_Sustituto_Sugerido(pConexion As String, pEmpID As Integer, pSucID As Integer, pBodID As Integer, pArticulo_Id As String, pCliente_id As Integer, pVer_Incentivos As Boolean) As DataSet Implements IWCFFacturacion.Buscar_Articulo_Info_Sustituto_Sugerido
        Return New WELVAVEX.ControlBussness.TFacturacion().Buscar_Articulo_Info_Sustituto_Sugerido(pConexion, pEmpID, pSucID, pBodID, pArticulo_Id, pCliente_id, pVer_Incentivos)
    End Function
    ''' <summary>
    ''' Returns a TRegFacturaLinea for one article and customer without quantity or payment inputs,
    ''' unlike Determinar_Articulo.
    ''' </summary>
    Public Function Consulta_Precios(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pArt_id As String, pCliente_id As Integer) As WELVAVEX.AccesoTablas.TRegFacturaLinea Implements IWCFFacturacion.Consulta_Precios
        Return New WELVAVEX.ControlBussness.TFacturacion().Consulta_Precios(pConexion, pEmp_id, pSuc_id, pBod_id, pArt_id, pCliente_id)
    End Function
    ''' <summary>
    ''' Same arguments and return type as Consulta_Precios, routed to a separate method, so the two
    ''' may fill the record differently.
    ''' </summary>
    Public Function Consulta_Detalle_PrecioXArticulo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pArt_id As String, pCliente_id As Integer) As WELVAVEX.AccesoTablas.TRegFacturaLinea Implements IWCFFacturacion.Consulta_Detalle_PrecioXArticulo
        Return New WELVAVEX.ControlBussness.TFacturacion().Consulta_Detalle_PrecioXArticulo(pConexion, pEmp_id, pSuc_id, pBod_id, pArt_id, pCliente_id)
    End Function
    ''' <summary>
    ''' Keyed by company, branch, warehouse and article; no customer is involved, so the DataSet
    ''' does not vary by buyer.
    ''' </summary>
    Public Function Consulta_UbicacionYExistencia(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pArt_id As String) As DataSet Implements IWCFFacturacion.Consulta_UbicacionYExistencia
        Return New WELVAVEX.ControlBussness.TFacturacion().Consulta_UbicacionYExistencia(pConexion, pEmp_id, pSuc_id, pBod_id, pArt_id)
    End Function
    ''' <summary>
    ''' Looks up by pArt_id_Principal, an article key, and returns whatever related rows
    ''' TFacturacion finds as a DataSet.
    ''' </summary>
    Public Function Buscar_Articulos_Variaciones(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pArt_id_Principal As String) As DataSet Implements IWCFFacturacion.Buscar_Articulos_Variaciones
        Return New WELVAVEX.ControlBussness.TFacturacion().Buscar_Articulos_Variaciones(pConexion, pEmp_id, pSuc_id, pBod_id, pArt_id_Principal)
    End Function
    ''' <summary>
    ''' Unlike the other search operations the key is pSustituto_Id, a Long group number rather than
    ''' an article string; customer and pVer_Incentivos are passed along unchanged.
    ''' </summary>
    Public Function Buscar_GrupoSustitutoEquiv_Articulo(pConexion As String, pEmpID As Integer, pSucID As Integer, pBodID As Integer, pSustituto_Id As Long, pCliente_id As Integer, pVer_Incentivos As Boolean) As DataSet Implements IWCFFacturacion.Buscar_GrupoSustitutoEquiv_Articulo
        Return New WELVAVEX.ControlBussness.TFacturacion().Buscar_GrupoSustitutoEquiv_Articulo(pConexion, pEmpID, pSucID, pBodID, pSustituto_Id, pCliente_id, pVer_Incentivos)
    End Function
    ''' <summary>
    ''' Forwards the same seven arguments as Buscar_Articulo_Info_Sustituto_Sugerido but to
    ''' Buscar_Articulo_Info_Sugerido.
    ''' </summary>
    Public Function Buscar_Articulo_Info_Sugerido(pConexion As String, pEmpID As Integer, pSucID As Integer, pBodID As Integer, pArticulo_Id As String, pCliente_id As Integer, pVer_Incentivos As Boolean) As DataSet Implements IWCFFacturacion.Buscar_Articulo_Info_Sugerido
        Return New WELVAVEX.ControlBussness.TFacturacion().Buscar_Articulo_Info_Sugerido(pConexion, pEmpID, pSucID, pBodID, pArticulo_Id, pCliente_id, pVer_Incentivos)
    End Function
    ''' <summary>
    ''' Receives a whole TRegBitacoraGeneral record; the String result is relayed verbatim, so
    ''' callers must read it the same way the business layer writes it.
    ''' </summary>
    Public Function BitacoraGeneral_Insert(pConexion As String, pDatos As AccesoTablas.TRegBitacoraGeneral) As String Implements IWCFFacturacion.BitacoraGeneral_Insert
        Return New WELVAVEX.ControlBussness.TFacturacion().BitacoraGeneral_Insert(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' The entire order arrives as one DataSet; this layer neither validates its tables nor wraps
    ''' the call in a transaction.
    ''' </summary>
    Public Function Liquidar_Orden_Express(pConexion As String, pDatos As DataSet) As String Implements IWCFFacturacion.Liquidar_Orden_Express
        Return New WELVAVEX.ControlBussness.TFacturacion().Liquidar_Orden_Express(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Identifies the order by pEmpresa, pCallCenter and pOrden_Id (Long) and passes pUsuario
    ''' along, so who deleted the order is known only to the business layer.
    ''' </summary>
    Public Function Eliminar_Orden_Express(pConexion As String, pEmpresa As Integer, pCallCenter As Integer, pOrden_Id As Long, pUsuario As String) As String Implements IWCFFacturacion.Eliminar_Orden_Express
        Return New WELVAVEX.ControlBussness.TFacturacion().Eliminar_Orden_Express(pConexion, pEmpresa, pCallCenter, pOrden_Id, pUsuario)
    End Function
    ''' <summary>
    ''' The return is delivered in one DataSet; whatever tables and columns TFacturacion expects
    ''' must already be present when the client calls.
    ''' </summary>
    Public Function Devolucion_Insert(pConexion As String, pDatos As DataSet) As String Implements IWCFFacturacion.Devolucion_Insert
        Return New WELVAVEX.ControlBussness.TFacturacion().Devolucion_Insert(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Fetches a TRegDevolucion keyed by company, branch, register and invoice number, with the
    ''' invoice number as Long.
    ''' </summary>
    Public Function Devolucion_List_Nota(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFactura_id As Long) As WELVAVEX.AccesoTablas.TRegDevolucion Implements IWCFFacturacion.Devolucion_List_Nota
        Return New WELVAVEX.ControlBussness.TFacturacion().Devolucion_List_Nota(pConexion, pEmp_id, pSuc_id, pCaja_id, pFactura_id)
    End Function
    ''' <summary>
    ''' The service declares pSuc_Id before pTipoDoc_Id, but the forward passes pEmp_Id,
    ''' pTipoDoc_Id, pSuc_Id, so the order differs between the contract and the business call; keep
    ''' this mapping when touching either side.
    ''' </summary>
    Public Function Devolucion_Reimprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pTipoDoc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As WELVAVEX.AccesoTablas.TRegFactura Implements IWCFFacturacion.Devolucion_Reimprimir
        Return New WELVAVEX.ControlBussness.TFacturacion().Devolucion_Reimprimir(pConexion, pEmp_Id, pTipoDoc_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
    ''' <summary>
    ''' DataSet-based insert like Devolucion_Insert but routed to the layaway-return method on
    ''' TFacturacion.
    ''' </summary>
    Public Function Devolucion_Apartado_Insert(pConexion As String, pDatos As DataSet) As String Implements IWCFFacturacion.Devolucion_Apartado_Insert
        Return New WELVAVEX.ControlBussness.TFacturacion().Devolucion_Apartado_Insert(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Same key shape as Devolucion_List_Nota and same TRegDevolucion return, sent to a separate
    ''' business method.
    ''' </summary>
    Public Function Devolucion_Apartado_List_Nota(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFactura_id As Long) As WELVAVEX.AccesoTablas.TRegDevolucion Implements IWCFFacturacion.Devolucion_Apartado_List_Nota
        Return New WELVAVEX.ControlBussness.TFacturacion().Devolucion_Apartado_List_Nota(pConexion, pEmp_id, pSuc_id, pCaja_id, pFactura_id)
    End Function
    ''' <summary>
    ''' Unlike Devolucion_Reimprimir, arguments here are forwarded in exactly the declared order,
    ''' with pTipoDocumento after pCaja_Id.
    ''' </summary>
    Public Function Devolucion_Apartado_Reimprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pTipoDocumento As Integer, pFactura_Id As Long) As WELVAVEX.AccesoTablas.TRegFactura Implements IWCFFacturacion.Devolucion_Apartado_Reimprimir
        Return New WELVAVEX.ControlBussness.TFacturacion().Devolucion_Apartado_Reimprimir(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pTipoDocumento, pFactura_Id)
    End Function
    ''' <summary>
    ''' The contract name carries a Factura_ prefix but the business method is DevolverSeries;
    ''' search for that name when tracing it.
    ''' </summary>
    Public Function Factura_DevolverSeries(pConexion As String, pSeries As DataSet) As String Implements IWCFFacturacion.Factura_DevolverSeries
        Return New WELVAVEX.ControlBussness.TFacturacion().DevolverSeries(pConexion, pSeries)
    End Function
    ''' <summary>
    ''' Forwards to CambiarSeries with the whole series set in one DataSet; the String reply is
    ''' returned as is.
    ''' </summary>
    Public Function Factura_CambiarSeries(pConexion As String, pSeries As DataSet) As String Implements IWCFFacturacion.Factura_CambiarSeries
        Return New WELVAVEX.ControlBussness.TFacturacion().CambiarSeries(pConexion, pSeries)
    End Function
    ''' <summary>
    ''' Maps to verificarSeries and returns a DataSet rather than a String; pEsCambio lets the same
    ''' check serve both the change and the return paths, chosen in the business layer.
    ''' </summary>
    Public Function Factura_verificaSeries(pConexion As String, pSeries As DataSet, pEsCambio As Boolean) As DataSet Implements IWCFFacturacion.Factura_verificaSeries
        Return New WELVAVEX.ControlBussness.TFacturacion().verificarSeries(pConexion, pSeries, pEsCambio)
    End Function
    ''' <summary>
    ''' The complete invoice travels as one DataSet and the business layer's String reply is
    ''' returned unchanged; no transaction is opened here, so any all-or-nothing behaviour for the
    ''' write belongs to TFacturacion.Factura_Insert.
    ''' </summary>
    Public Function Factura_Insert(pConexion As String, pDatos As DataSet) As String Implements IWCFFacturacion.Factura_Insert
        Return New WELVAVEX.ControlBussness.TFacturacion().Factura_Insert(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Adds pPreventa_Id (Long) beside the DataSet, linking the insert to a presale number that
    ''' this layer does not check.
    ''' </summary>
    Public Function Regalia_Insert(pConexion As String, pDatos As DataSet, pPreventa_Id As Long) As String Implements IWCFFacturacion.Regalia_Insert
        Return New WELVAVEX.ControlBussness.TFacturacion().Regalia_Insert(pConexion, pDatos, pPreventa_Id)
    End Function
    ''' <summary>
    ''' DataSet in, String out; the data the business layer needs must already be inside pDatos.
    ''' </summary>
    Public Function Factura_Agregar_Vale_Venta(pConexion As String, pDatos As DataSet) As String Implements IWCFFacturacion.Factura_Agregar_Vale_Venta
        Return New WELVAVEX.ControlBussness.TFacturacion().Factura_Agregar_Vale_Venta(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Same shape as Factura_Agregar_Vale_Venta, forwarded to the home-service method instead.
    ''' </summary>
    Public Function Factura_Agregar_Servicio_Domicilio(pConexion As String, pDatos As DataSet) As String Implements IWCFFacturacion.Factura_Agregar_Servicio_Domicilio
        Return New WELVAVEX.ControlBussness.TFacturacion().Factura_Agregar_Servicio_Domicilio(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Reads one invoice as a TRegFactura by the four-part key company, branch, register and
    ''' invoice; no document type is part of this key.
    ''' </summary>
    Public Function Factura_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As WELVAVEX.AccesoTablas.TRegFactura Implements IWCFFacturacion.Factura_ListKey
        Return New WELVAVEX.ControlBussness.TFacturacion().Factura_ListKey(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
    ''' <summary>
    ''' Every filtered listing in this group takes a ParamFilter and returns a DataSet; the filter
    ''' is passed by reference to the business layer unchanged.
    ''' </summary>
    Public Function Factura_List_Consumo(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFFacturacion.Factura_List_Consumo
        Return New WELVAVEX.ControlBussness.TFacturacion().Factura_List_Consumo(pConexion, pParam)
    End Function
    ''' <summary>
    ''' Same filter type as Factura_List_Consumo, routed to the listing used for returns.
    ''' </summary>
    Public Function Factura_List_For_Dev(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFFacturacion.Factura_List_For_Dev
        Return New WELVAVEX.ControlBussness.TFacturacion().Factura_List_For_Dev(pConexion, pParam)
    End Function
    ''' <summary>
    ''' A separate variant of Factura_List_For_Dev with identical inputs, sent to its own business
    ''' method.
    ''' </summary>
    Public Function Factura_List_For_Dev_CR(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFFacturacion.Factura_List_For_Dev_CR
        Return New WELVAVEX.ControlBussness.TFacturacion().Factura_List_For_Dev_CR(pConexion, pParam)
    End Function
    ''' <summary>
    ''' Search listing driven entirely by the ParamFilter contents; no defaults are added here when
    ''' fields are empty.
    ''' </summary>
    Public Function Factura_List_For_Busqueda(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFFacturacion.Factura_List_For_Busqueda
        Return New WELVAVEX.ControlBussness.TFacturacion().Factura_List_For_Busqueda(pConexion, pParam)
    End Function
    ''' <summary>
    ''' Filters by company, pCC_Id, pRepartidor_Id and pServicio_id instead of a ParamFilter, so all
    ''' four must be supplied by the caller.
    ''' </summary>
    Public Function Factura_List_Orden_Repartidor(pConexion As String, pEmp_id As Integer, pCC_Id As Integer, pRepartidor_Id As Integer, pServicio_id As Integer) As DataSet Implements IWCFFacturacion.Factura_List_Orden_Repartidor
        Return New WELVAVEX.ControlBussness.TFacturacion().Factura_List_Orden_Repartidor(pConexion, pEmp_id, pCC_Id, pRepartidor_Id, pServicio_id)
    End Function
    ''' <summary>
    ''' ParamFilter listing routed to Factura_List_Express.
    ''' </summary>
    Public Function Factura_List_Express(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFFacturacion.Factura_List_Express
        Return New WELVAVEX.ControlBussness.TFacturacion().Factura_List_Express(pConexion, pParam)
    End Function
    ''' <summary>
    ''' ParamFilter listing routed to Factura_List_Dev.
    ''' </summary>
    Public Function Factura_List_Dev(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFFacturacion.Factura_List_Dev
        Return New WELVAVEX.ControlBussness.TFacturacion().Factura_List_Dev(pConexion, pParam)
    End Function
    ''' <summary>
    ''' As with Devolucion_Reimprimir, the contract order (Emp, Suc, TipoDoc) is forwarded as
    ''' pEmp_Id, pTipoDoc_Id, pSuc_Id; preserve that swap if the signature changes.
    ''' </summary>
    Public Function Factura_Detalle_List_Apartado(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pTipoDoc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataSet Implements IWCFFacturacion.Factura_Detalle_List_Apartado
        Return New WELVAVEX.ControlBussness.TFacturacion().Factura_Detalle_List_Apartado(pConexion, pEmp_Id, pTipoDoc_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
    ''' <summary>
    ''' Same parameter swap as Factura_Detalle_List_Apartado: pTipoDoc_Id is passed second, before
    ''' pSuc_Id.
    ''' </summary>
    Public Function Factura_Detalle_List(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pTipoDoc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataSet Implements IWCFFacturacion.Factura_Detalle_List
        Return New WELVAVEX.ControlBussness.TFacturacion().Factura_Detalle_List(pConexion, pEmp_Id, pTipoDoc_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
    ''' <summary>
    ''' Returns a TRegFactura for reprinting, keyed like Factura_ListKey with no document type.
    ''' </summary>
    Public Function Factura_Reimprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As WELVAVEX.AccesoTablas.TRegFactura Implements IWCFFacturacion.Factura_Reimprimir
        Return New WELVAVEX.ControlBussness.TFacturacion().Factura_Reimprimir(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
    ''' <summary>
    ''' Uses pRegalia_Id (Long) in the position other reprint operations use for the invoice number.
    ''' </summary>
    Public Function Factura_Reimprimir_Regalia(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pRegalia_Id As Long) As WELVAVEX.AccesoTablas.TRegFactura Implements IWCFFacturacion.Factura_Reimprimir_Regalia
        Return New WELVAVEX.ControlBussness.TFacturacion().Factura_Reimprimir_Regalia(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pRegalia_Id)
    End Function
    ''' <summary>
    ''' Takes the document type as the TTipoDoc enumeration rather than an Integer, so only values
    ''' of that type can be sent.
    ''' </summary>
    Public Function Factura_Reimprimir_Con_Tipo(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pTipoFact As AccesoTablas.TTipoDoc, pFactura_Id As Long) As WELVAVEX.AccesoTablas.TRegFactura Implements IWCFFacturacion.Factura_Reimprimir_Con_Tipo
        Return New WELVAVEX.ControlBussness.TFacturacion().Factura_Reimprimir_Con_Tipo(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pTipoFact, pFactura_Id)
    End Function
    ''' <summary>
    ''' Same key and return type as Factura_Reimprimir, forwarded to the credit reprint method.
    ''' </summary>
    Public Function Factura_Credito_Reimprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As WELVAVEX.AccesoTablas.TRegFactura Implements IWCFFacturacion.Factura_Credito_Reimprimir
        Return New WELVAVEX.ControlBussness.TFacturacion().Factura_Credito_Reimprimir(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
    ''' <summary>
    ''' Maps to Consultar_Datos_Despacho_Facturacion without the Factura_ prefix; all six keys,
    ''' including pBodega_Id, keep their declared order.
    ''' </summary>
    Public Function Factura_Consultar_Datos_Despacho_Facturacion(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pBodega_Id As Integer, pFactura_Id As Long) As DataSet Implements IWCFFacturacion.Factura_Consultar_Datos_Despacho_Facturacion
        Return New WELVAVEX.ControlBussness.TFacturacion().Consultar_Datos_Despacho_Facturacion(pConexion, pEmp_Id, pTipoDoc_Id, pSuc_Id, pCaja_Id, pBodega_Id, pFactura_Id)
    End Function
    ''' <summary>
    ''' Maps to Consultar_Factura_Para_ValeDomicilio; returns a DataSet for the invoice identified
    ''' by the four-part key.
    ''' </summary>
    Public Function Factura_Consultar_Factura_Para_ValeDomicilio(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataSet Implements IWCFFacturacion.Factura_Consultar_Factura_Para_ValeDomicilio
        Return New WELVAVEX.ControlBussness.TFacturacion().Consultar_Factura_Para_ValeDomicilio(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
    ''' <summary>
    ''' Boolean answer from Consultar_Factura_Si_TieneVale, relayed without any default for a
    ''' missing invoice.
    ''' </summary>
    Public Function Factura_Consultar_Factura_Si_TieneVale(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As Boolean Implements IWCFFacturacion.Factura_Consultar_Factura_Si_TieneVale
        Return New WELVAVEX.ControlBussness.TFacturacion().Consultar_Factura_Si_TieneVale(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
    ''' <summary>
    ''' Maps to ImprimirValeEntrega and returns the print data as a DataSet; nothing is printed by
    ''' this service.
    ''' </summary>
    Public Function Factura_ImprimirValeEntrega(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataSet Implements IWCFFacturacion.Factura_ImprimirValeEntrega
        Return New WELVAVEX.ControlBussness.TFacturacion().ImprimirValeEntrega(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
    ''' <summary>
    ''' Keyed by company, pCC_Id and pOrden_Id, not by branch and register, matching the order keys
    ''' used by Eliminar_Orden_Express.
    ''' </summary>
    Public Function Factura_ImprimirServicioDomicilio(pConexion As String, pEmp_Id As Integer, pCC_Id As Integer, pOrden_Id As Long) As DataSet Implements IWCFFacturacion.Factura_ImprimirServicioDomicilio
        Return New WELVAVEX.ControlBussness.TFacturacion().ImprimirServicioDomicilio(pConexion, pEmp_Id, pCC_Id, pOrden_Id)
    End Function
    ''' <summary>
    ''' Gets the date through TFacturacion with the caller's connection string, so it can differ
    ''' from Factura_Fecha_Server, which reads the service machine's clock.
    ''' </summary>
    Public Function Obtiene_FechaServer(pConexion As String) As DateTime Implements IWCFFacturacion.Obtiene_FechaServer
        Return New WELVAVEX.ControlBussness.TFacturacion().Obtiene_FechaServer(pConexion)
    End Function
    ''' <summary>
    ''' Accepts a whole DataTable of log rows; WCF serializes a DataTable only when it has a
    ''' TableName, so the client must set one before sending.
    ''' </summary>
    Public Function Insertar_Bitacora_Local_Recarga(pConexion As String, pDatosBitacoraLocal As DataTable) As String Implements IWCFFacturacion.Insertar_Bitacora_Local_Recarga
        Return New WELVAVEX.ControlBussness.TFacturacion().Insertar_Bitacora_Local_Recarga(pConexion, pDatosBitacoraLocal)
    End Function
    ''' <summary>
    ''' pFactura_Id is Integer here while most invoice operations use Long, so invoice numbers above
    ''' Integer.MaxValue cannot be sent through this operation.
    ''' </summary>
    Public Function Obtiene_Estado_Bitacora_Local_Linea(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Integer) As String Implements IWCFFacturacion.Obtiene_Estado_Bitacora_Local_Linea
        Return New WELVAVEX.ControlBussness.TFacturacion().Obtiene_Estado_Bitacora_Local_Linea(pConexion, pEmp_Id, pTipoDoc_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
    ''' <summary>
    ''' Keyed by company, pAutorizador_Id, pServicio_Id and branch; the DataTable is returned as
    ''' built by the business layer.
    ''' </summary>
    Public Function Obtiene_Datos_ServExterno_Bitacora_Local(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer, pServicio_Id As Integer, pSuc_Id As Integer) As DataTable Implements IWCFFacturacion.Obtiene_Datos_ServExterno_Bitacora_Local
        Return New WELVAVEX.ControlBussness.TFacturacion().Obtiene_Datos_ServExterno_Bitacora_Local(pConexion, pEmp_Id, pAutorizador_Id, pServicio_Id, pSuc_Id)
    End Function

    ''' <summary>
    ''' Same four-part key as Factura_ListKey but forwarded to Factura_ListKey_Union.
    ''' </summary>
    Public Function Factura_ListKey_Union(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As WELVAVEX.AccesoTablas.TRegFactura Implements IWCFFacturacion.Factura_ListKey_Union
        Return New WELVAVEX.ControlBussness.TFacturacion().Factura_ListKey_Union(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
    ''' <summary>
    ''' Same key again, returning a DataSet instead of a TRegFactura.
    ''' </summary>
    Public Function Factura_ListKey_OnLine(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataSet Implements IWCFFacturacion.Factura_ListKey_OnLine
        Return New WELVAVEX.ControlBussness.TFacturacion().Factura_ListKey_OnLine(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
    ''' <summary>
    ''' pFactura_Id is Integer, as in Obtiene_Estado_Bitacora_Local_Linea, limiting the range of
    ''' invoice numbers accepted.
    ''' </summary>
    Public Function Factura_ServExterno_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Integer) As DataSet Implements IWCFFacturacion.Factura_ServExterno_ListKey
        Return New WELVAVEX.ControlBussness.TFacturacion().Factura_ServExterno_ListKey(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
    ''' <summary>
    ''' Now is the local time of the machine hosting this service, read without any connection
    ''' string, so it need not match the database clock returned by Obtiene_FechaServer.
    ''' </summary>
    Public Function Factura_Fecha_Server() As Date Implements IWCFFacturacion.Factura_Fecha_Server
        Return Now
    End Function
    ''' <summary>
    ''' Keyed by an Integer pFactura_ServExterno rather than an invoice number; the Boolean comes
    ''' straight from the business layer.
    ''' </summary>
    Public Function Actualiza_Factura_ServExterno_OnLine(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_ServExterno As Integer) As Boolean Implements IWCFFacturacion.Actualiza_Factura_ServExterno_OnLine
        Return New WELVAVEX.ControlBussness.TFacturacion().Actualiza_Factura_ServExterno_OnLine(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pFactura_ServExterno)
    End Function
    ''' <summary>
    ''' Same key as Actualiza_Factura_ServExterno_OnLine, returning print data as a DataSet.
    ''' </summary>
    Public Function Factura_ServExterno_Impresion(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_ServExterno As Integer) As DataSet Implements IWCFFacturacion.Factura_ServExterno_Impresion
        Return New WELVAVEX.ControlBussness.TFacturacion().Factura_ServExterno_Impresion(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pFactura_ServExterno)
    End Function
    ''' <summary>
    ''' pFechaDesde and pFechaHasta bound the search as Date values, while pNumero and
    ''' pFiltroBusqueda are free strings; this layer checks neither the range order nor the filter
    ''' text.
    ''' </summary>
    Public Function Obtiene_Transacciones_ServicioExterno(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pFechaDesde As Date, pFechaHasta As Date, pNumero As String, pFiltroBusqueda As String, pAutorizador_Id As Integer) As DataTable Implements IWCFFacturacion.Obtiene_Transacciones_ServicioExterno
        Return New WELVAVEX.ControlBussness.TFacturacion().Obtiene_Transacciones_ServicioExterno(pConexion, pEmp_Id, pTipoDoc_Id, pSuc_Id, pFechaDesde, pFechaHasta, pNumero, pFiltroBusqueda, pAutorizador_Id)
    End Function
    ''' <summary>
    ''' One of several print operations with the same six-part key (company, document type, branch,
    ''' register, invoice); each routes to its own business method.
    ''' </summary>
    Public Function Imprimir_ServicioExterno_Alo(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataTable Implements IWCFFacturacion.Imprimir_ServicioExterno_Alo
        Return New WELVAVEX.ControlBussness.TFacturacion().Imprimir_ServicioExterno_Alo(pConexion, pEmp_Id, pTipoDoc_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
    ''' <summary>
    ''' Adds pReimpresion, so the business layer can tell a first print from a reprint; the other
    ''' print variants have no such flag.
    ''' </summary>
    Public Function Imprimir_ServicioExterno_BN(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long, pReimpresion As Boolean) As DataTable Implements IWCFFacturacion.Imprimir_ServicioExterno_BN
        Return New WELVAVEX.ControlBussness.TFacturacion().Imprimir_ServicioExterno_BN(pConexion, pEmp_Id, pTipoDoc_Id, pSuc_Id, pCaja_Id, pFactura_Id, pReimpresion)
    End Function
    ''' <summary>
    ''' Same key and DataTable return as Imprimir_ServicioExterno_Alo, routed to the TeleDolar
    ''' method.
    ''' </summary>
    Public Function Imprimir_ServicioExterno_TeleDolar(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataTable Implements IWCFFacturacion.Imprimir_ServicioExterno_TeleDolar
        Return New WELVAVEX.ControlBussness.TFacturacion().Imprimir_ServicioExterno_TeleDolar(pConexion, pEmp_Id, pTipoDoc_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
    ''' <summary>
    ''' Same key and DataTable return, routed to Imprimir_ServicioExterno_Local.
    ''' </summary>
    Public Function Imprimir_ServicioExterno_Local(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataTable Implements IWCFFacturacion.Imprimir_ServicioExterno_Local
        Return New WELVAVEX.ControlBussness.TFacturacion().Imprimir_ServicioExterno_Local(pConexion, pEmp_Id, pTipoDoc_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
    ''' <summary>
    ''' Four-part key like Factura_ListKey, returning a DataSet for the return flow.
    ''' </summary>
    Public Function Factura_ListKey_Devolucion(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataSet Implements IWCFFacturacion.Factura_ListKey_Devolucion
        Return New WELVAVEX.ControlBussness.TFacturacion().Factura_ListKey_Devolucion(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
    ''' <summary>
    ''' Returns an Integer count from the business layer, scoped by register closing (pCierre_Id),
    ''' operation and pFecha as well as the document key.
    ''' </summary>
    Public Function Obtiene_Transacciones_EnLinea_SinAnular(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pCierre_Id As Integer, pOperacion_Id As Integer, pFecha As DateTime) As Integer Implements IWCFFacturacion.Obtiene_Transacciones_EnLinea_SinAnular
        Return New WELVAVEX.ControlBussness.TFacturacion().Obtiene_Transacciones_EnLinea_SinAnular(pConexion, pEmp_Id, pTipoDoc_Id, pSuc_Id, pCaja_Id, pCierre_Id, pOperacion_Id, pFecha)
    End Function
    ''' <summary>
    ''' Here the contract order already matches the business call (Emp, TipoDoc, Suc), so no
    ''' reordering happens.
    ''' </summary>
    Public Function Factura_ConsultarDetalle(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As AccesoTablas.TRegFactura Implements IWCFFacturacion.Factura_ConsultarDetalle
        Return New WELVAVEX.ControlBussness.TFacturacion().Factura_ConsultarDetalle(pConexion, pEmp_Id, pTipoDoc_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
    ''' <summary>
    ''' Returns a DataTable; the caller decides from its rows whether the invoice has a return.
    ''' </summary>
    Public Function Verificar_FacturaTieneDevolucion(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataTable Implements IWCFFacturacion.Verificar_FacturaTieneDevolucion
        Return New WELVAVEX.ControlBussness.TFacturacion().Verificar_FacturaTieneDevolucion(pConexion, pEmp_Id, pTipoDoc_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
    ''' <summary>
    ''' Same key and return type as Verificar_FacturaTieneDevolucion, routed to the recognition-note
    ''' variant.
    ''' </summary>
    Public Function Verificar_FacturaTieneDevolucionNotaReconocimiento(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataTable Implements IWCFFacturacion.Verificar_FacturaTieneDevolucionNotaReconocimiento
        Return New WELVAVEX.ControlBussness.TFacturacion().Verificar_FacturaTieneDevolucionNotaReconocimiento(pConexion, pEmp_Id, pTipoDoc_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
    ''' <summary>
    ''' Returns the card payments of one document as a DataSet keyed by the six-part document key.
    ''' </summary>
    Public Function Obtiene_FormasPago_Tarjeta(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataSet Implements IWCFFacturacion.Obtiene_FormasPago_Tarjeta
        Return New WELVAVEX.ControlBussness.TFacturacion().Obtiene_FormasPago_Tarjeta(pConexion, pEmp_Id, pTipoDoc_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
    ''' <summary>
    ''' Identifies the payment to cancel by pTipo_Id and the pPago_Aprovacion string on top of the
    ''' document key; the String reply is relayed as is.
    ''' </summary>
    Public Function Anulacion_FormaPago_Tarjeta(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long, pTipo_Id As Integer, pPago_Aprovacion As String) As String Implements IWCFFacturacion.Anulacion_FormaPago_Tarjeta
        Return New WELVAVEX.ControlBussness.TFacturacion().Anulacion_FormaPago_Tarjeta(pConexion, pEmp_Id, pTipoDoc_Id, pSuc_Id, pCaja_Id, pFactura_Id, pTipo_Id, pPago_Aprovacion)
    End Function
    ''' <summary>
    ''' Passes the DataSet pDs with pUsuario_Id (Integer) to Factura_Relacion_Express.
    ''' </summary>
    Public Function Factura_Relacion_Express(pConexion As String, pDs As DataSet, pUsuario_Id As Integer) As String Implements IWCFFacturacion.Factura_Relacion_Express
        Return New WELVAVEX.ControlBussness.TFacturacion().Factura_Relacion_Express(pConexion, pDs, pUsuario_Id)
    End Function
    ''' <summary>
    ''' Returns a TRegApartado keyed by company, branch, register and number.
    ''' </summary>
    Public Function Apartado_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As WELVAVEX.AccesoTablas.TRegApartado Implements IWCFFacturacion.Apartado_ListKey
        Return New WELVAVEX.ControlBussness.TFacturacion().Apartado_ListKey(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
    ''' <summary>
    ''' DataSet insert for a layaway, with the String reply returned unchanged.
    ''' </summary>
    Public Function Apartado_Insert(pConexion As String, pDatos As DataSet) As String Implements IWCFFacturacion.Apartado_Insert
        Return New WELVAVEX.ControlBussness.TFacturacion().Apartado_Insert(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' pEsModuloPV is passed through, letting the business layer treat calls from the point-of-sale
    ''' module differently.
    ''' </summary>
    Public Function Apartado_Update_Vence(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long, pEsModuloPV As Boolean) As String Implements IWCFFacturacion.Apartado_Update_Vence
        Return New WELVAVEX.ControlBussness.TFacturacion().Apartado_Update_Vence(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pFactura_Id, pEsModuloPV)
    End Function
    ''' <summary>
    ''' Takes only the connection string, so the set of expired layaways is decided entirely by the
    ''' business layer; the DataTable needs a TableName for WCF to serialize it.
    ''' </summary>
    Public Function Apartado_List_Vencidos(pConexion As String) As DataTable Implements IWCFFacturacion.Apartado_List_Vencidos
        Return New WELVAVEX.ControlBussness.TFacturacion().Apartado_List_Vencidos(pConexion)
    End Function
    ''' <summary>
    ''' DataSet insert for a receipt, relayed to Recibo_Insert.
    ''' </summary>
    Public Function Recibo_Insert(pConexion As String, pDatos As DataSet) As String Implements IWCFFacturacion.Recibo_Insert
        Return New WELVAVEX.ControlBussness.TFacturacion().Recibo_Insert(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' pTipoDocumento comes last in both the contract and the forward, so no reordering is
    ''' involved.
    ''' </summary>
    Public Function Recibo_Reimprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long, pTipoDocumento As Integer) As WELVAVEX.AccesoTablas.TRegFactura Implements IWCFFacturacion.Recibo_Reimprimir
        Return New WELVAVEX.ControlBussness.TFacturacion().Recibo_Reimprimir(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pFactura_Id, pTipoDocumento)
    End Function
    ''' <summary>
    ''' Same argument shape as Recibo_Reimprimir, forwarded to Apartado_Reimprimir.
    ''' </summary>
    Public Function Apartado_Reimprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long, pTipoDocumento As Integer) As WELVAVEX.AccesoTablas.TRegFactura Implements IWCFFacturacion.Apartado_Reimprimir
        Return New WELVAVEX.ControlBussness.TFacturacion().Apartado_Reimprimir(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pFactura_Id, pTipoDocumento)
    End Function
    ''' <summary>
    ''' Maps to Buscar_Apartado; pTipo_Filtro and pFiltro are free strings, so which filter applies
    ''' is chosen in the business layer.
    ''' </summary>
    Public Function Apartado_Buscar_x_Filtros(pConexion As String, pEmp_Id As Integer, pCadena_Id As Integer, pSuc_Id As Integer, pTipo_Filtro As String, pFiltro As String) As DataSet Implements IWCFFacturacion.Apartado_Buscar_x_Filtros
        Return New WELVAVEX.ControlBussness.TFacturacion().Buscar_Apartado(pConexion, pEmp_Id, pCadena_Id, pSuc_Id, pTipo_Filtro, pFiltro)
    End Function
    ''' <summary>
    ''' The contract spells the operation Aparatado_anular but it calls Apartado_Anular; pUsuario is
    ''' a Long and pDatos carries extra data alongside the document key.
    ''' </summary>
    Public Function Aparatado_anular(pConexion As String, pEmp_Id As Integer, pTipo_doc_id As Integer, pSuc_Id As Integer, pCaja_id As Integer, pFactura_id As Long, pUsuario As Long, pDatos As DataSet) As String Implements IWCFFacturacion.Aparatado_anular
        Return New WELVAVEX.ControlBussness.TFacturacion().Apartado_Anular(pConexion, pEmp_Id, pTipo_doc_id, pSuc_Id, pCaja_id, pFactura_id, pUsuario, pDatos)
    End Function
    ''' <summary>
    ''' Same swap as the other Factura_Detalle_List operations: pTipoDoc_Id is forwarded before
    ''' pSuc_Id.
    ''' </summary>
    Public Function Factura_Detalle_List_ApartadoEncabezado(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pTipoDoc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataSet Implements IWCFFacturacion.Factura_Detalle_List_ApartadoEncabezado
        Return New WELVAVEX.ControlBussness.TFacturacion().Factura_Detalle_List_ApartadoEncabezado(pConexion, pEmp_Id, pTipoDoc_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
    ''' <summary>
    ''' Returns a DataTable for a document; the caller reads the rows to learn whether a layaway is
    ''' queued.
    ''' </summary>
    Public Function Verificar_FactTieneApartadoEnCola(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataTable Implements IWCFFacturacion.Verificar_FactTieneApartadoEnCola
        Return New WELVAVEX.ControlBussness.TFacturacion().Verificar_FactTieneApartadoEnCola(pConexion, pEmp_Id, pTipoDoc_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
    ''' <summary>
    ''' Returns the layaway's articles as a DataSet using the four-part key.
    ''' </summary>
    Public Function Apartado_Obtiene_Articulos(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataSet Implements IWCFFacturacion.Apartado_Obtiene_Articulos
        Return New WELVAVEX.ControlBussness.TFacturacion().Apartado_Obtiene_Articulos(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
    ''' <summary>
    ''' Returns the payments recorded against a layaway as a DataTable.
    ''' </summary>
    Public Function Recibo_ListaAbono(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataTable Implements IWCFFacturacion.Recibo_ListaAbono
        Return New WELVAVEX.ControlBussness.TFacturacion().Recibo_ListaAbono(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function
    ''' <summary>
    ''' Returns a TRegArticulo for one article in a company, branch and warehouse.
    ''' </summary>
    Public Function BuscarArticulo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pArt_id As String) As WELVAVEX.AccesoTablas.TRegArticulo Implements IWCFFacturacion.BuscarArticulo
        Return New WELVAVEX.ControlBussness.TFacturacion().BuscarArticulo(pConexion, pEmp_id, pSuc_id, pBod_id, pArt_id)
    End Function
    ''' <summary>
    ''' Tipo_Busqueda, unlike its neighbours, has no p prefix; it is an Integer selector that the
    ''' business layer interprets.
    ''' </summary>
    Public Function BuscarArticulo_OtrasSucursales(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pArticulo_Id As String, Tipo_Busqueda As Integer) As DataSet Implements IWCFFacturacion.BuscarArticulo_OtrasSucursales
        Return New WELVAVEX.ControlBussness.TFacturacion().BuscarArticulo_OtrasSucursales(pConexion, pEmp_Id, pSuc_Id, pArticulo_Id, Tipo_Busqueda)
    End Function
    ''' <summary>
    ''' Looks up an article by company, branch and article key for location relations.
    ''' </summary>
    Public Function BuscarArticulo_X_Relacion_Ubicacion(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pArticulo_Id As String) As DataSet Implements IWCFFacturacion.BuscarArticulo_X_Relacion_Ubicacion
        Return New WELVAVEX.ControlBussness.TFacturacion().BuscarArticulo_X_Relacion_Ubicacion(pConexion, pEmp_Id, pSuc_Id, pArticulo_Id)
    End Function
    ''' <summary>
    ''' Returns the article's discounts as a TRegFacturaDescuento, taking the same payment inputs as
    ''' Determinar_Articulo but no quantity.
    ''' </summary>
    Public Function Obtiene_Descuentos_Articulo(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pArticulo_Id As String, pCliente_Id As Integer, pForma_Pago_Descuento As Integer, pForma_Pago_Tarjeta_Id As Integer) As WELVAVEX.AccesoTablas.TRegFacturaDescuento Implements IWCFFacturacion.Obtiene_Descuentos_Articulo
        Return New WELVAVEX.ControlBussness.TFacturacion().Obtiene_Descuentos_Articulo(pConexion, pEmp_Id, pSuc_Id, pArticulo_Id, pCliente_Id, pForma_Pago_Descuento, pForma_Pago_Tarjeta_Id)
    End Function
    ''' <summary>
    ''' Returns a TRegOperacionSucursal for the branch, keyed only by company and branch.
    ''' </summary>
    Public Function OperacionSucursal_Abierta(pConexion As String, pEmpID As Integer, pSucID As Integer) As WELVAVEX.AccesoTablas.TRegOperacionSucursal Implements IWCFFacturacion.OperacionSucursal_Abierta
        Return New WELVAVEX.ControlBussness.TFacturacion().OperacionSucursal_Abierta(pConexion, pEmpID, pSucID)
    End Function
    ''' <summary>
    ''' The whole closing record goes in as TRegCajaCierre; the String reply is returned as is.
    ''' </summary>
    Public Function OperacionCaja_Insertar(pConexion As String, pCajaCierre As AccesoTablas.TRegCajaCierre) As String Implements IWCFFacturacion.OperacionCaja_Insertar
        Return New WELVAVEX.ControlBussness.TFacturacion().OperacionCaja_Insertar(pConexion, pCajaCierre)
    End Function
    ''' <summary>
    ''' pTipo_Busqueda is a Boolean that picks the search mode in the business layer, together with
    ''' the date range and closing id.
    ''' </summary>
    Public Function ObtenerCierres_Caja(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_Id As Integer, pCierre_Id As Integer, pFecg_Desde As Date, pFech_Hasta As Date, pTipo_Busqueda As Boolean) As DataSet Implements IWCFFacturacion.ObtenerCierres_Caja
        Return New WELVAVEX.ControlBussness.TFacturacion().ObtenerCierres_Caja(pConexion, pEmp_id, pSuc_id, pCaja_Id, pCierre_Id, pFecg_Desde, pFech_Hasta, pTipo_Busqueda)
    End Function
    ''' <summary>
    ''' Reads one register closing as TRegCajaCierre by company, branch, register and closing id.
    ''' </summary>
    Public Function OperacionCaja_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pCierre_id As Integer) As AccesoTablas.TRegCajaCierre Implements IWCFFacturacion.OperacionCaja_ListKey
        Return New WELVAVEX.ControlBussness.TFacturacion().OperacionCaja_ListKey(pConexion, pEmp_id, pSuc_id, pCaja_id, pCierre_id)
    End Function
    ''' <summary>
    ''' Returns a Boolean from the business layer for closing the register described by pCajaCierre.
    ''' </summary>
    Public Function OperacionCaja_Cerrar(pConexion As String, pCajaCierre As AccesoTablas.TRegCajaCierre) As Boolean Implements IWCFFacturacion.OperacionCaja_Cerrar
        Return New WELVAVEX.ControlBussness.TFacturacion().OperacionCaja_Cerrar(pConexion, pCajaCierre)
    End Function
    ''' <summary>
    ''' Takes a TRegCajaRetiro record for a cash withdrawal and relays the String reply.
    ''' </summary>
    Public Function OperacionCaja_Retiro(pConexion As String, pDatos As AccesoTablas.TRegCajaRetiro) As String Implements IWCFFacturacion.OperacionCaja_Retiro
        Return New WELVAVEX.ControlBussness.TFacturacion().OperacionCaja_Retiro(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Writes a log record for a register closing and returns the business layer's Boolean.
    ''' </summary>
    Public Function Insertar_Caja_Cierre_Bitacora(pConexion As String, pCajaCierre As AccesoTablas.TRegCajaCierre) As Boolean Implements IWCFFacturacion.Insertar_Caja_Cierre_Bitacora
        Return New WELVAVEX.ControlBussness.TFacturacion().Insertar_Caja_Cierre_Bitacora(pConexion, pCajaCierre)
    End Function
    ''' <summary>
    ''' Sends the closing record to OperacionCaja_ActEstado; any state change is made there.
    ''' </summary>
    Public Function OperacionCaja_ActEstado(pConexion As String, pCajaCierre As AccesoTablas.TRegCajaCierre) As String Implements IWCFFacturacion.OperacionCaja_ActEstado
        Return New WELVAVEX.ControlBussness.TFacturacion().OperacionCaja_ActEstado(pConexion, pCajaCierre)
    End Function
    ''' <summary>
    ''' pCadenaID joins the usual company, branch, register and closing keys.
    ''' </summary>
    Public Function obtenerDocumentosDeCierre(pConexion As String, pEmp_id As Integer, pCadenaID As Integer, pSuc_id As Integer, pCaja_Id As Integer, pCierre_id As Integer) As DataSet Implements IWCFFacturacion.obtenerDocumentosDeCierre
        Return New WELVAVEX.ControlBussness.TFacturacion().obtenerDocumentosDeCierre(pConexion, pEmp_id, pCadenaID, pSuc_id, pCaja_Id, pCierre_id)
    End Function
    ''' <summary>
    ''' ParamFilter listing of register withdrawals.
    ''' </summary>
    Public Function RetiroCaja_List(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFFacturacion.RetiroCaja_List
        Return New WELVAVEX.ControlBussness.TFacturacion().RetiroCaja_List(pConexion, pParam)
    End Function
    ''' <summary>
    ''' Adds pRetiro_id to the closing key to pick one withdrawal.
    ''' </summary>
    Public Function RetiroCaja_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pCierre_id As Integer, pRetiro_id As Integer) As AccesoTablas.TRegCajaRetiro Implements IWCFFacturacion.RetiroCaja_ListKey
        Return New WELVAVEX.ControlBussness.TFacturacion().RetiroCaja_ListKey(pConexion, pEmp_id, pSuc_id, pCaja_id, pCierre_id, pRetiro_id)
    End Function
    ''' <summary>
    ''' pFaltante and pFaltante_Permitido are Doubles passed with the closing record; any comparison
    ''' between them happens in the business layer.
    ''' </summary>
    Public Function OperacionCaja_Almacenar_Caja_Faltante(pConexion As String, pCajaCierre As AccesoTablas.TRegCajaCierre, pFaltante As Double, pFaltante_Permitido As Double) As String Implements IWCFFacturacion.OperacionCaja_Almacenar_Caja_Faltante
        Return New WELVAVEX.ControlBussness.TFacturacion().OperacionCaja_Almacenar_Caja_Faltante(pConexion, pCajaCierre, pFaltante, pFaltante_Permitido)
    End Function
    ''' <summary>
    ''' Validation of a withdrawal record; the String reply is returned unchanged.
    ''' </summary>
    Public Function OperacionCaja_Validar_Retiro_Diversificado(pConexion As String, pDatos As AccesoTablas.TRegCajaRetiro) As String Implements IWCFFacturacion.OperacionCaja_Validar_Retiro_Diversificado
        Return New WELVAVEX.ControlBussness.TFacturacion().OperacionCaja_Validar_Retiro_Diversificado(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Same inputs as obtenerDocumentosDeCierre, routed to the _X variant.
    ''' </summary>
    Public Function obtenerDocumentosDeCierre_X(pConexion As String, pEmp_id As Integer, pCadenaID As Integer, pSuc_id As Integer, pCaja_Id As Integer, pCierre_id As Integer) As DataSet Implements IWCFFacturacion.obtenerDocumentosDeCierre_X
        Return New WELVAVEX.ControlBussness.TFacturacion().obtenerDocumentosDeCierre_X(pConexion, pEmp_id, pCadenaID, pSuc_id, pCaja_Id, pCierre_id)
    End Function
    ''' <summary>
    ''' Returns a DataSet for a Z closing by company, branch, register and closing id.
    ''' </summary>
    Public Function OperacionCajaCierreZ_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pCierre_id As Integer) As DataSet Implements IWCFFacturacion.OperacionCajaCierreZ_ListKey
        Return New WELVAVEX.ControlBussness.TFacturacion().OperacionCajaCierreZ_ListKey(pConexion, pEmp_id, pSuc_id, pCaja_id, pCierre_id)
    End Function
    ''' <summary>
    ''' Same key as OperacionCajaCierreZ_ListKey, routed to the monthly variant.
    ''' </summary>
    Public Function OperacionCajaCierreZMensual_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pCierre_id As Integer) As DataSet Implements IWCFFacturacion.OperacionCajaCierreZMensual_ListKey
        Return New WELVAVEX.ControlBussness.TFacturacion().OperacionCajaCierreZMensual_ListKey(pConexion, pEmp_id, pSuc_id, pCaja_id, pCierre_id)
    End Function
    ''' <summary>
    ''' Closes a Z period for the date pFechaCierre on behalf of pUsuario_id.
    ''' </summary>
    Public Function OperacionCaja_Cerrar_CierreZ(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_Id As Integer, pUsuario_id As Integer, pFechaCierre As Date) As String Implements IWCFFacturacion.OperacionCaja_Cerrar_CierreZ
        Return New WELVAVEX.ControlBussness.TFacturacion().OperacionCaja_Cerrar_CierreZ(pConexion, pEmp_id, pSuc_id, pCaja_Id, pUsuario_id, pFechaCierre)
    End Function
    ''' <summary>
    ''' Receives the closings to check as a DataSet.
    ''' </summary>
    Public Function OperacionCaja_Validar_Cierres(pConexion As String, pDatos As DataSet) As String Implements IWCFFacturacion.OperacionCaja_Validar_Cierres
        Return New WELVAVEX.ControlBussness.TFacturacion().OperacionCaja_Validar_Cierres(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' The monthly close is chosen by pAnio and pMes as separate Integers; no date is built or
    ''' range-checked here.
    ''' </summary>
    Public Function OperacionCaja_Cerrar_CierreZMensual(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_Id As Integer, pUsuario_id As Integer, pAnio As Integer, pMes As Integer) As String Implements IWCFFacturacion.OperacionCaja_Cerrar_CierreZMensual
        Return New WELVAVEX.ControlBussness.TFacturacion().OperacionCaja_Cerrar_CierreZMensual(pConexion, pEmp_id, pSuc_id, pCaja_Id, pUsuario_id, pAnio, pMes)
    End Function
    ''' <summary>
    ''' Monthly card totals as a DataSet for a closing key.
    ''' </summary>
    Public Function OperacionCajaCierreZMensual_Tarjeta(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pCierre_id As Integer) As DataSet Implements IWCFFacturacion.OperacionCajaCierreZMensual_Tarjeta
        Return New WELVAVEX.ControlBussness.TFacturacion().OperacionCajaCierreZMensual_Tarjeta(pConexion, pEmp_id, pSuc_id, pCaja_id, pCierre_id)
    End Function
    ''' <summary>
    ''' Monthly bank totals with the same key as the card variant.
    ''' </summary>
    Public Function OperacionCajaCierreZMensual_Banco(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pCierre_id As Integer) As DataSet Implements IWCFFacturacion.OperacionCajaCierreZMensual_Banco
        Return New WELVAVEX.ControlBussness.TFacturacion().OperacionCajaCierreZMensual_Banco(pConexion, pEmp_id, pSuc_id, pCaja_id, pCierre_id)
    End Function
    ''' <summary>
    ''' Boolean answer for whether the register has a pending Z closing.
    ''' </summary>
    Public Function OperacionCaja_PendienteCierreZ(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_Id As Integer) As Boolean Implements IWCFFacturacion.OperacionCaja_PendienteCierreZ
        Return New WELVAVEX.ControlBussness.TFacturacion().OperacionCaja_PendienteCierreZ(pConexion, pEmp_id, pSuc_id, pCaja_Id)
    End Function
    ''' <summary>
    ''' Returns a single Date chosen by the business layer from the ParamFilter.
    ''' </summary>
    Public Function OperacionCaja_ObtenerMinimaFechaAperturaCierres(pConexion As String, pParam As AccesoTablas.ParamFilter) As Date Implements IWCFFacturacion.OperacionCaja_ObtenerMinimaFechaAperturaCierres
        Return New WELVAVEX.ControlBussness.TFacturacion().OperacionCaja_ObtenerMinimaFechaAperturaCierres(pConexion, pParam)
    End Function
    ''' <summary>
    ''' Checks a card by the string pMonederoTarj_id along with company, branch, register and user.
    ''' </summary>
    Public Function Monedero_Tarjeta_Verificar(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pUser_id As Integer, pMonederoTarj_id As String) As WELVAVEX.AccesoTablas.TRegMonederoTarjeta Implements IWCFFacturacion.Monedero_Tarjeta_Verificar
        Return New WELVAVEX.ControlBussness.TFacturacion().Monedero_Tarjeta_Verificar(pConexion, pEmp_id, pSuc_id, pCaja_id, pUser_id, pMonederoTarj_id)
    End Function
    ''' <summary>
    ''' Same inputs and return as Monedero_Tarjeta_Verificar, routed to the variant used by the
    ''' payment screen.
    ''' </summary>
    Public Function Monedero_Tarjeta_VerificarPantallaFP(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pUser_id As Integer, pMonederoTarj_id As String) As WELVAVEX.AccesoTablas.TRegMonederoTarjeta Implements IWCFFacturacion.Monedero_Tarjeta_VerificarPantallaFP
        Return New WELVAVEX.ControlBussness.TFacturacion().Monedero_Tarjeta_VerificarPantallaFP(pConexion, pEmp_id, pSuc_id, pCaja_id, pUser_id, pMonederoTarj_id)
    End Function
    ''' <summary>
    ''' Keyed only by company and card id, so the accumulated amount spans all branches and
    ''' registers.
    ''' </summary>
    Public Function Monedero_Tarjeta_Obtiene_MontoAcumulado_24Horas(pConexion As String, pEmp_Id As Integer, pMonederoTarj_Id As String) As DataSet Implements IWCFFacturacion.Monedero_Tarjeta_Obtiene_MontoAcumulado_24Horas
        Return New WELVAVEX.ControlBussness.TFacturacion().Monedero_Tarjeta_Obtiene_MontoAcumulado_24Horas(pConexion, pEmp_Id, pMonederoTarj_Id)
    End Function
    ''' <summary>
    ''' Boolean answer keyed by company and card id.
    ''' </summary>
    Public Function Monedero_Tarjeta_Verificar_MonederoTieneMov(pConexion As String, pEmp_Id As Integer, pMonederoTarj_Id As String) As Boolean Implements IWCFFacturacion.Monedero_Tarjeta_Verificar_MonederoTieneMov
        Return New WELVAVEX.ControlBussness.TFacturacion().Monedero_Tarjeta_Verificar_MonederoTieneMov(pConexion, pEmp_Id, pMonederoTarj_Id)
    End Function
    ''' <summary>
    ''' Inserts a TRegBarra_Opcion record; the String reply is returned unchanged.
    ''' </summary>
    Public Function PV_Barra_Opcion_Insert(pConexion As String, pDatos As AccesoTablas.TRegBarra_Opcion) As String Implements IWCFFacturacion.PV_Barra_Opcion_Insert
        Return New WELVAVEX.ControlBussness.TFacturacion().PV_Barra_Opcion_Insert(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Same record type as the insert, routed to the update.
    ''' </summary>
    Public Function PV_Barra_Opcion_Update(pConexion As String, pDatos As AccesoTablas.TRegBarra_Opcion) As String Implements IWCFFacturacion.PV_Barra_Opcion_Update
        Return New WELVAVEX.ControlBussness.TFacturacion().PV_Barra_Opcion_Update(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Deletes by pNombre alone, so the option name acts as the key.
    ''' </summary>
    Public Function PV_Barra_Opcion_Delete(pConexion As String, pNombre As String) As String Implements IWCFFacturacion.PV_Barra_Opcion_Delete
        Return New WELVAVEX.ControlBussness.TFacturacion().PV_Barra_Opcion_Delete(pConexion, pNombre)
    End Function
    ''' <summary>
    ''' Reads one option by pNombre.
    ''' </summary>
    Public Function PV_Barra_Opcion_ListKey(pConexion As String, pNombre As String) As AccesoTablas.TRegBarra_Opcion Implements IWCFFacturacion.PV_Barra_Opcion_ListKey
        Return New WELVAVEX.ControlBussness.TFacturacion().PV_Barra_Opcion_ListKey(pConexion, pNombre)
    End Function
    ''' <summary>
    ''' ParamFilter listing of options.
    ''' </summary>
    Public Function PV_Barra_Opcion_List(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFFacturacion.PV_Barra_Opcion_List
        Return New WELVAVEX.ControlBussness.TFacturacion().PV_Barra_Opcion_List(pConexion, pParam)
    End Function
    ''' <summary>
    ''' Lists the options depending on pNombre.
    ''' </summary>
    Public Function PV_Barra_Opcion_ListaDependencia(pConexion As String, pNombre As String) As DataSet Implements IWCFFacturacion.PV_Barra_Opcion_ListaDependencia
        Return New WELVAVEX.ControlBussness.TFacturacion().PV_Barra_Opcion_ListaDependencia(pConexion, pNombre)
    End Function
    ''' <summary>
    ''' Reorders pNombre under pPadre according to the pAccion string, interpreted by the business
    ''' layer.
    ''' </summary>
    Public Function PV_Barra_Opcion_OrdenarDependencia(pConexion As String, pPadre As String, pNombre As String, pAccion As String) As String Implements IWCFFacturacion.PV_Barra_Opcion_OrdenarDependencia
        Return New WELVAVEX.ControlBussness.TFacturacion().PV_Barra_Opcion_OrdenarDependencia(pConexion, pPadre, pNombre, pAccion)
    End Function
    ''' <summary>
    ''' Same arguments as PV_Barra_Opcion_OrdenarDependencia, routed to the preventa variant.
    ''' </summary>
    Public Function PV_Preventa_Barra_Opcion_OrdenarDependencia(pConexion As String, pPadre As String, pNombre As String, pAccion As String) As String Implements IWCFFacturacion.PV_Preventa_Barra_Opcion_OrdenarDependencia
        Return New WELVAVEX.ControlBussness.TFacturacion().PV_Preventa_Barra_Opcion_OrdenarDependencia(pConexion, pPadre, pNombre, pAccion)
    End Function
    ''' <summary>
    ''' Same as PV_Barra_Opcion_ListaDependencia but for the preventa bar.
    ''' </summary>
    Public Function PV_Preventa_Barra_Opcion_ListaDependencia(pConexion As String, pNombre As String) As DataSet Implements IWCFFacturacion.PV_Preventa_Barra_Opcion_ListaDependencia
        Return New WELVAVEX.ControlBussness.TFacturacion().PV_Preventa_Barra_Opcion_ListaDependencia(pConexion, pNombre)
    End Function
    ''' <summary>
    ''' Inserts a TRegsckTarjeta_Autorizada record.
    ''' </summary>
    Public Function sckTarjeta_Insert(pConexion As String, pDatos As AccesoTablas.TRegsckTarjeta_Autorizada) As String Implements IWCFFacturacion.sckTarjeta_Insert
        Return New WELVAVEX.ControlBussness.TFacturacion().sckTarjeta_Insert(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Updates the same record type.
    ''' </summary>
    Public Function sckTarjeta_Update(pConexion As String, pDatos As AccesoTablas.TRegsckTarjeta_Autorizada) As String Implements IWCFFacturacion.sckTarjeta_Update
        Return New WELVAVEX.ControlBussness.TFacturacion().sckTarjeta_Update(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Changes the state of a TRegsckTarjeta_Autorizada record.
    ''' </summary>
    Public Function sckTarjeta_Modifica_Estado(pConexion As String, pDatos As AccesoTablas.TRegsckTarjeta_Autorizada) As String Implements IWCFFacturacion.sckTarjeta_Modifica_Estado
        Return New WELVAVEX.ControlBussness.TFacturacion().sckTarjeta_Modifica_Estado(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Maps to sckListaVoucher; pFechaDesde and pFechaHasta are Strings here, so their format is
    ''' parsed, if at all, in the business layer.
    ''' </summary>
    Public Function sckVouchers_Lista(pConexion As String, pEmp_Id As Integer, pSucursal As Integer, pCaja_Id As Integer, pBusqueda As Integer, pFactura As Integer, pReferencia As String, pFechaDesde As String, pFechaHasta As String) As DataSet Implements IWCFFacturacion.sckVouchers_Lista
        Return New WELVAVEX.ControlBussness.TFacturacion().sckListaVoucher(pConexion, pEmp_Id, pSucursal, pCaja_Id, pBusqueda, pFactura, pReferencia, pFechaDesde, pFechaHasta)
    End Function
    ''' <summary>
    ''' Goes to TInventario rather than TFacturacion, while still sharing this service's contract.
    ''' </summary>
    Public Function INV_Cola_Picking_Insert(pConexion As String, pDatos As AccesoTablas.TRegCola_Picking) As String Implements IWCFFacturacion.INV_Cola_Picking_Insert
        Return New WELVAVEX.ControlBussness.TInventario().INV_Cola_Picking_Insert(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Maps to CajaCierreAutorizadorCierre_Insert, without the underscores of the contract name.
    ''' </summary>
    Public Function Caja_Cierre_Autorizador_Cierre_Insert(pConexion As String, pDatos As AccesoTablas.TRegCajaCierreAutorizadorCierre) As String Implements IWCFFacturacion.Caja_Cierre_Autorizador_Cierre_Insert
        Return New WELVAVEX.ControlBussness.TFacturacion().CajaCierreAutorizadorCierre_Insert(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Maps to CajaCierreAutorizadorCierre_Update.
    ''' </summary>
    Public Function Caja_Cierre_Autorizador_Cierre_Update(pConexion As String, pDatos As AccesoTablas.TRegCajaCierreAutorizadorCierre) As String Implements IWCFFacturacion.Caja_Cierre_Autorizador_Cierre_Update
        Return New WELVAVEX.ControlBussness.TFacturacion().CajaCierreAutorizadorCierre_Update(pConexion, pDatos)
    End Function
    ''' <summary>
    ''' Returns True without any business call or connection, so a reply only shows the service host
    ''' answered.
    ''' </summary>
    Public Function Facturacion_Eco() As Boolean Implements IWCFFacturacion.Facturacion_Eco
        Return True
    End Function
    ''' <summary>
    ''' Routed to TCatalogo; pFormato and pTodosFormatos control which formats the text is checked
    ''' against.
    ''' </summary>
    Public Function Validar_DataMatrix(pConexion As String, pEmp_Id As Integer, pTexto As String, pFormato As Integer, pTodosFormatos As Boolean) As AccesoTablas.TRegDataMatrix Implements IWCFFacturacion.Validar_DataMatrix
        Return New WELVAVEX.ControlBussness.TCatalogo().Validar_DataMatrix(pConexion, pEmp_Id, pTexto, pFormato, pTodosFormatos)
    End Function
    ''' <summary>
    ''' TCatalogo lookup of a lot by company, branch, warehouse, article and lot number.
    ''' </summary>
    Public Function AxB_Detalle_Lote(pConexion As String, pEmpId As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pArticulo_Id As String, pLote_Numero As String) As AccesoTablas.TRegArticuloXBodegaXLote Implements IWCFFacturacion.AxB_Detalle_Lote
        Return New WELVAVEX.ControlBussness.TCatalogo().AxB_Detalle_Lote(pConexion, pEmpId, pSuc_Id, pBodega_Id, pArticulo_Id, pLote_Numero)
    End Function
    ''' <summary>
    ''' Also routed to TCatalogo, taking pLote_Id as a string.
    ''' </summary>
    Public Function Consulta_Lote_Articulo(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pArticulo_Id As String, pLote_Id As String) As AccesoTablas.TRegLoteArticulo Implements IWCFFacturacion.Consulta_Lote_Articulo
        Return New WELVAVEX.ControlBussness.TCatalogo().Consulta_Lote_Articulo(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pArticulo_Id, pLote_Id)
    End Function
#End Region
End Class
