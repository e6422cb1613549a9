' Exposes the IWCFInventarioAux service contract over WCF by relaying each operation to a
' business-layer object. Most methods build a fresh WELVAVEX.ControlBussness.TInventario, pass
' their parameters straight through, and return that object's result untouched. A handful route to
' TCatalogo, TFacturacion or TCompras instead. The class declares no fields, so calls share no
' state here and can be made in any order. The pConexion string is the first argument of every
' operation that reaches the business layer, so the data source is chosen per request.
' Inv_Despacho_Tiempo_Cambiar is the one method with logic of its own: it allows an insert only
' after a TSeguridad menu lookup and a credential check.
Imports System.ServiceModel.Activation

''' <summary>
''' AspNetCompatibilityRequirementsMode.Required makes WCF refuse to activate this service unless
''' the hosting web application turns on ASP.NET compatibility mode. With that mode on, requests run
''' through the ASP.NET pipeline, so HttpContext and ASP.NET session features are available to the
''' code underneath. If the host configuration drops that switch, activation fails for every
''' operation in the class.
''' </summary>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Required)> _
Public Class WCFInventarioAux
    Implements IWCFInventarioAux

    Public Sub DoWork() Implements IWCFInventarioAux.DoWork
    End Sub

    ''' <summary>
    ''' Returns the String from TInventario.Despacho_ActualizarBanderaImpresion, passing pConexion,
    ''' pEmp_Id, pSuc_Id, pCEDI_id, pPedido and pSubPedido in signature order. Nothing is
    ''' range-checked here, so zero or negative identifiers reach the business layer exactly as the
    ''' client sent them.
    ''' </summary>
    Public Function Despacho_ActualizarBanderaImpresion(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCEDI_id As Integer, ByVal pPedido As Integer, ByVal pSubPedido As Integer) As String Implements IWCFInventarioAux.Despacho_ActualizarBanderaImpresion
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Despacho_ActualizarBanderaImpresion(pConexion, pEmp_Id, pSuc_Id, pCEDI_id, pPedido, pSubPedido)
    End Function

    ''' <summary>
    ''' The service name and the business name differ: this operation calls
    ''' TInventario.ObtenerDespachosXFechas, so searching the business layer for
    ''' Despacho_ObtenerXFechas finds nothing. pEstado and the two Date bounds pass through as
    ''' given. Whether pFecha_Inicial may be later than pFecha_Final is left entirely to that
    ''' method.
    ''' </summary>
    Public Function Despacho_ObtenerXFechas(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCEDI_id As Integer, ByVal pEstado As String, ByVal pFecha_Inicial As Date, ByVal pFecha_Final As Date) As System.Data.DataSet Implements IWCFInventarioAux.Despacho_ObtenerXFechas
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()
        Dim Ds As DataSet
        ' Holding the result in the local Ds before returning changes nothing; WCF serializes the
        ' DataSet reference that the business layer produced.
        Ds = TInv.ObtenerDespachosXFechas(pConexion, pEmp_Id, pSuc_Id, pCEDI_id, pEstado, pFecha_Inicial, pFecha_Final)
        Return Ds
    End Function

    ''' <summary>
    ''' Passes the header record pDatos and the detail DataSet pDetalle together to
    ''' TInventario.Despacho_Update, so header and lines reach the business layer in one call. A
    ''' Nothing for either argument is forwarded, not rejected, at this level.
    ''' </summary>
    Public Function Despacho_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegDespacho, ByVal pDetalle As System.Data.DataSet) As String Implements IWCFInventarioAux.Despacho_Update
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Despacho_Update(pConexion, pDatos, pDetalle)
    End Function

    ''' <summary>
    ''' Most list operations in this class return a plain DataSet, but this one returns the
    ''' WELVAVEX.AccesoTablas.TRegDataSet that TInventario.Despacho_List builds from the
    ''' ParamFilter. Clients must expect that wrapper type for this operation.
    ''' </summary>
    Public Function Despacho_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As WELVAVEX.AccesoTablas.TRegDataSet Implements IWCFInventarioAux.Despacho_List
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Despacho_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Here pCedi_Id comes before pSuc_Id, both in the signature and in the call to
    ''' TInventario.Despacho_ListKey_Auditoria. Despacho_ActualizarBanderaImpresion uses the reverse
    ''' order, so a caller switching between these operations must swap those two values.
    ''' </summary>
    Public Function Despacho_ListKey_Auditoria(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCedi_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPedido_Id As Integer, ByVal pSubPedido_Id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.Despacho_ListKey_Auditoria
        ' TInventario is constructed without parentheses here; in Visual Basic this is the same
        ' parameterless constructor call as New TInventario().
        Dim TInv As New WELVAVEX.ControlBussness.TInventario
        Dim Ds As DataSet

        Ds = TInv.Despacho_ListKey_Auditoria(pConexion, pEmp_Id, pCedi_Id, pSuc_Id, pPedido_Id, pSubPedido_Id)

        Return Ds
    End Function

    ''' <summary>
    ''' Takes the same five keys in the same order as the auditoria variant (pEmp_Id, pCedi_Id,
    ''' pSuc_Id, pPedido_Id, pSubPedido_Id), but the DataSet comes from a different business method,
    ''' TInventario.Despacho_ListKey.
    ''' </summary>
    Public Function Despacho_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCedi_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPedido_Id As Integer, ByVal pSubPedido_Id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.Despacho_ListKey
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()
        Dim Ds As DataSet

        Ds = TInv.Despacho_ListKey(pConexion, pEmp_Id, pCedi_Id, pSuc_Id, pPedido_Id, pSubPedido_Id)

        Return Ds
    End Function

    ''' <summary>
    ''' Returns a TRegFactura record built by TInventario.Despacho_Aplicar rather than a status
    ''' string. pUsuario_id and pSubDocNC follow the five keys in the order the contract declares
    ''' them.
    ''' </summary>
    Public Function Despacho_Aplicar(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCedi_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPedido_Id As Integer, ByVal pSubPedido_Id As Integer, ByVal pUsuario_id As Integer, ByVal pSubDocNC As Integer) As WELVAVEX.AccesoTablas.TRegFactura Implements IWCFInventarioAux.Despacho_Aplicar
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Despacho_Aplicar(pConexion, pEmp_Id, pCedi_Id, pSuc_Id, pPedido_Id, pSubPedido_Id, pUsuario_id, pSubDocNC)
    End Function

    ''' <summary>
    ''' pArticulo_Id is a String, so article codes containing letters or leading zeros pass through
    ''' unchanged. The reply is the single TRegDespachoDetalle record that
    ''' TInventario.Despacho_Consultar_Articulo returns for the five keys plus that code.
    ''' </summary>
    Public Function Despacho_Consultar_Articulo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCedi_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPedido_Id As Integer, ByVal pSubPedido_Id As Integer, ByVal pArticulo_Id As String) As WELVAVEX.AccesoTablas.TRegDespachoDetalle Implements IWCFInventarioAux.Despacho_Consultar_Articulo
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Despacho_Consultar_Articulo(pConexion, pEmp_Id, pCedi_Id, pSuc_Id, pPedido_Id, pSubPedido_Id, pArticulo_Id)
    End Function

    ''' <summary>
    ''' This date query takes pCadena_Id and has no pCedi_Id, unlike Despacho_ObtenerXFechas. The
    ''' lower-case pfecha_Final is only a spelling, because Visual Basic names are case-insensitive;
    ''' it goes fifth to TInventario.Despacho_Lista_x_Fechas.
    ''' </summary>
    Public Function Despacho_Lista_x_Fechas(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pFecha_Inicial As Date, ByVal pfecha_Final As Date, ByVal pCadena_Id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.Despacho_Lista_x_Fechas
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario

        Return Tinv.Despacho_Lista_x_Fechas(pConexion, pEmp_Id, pSuc_Id, pFecha_Inicial, pfecha_Final, pCadena_Id)
    End Function

    ''' <summary>
    ''' No formatting or report work happens in this class; the DataSet from
    ''' TInventario.Despacho_Imprimir is relayed as received. The keys follow the
    ''' pCedi_Id-before-pSuc_Id order of Despacho_ListKey.
    ''' </summary>
    Public Function Despacho_Imprimir(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCedi_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPedido_Id As Integer, ByVal pSubpedido_Id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.Despacho_Imprimir
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Despacho_Imprimir(pConexion, pEmp_Id, pCedi_Id, pSuc_Id, pPedido_Id, pSubpedido_Id)
    End Function

    ''' <summary>
    ''' pUsuario_Activa is passed seventh, after the five keys. Whatever String
    ''' TInventario.Despacho_Activar yields reaches the client unchanged as an ordinary return
    ''' value.
    ''' </summary>
    Public Function Despacho_Activar(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCedi_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPedido_Id As Integer, ByVal pSubPedido_Id As Integer, ByVal pUsuario_Activa As Integer) As String Implements IWCFInventarioAux.Despacho_Activar
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()
        Return TInv.Despacho_Activar(pConexion, pEmp_Id, pCedi_Id, pSuc_Id, pPedido_Id, pSubPedido_Id, pUsuario_Activa)
    End Function

    ''' <summary>
    ''' Uses the same key order as Despacho_Activar (pEmp_Id, pCedi_Id, pSuc_Id, pPedido_Id,
    ''' pSubPedido_Id) followed by pUsuario_Id, and forwards to
    ''' TInventario.Despacho_NODesp_Documento.
    ''' </summary>
    Public Function Despacho_NODesp_Documento(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCedi_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPedido_Id As Integer, ByVal pSubPedido_Id As Integer, ByVal pUsuario_Id As Integer) As String Implements IWCFInventarioAux.Despacho_NODesp_Documento
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()
        Return TInv.Despacho_NODesp_Documento(pConexion, pEmp_Id, pCedi_Id, pSuc_Id, pPedido_Id, pSubPedido_Id, pUsuario_Id)
    End Function

    ''' <summary>
    ''' pCedi_id travels as its own argument after the ParamFilter instead of inside it, and
    ''' TInventario.Despacho_ListaSubpedidos receives it in that third position.
    ''' </summary>
    Public Function Despacho_ListaSubpedidos(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter, ByVal pCedi_id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.Despacho_ListaSubpedidos
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()
        Return TInv.Despacho_ListaSubpedidos(pConexion, pParam, pCedi_id)
    End Function

    ''' <summary>
    ''' Despite the Lista in its name, this returns one TRegDespacho record rather than a DataSet.
    ''' TInventario.Despacho_ListaDetalleSubPedido produces it from the five keys.
    ''' </summary>
    Public Function Despacho_ListaDetalleSubPedido(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCedi_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPedido_Id As Integer, ByVal pSubPedido_Id As Integer) As WELVAVEX.AccesoTablas.TRegDespacho Implements IWCFInventarioAux.Despacho_ListaDetalleSubPedido
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Despacho_ListaDetalleSubPedido(pConexion, pEmp_Id, pCedi_Id, pSuc_Id, pPedido_Id, pSubPedido_Id)
    End Function

    ''' <summary>
    ''' psubPedidoDestino is declared ByRef. If TInventario.Despacho_AplicarRedistribucion also
    ''' takes it ByRef, any value that method assigns lands in this variable. WCF carries ByRef
    ''' parameters as in/out message parts, so a remote client receives the updated number alongside
    ''' the String result. For example, a client that sends 0 gets back 0 unless the business method
    ''' writes a new value.
    ''' </summary>
    Public Function Despacho_AplicarRedistribucion(ByVal pConexion As String, ByVal pDs As System.Data.DataSet, ByVal pUsuario_id As Integer, ByRef psubPedidoDestino As Integer) As String Implements IWCFInventarioAux.Despacho_AplicarRedistribucion
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()
        Return TInv.Despacho_AplicarRedistribucion(pConexion, pDs, pUsuario_id, psubPedidoDestino)
    End Function

    ''' <summary>
    ''' This is the dated variant of the billing-queue query. The Pendientes operation below drops
    ''' the dates and the Facturado one keeps them; all three share pEmp_id, pCedi_id and pCaja_id
    ''' in that order.
    ''' </summary>
    Public Function Despacho_Consultar_Cola_Facturacion(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCedi_id As Integer, ByVal pCaja_Id As Integer, ByVal pDesde As Date, ByVal pHasta As Date) As System.Data.DataSet Implements IWCFInventarioAux.Despacho_Consultar_Cola_Facturacion
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Despacho_Consultar_Cola_Facturacion(pConexion, pEmp_id, pCedi_id, pCaja_Id, pDesde, pHasta)
    End Function

    ''' <summary>
    ''' The operation has a Despacho_ prefix that the business method lacks: it calls
    ''' TInventario.Consultar_Cola_Facturacion_Pendientes, and it passes no date bounds.
    ''' </summary>
    Public Function Despacho_Consultar_Cola_Facturacion_Pendientes(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCedi_id As Integer, ByVal pCaja_Id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.Despacho_Consultar_Cola_Facturacion_Pendientes
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Consultar_Cola_Facturacion_Pendientes(pConexion, pEmp_id, pCedi_id, pCaja_Id)
    End Function

    ''' <summary>
    ''' This also drops the Despacho_ prefix, calling
    ''' TInventario.Consultar_Cola_Facturacion_Facturado. pDesde and pHasta sit in the same
    ''' positions as in the undated-filter queue operation above.
    ''' </summary>
    Public Function Despacho_Consultar_Cola_Facturacion_Facturado(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCedi_id As Integer, ByVal pCaja_Id As Integer, ByVal pDesde As Date, ByVal pHasta As Date) As System.Data.DataSet Implements IWCFInventarioAux.Despacho_Consultar_Cola_Facturacion_Facturado
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Consultar_Cola_Facturacion_Facturado(pConexion, pEmp_id, pCedi_id, pCaja_Id, pDesde, pHasta)
    End Function

    ''' <summary>
    ''' pConsecutivo is a Long, so values above Integer.MaxValue (2,147,483,647) fit. pConsecutivo
    ''' and pTipoFactura come before pEmp_Id and pSuc_Id, unlike most operations here, and the call
    ''' to TInventario.Despacho_Actualizar_Estado_Factura keeps that exact order.
    ''' </summary>
    Public Function Despacho_Actualizar_Estado_Factura(ByVal pConexion As String, ByVal pConsecutivo As Long, ByVal pTipoFactura As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As String Implements IWCFInventarioAux.Despacho_Actualizar_Estado_Factura
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.Despacho_Actualizar_Estado_Factura(pConexion, pConsecutivo, pTipoFactura, pEmp_Id, pSuc_Id)
    End Function

    ''' <summary>
    ''' Relays the ParamFilter to TInventario.DespachoXRuta; the operation name has no underscore,
    ''' the same as the business method.
    ''' </summary>
    Public Function DespachoXRuta(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.DespachoXRuta
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.DespachoXRuta(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Only pConexion and pParam reach TInventario.Obtener_Detalle_Pedido, so every key the query
    ''' needs must arrive inside the ParamFilter.
    ''' </summary>
    Public Function Obtener_Detalle_Pedido(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Obtener_Detalle_Pedido
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Obtener_Detalle_Pedido(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Returns a TRegListaOf from TInventario.Despacho_Impresor_Automatico. Here pImpresor_id comes
    ''' before pCola_Origen, while Impresor_Automatico_Picking_List takes them the other way round,
    ''' so the two operations cannot share an argument list by position.
    ''' </summary>
    Public Function Despacho_Impresor_Automatico(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCedi_id As Integer, ByVal pImpresor_id As Integer, ByVal pCola_Origen As Integer) As WELVAVEX.AccesoTablas.TRegListaOf Implements IWCFInventarioAux.Despacho_Impresor_Automatico
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.Despacho_Impresor_Automatico(pConexion, pEmp_id, pCedi_id, pImpresor_id, pCola_Origen)
    End Function
    ''' <summary>
    ''' Adds pSuc_id between pCedi_id and pCola_Origen and puts pImpresor_id last. It returns a
    ''' TRegListaPickingOf rather than the TRegListaOf of the dispatch printer operation.
    ''' </summary>
    Public Function Impresor_Automatico_Picking_List(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCedi_id As Integer, ByVal pSuc_id As Integer, ByVal pCola_Origen As Integer, ByVal pImpresor_id As Integer) As WELVAVEX.AccesoTablas.TRegListaPickingOf Implements IWCFInventarioAux.Impresor_Automatico_Picking_List
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Impresor_Automatico_Picking_List(pConexion, pEmp_id, pCedi_id, pSuc_id, pCola_Origen, pImpresor_id)
    End Function

    ''' <summary>
    ''' pPedido_id is a Long here. A value such as 3,000,000,000 is accepted by this signature but
    ''' would not fit the Integer pPedido_Id of Despacho_Activar or Despacho_ListKey.
    ''' </summary>
    Public Function Despacho_NoFacturar(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCedi_id As Integer, ByVal pSuc_id As Integer, ByVal pPedido_id As Long) As String Implements IWCFInventarioAux.Despacho_NoFacturar
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario
        Return Tinv.Despacho_NoFacturar(pConexion, pEmp_id, pCedi_id, pSuc_id, pPedido_id)
    End Function

    ''' <summary>
    ''' Takes the same five keys in the same order as Despacho_Imprimir. The pSubpedido_Id spelling
    ''' means nothing, because Visual Basic names are case-insensitive.
    ''' </summary>
    Public Function Despacho_Lista_Encabezado(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCedi_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPedido_Id As Integer, ByVal pSubpedido_Id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.Despacho_Lista_Encabezado
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario

        Return Tinv.Despacho_Lista_Encabezado(pConexion, pEmp_Id, pCedi_Id, pSuc_Id, pPedido_Id, pSubpedido_Id)
    End Function

    ''' <summary>
    ''' Sends a ParamFilter plus explicit pPedido_Id and pSubPedido_Id, so the order keys travel
    ''' outside the filter. TInventario.Despacho_Lista_ArticuloLote receives them in that order.
    ''' </summary>
    Public Function Despacho_Lista_ArticuloLote(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter, ByVal pPedido_Id As Integer, ByVal pSubPedido_Id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.Despacho_Lista_ArticuloLote
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario

        Return Tinv.Despacho_Lista_ArticuloLote(pConexion, pParam, pPedido_Id, pSubPedido_Id)
    End Function

    ''' <summary>
    ''' Sends a DataSet and one TRegDespachoDetalleLote record together to
    ''' TInventario.Despacho_Detalle_Lote_Insert. The local is named Tin rather than TInv, but it is
    ''' the same business type.
    ''' </summary>
    Public Function Despacho_Detalle_Lote_Insert(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet, ByVal pDetalleLote As WELVAVEX.AccesoTablas.TRegDespachoDetalleLote) As String Implements IWCFInventarioAux.Despacho_Detalle_Lote_Insert
        Dim Tin As New WELVAVEX.ControlBussness.TInventario

        Return Tin.Despacho_Detalle_Lote_Insert(pConexion, pDatos, pDetalleLote)
    End Function

    ''' <summary>
    ''' Key order here is pEmp_Id, pSuc_Id, pCedi_Id, the order of
    ''' Despacho_ActualizarBanderaImpresion rather than the pCedi_Id-first order of
    ''' Despacho_ListKey. TInventario.Despacho_Consulta_Lotes_Relacionados receives the keys in this
    ''' order.
    ''' </summary>
    Public Function Despacho_Consulta_Lotes_Relacionados(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCedi_Id As Integer, ByVal pPedido_Id As Integer, ByVal pSubPedido_Id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.Despacho_Consulta_Lotes_Relacionados
        Dim Tin As New WELVAVEX.ControlBussness.TInventario

        Return Tin.Despacho_Consulta_Lotes_Relacionados(pConexion, pEmp_Id, pSuc_Id, pCedi_Id, pPedido_Id, pSubPedido_Id)
    End Function

    ''' <summary>
    ''' The Guia operations that follow are keyed by pEmp_id and pGuia_id. This insert hands the
    ''' whole TRegGuia record to TInventario.Guia_Insert and returns its String.
    ''' </summary>
    Public Function Guia_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegGuia) As String Implements IWCFInventarioAux.Guia_Insert
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Guia_Insert(pConexion, pDatos)

    End Function

    ''' <summary>
    ''' Update takes the same TRegGuia type as insert and no separate key arguments, so whatever
    ''' identifies the row being changed must be inside pDatos.
    ''' </summary>
    Public Function Guia_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegGuia) As String Implements IWCFInventarioAux.Guia_Update
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Guia_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Delete needs only pEmp_id and pGuia_id, passed in that order to TInventario.Guia_Delete.
    ''' </summary>
    Public Function Guia_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pGuia_id As Integer) As String Implements IWCFInventarioAux.Guia_Delete
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()
        Return TInv.Guia_Delete(pConexion, pEmp_id, pGuia_id)
    End Function

    ''' <summary>
    ''' Returns a single TRegGuia for the pEmp_id/pGuia_id pair. It is the same type that
    ''' Guia_Insert and Guia_Update accept.
    ''' </summary>
    Public Function Guia_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pGuia_id As Integer) As WELVAVEX.AccesoTablas.TRegGuia Implements IWCFInventarioAux.Guia_ListKey
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()
        Return TInv.Guia_ListKey(pConexion, pEmp_id, pGuia_id)
    End Function

    Public Function Guia_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Guia_List
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Guia_List(pConexion, pParam)
    End Function
    ''' <summary>
    ''' pUsuario_id is added after the key pair in the call to TInventario.Guia_Aplicar.
    ''' </summary>
    Public Function Guia_Aplicar(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pGuia_id As Integer, ByVal pUsuario_id As Integer) As String Implements IWCFInventarioAux.Guia_Aplicar
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Guia_Aplicar(pConexion, pEmp_id, pGuia_id, pUsuario_id)
    End Function

    ''' <summary>
    ''' Passes eight values in declared order to TInventario.Guia_Liquidar: the key pair, the
    ''' TRegGuia record, pCaja, pUsuario, pBodega and the dsDevoluciones DataSet. Both pGuia_id and
    ''' pDatos are sent, and this layer does not compare them.
    ''' </summary>
    Public Function Guia_Liquidar(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pGuia_id As Integer, ByVal pDatos As WELVAVEX.AccesoTablas.TRegGuia, ByVal pCaja As Integer, ByVal pUsuario As Integer, ByVal pBodega As Integer, ByVal dsDevoluciones As System.Data.DataSet) As String Implements IWCFInventarioAux.Guia_Liquidar
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Guia_Liquidar(pConexion, pEmp_id, pGuia_id, pDatos, pCaja, pUsuario, pBodega, dsDevoluciones)
    End Function

    ''' <summary>
    ''' Returns the DataSet from TInventario.Guia_Imprimir for one pEmp_Id/pGuia_Id key.
    ''' </summary>
    Public Function Guia_Imprimir(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pGuia_Id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.Guia_Imprimir
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Guia_Imprimir(pConexion, pEmp_Id, pGuia_Id)
    End Function

    ''' <summary>
    ''' This date-range query takes no pSuc_Id or CEDI argument, only pEmp_Id and the two Date
    ''' bounds.
    ''' </summary>
    Public Function Guia_Lista_x_Fechas(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pFecha_Inicial As Date, ByVal pFecha_Final As Date) As System.Data.DataSet Implements IWCFInventarioAux.Guia_Lista_x_Fechas
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Guia_Lista_x_Fechas(pConexion, pEmp_Id, pFecha_Inicial, pFecha_Final)
    End Function

    ''' <summary>
    ''' Compared with Guia_Liquidar, this drops pCaja and pBodega and moves the user id to the end,
    ''' after dsDevoluciones. The call to TInventario.Guia_Guardar_Liquidacion follows this
    ''' signature's order exactly.
    ''' </summary>
    Public Function Guia_Guardar_Liquidacion(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pGuia_id As Integer, ByVal pDatos As WELVAVEX.AccesoTablas.TRegGuia, ByVal dsDevoluciones As DataSet, ByVal pUsuario_Id As Integer) As String Implements IWCFInventarioAux.Guia_Guardar_Liquidacion
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Guia_Guardar_Liquidacion(pConexion, pEmp_id, pGuia_id, pDatos, dsDevoluciones, pUsuario_Id)
    End Function

    ''' <summary>
    ''' pCedi_Id comes last, after pGuia_Id, and is forwarded in that position to
    ''' TInventario.Guia_Obtener_Devoluciones.
    ''' </summary>
    Public Function Guia_Obtener_Devoluciones(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pGuia_Id As Integer, ByVal pCedi_Id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.Guia_Obtener_Devoluciones
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Guia_Obtener_Devoluciones(pConexion, pEmp_Id, pGuia_Id, pCedi_Id)
    End Function

    ''' <summary>
    ''' The contract spells this group Boleta_Cedi while the business methods are written
    ''' Boleta_CEDI. Visual Basic resolves names case-insensitively, so the call binds to
    ''' TInventario.Boleta_CEDI_Insert whichever casing is used.
    ''' </summary>
    Public Function Boleta_Cedi_Insert(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String Implements IWCFInventarioAux.Boleta_Cedi_Insert
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Boleta_CEDI_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Update takes a whole DataSet like insert; no key arguments are passed separately.
    ''' </summary>
    Public Function Boleta_Cedi_Update(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String Implements IWCFInventarioAux.Boleta_Cedi_Update
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Boleta_CEDI_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Delete adds pPedido_Id as a fifth key beyond the four used by Boleta_Cedi_ListKey. A delete
    ''' and a lookup of the same boleta therefore need different argument sets.
    ''' </summary>
    Public Function Boleta_Cedi_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pBoleta_Id As Integer, ByVal pPedido_Id As Integer) As String Implements IWCFInventarioAux.Boleta_Cedi_Delete
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Boleta_CEDI_Delete(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pBoleta_Id, pPedido_Id)
    End Function

    ''' <summary>
    ''' The key is pEmp_Id, pSuc_Id, pBodega_Id, pBoleta_Id. The result is a DataSet, not a typed
    ''' record as in Guia_ListKey.
    ''' </summary>
    Public Function Boleta_Cedi_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pBoleta_Id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.Boleta_Cedi_ListKey
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Boleta_CEDI_ListKey(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pBoleta_Id)
    End Function

    Public Function Boleta_Cedi_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Boleta_Cedi_List
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Boleta_CEDI_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Boleta_Cedi_Aplicar and Boleta_Cedi_AplicarRecibidoProveedor both take only a DataSet. Which
    ''' business path runs depends on the operation the client calls, not on any flag.
    ''' </summary>
    Public Function Boleta_Cedi_Aplicar(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String Implements IWCFInventarioAux.Boleta_Cedi_Aplicar
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Boleta_CEDI_Aplicar(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Forwards the DataSet unchanged to TInventario.Boleta_CEDI_AplicarRecibidoProveedor.
    ''' </summary>
    Public Function Boleta_Cedi_AplicarRecibidoProveedor(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String Implements IWCFInventarioAux.Boleta_Cedi_AplicarRecibidoProveedor
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Boleta_CEDI_AplicarRecibidoProveedor(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' pEstado sits between pSuc_Id and the Date pair, the same position it has in
    ''' Despacho_ObtenerXFechas, but there is no CEDI argument.
    ''' </summary>
    Public Function Boleta_Cedi_ListXFechas(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pEstado As String, ByVal pFecha_Inicial As Date, ByVal pFecha_Final As Date) As System.Data.DataSet Implements IWCFInventarioAux.Boleta_Cedi_ListXFechas
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Boleta_CEDI_ListXFechas(pConexion, pEmp_Id, pSuc_Id, pEstado, pFecha_Inicial, pFecha_Final)
    End Function

    ''' <summary>
    ''' Returns a String, not a DataSet, from TInventario.Boleta_CEDI_ConsultaPedido. Keys go as
    ''' pEmp_Id, pSuc_Id, pCedi_Id, pPedido_Id, pSubPedido_Id.
    ''' </summary>
    Public Function Boleta_Cedi_ConsultaPedido(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCedi_Id As Integer, ByVal pPedido_Id As Integer, ByVal pSubPedido_Id As Integer) As String Implements IWCFInventarioAux.Boleta_Cedi_ConsultaPedido
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()
        Return TInv.Boleta_CEDI_ConsultaPedido(pConexion, pEmp_Id, pSuc_Id, pCedi_Id, pPedido_Id, pSubPedido_Id)
    End Function

    ''' <summary>
    ''' pTipo carries the WELVAVEX.AccesoTablas.tipoFactura choice. This layer does not branch on
    ''' it, so one operation serves every member of that enumeration and the choice goes straight to
    ''' TInventario.PrefacProforma_Insert.
    ''' </summary>
    Public Function PrefacProforma_Insert(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet, ByVal pTipo As WELVAVEX.AccesoTablas.tipoFactura) As String Implements IWCFInventarioAux.PrefacProforma_Insert
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.PrefacProforma_Insert(pConexion, pDatos, pTipo)
    End Function

    ''' <summary>
    ''' No access modifier is written, but Visual Basic class procedures default to Public, and the
    ''' Implements clause exposes the method through the contract either way. It adds pFechaInicio
    ''' and pComentario after pTipo.
    ''' </summary>
    Function PrefacProformaWeb_Insert(ByVal pConexion As String, ByVal pDatos As DataSet, ByVal pTipo As WELVAVEX.AccesoTablas.tipoFactura, ByVal pFechaInicio As Date, ByVal pComentario As String) As String Implements IWCFInventarioAux.PrefacProformaWeb_Insert
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()
        Return TInv.PrefacProformaWeb_Insert(pConexion, pDatos, pTipo, pFechaInicio, pComentario)
    End Function

    ''' <summary>
    ''' Also has no explicit modifier and is therefore Public. It passes one
    ''' TRegPrefactura_Web_Bitacora record to TInventario.GuardaVisitaCliente.
    ''' </summary>
    Function GuardaVisitaCliente(ByVal pConexion As String, ByVal pRegPrefactura_Web_Bitacora As WELVAVEX.AccesoTablas.TRegPrefactura_Web_Bitacora) As String Implements IWCFInventarioAux.GuardaVisitaCliente

        Dim Tinv As New WELVAVEX.ControlBussness.TInventario

        Return Tinv.GuardaVisitaCliente(pConexion, pRegPrefactura_Web_Bitacora)
    End Function
    ''' <summary>
    ''' Takes four keys: pEmp_Id, pSuc_Id, pUsuario_Id, pCliente_Id. PrefacturaWeb_Delete and
    ''' PrefacProformaWeb_UltimoArticulo take the same four in the same order.
    ''' </summary>
    Public Function PrefacProformaWeb_Verifica(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pUsuario_Id As Integer, ByVal pCliente_Id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.PrefacProformaWeb_Verifica
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.PrefacProformaWeb_Verifica(pConexion, pEmp_Id, pSuc_Id, pUsuario_Id, pCliente_Id)
    End Function

    ''' <summary>
    ''' pArt_id is a String and pCategoria_Id comes last. Arguments go in signature order to
    ''' TInventario.PrefacProforma_Cargar_Articulo.
    ''' </summary>
    Public Function PrefacProforma_Cargar_Articulo(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBod_id As Integer, ByVal pArt_id As String, ByVal pCliente_id As Integer, ByVal pCategoria_Id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.PrefacProforma_Cargar_Articulo
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.PrefacProforma_Cargar_Articulo(pConexion, pEmp_id, pSuc_id, pBod_id, pArt_id, pCliente_id, pCategoria_Id)
    End Function

    ''' <summary>
    ''' Takes pBodega_Id in addition to the four keys of PrefacProformaWeb_Verifica.
    ''' </summary>
    Public Function PrefacProformaWeb_VerificaExistencias(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pUsuario_Id As Integer, ByVal pCliente_Id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.PrefacProformaWeb_VerificaExistencias
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.PrefacProformaWeb_VerificaExistencias(pConexion, pEmp_Id, pSuc_Id, pUsuario_Id, pBodega_Id, pCliente_Id)
    End Function

    ''' <summary>
    ''' Only pEmp_Id and pCliente_Id are passed; no branch or user value reaches
    ''' TInventario.PrefacProformaWeb_VerificaCreditoCliente.
    ''' </summary>
    Public Function PrefacProformaWeb_VerificaCreditoCliente(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCliente_Id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.PrefacProformaWeb_VerificaCreditoCliente
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.PrefacProformaWeb_VerificaCreditoCliente(pConexion, pEmp_Id, pCliente_Id)
    End Function


    ''' <summary>
    ''' Insert and update both take the whole TRegPrefactura_Web record and return the String from
    ''' the TInventario method of the same name.
    ''' </summary>
    Public Function PrefacturaWeb_Insert(ByVal pConexion As String, ByVal pPrefactura_Web As WELVAVEX.AccesoTablas.TRegPrefactura_Web) As String Implements IWCFInventarioAux.PrefacturaWeb_Insert
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.PrefacturaWeb_Insert(pConexion, pPrefactura_Web)
    End Function

    Public Function PrefacturaWeb_Update(ByVal pConexion As String, ByVal pPrefactura_Web As WELVAVEX.AccesoTablas.TRegPrefactura_Web) As String Implements IWCFInventarioAux.PrefacturaWeb_Update
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.PrefacturaWeb_Update(pConexion, pPrefactura_Web)
    End Function

    ''' <summary>
    ''' Despite the Delete in its name, this takes the full TRegPrefactura_Web record rather than
    ''' key values and hands it to TInventario.PrefacturaWeb_Delete_Detalle.
    ''' </summary>
    Public Function PrefacturaWeb_Delete_Detalle(ByVal pConexion As String, ByVal pPrefactura_Web As WELVAVEX.AccesoTablas.TRegPrefactura_Web) As String Implements IWCFInventarioAux.PrefacturaWeb_Delete_Detalle
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.PrefacturaWeb_Delete_Detalle(pConexion, pPrefactura_Web)
    End Function

    ''' <summary>
    ''' These parameters lack the p prefix used elsewhere (Emp_Id, Suc_Id, Usuario_Id, Cliente_Id),
    ''' but they are still passed in declared order.
    ''' </summary>
    Public Function PrefacturaWeb_Delete(ByVal pConexion As String, ByVal Emp_Id As Integer, ByVal Suc_Id As Integer, ByVal Usuario_Id As Integer, ByVal Cliente_Id As Integer) As String Implements IWCFInventarioAux.PrefacturaWeb_Delete
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.PrefacturaWeb_Delete(pConexion, Emp_Id, Suc_Id, Usuario_Id, Cliente_Id)
    End Function

    ''' <summary>
    ''' Has the same signature shape as PrefacProforma_Insert: a DataSet plus the tipoFactura.
    ''' </summary>
    Public Function PrefacProforma_Update(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet, ByVal pTipo As WELVAVEX.AccesoTablas.tipoFactura) As String Implements IWCFInventarioAux.PrefacProforma_Update
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.PrefacProforma_Update(pConexion, pDatos, pTipo)
    End Function

    ''' <summary>
    ''' pBodega_Id travels beside the DataSet rather than inside it.
    ''' </summary>
    Public Function PrefacProforma_Picking(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet, ByVal pBodega_Id As Integer) As String Implements IWCFInventarioAux.PrefacProforma_Picking
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.PrefacProforma_Picking(pConexion, pDatos, pBodega_Id)
    End Function

    ''' <summary>
    ''' pDescomprometer_Repuestos is passed last to TInventario.PrefacProforma_Facturar, exactly as
    ''' received, after pBodega_Id.
    ''' </summary>
    Public Function PrefacProforma_Facturar(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet, ByVal pBodega_Id As Integer, ByVal pDescomprometer_Repuestos As Boolean) As String Implements IWCFInventarioAux.PrefacProforma_Facturar
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.PrefacProforma_Facturar(pConexion, pDatos, pBodega_Id, pDescomprometer_Repuestos)
    End Function
    ''' <summary>
    ''' Sends both pPrefactura_Id and pProforma_Id, with pTipo between them, in the same order
    ''' TInventario.PrefacProforma_Delete receives them.
    ''' </summary>
    Public Function PrefacProforma_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPrefactura_Id As Integer, ByVal pTipo As WELVAVEX.AccesoTablas.tipoFactura, ByVal pProforma_Id As Integer) As String Implements IWCFInventarioAux.PrefacProforma_Delete
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.PrefacProforma_Delete(pConexion, pEmp_Id, pSuc_Id, pPrefactura_Id, pTipo, pProforma_Id)
    End Function

    ''' <summary>
    ''' pTipo is passed as the last lookup argument, after pEmp_Id, pSuc_Id and pPrefactura_Id.
    ''' </summary>
    Public Function PrefacProforma_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPrefactura_Id As Integer, ByVal pTipo As WELVAVEX.AccesoTablas.tipoFactura) As System.Data.DataSet Implements IWCFInventarioAux.PrefacProforma_ListKey
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.PrefacProforma_ListKey(pConexion, pEmp_Id, pSuc_Id, pPrefactura_Id, pTipo)
    End Function

    ''' <summary>
    ''' Sends the ParamFilter plus pTipo; no other keys are passed.
    ''' </summary>
    Public Function PrefacProforma_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter, ByVal pTipo As WELVAVEX.AccesoTablas.tipoFactura) As System.Data.DataSet Implements IWCFInventarioAux.PrefacProforma_List
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.PrefacProforma_List(pConexion, pParam, pTipo)
    End Function

    Public Function PrefacProforma_Verifica_Disponibles(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.PrefacProforma_Verifica_Disponibles
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.PrefacProforma_Verifica_Disponibles(pConexion, pParam)
    End Function

    ''' <summary>
    ''' This seven-argument form passes pCantidad as an Integer, so a fractional quantity cannot be
    ''' sent through this operation.
    ''' </summary>
    Public Function PrefacProforma_Determinar_Articulo(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBod_id As Integer, ByVal pArt_id As String, ByVal pCliente_id As Integer, ByVal pCantidad As Integer) As WELVAVEX.AccesoTablas.TRegFacturaLinea Implements IWCFInventarioAux.PrefacProforma_Determinar_Articulo
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()
        Return TInv.PrefacProforma_Determinar_Articulo(pConexion, pEmp_id, pSuc_id, pBod_id, pArt_id, pCliente_id, pCantidad)
    End Function

    ''' <summary>
    ''' WCF needs distinct operation names within one contract, and the trailing underscore gives
    ''' this extended variant its own name. Three extra arguments follow pCantidad:
    ''' pMostrarArtsConError, pForma_Pago_Descuento and pForma_Pago_Tarjeta_Id.
    ''' </summary>
    Public Function PrefacProforma_Determinar_Articulo_(
                                                        ByVal pConexion As String,
                                                        ByVal pEmp_id As Integer,
                                                        ByVal pSuc_id As Integer,
                                                        ByVal pBod_id As Integer,
                                                        ByVal pArt_id As String,
                                                        ByVal pCliente_id As Integer,
                                                        ByVal pCantidad As Integer,
                                                        ByVal pMostrarArtsConError As Boolean,
                                                        ByVal pForma_Pago_Descuento As Integer,
                                                        ByVal pForma_Pago_Tarjeta_Id As Integer
                                                        ) As WELVAVEX.AccesoTablas.TRegFacturaLinea Implements IWCFInventarioAux.PrefacProforma_Determinar_Articulo_
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()
        ' The call uses the same TInventario.PrefacProforma_Determinar_Articulo name as the
        ' seven-argument operation above. Overload resolution picks the ten-argument version by
        ' argument count, and the first seven arguments keep the same order.
        Return TInv.PrefacProforma_Determinar_Articulo(pConexion, pEmp_id, pSuc_id, pBod_id, pArt_id, pCliente_id, pCantidad, pMostrarArtsConError, pForma_Pago_Descuento, pForma_Pago_Tarjeta_Id)
    End Function

    ''' <summary>
    ''' The plural form returns a DataSet and takes pCategoria_Id where the singular takes
    ''' pCantidad. Its parameter list matches PrefacProforma_Cargar_Articulo exactly.
    ''' </summary>
    Public Function PrefacProforma_Determinar_Articulos(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBod_id As Integer, ByVal pArt_id As String, ByVal pCliente_id As Integer, ByVal pCategoria_Id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.PrefacProforma_Determinar_Articulos
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()
        Return TInv.PrefacProforma_Determinar_Articulos(pConexion, pEmp_id, pSuc_id, pBod_id, pArt_id, pCliente_id, pCategoria_Id)
    End Function


    ''' <summary>
    ''' Uses the same keys as the plural form, minus pCategoria_Id.
    ''' </summary>
    Public Function PrefacProforma_Determinar_Articulos_Sugeridos(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBod_id As Integer, ByVal pArt_id As String, ByVal pCliente_id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.PrefacProforma_Determinar_Articulos_Sugeridos
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()
        Return TInv.PrefacProforma_Determinar_Articulos_Sugeridos(pConexion, pEmp_id, pSuc_id, pBod_id, pArt_id, pCliente_id)
    End Function
    ''' <summary>
    ''' pUsuario_id comes before pCliente_id and pBod_id is last. In the Determinar operations, by
    ''' contrast, pBod_id is the fourth argument.
    ''' </summary>
    Public Function PrefacProforma_Obtener_Articulos_Temporales(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pUsuario_id As Integer, ByVal pCliente_id As Integer, ByVal pBod_id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.PrefacProforma_Obtener_Articulos_Temporales
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()
        Return TInv.PrefacProforma_Obtener_Articulos_Temporales(pConexion, pEmp_id, pSuc_id, pUsuario_id, pCliente_id, pBod_id)
    End Function

    ''' <summary>
    ''' The service and business names differ: this calls
    ''' TInventario.PrefacProforma_Determinar_Impuesto_Articulo. No pBod_id is involved.
    ''' </summary>
    Public Function PrefacProforma_Determinar_Detalle_Impuestos(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pArt_id As String, ByVal pCliente_id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.PrefacProforma_Determinar_Detalle_Impuestos
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.PrefacProforma_Determinar_Impuesto_Articulo(pConexion, pEmp_id, pSuc_id, pArt_id, pCliente_id)
    End Function

    ''' <summary>
    ''' Returns the Double from TInventario.PrefacProforma_Monto_Total_Facturar. pSuc_id comes after
    ''' pPrefactura_id rather than after pEmp_id, and the arguments keep that order.
    ''' </summary>
    Public Function PrefacProforma_Monto_Total_Facturar(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCedi_id As Integer, ByVal pPrefactura_id As Integer, ByVal pSuc_id As Integer, ByVal pPedido_Id As Integer) As Double Implements IWCFInventarioAux.PrefacProforma_Monto_Total_Facturar
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.PrefacProforma_Monto_Total_Facturar(pConexion, pEmp_id, pCedi_id, pPrefactura_id, pSuc_id, pPedido_Id)
    End Function

    ''' <summary>
    ''' This is keyed by pProforma_Id, not pPrefactura_Id.
    ''' </summary>
    Public Function PrefacProforma_Imprimir(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pProforma_Id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.PrefacProforma_Imprimir
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.PrefacProforma_Imprimir(pConexion, pEmp_Id, pSuc_Id, pProforma_Id)
    End Function
    ''' <summary>
    ''' Returns a TRegFacturaPromocion. Among the passed values, only pEmp_id, pSuc_id, pArt_id and
    ''' pCantidad reach the business method; no client or bodega value is sent.
    ''' </summary>
    Public Function Determinar_Articulo_Promocion(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pArt_id As String, ByVal pCantidad As Integer) As WELVAVEX.AccesoTablas.TRegFacturaPromocion Implements IWCFInventarioAux.Determinar_Articulo_Promocion
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.Determinar_Articulo_Promocion(pConexion, pEmp_id, pSuc_id, pArt_id, pCantidad)
    End Function

    ''' <summary>
    ''' Works like the promotion lookup above but takes no quantity, and it returns a
    ''' TRegPromocionPatrocinador.
    ''' </summary>
    Public Function Determinar_Articulo_Promocion_Patrocinador(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pArt_id As String) As WELVAVEX.AccesoTablas.TRegPromocionPatrocinador Implements IWCFInventarioAux.Determinar_Articulo_Promocion_Patrocinador
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario
        Return Tinv.Determinar_Articulo_Promocion_Patrocinador(pConexion, pEmp_id, pSuc_id, pArt_id)
    End Function

    ''' <summary>
    ''' Takes the same six parameters in the same order as PrefacProforma_Monto_Total_Facturar, but
    ''' forwards them to a different business method, TInventario.Monto_Total_Facturar.
    ''' </summary>
    Public Function Monto_Total_Facturar(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCedi_id As Integer, ByVal pPrefactura_id As Integer, ByVal pSuc_id As Integer, ByVal pPedido_Id As Integer) As Double Implements IWCFInventarioAux.Monto_Total_Facturar

        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Monto_Total_Facturar(pConexion, pEmp_id, pCedi_id, pPrefactura_id, pSuc_id, pPedido_Id)
    End Function

    ''' <summary>
    ''' Applies by pProforma_Id, with pUsuario_Id last.
    ''' </summary>
    Public Function PrefacProforma_Aplicar_Proforma(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pProforma_Id As Integer, ByVal pUsuario_Id As Integer) As String Implements IWCFInventarioAux.PrefacProforma_Aplicar_Proforma
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.PrefacProforma_Aplicar_Proforma(pConexion, pEmp_Id, pSuc_Id, pProforma_Id, pUsuario_Id)
    End Function

    ''' <summary>
    ''' The operation says Inserta but calls TInventario.PrefacProforma_Insertar_Para_PedidoWeb. All
    ''' nine arguments go in declared order: the DataSet and tipoFactura, then pPedidoweb_Id,
    ''' pPedidoSuc_Id, pCantidad_Lineas, pProv_Id, pAgencia_Id and pUsuario_Id.
    ''' </summary>
    Public Function PrefacProforma_Inserta_para_PedidoWeb(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet, ByVal pTipo As WELVAVEX.AccesoTablas.tipoFactura, ByVal pPedidoweb_Id As Integer, ByVal pPedidoSuc_Id As Integer, ByVal pCantidad_Lineas As Integer, ByVal pProv_Id As Integer, ByVal pAgencia_Id As Integer, ByVal pUsuario_Id As Integer) As String Implements IWCFInventarioAux.PrefacProforma_Inserta_para_PedidoWeb
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.PrefacProforma_Insertar_Para_PedidoWeb(pConexion, pDatos, pTipo, pPedidoweb_Id, pPedidoSuc_Id, pCantidad_Lineas, pProv_Id, pAgencia_Id, pUsuario_Id)
    End Function

    ''' <summary>
    ''' Takes both a DataSet and a ParamFilter. This class sends no mail itself; it only relays both
    ''' objects to TInventario.PrefacProforma_Enviar_Email.
    ''' </summary>
    Public Function PrefacProforma_Enviar_Email(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As String Implements IWCFInventarioAux.PrefacProforma_Enviar_Email
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.PrefacProforma_Enviar_Email(pConexion, pDatos, pParam)
    End Function

    ''' <summary>
    ''' Returns a String, not a Boolean, so callers read the reply text. It is keyed by pEmp_Id,
    ''' pSuc_Id and pPrefactura_Id.
    ''' </summary>
    Public Function PrefacProforma_Tiene_Pedido_Web_Asociado(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPrefactura_Id As Integer) As String Implements IWCFInventarioAux.PrefacProforma_Tiene_Pedido_Web_Asociado
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.PrefacProforma_Tiene_Pedido_Web_Asociado(pConexion, pEmp_Id, pSuc_Id, pPrefactura_Id)
    End Function

    ''' <summary>
    ''' Bloquear adds pUsuario_Usa to the three-part key. This class keeps no record of which user
    ''' locked what, so each lock or unlock call stands on its own.
    ''' </summary>
    Public Function PrefacProforma_Bloquear(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPrefactura_Id As Integer, ByVal pUsuario_Usa As Integer) As String Implements IWCFInventarioAux.PrefacProforma_Bloquear
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.PrefacProforma_Bloquear(pConexion, pEmp_Id, pSuc_Id, pPrefactura_Id, pUsuario_Usa)
    End Function

    ''' <summary>
    ''' Takes the same three-part key as Bloquear, without a user.
    ''' </summary>
    Public Function PrefacProforma_Desbloquear(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPrefactura_Id As Integer) As String Implements IWCFInventarioAux.PrefacProforma_Desbloquear
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.PrefacProforma_Desbloquear(pConexion, pEmp_Id, pSuc_Id, pPrefactura_Id)
    End Function

    ''' <summary>
    ''' pEmp_Id is the only filter passed for this listing.
    ''' </summary>
    Public Function PrefacProforma_Lista_Bloqueadas(ByVal pConexion As String, ByVal pEmp_Id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.PrefacProforma_Lista_Bloqueadas
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.PrefacProforma_Lista_Bloqueadas(pConexion, pEmp_Id)
    End Function

    ''' <summary>
    ''' Routed to TCatalogo rather than TInventario: the ParamFilter goes to
    ''' Promocion_Patrocinador_ListArticulosXPromocion.
    ''' </summary>
    Public Function Determinar_Articulos_Promocion_Patrocinador(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Determinar_Articulos_Promocion_Patrocinador
        Dim TCat As New WELVAVEX.ControlBussness.TCatalogo

        Return TCat.Promocion_Patrocinador_ListArticulosXPromocion(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Has the same four-key signature as PrefacProformaWeb_Verifica and forwards to
    ''' TInventario.PrefacProformaWeb_UltimoArticulo.
    ''' </summary>
    Public Function PrefacProformaWeb_UltimoArticulo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pUsuario_Id As Integer, ByVal pCliente_Id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.PrefacProformaWeb_UltimoArticulo


        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.PrefacProformaWeb_UltimoArticulo(pConexion, pEmp_Id, pSuc_Id, pUsuario_Id, pCliente_Id)
    End Function

    ''' <summary>
    ''' The Calculo_Precios_Ext and Calculo_Precios_Local groups share a shape. Update takes a
    ''' DataSet, Aplicar takes a Long user id before the DataSet, ListKey takes three keys, and List
    ''' takes a ParamFilter.
    ''' </summary>
    Public Function Calculo_Precios_Ext_Update(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String Implements IWCFInventarioAux.Calculo_Precios_Ext_Update
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.Calculo_Precios_Ext_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' pUsuario_id is a Long here and comes before pDatos, while user ids in most other operations
    ''' are Integer.
    ''' </summary>
    Public Function Calculo_Precios_Ext_Aplicar(ByVal pConexion As String, ByVal pUsuario_id As Long, ByVal pDatos As System.Data.DataSet) As String Implements IWCFInventarioAux.Calculo_Precios_Ext_Aplicar
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.Calculo_Precios_Ext_Aplicar(pConexion, pUsuario_id, pDatos)
    End Function

    ''' <summary>
    ''' The third key is pCalculo_id here; the Local ListKey names its third key pBoleta_id instead.
    ''' </summary>
    Public Function Calculo_Precios_Ext_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCalculo_id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.Calculo_Precios_Ext_ListKey
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.Calculo_Precios_Ext_ListKey(pConexion, pEmp_id, pSuc_id, pCalculo_id)
    End Function

    ''' <summary>
    ''' Only the Ext list passes pEstado after the ParamFilter; Calculo_Precios_Local_List has no
    ''' such argument.
    ''' </summary>
    Public Function Calculo_Precios_Ext_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter, ByVal pEstado As String) As System.Data.DataSet Implements IWCFInventarioAux.Calculo_Precios_Ext_List
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.Calculo_Precios_Ext_List(pConexion, pParam, pEstado)
    End Function

    Public Function Calculo_Precios_Local_Update(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String Implements IWCFInventarioAux.Calculo_Precios_Local_Update
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.Calculo_Precios_Local_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Same ordering as the Ext Aplicar: the Long user id first, then the DataSet.
    ''' </summary>
    Public Function Calculo_Precios_Local_Aplicar(ByVal pConexion As String, ByVal pUsuario_id As Long, ByVal pDatos As System.Data.DataSet) As String Implements IWCFInventarioAux.Calculo_Precios_Local_Aplicar
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.Calculo_Precios_Local_Aplicar(pConexion, pUsuario_id, pDatos)
    End Function

    Public Function Calculo_Precios_Local_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBoleta_id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.Calculo_Precios_Local_ListKey
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.Calculo_Precios_Local_ListKey(pConexion, pEmp_id, pSuc_id, pBoleta_id)
    End Function

    Public Function Calculo_Precios_Local_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Calculo_Precios_Local_List
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.Calculo_Precios_Local_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Takes only a DataSet; no key or user argument is passed separately.
    ''' </summary>
    Public Function Devolucion_Insert(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String Implements IWCFInventarioAux.Devolucion_Insert
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.Devolucion_Insert(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' pTipoDoc_id uses the TTipoDoc enumeration and sits second, between pEmp_Id and pSuc_Id.
    ''' pFactura_Id is a Long.
    ''' </summary>
    Public Function Factura_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoDoc_id As WELVAVEX.AccesoTablas.TTipoDoc, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pFactura_Id As Long) As System.Data.DataSet Implements IWCFInventarioAux.Factura_ListKey
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Factura_ListKey(pConexion, pEmp_Id, pTipoDoc_id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function

    ''' <summary>
    ''' Differs from Factura_ListKey in two ways. It calls
    ''' TInventario.Factura_ListKeySinVerificarSaldo, which is spelled Verificar there but Verficar
    ''' in the contract. It also takes pFactura_Id as an Integer, so an id above 2,147,483,647 that
    ''' Factura_ListKey accepts cannot be sent here.
    ''' </summary>
    Public Function Factura_ListKey_SinVerficarSaldo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoDoc_id As WELVAVEX.AccesoTablas.TTipoDoc, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pFactura_Id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.Factura_ListKey_SinVerficarSaldo
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Factura_ListKeySinVerificarSaldo(pConexion, pEmp_Id, pTipoDoc_id, pSuc_Id, pCaja_Id, pFactura_Id)
    End Function

    Public Function Factura_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Factura_List
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Factura_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The date range travels inside the ParamFilter here, not as Date parameters as in
    ''' Guia_Lista_x_Fechas.
    ''' </summary>
    Public Function Devolucion_Lista_x_Fechas(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Devolucion_Lista_x_Fechas
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Devolucion_Lista_x_Fechas(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Calls TInventario.Imprimir_Nota_Credito, a name without the Devolucion_ prefix.
    ''' </summary>
    Public Function Devolucion_Imprimir_Nota_Credito(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Devolucion_Imprimir_Nota_Credito
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Imprimir_Nota_Credito(pConexion, pParam)
    End Function

    ''' <summary>
    ''' In the Distribucion group, Insert, Update and Aplicar each pass one TRegDistribucion record,
    ''' while Delete and ListKey use explicit keys.
    ''' </summary>
    Public Function Distribucion_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegDistribucion) As String Implements IWCFInventarioAux.Distribucion_Insert
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Distribucion_Insert(pConexion, pDatos)
    End Function

    Public Function Distribucion_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegDistribucion) As String Implements IWCFInventarioAux.Distribucion_Update
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Distribucion_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Aplicar receives the full record rather than keys, so the client sends the record's current
    ''' state with the apply request.
    ''' </summary>
    Public Function Distribucion_Aplicar(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegDistribucion) As String Implements IWCFInventarioAux.Distribucion_Aplicar
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()
        Return TInv.Distribucion_Aplicar(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Delete uses pEmp_id, pSuc_id and pDist_id; ListKey adds pBodega_Id after those three.
    ''' </summary>
    Public Function Distribucion_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pDist_id As Integer) As String Implements IWCFInventarioAux.Distribucion_Delete
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.Distribucion_Delete(pConexion, pEmp_id, pSuc_id, pDist_id)
    End Function

    Public Function Distribucion_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pDist_id As Integer, ByVal pBodega_Id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.Distribucion_ListKey
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Distribucion_ListKey(pConexion, pEmp_id, pSuc_id, pDist_id, pBodega_Id)
    End Function

    Public Function Distribucion_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Distribucion_List
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Distribucion_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Distribucion_Cargar_Boleta and Distribucion_Cargar both take only a ParamFilter, and each
    ''' calls its own separately named TInventario method.
    ''' </summary>
    Public Function Distribucion_Cargar_Boleta(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Distribucion_Cargar_Boleta
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Distribucion_Cargar_Boleta(pConexion, pParam)
    End Function

    Public Function Distribucion_Cargar(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Distribucion_Cargar
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Distribucion_Cargar(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Takes a DataSet of articles alongside the filter and returns a DataSet. No file is read
    ''' here; the articles arrive already loaded in pDsArticulos.
    ''' </summary>
    Public Function Distribucion_Verifica_Articulos_Excel(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter, ByVal pDsArticulos As System.Data.DataSet) As System.Data.DataSet Implements IWCFInventarioAux.Distribucion_Verifica_Articulos_Excel
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Distribucion_Verifica_Articulos_Excel(pConexion, pParam, pDsArticulos)
    End Function

    ''' <summary>
    ''' Takes a TRegDistribucion and returns a DataSet from
    ''' TInventario.Distribucion_ValidarDisponibleCEDI. Pedido_ValidarDisponibleCEDI near the end of
    ''' the class takes a DataSet instead.
    ''' </summary>
    Public Function Distribucion_ValidarDisponibleCEDI(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegDistribucion) As System.Data.DataSet Implements IWCFInventarioAux.Distribucion_ValidarDisponibleCEDI
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Distribucion_ValidarDisponibleCEDI(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The Dev_Proveedor group uses the TRegDevolucionProveedor record for insert, update, apply
    ''' and refresh. Delete and lookup use the key pEmp_Id, pSuc_Id, pBodega_Id and the Long
    ''' pDevolucion_Id.
    ''' </summary>
    Public Function Dev_Proveedor_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegDevolucionProveedor) As String Implements IWCFInventarioAux.Dev_Proveedor_Insert
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Dev_Proveedor_Insert(pConexion, pDatos)
    End Function

    Public Function Dev_Proveedor_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegDevolucionProveedor) As String Implements IWCFInventarioAux.Dev_Proveedor_Update
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Dev_Proveedor_Update(pConexion, pDatos)
    End Function

    Public Function Dev_Proveedor_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pDevolucion_Id As Long) As String Implements IWCFInventarioAux.Dev_Proveedor_Delete
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Dev_Proveedor_Delete(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pDevolucion_Id)
    End Function

    ''' <summary>
    ''' Sends a TRegDevolucionProveedor in and returns the one
    ''' TInventario.Dev_Proveedor_refrescarExistencias gives back. Over WCF, changes made to the
    ''' service-side pDev do not travel back through a ByVal parameter, so the client has to use the
    ''' returned record.
    ''' </summary>
    Public Function Dev_Proveedor_refrescarExistencias(ByVal pConexion As String, ByVal pDev As WELVAVEX.AccesoTablas.TRegDevolucionProveedor) As WELVAVEX.AccesoTablas.TRegDevolucionProveedor Implements IWCFInventarioAux.Dev_Proveedor_refrescarExistencias
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario
        Return Tinv.Dev_Proveedor_refrescarExistencias(pConexion, pDev)
    End Function

    Public Function Dev_Proveedor_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pDevolucion_Id As Long) As WELVAVEX.AccesoTablas.TRegDevolucionProveedor Implements IWCFInventarioAux.Dev_Proveedor_ListKey
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Dev_Proveedor_ListKey(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pDevolucion_Id)
    End Function

    Public Function Dev_Proveedor_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Dev_Proveedor_List
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Dev_Proveedor_List(pConexion, pParam)
    End Function

    Public Function Dev_Proveedor_Aplicar(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegDevolucionProveedor) As String Implements IWCFInventarioAux.Dev_Proveedor_Aplicar
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Dev_Proveedor_Aplicar(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' pDev_Id is an Integer here, while Delete and ListKey take pDevolucion_Id as a Long.
    ''' </summary>
    Public Function Dev_Proveedor_Imprimir(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pDev_Id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.Dev_Proveedor_Imprimir
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Dev_Proveedor_Imprimir(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pDev_Id)
    End Function

    ''' <summary>
    ''' Keyed by pBoleta_Id and a String pArticulo_Id rather than by pDevolucion_Id.
    ''' </summary>
    Public Function Dev_Proveedor_Scaneo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pBoleta_Id As Integer, ByVal pArticulo_Id As String) As System.Data.DataSet Implements IWCFInventarioAux.Dev_Proveedor_Scaneo
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Dev_Proveedor_Scaneo(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pBoleta_Id, pArticulo_Id)
    End Function

    ''' <summary>
    ''' In this group the service and business names differ. The Ajuste_Detalle_Composicion and
    ''' Articulo_Composicion_Actual operations all call TInventario methods named
    ''' Ajuste_Produccion_Detalle_Composicion. pAjuste is a Double here, although ListKey and List
    ''' take pAjuste_Id as a Long.
    ''' </summary>
    Public Function Ajuste_Detalle_Composicion_Insert(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_id As Integer, ByVal pAjuste As Double, ByVal pDatos As System.Data.DataSet) As String Implements IWCFInventarioAux.Ajuste_Detalle_Composicion_Insert
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Ajuste_Produccion_Detalle_Composicion_Insert(pConexion, pEmp_Id, pSuc_id, pAjuste, pDatos)
    End Function

    ''' <summary>
    ''' Forwards one TRegAjuste_Prod_Detalle_Comp record to
    ''' TInventario.Ajuste_Produccion_Detalle_Composicion_Update.
    ''' </summary>
    Public Function Articulo_Composicion_Actual_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegAjuste_Prod_Detalle_Comp) As String Implements IWCFInventarioAux.Articulo_Composicion_Actual_Update
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Ajuste_Produccion_Detalle_Composicion_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' The delete key combines pEmp_Id, the String pArticulo_Id and pPrimario_Id, and the Long
    ''' pAjuste_Id; no pSuc_Id is passed.
    ''' </summary>
    Public Function Articulo_Composicion_Actual_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pPrimario_Id As String, ByVal pAjuste_Id As Long) As String Implements IWCFInventarioAux.Articulo_Composicion_Actual_Delete
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Ajuste_Produccion_Detalle_Composicion_Delete(pConexion, pEmp_Id, pArticulo_Id, pPrimario_Id, pAjuste_Id)
    End Function

    ''' <summary>
    ''' The lookup needs only pEmp_Id and pAjuste_Id and returns a single record. The List below
    ''' adds pSuc_Id and returns a DataSet.
    ''' </summary>
    Public Function Articulo_Composicion_Actual_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAjuste_Id As Long) As WELVAVEX.AccesoTablas.TRegAjuste_Prod_Detalle_Comp Implements IWCFInventarioAux.Articulo_Composicion_Actual_ListKey
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Ajuste_Produccion_Detalle_Composicion_ListKey(pConexion, pEmp_Id, pAjuste_Id)
    End Function

    Public Function Ajuste_Detalle_Composicion_List(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pAjuste_Id As Long) As System.Data.DataSet Implements IWCFInventarioAux.Ajuste_Detalle_Composicion_List
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Ajuste_Produccion_Detalle_Composicion_List(pConexion, pEmp_Id, pSuc_Id, pAjuste_Id)
    End Function

    ''' <summary>
    ''' Works like Inv_Despacho_Tiempo_Insert but with a gate: the record is inserted only after the
    ''' menu option lookup and the credential check both return non-Nothing results. Otherwise a
    ''' fixed message is returned and the insert is never called. pModulo_Id, pMenu_Nombre and
    ''' pOpcion_Id locate the option, and the user and password that are checked come from pDatos
    ''' itself.
    ''' </summary>
    Public Function Inv_Despacho_Tiempo_Cambiar(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegDespachoTiempo, ByVal pModulo_Id As Integer, ByVal pMenu_Nombre As String, ByVal pOpcion_Id As Integer) As String Implements IWCFInventarioAux.Inv_Despacho_Tiempo_Cambiar
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        ' One TSeguridad instance supplies both security calls; like the TInventario, it is local
        ' to this call.
        Dim Tseg As New WELVAVEX.ControlBussness.TSeguridad()
        ' Mensaje starts as an empty String, but every branch below assigns it, so that initial
        ' value is never returned.
        Dim Mensaje As String = ""
        ' The lookup resolves the option by module, menu name and option id. Its Menu_Id is needed
        ' for the user check, so this call must run first.
        Dim Reg_Menu_opc As WELVAVEX.AccesoTablas.TRegSegMenuOpciones = Tseg.Seg_Menu_Opciones_ListKeyNombre(pConexion, pModulo_Id, pMenu_Nombre, pOpcion_Id)
        ' If the lookup returns Nothing, the method goes straight to the option message and never
        ' dereferences pDatos. Past this test pDatos.Usuario is read, so a Nothing pDatos would
        ' raise NullReferenceException.
        If Not IsNothing(Reg_Menu_opc) Then
            ' The Menu_Id from the lookup is combined with the caller's pModulo_Id and pOpcion_Id.
            ' For example, with pModulo_Id 4, pOpcion_Id 2 and a lookup whose Menu_Id is 17, the
            ' check runs with 4, 17, 2 and pDatos' Usuario and Password. Only whether the result
            ' is Nothing matters; the returned object is discarded.
            If Not IsNothing(Tseg.Seg_Usuario_Validar_Opcion(pConexion, pModulo_Id, Reg_Menu_opc.Menu_Id, pOpcion_Id, pDatos.Usuario, pDatos.Password)) Then
                ' On success, the reply is exactly what Inv_Despacho_Tiempo_Insert would have
                ' returned if called directly.
                Mensaje = Tinv.Inv_Despacho_Tiempo_Insert(pConexion, pDatos)
            Else
                ' A credential failure and an option failure return different texts, so the client
                ' can tell which check blocked the insert.
                Mensaje = "Usuario o contraseña de usuario que aplica no válido"
            End If
        Else
            Mensaje = "Opción no válida"
        End If

        Return Mensaje
    End Function

    ''' <summary>
    ''' This direct insert has no permission check. It calls the same
    ''' TInventario.Inv_Despacho_Tiempo_Insert that Inv_Despacho_Tiempo_Cambiar reaches after its
    ''' checks pass.
    ''' </summary>
    Public Function Inv_Despacho_Tiempo_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegDespachoTiempo) As String Implements IWCFInventarioAux.Inv_Despacho_Tiempo_Insert
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Inv_Despacho_Tiempo_Insert(pConexion, pDatos)
    End Function

    Public Function Inv_Despacho_Tiempo_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegDespachoTiempo) As String Implements IWCFInventarioAux.Inv_Despacho_Tiempo_Update
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Inv_Despacho_Tiempo_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Uses a six-part key: pEmp_Id, pCEDI_Id, pSuc_Id, then the Long values pPedido_Id,
    ''' pSubPedido_Id and pDetalle_Id. ListKey uses the identical key in the identical order.
    ''' </summary>
    Public Function Inv_Despacho_Tiempo_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCEDI_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPedido_Id As Long, ByVal pSubPedido_Id As Long, ByVal pDetalle_Id As Long) As String Implements IWCFInventarioAux.Inv_Despacho_Tiempo_Delete
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Inv_Despacho_Tiempo_Delete(pConexion, pEmp_Id, pCEDI_Id, pSuc_Id, pPedido_Id, pSubPedido_Id, pDetalle_Id)
    End Function

    Public Function Inv_Despacho_Tiempo_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCEDI_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPedido_Id As Long, ByVal pSubPedido_Id As Long, ByVal pDetalle_Id As Long) As WELVAVEX.AccesoTablas.TRegDespachoTiempo Implements IWCFInventarioAux.Inv_Despacho_Tiempo_ListKey
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Inv_Despacho_Tiempo_ListKey(pConexion, pEmp_Id, pCEDI_Id, pSuc_Id, pPedido_Id, pSubPedido_Id, pDetalle_Id)
    End Function

    Public Function Inv_Despacho_Tiempo_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Inv_Despacho_Tiempo_List
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario

        Return Tinv.Inv_Despacho_Tiempo_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The Pedido_Esp operations mix singular and plural names, such as Pedido_Esp_Anular and
    ''' Pedidos_Esp_Insert. Each forwards to the TInventario method of the same name, except the
    ''' date list, which calls PedidoEsp_Consultar_X_Fechas.
    ''' </summary>
    Public Function Pedido_Esp_Anular(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String Implements IWCFInventarioAux.Pedido_Esp_Anular

        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Pedido_Esp_Anular(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Anular and Aplicar take only a DataSet, as do Insert and Update.
    ''' </summary>
    Public Function Pedido_Esp_Aplicar(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String Implements IWCFInventarioAux.Pedido_Esp_Aplicar
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Pedido_Esp_Aplicar(pConexion, pDatos)
    End Function

    Public Function Pedidos_Esp_Insert(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String Implements IWCFInventarioAux.Pedidos_Esp_Insert
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Pedidos_Esp_Insert(pConexion, pDatos)
    End Function

    Public Function Pedidos_Esp_Update(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String Implements IWCFInventarioAux.Pedidos_Esp_Update
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.Pedidos_Esp_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Delete and ListKey both key on pEmp_Id, pSuc_Id and a Long pPedido_Id.
    ''' </summary>
    Public Function Pedidos_Esp_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPedido_Id As Long) As String Implements IWCFInventarioAux.Pedidos_Esp_Delete
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.Pedidos_Esp_Delete(pConexion, pEmp_Id, pSuc_Id, pPedido_Id)
    End Function

    Public Function Pedidos_Esp_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPedido_Id As Long) As System.Data.DataSet Implements IWCFInventarioAux.Pedidos_Esp_ListKey
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Pedidos_Esp_ListKey(pConexion, pEmp_Id, pSuc_Id, pPedido_Id)
    End Function

    Public Function Pedidos_Esp_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Pedidos_Esp_List
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Pedidos_Esp_List(pConexion, pParam)
    End Function

    Public Function Pedidos_Esp_ListXProveedor(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Pedidos_Esp_ListXProveedor
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Pedidos_Esp_ListXProveedor(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The date bounds travel inside the ParamFilter; the business method is named
    ''' PedidoEsp_Consultar_X_Fechas.
    ''' </summary>
    Public Function Pedido_Esp_Lista_x_Fechas(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Pedido_Esp_Lista_x_Fechas
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.PedidoEsp_Consultar_X_Fechas(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The Deposito operations call TInventario methods whose names put the verb first.
    ''' Deposito_Retiros_Aplicados calls List_Retiros_Aplicados, Deposito_Insert calls
    ''' Insert_Deposito_Retiro, and Deposito_AjusteManual_Insert calls Insert_Deposito_AjusteManual.
    ''' </summary>
    Public Function Deposito_Retiros_Aplicados(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As WELVAVEX.AccesoTablas.TRegDataSet Implements IWCFInventarioAux.Deposito_Retiros_Aplicados
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario

        Return Tinv.List_Retiros_Aplicados(pConexion, pParam)
    End Function

    Public Function Deposito_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegDepositoRetiro) As String Implements IWCFInventarioAux.Deposito_Insert
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Insert_Deposito_Retiro(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Deposito_Insert returns a String, but this insert returns a TRegDataSet.
    ''' </summary>
    Public Function Deposito_AjusteManual_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegDepositoAjusteManual) As WELVAVEX.AccesoTablas.TRegDataSet Implements IWCFInventarioAux.Deposito_AjusteManual_Insert
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Insert_Deposito_AjusteManual(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Routed to TFacturacion rather than TInventario. It and
    ''' Sugerido_ListMonitoreoDetallePendiente are the two operations in this class that return a
    ''' Boolean.
    ''' </summary>
    Public Function Insertar_Caja_Cierre_Bitacora(ByVal pConexion As String, ByVal pCajaCierre As WELVAVEX.AccesoTablas.TRegCajaCierre) As Boolean Implements IWCFInventarioAux.Insertar_Caja_Cierre_Bitacora
        Dim Tfact As New WELVAVEX.ControlBussness.TFacturacion
        Return Tfact.Insertar_Caja_Cierre_Bitacora(pConexion, pCajaCierre)
    End Function

    ''' <summary>
    ''' Insert takes pEmp_Id and pSuc_Id apart from the DataSet. Update takes a TRegDemanda record,
    ''' and Delete and ListKey need only the Long pDemanda_Id, with no pEmp_Id.
    ''' </summary>
    Public Function Inv_Demanda_Insert(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pDatos As System.Data.DataSet) As String Implements IWCFInventarioAux.Inv_Demanda_Insert
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Inv_Demanda_Insert(pConexion, pEmp_Id, pSuc_Id, pDatos)
    End Function

    Public Function Inv_Demanda_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegDemanda) As String Implements IWCFInventarioAux.Inv_Demanda_Update
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.Inv_Demanda_Update(pConexion, pDatos)
    End Function

    Public Function Inv_Demanda_Delete(ByVal pConexion As String, ByVal pDemanda_Id As Long) As String Implements IWCFInventarioAux.Inv_Demanda_Delete
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.Inv_Demanda_Delete(pConexion, pDemanda_Id)
    End Function

    Public Function Inv_Demanda_ListKey(ByVal pConexion As String, ByVal pDemanda_Id As Long) As WELVAVEX.AccesoTablas.TRegDemanda Implements IWCFInventarioAux.Inv_Demanda_ListKey
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Inv_Demanda_ListKey(pConexion, pDemanda_Id)
    End Function

    Public Function Inv_Demanda_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Inv_Demanda_List
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Inv_Demanda_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The INV_Cola_Picking key has seven parts: pEmp_id, pCedi_id, pSuc_id, pCaja_id,
    ''' pCola_TipoDoc, pCola_Origen and the Long pPedido_id. Delete and ListKey send them in that
    ''' order.
    ''' </summary>
    Public Function INV_Cola_Picking_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegCola_Picking) As String Implements IWCFInventarioAux.INV_Cola_Picking_Insert
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.INV_Cola_Picking_Insert(pConexion, pDatos)
    End Function

    Public Function INV_Cola_Picking_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegCola_Picking) As String Implements IWCFInventarioAux.INV_Cola_Picking_Update
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.INV_Cola_Picking_Update(pConexion, pDatos)
    End Function

    Public Function INV_Cola_Picking_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCedi_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pCola_TipoDoc As Integer, ByVal pCola_Origen As Integer, ByVal pPedido_id As Long) As String Implements IWCFInventarioAux.INV_Cola_Picking_Delete
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.INV_Cola_Picking_Delete(pConexion, pEmp_id, pCedi_id, pSuc_id, pCaja_id, pCola_TipoDoc, pCola_Origen, pPedido_id)
    End Function

    Public Function INV_Cola_Picking_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCedi_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pCola_TipoDoc As Integer, ByVal pCola_Origen As Integer, ByVal pPedido_id As Long) As WELVAVEX.AccesoTablas.TRegCola_Picking Implements IWCFInventarioAux.INV_Cola_Picking_ListKey
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()
        Return Tinv.INV_Cola_Picking_ListKey(pConexion, pEmp_id, pCedi_id, pSuc_id, pCaja_id, pCola_TipoDoc, pCola_Origen, pPedido_id)
    End Function

    Public Function INV_Cola_Picking_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.INV_Cola_Picking_List
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.INV_Cola_Picking_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The Impresor operations extend that seven-part key with pImpresor_id as an eighth and last
    ''' argument.
    ''' </summary>
    Public Function INV_Cola_Picking_Impresor_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegCola_Picking_Impresor) As String Implements IWCFInventarioAux.INV_Cola_Picking_Impresor_Insert
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.INV_Cola_Picking_Impresor_Insert(pConexion, pDatos)
    End Function

    Public Function INV_Cola_Picking_Impresor_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegCola_Picking_Impresor) As String Implements IWCFInventarioAux.INV_Cola_Picking_Impresor_Update
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.INV_Cola_Picking_Impresor_Update(pConexion, pDatos)
    End Function

    Public Function INV_Cola_Picking_Impresor_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCedi_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pCola_TipoDoc As Integer, ByVal pCola_Origen As Integer, ByVal pPedido_id As Long, ByVal pImpresor_id As Integer) As String Implements IWCFInventarioAux.INV_Cola_Picking_Impresor_Delete
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()
        Return TInv.INV_Cola_Picking_Impresor_Delete(pConexion, pEmp_id, pCedi_id, pSuc_id, pCaja_id, pCola_TipoDoc, pCola_Origen, pPedido_id, pImpresor_id)
    End Function

    Public Function INV_Cola_Picking_Impresor_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCedi_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pCola_TipoDoc As Integer, ByVal pCola_Origen As Integer, ByVal pPedido_id As Long, ByVal pImpresor_id As Integer) As WELVAVEX.AccesoTablas.TRegCola_Picking_Impresor Implements IWCFInventarioAux.INV_Cola_Picking_Impresor_ListKey
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()
        Return TInv.INV_Cola_Picking_Impresor_ListKey(pConexion, pEmp_id, pCedi_id, pSuc_id, pCaja_id, pCola_TipoDoc, pCola_Origen, pPedido_id, pImpresor_id)
    End Function

    Public Function INV_Cola_Picking_Impresor_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.INV_Cola_Picking_Impresor_List
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.INV_Cola_Picking_Impresor_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' In the Inv_Guia_Cliente_Encabezado group, Insert, Update and DesAplicar take a
    ''' TRegGuiaClienteEncabezado. Delete, ListKey and ObtenerGuiaTransportista take pEmp_Id,
    ''' pSuc_Id and a Long pGuia_Id, and the remaining operations take only a ParamFilter.
    ''' </summary>
    Public Function Inv_Guia_Cliente_Encabezado_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegGuiaClienteEncabezado) As String Implements IWCFInventarioAux.Inv_Guia_Cliente_Encabezado_Insert
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Inv_Guia_Cliente_Encabezado_Insert(pConexion, pDatos)
    End Function

    Public Function Inv_Guia_Cliente_Encabezado_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegGuiaClienteEncabezado) As String Implements IWCFInventarioAux.Inv_Guia_Cliente_Encabezado_Update
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Inv_Guia_Cliente_Encabezado_Update(pConexion, pDatos)
    End Function

    Public Function Inv_Guia_Cliente_Encabezado_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pGuia_Id As Long) As String Implements IWCFInventarioAux.Inv_Guia_Cliente_Encabezado_Delete
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Inv_Guia_Cliente_Encabezado_Delete(pConexion, pEmp_Id, pSuc_Id, pGuia_Id)
    End Function

    Public Function Inv_Guia_Cliente_Encabezado_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pGuia_Id As Long) As WELVAVEX.AccesoTablas.TRegGuiaClienteEncabezado Implements IWCFInventarioAux.Inv_Guia_Cliente_Encabezado_ListKey
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Inv_Guia_Cliente_Encabezado_ListKey(pConexion, pEmp_Id, pSuc_Id, pGuia_Id)
    End Function

    Public Function Inv_Guia_Cliente_Encabezado_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Inv_Guia_Cliente_Encabezado_List
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Inv_Guia_Cliente_Encabezado_List(pConexion, pParam)
    End Function

    Public Function Inv_Guia_Cliente_Encabezado_Consultar(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Inv_Guia_Cliente_Encabezado_Consultar
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Inv_Guia_Cliente_Encabezado_Consultar(pConexion, pParam)
    End Function

    Public Function Inv_Guia_Cliente_Encabezado_ConsultarDocumentos(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Inv_Guia_Cliente_Encabezado_ConsultarDocumentos
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Inv_Guia_Cliente_Encabezado_ConsultarDocumentos(pConexion, pParam)
    End Function

    Public Function Inv_Guia_Cliente_Encabezado_Imprimir(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Inv_Guia_Cliente_Encabezado_Imprimir
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Inv_Guia_Cliente_Encabezado_Imprimir(pConexion, pParam)
    End Function

    Public Function Inv_Guia_Cliente_Encabezado_ConsultarDocumentosRecibo(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Inv_Guia_Cliente_Encabezado_ConsultarDocumentosRecibo
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Inv_Guia_Cliente_Encabezado_ConsultarDocumentosRecibo(pConexion, pParam)
    End Function

    ''' <summary>
    ''' This is the only operation in the class with array parameters: two String arrays,
    ''' pGuiaTransportista and pGuiaCliente, plus a ParamFilter. They go to
    ''' TInventario.Liquida_Guias, whose name shares nothing with the operation name. Pairing the
    ''' arrays by index, or handling unequal lengths or Nothing, is left to that method.
    ''' </summary>
    Public Function Inv_Guia_Cliente_Encabezado_Liquidar_Guias(ByVal pConexion As String, ByVal pGuiaTransportista() As String, ByVal pGuiaCliente() As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As String Implements IWCFInventarioAux.Inv_Guia_Cliente_Encabezado_Liquidar_Guias

        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Liquida_Guias(pConexion, pGuiaTransportista, pGuiaCliente, pParam)
    End Function


    Public Function Inv_Guia_Cliente_Encabezado_ConsultarDocumentosDetalle(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Inv_Guia_Cliente_Encabezado_ConsultarDocumentosDetalle
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Inv_Guia_Cliente_Encabezado_ConsultarDocumentosDetalle(pConexion, pParam)
    End Function

    Public Function Inv_Guia_Cliente_Encabezado_DesAplicar(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegGuiaClienteEncabezado) As String Implements IWCFInventarioAux.Inv_Guia_Cliente_Encabezado_DesAplicar
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Inv_Guia_Cliente_Encabezado_DesAplicar(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' Returns a String rather than a record or DataSet for the pEmp_Id, pSuc_Id, pGuia_Id key.
    ''' </summary>
    Public Function Inv_Guia_Cliente_Encabezado_ObtenerGuiaTransportista(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pGuia_Id As Long) As String Implements IWCFInventarioAux.Inv_Guia_Cliente_Encabezado_ObtenerGuiaTransportista
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Inv_Guia_Cliente_Encabezado_ObtenerGuiaTransportista(pConexion, pEmp_Id, pSuc_Id, pGuia_Id)
    End Function

    ''' <summary>
    ''' The Transportista group has the same shapes as the Cliente group, using
    ''' TRegGuiaTransportistaEncabezado, and adds ConsultarXCliente.
    ''' </summary>
    Public Function Inv_Guia_Transportista_Encabezado_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegGuiaTransportistaEncabezado) As String Implements IWCFInventarioAux.Inv_Guia_Transportista_Encabezado_Insert
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Inv_Guia_Transportista_Encabezado_Insert(pConexion, pDatos)
    End Function

    Public Function Inv_Guia_Transportista_Encabezado_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegGuiaTransportistaEncabezado) As String Implements IWCFInventarioAux.Inv_Guia_Transportista_Encabezado_Update
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Inv_Guia_Transportista_Encabezado_Update(pConexion, pDatos)
    End Function

    Public Function Inv_Guia_Transportista_Encabezado_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pGuia_Id As Long) As String Implements IWCFInventarioAux.Inv_Guia_Transportista_Encabezado_Delete
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Inv_Guia_Transportista_Encabezado_Delete(pConexion, pEmp_Id, pSuc_Id, pGuia_Id)
    End Function

    Public Function Inv_Guia_Transportista_Encabezado_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pGuia_Id As Long) As WELVAVEX.AccesoTablas.TRegGuiaTransportistaEncabezado Implements IWCFInventarioAux.Inv_Guia_Transportista_Encabezado_ListKey
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Inv_Guia_Transportista_Encabezado_ListKey(pConexion, pEmp_Id, pSuc_Id, pGuia_Id)
    End Function

    Public Function Inv_Guia_Transportista_Encabezado_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Inv_Guia_Transportista_Encabezado_List
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Inv_Guia_Transportista_Encabezado_List(pConexion, pParam)
    End Function

    Public Function Inv_Guia_Transportista_Encabezado_Consultar(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Inv_Guia_Transportista_Encabezado_Consultar
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Inv_Guia_Transportista_Encabezado_Consultar(pConexion, pParam)
    End Function

    Public Function Inv_Guia_Transportista_Encabezado_ConsultarDocumentos(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Inv_Guia_Transportista_Encabezado_ConsultarDocumentos
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Inv_Guia_Transportista_Encabezado_ConsultarDocumentos(pConexion, pParam)
    End Function

    Public Function Inv_Guia_Transportista_Encabezado_Imprimir(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Inv_Guia_Transportista_Encabezado_Imprimir
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Inv_Guia_Transportista_Encabezado_Imprimir(pConexion, pParam)
    End Function

    Public Function Inv_Guia_Transportista_Encabezado_DesAplicar(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegGuiaTransportistaEncabezado) As String Implements IWCFInventarioAux.Inv_Guia_Transportista_Encabezado_DesAplicar
        Dim TInv As New WELVAVEX.ControlBussness.TInventario

        Return TInv.Inv_Guia_Transportista_Encabezado_DesAplicar(pConexion, pDatos)
    End Function

    Public Function Inv_Guia_Transportista_Encabezado_ConsultarXCliente(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Inv_Guia_Transportista_Encabezado_ConsultarXCliente
        ' Only this Transportista method writes parentheses after TInventario; both forms call the
        ' same parameterless constructor.
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Inv_Guia_Transportista_Encabezado_ConsultarXCliente(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The Sugerido operations go to TCompras rather than TInventario, each creating its own new
    ''' instance.
    ''' </summary>
    Public Function Sugerido_ListXEstado_Monitoreo(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Sugerido_ListXEstado_Monitoreo
        Dim TCompras As New WELVAVEX.ControlBussness.TCompras()
        Return TCompras.Sugerido_ListXEstado_Monitoreo(pConexion, pParam)
    End Function

    Public Function Sugerido_ListMonitoreoDetalle(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet Implements IWCFInventarioAux.Sugerido_ListMonitoreoDetalle
        Dim TCompras As New WELVAVEX.ControlBussness.TCompras()
        Return TCompras.Sugerido_ListMonitoreoDetalle(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The operation name says ListMonitoreoDetallePendiente, but it calls
    ''' TCompras.Sugerido_MonitoreoEntradaPendiente and returns that method's Boolean.
    ''' </summary>
    Public Function Sugerido_ListMonitoreoDetallePendiente(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As Boolean Implements IWCFInventarioAux.Sugerido_ListMonitoreoDetallePendiente
        Dim TCompras As New WELVAVEX.ControlBussness.TCompras()
        Return TCompras.Sugerido_MonitoreoEntradaPendiente(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Aplicar and Anular take only a ParamFilter, so everything that identifies what to apply or
    ''' cancel must be inside pParam.
    ''' </summary>
    Public Function Sugerido_AplicarSugeridoDistribucionProveedor(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As String Implements IWCFInventarioAux.Sugerido_AplicarSugeridoDistribucionProveedor
        Dim Tcomp As New WELVAVEX.ControlBussness.TCompras()
        Return Tcomp.Sugerido_AplicarSugeridoDistribucionProveedor(pConexion, pParam)
    End Function

    Public Function Sugerido_AnularSugeridoDistribucionProveedor(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As String Implements IWCFInventarioAux.Sugerido_AnularSugeridoDistribucionProveedor
        Dim Tcomp As New WELVAVEX.ControlBussness.TCompras()
        Return Tcomp.Sugerido_AnularSugeridoDistribucionProveedor(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Returns a String. The key order is pEmp_Id, pCEDI_Id, pSuc_Id and the Long pPedido_Id.
    ''' </summary>
    Public Function Sugerido_ConsultarCola(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCEDI_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPedido_Id As Long) As String Implements IWCFInventarioAux.Sugerido_ConsultarCola
        Dim Tcomp As New WELVAVEX.ControlBussness.TCompras()
        Return Tcomp.Sugerido_ConsultarCola(pConexion, pEmp_Id, pCEDI_Id, pSuc_Id, pPedido_Id)
    End Function

    ''' <summary>
    ''' The service names add Entrega. This one calls TInventario.Inv_List_FactPendientes and
    ''' returns a TRegDataSet, and the insert below calls Inv_Insert_FactPendientes.
    ''' </summary>
    Public Function Inv_List_FactPendientesEntrega(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As WELVAVEX.AccesoTablas.TRegDataSet Implements IWCFInventarioAux.Inv_List_FactPendientesEntrega
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Inv_List_FactPendientes(pConexion, pParam)
    End Function

    Public Function Inv_Insert_FactPendientesEntrega(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegFacturaPendiente) As String Implements IWCFInventarioAux.Inv_Insert_FactPendientesEntrega
        Dim Tinv As New WELVAVEX.ControlBussness.TInventario()

        Return Tinv.Inv_Insert_FactPendientes(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' pBodega_Id accompanies the DataSet, and the result is a DataSet from
    ''' TInventario.Pedido_ValidarMaximoXArticulo.
    ''' </summary>
    Public Function Pedido_ValidarMaximoXArticulo(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet, ByVal pBodega_Id As Integer) As System.Data.DataSet Implements IWCFInventarioAux.Pedido_ValidarMaximoXArticulo
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Pedido_ValidarMaximoXArticulo(pConexion, pDatos, pBodega_Id)
    End Function

    ''' <summary>
    ''' Takes a DataSet and returns a DataSet, with no bodega argument, unlike the maximum check
    ''' above.
    ''' </summary>
    Public Function Pedido_ValidarDisponibleCEDI(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As System.Data.DataSet Implements IWCFInventarioAux.Pedido_ValidarDisponibleCEDI
        Dim TInv As New WELVAVEX.ControlBussness.TInventario()

        Return TInv.Pedido_ValidarDisponibleCEDI(pConexion, pDatos)
    End Function

End Class
