' Exposes inventory, purchasing, stock-count, order, dispatch and cash-register operations as a
' WCF service, with each contract operation mapped to a single call on a business object. Apart
' from the empty DoWork and the Inventario_Eco probe, each operation creates a new TInventario,
' TFacturacion or TCatalogo. It then passes that object the caller's connection string and
' arguments and returns the result untouched. The class has no fields, so nothing carries from one
' call to the next. No operation catches exceptions, so a failure inside a business object leaves
' the operation and reaches the client as a WCF fault. Every signature must match IWCFInventario,
' so changing one means changing the contract and the callee together.
Imports WELVAVEX
Imports WELVAVEX.ControlBussness

''' <summary>
''' Required means the host must run WCF in ASP.NET compatibility mode. If the hosting configuration
''' does not enable that mode, the service fails when it is activated instead of answering calls.
''' </summary>
<System.ServiceModel.Activation.AspNetCompatibilityRequirements(RequirementsMode:=System.ServiceModel.Activation.AspNetCompatibilityRequirementsMode.Required)>
Public Class WCFInventario
    Implements IWCFInventario

    ''' <summary>
    ''' This contract member has an empty body. A call does nothing, creates no business object and
    ''' returns no data.
    ''' </summary>
    Public Sub DoWork() Implements IWCFInventario.DoWork
    End Sub

    ''' <summary>
    ''' Looks up one article keyed by company, branch, warehouse and article code. A new TInventario
    ''' is created for the call, and its TRegAXBXS result is returned directly with no local copy
    ''' and no checks.
    ''' </summary>
    Public Function Articulo_ListKey(pConexion As String, pEmpId As Integer, pSucId As Integer, pBodegaId As Integer, pArticulo_Id As String) As AccesoTablas.TRegAXBXS Implements IWCFInventario.Articulo_ListKey
        Dim OTInventario As New TInventario
        Return OTInventario.Articulo_ListKey(pConexion, pEmpId, pSucId, pBodegaId, pArticulo_Id)
    End Function

    ''' <summary>
    ''' Works like Articulo_ListKey but takes no warehouse argument. The callee receives only
    ''' company, branch and article code, so any warehouse choice is made inside TInventario.
    ''' </summary>
    Public Function Articulo_ListKeyXSucursal(pConexion As String, pEmpId As Integer, pSucId As Integer, pArticulo_Id As String) As AccesoTablas.TRegAXBXS Implements IWCFInventario.Articulo_ListKeyXSucursal
        Dim OTInventario As New TInventario
        Return OTInventario.Articulo_ListKeyXSucursal(pConexion, pEmpId, pSucId, pArticulo_Id)
    End Function


    ''' <summary>
    ''' Contract name and callee name differ: the business method is spelled
    ''' Aticulo_DemeArtxTipoSucursal. Searching for the contract name alone will not find the
    ''' implementation.
    ''' </summary>
    Public Function Articulo_DemeArtxTipoSucursal(pConexion As String, pEmpId As Integer, pSucId As Integer, pArticulo_Id As String) As DataSet Implements IWCFInventario.Articulo_DemeArtxTipoSucursal
        Dim OTInventario As New TInventario
        Return OTInventario.Aticulo_DemeArtxTipoSucursal(pConexion, pEmpId, pSucId, pArticulo_Id)
    End Function
    ''' <summary>
    ''' No access modifier is written here, and Visual Basic makes such class procedures Public.
    ''' This and the other bare Function members are therefore as reachable as those marked Public.
    ''' The callee's DataSet is returned as is, Nothing included.
    ''' </summary>
    Function Articulo_List(pConexion As String, pEmpId As Integer, pSucId As Integer, pArticulo_Id As String) As DataSet Implements IWCFInventario.Articulo_List
        Dim OTInventario As New TInventario
        Return OTInventario.Articulo_List(pConexion, pEmpId, pSucId, pArticulo_Id)
    End Function

    ''' <summary>
    ''' This is the widest operation in the service, with eighteen arguments. They cover company,
    ''' distribution centre, branch, till, order and order type, pre-invoice, customer, document
    ''' type, user, a payment DataSet, consecutive, customer name, rounding, cash change,
    ''' sub-document and a credit-limit override flag.
    ''' </summary>
    Public Function Despacho_Facturar(pConexion As String, pEmp_id As Integer, pCedi_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pPedido_id As Long, pPedido_Tipo As WELVAVEX.AccesoTablas.Tipo_Pedido, pPreFactura_id As Long, pCliente_id As Integer, pTipoDoc As Integer, pUsuario_id As Integer, pFormaPago As DataSet, pConsecutivo As Double, pNombreCliente As String, pRedondeo As Double, pCambioEfec As Double, pSubDoc As Integer, pTienePermisoSuperarLimiteCredito As Boolean) As AccesoTablas.TRegArrayFacturas Implements IWCFInventario.Despacho_Facturar

        Dim ObjRetorno As AccesoTablas.TRegArrayFacturas

        Dim OTInventario As New TInventario

        ' Arguments go to the callee by position. Several neighbours share a type (Integer ids,
        ' Double amounts), so swapping two of them would still compile but send values into the
        ' wrong slot.
        ObjRetorno = OTInventario.Despacho_Facturar(pConexion, pEmp_id, pCedi_id, pSuc_id, pCaja_id, pPedido_id, pPedido_Tipo, pPreFactura_id, pCliente_id, pTipoDoc, pUsuario_id, pFormaPago, pConsecutivo, pNombreCliente, pRedondeo, pCambioEfec, pSubDoc, pTienePermisoSuperarLimiteCredito)

        ' The TRegArrayFacturas built by the callee is returned unchanged. This layer adds no
        ' totals and does not check whether invoicing succeeded.
        Return ObjRetorno

    End Function

    ''' <summary>
    ''' Purchase query by article, driven entirely by the ParamFilter record. Which filter fields
    ''' are used is decided by TInventario, not here.
    ''' </summary>
    Public Function Articulo_Consulta_Compras(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Articulo_Consulta_Compras

        Dim Ds As DataSet
        Dim OTInventario As New TInventario

        Ds = OTInventario.Articulo_Consulta_Compras(pConexion, pParam)


        Return Ds

    End Function

    ''' <summary>
    ''' Takes the invoice array returned by Despacho_Facturar plus a filter and a pre-invoice
    ''' number. The pre-invoice number is Integer here but Long in Despacho_Facturar, so an id above
    ''' Integer.MaxValue cannot be passed through this operation.
    ''' </summary>
    Public Function Despacho_Enviar_Factura_Email(pConexion As String, pDetalle As AccesoTablas.TRegArrayFacturas, pParam As AccesoTablas.ParamFilter, pPrefactura_Id As Integer) As String Implements IWCFInventario.Despacho_Enviar_Factura_Email

        Dim Result As String
        Dim OTInventario As New TInventario

        ' The returned string is the caller's only report on how the e-mail step ended. Nothing
        ' here interprets it.
        Result = OTInventario.Despacho_Enviar_Factura_Email(pConexion, pDetalle, pParam, pPrefactura_Id)

        Return Result

    End Function

    ''' <summary>
    ''' Article search by location relation for a company and branch, with no warehouse argument.
    ''' The DataSet from TInventario is passed straight back.
    ''' </summary>
    Public Function BuscarArticulo_X_Relacion_Ubicacion(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pArticulo_Id As String) As DataSet Implements IWCFInventario.BuscarArticulo_X_Relacion_Ubicacion
        Dim ds As DataSet

        Dim OTInventario As New TInventario
        ds = OTInventario.BuscarArticulo_X_Relacion_Ubicacion(pConexion, pEmp_Id, pSuc_Id, pArticulo_Id)
        Return ds
    End Function

    ''' <summary>
    ''' In-transit query by article; all criteria travel inside the ParamFilter. A new TInventario
    ''' is created for this single call and then discarded.
    ''' </summary>
    Public Function Consulta_Transitos_X_Articulos(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Consulta_Transitos_X_Articulos

        Dim ds As DataSet
        Dim OTInventario As New TInventario
        ds = OTInventario.Consulta_Transitos_X_Articulos(pConexion, pParam)
        Return ds

    End Function

    ''' <summary>
    ''' Moves pending orders from one customer id to another for the given company, branch and user.
    ''' The Boolean result comes from the callee, and False is returned as is, without further
    ''' detail.
    ''' </summary>
    Public Function Trasladar_Pedido_Cliente(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pUsuario_Id As Integer, pCliente_Id As Integer, pCliente_Nuevo_Id As Integer) As Boolean Implements IWCFInventario.Trasladar_Pedido_Cliente

        Dim OTInventario As New TInventario
        Dim Resultado As Boolean


        ' The old customer id comes before the new one in both signatures. Swapping them would
        ' still compile and would move orders in the opposite direction.
        Resultado = OTInventario.Trasladar_Pedido_Cliente(pConexion, pEmp_Id, pSuc_Id, pUsuario_Id, pCliente_Id, pCliente_Nuevo_Id)

        Return Resultado

    End Function

    ''' <summary>
    ''' Excess-stock query between an origin branch/warehouse and a destination branch/warehouse
    ''' over a number of days. All seven arguments keep their order in the call.
    ''' </summary>
    Public Function Consulta_Articulos_Excesos(pConexion As String, pEmpId As Integer, pSucId As Integer, pBodegaId As Integer, pSuc_Destino As Integer, pBodega_Destino As Integer, pCantidadDias As Integer) As DataSet Implements IWCFInventario.Consulta_Articulos_Excesos
        Dim ds As DataSet
        Dim OTInventario As New TInventario
        ds = OTInventario.Consulta_Articulos_Excesos(pConexion, pEmpId, pSucId, pBodegaId, pSuc_Destino, pBodega_Destino, pCantidadDias)
        Return ds
    End Function

    ''' <summary>
    ''' Tax breakdown for the articles of one pre-invoice. Here the pre-invoice id is a Long,
    ''' matching Despacho_Facturar rather than the Integer used for e-mailing.
    ''' </summary>
    Public Function Retorna_Impuesto_Articulos(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPrefactura_Id As Long) As DataSet Implements IWCFInventario.Retorna_Impuesto_Articulos

        Dim OTInventario As New TInventario
        Dim ds As DataSet

        ds = OTInventario.Retorna_Impuesto_Articulos(pConexion, pEmp_Id, pSuc_Id, pPrefactura_Id)

        Return ds

    End Function

    ''' <summary>
    ''' Creates a stock movement from a client-built DataSet. The structure of the tables and
    ''' columns is agreed between the client and TInventario; this layer does not inspect it.
    ''' </summary>
    Function Movimiento_Insert(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.Movimiento_Insert

        Dim Result As String
        Dim OTInventario As New TInventario

        ' The string result is passed back unchanged. Whether it carries a new id or a message
        ' depends on the callee.
        Result = OTInventario.Movimiento_Insert(pConexion, pDatos)

        Return Result

    End Function


    ''' <summary>
    ''' Update counterpart of Movimiento_Insert, taking the same kind of DataSet and returning the
    ''' callee's string.
    ''' </summary>
    Function Movimiento_Update(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.Movimiento_Update
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Movimiento_Update(pConexion, pDatos)

        Return Result
    End Function

    ''' <summary>
    ''' Deletes one movement identified by company, branch, warehouse and movement id. This layer
    ''' asks for no confirmation and checks no state.
    ''' </summary>
    Public Function Movimiento_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pMov_Id As Integer) As String Implements IWCFInventario.Movimiento_Delete

        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Movimiento_Delete(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pMov_Id)

        Return Result

    End Function

    ''' <summary>
    ''' Reads one movement by its key plus a type value. The type is part of the lookup and goes
    ''' straight to the callee with the other key parts.
    ''' </summary>
    Public Function Movimiento_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pTipo As Integer, pMov_Id As Integer) As DataSet Implements IWCFInventario.Movimiento_ListKey

        Dim dsDatos As DataSet
        Dim OTInventario As New TInventario

        dsDatos = OTInventario.Movimiento_ListKey(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pTipo, pMov_Id)

        Return dsDatos

    End Function

    ''' <summary>
    ''' Key lookup used for receiving a movement. It adds origin branch and warehouse to the
    ''' destination key so the callee can find the transfer from the receiving side.
    ''' </summary>
    Public Function Movimiento_ListKeyRecepcion(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pMov_Id As Integer, pSuc_Origen As Integer, pBodega_Origen As Integer) As DataSet Implements IWCFInventario.Movimiento_ListKeyRecepcion

        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Movimiento_ListKeyRecepcion(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pMov_Id, pSuc_Origen, pBodega_Origen)

        Return ds

    End Function

    ''' <summary>
    ''' Validates transfers for a set of articles passed as one string. Any format or separator
    ''' inside pArticulos is interpreted by TInventario.
    ''' </summary>
    Public Function Movimiento_Validar_Traslados(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pArticulos As String) As DataSet Implements IWCFInventario.Movimiento_Validar_Traslados

        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Movimiento_Validar_Traslados(pConexion, pEmp_Id, pSuc_Id, pArticulos)

        Return ds

    End Function

    ''' <summary>
    ''' Movement list filtered by ParamFilter; the result DataSet is returned as built.
    ''' </summary>
    Public Function Movimiento_List(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Movimiento_List

        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Movimiento_List(pConexion, pParam)

        Return ds

    End Function

    ''' <summary>
    ''' Movement list for a company and branch by type, state and date range. Both dates are passed
    ''' through; the callee decides how the range bounds apply.
    ''' </summary>
    Public Function Movimiento_ListaXFechas(pConexion As String, pEmpId As Integer, pSucId As Integer, pTipo As Integer, pEstado As String, pFechaDesde As Date, pFechaHasta As Date) As DataSet Implements IWCFInventario.Movimiento_ListaXFechas

        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Movimiento_ListaXFechas(pConexion, pEmpId, pSucId, pTipo, pEstado, pFechaDesde, pFechaHasta)

        Return ds

    End Function

    ''' <summary>
    ''' Receiving-side version of Movimiento_ListaXFechas, with an identical signature but routed to
    ''' Movimiento_ListaXFechasRecepcion.
    ''' </summary>
    Public Function Movimiento_ListaXFechasRecepcion(pConexion As String, pEmpId As Integer, pSucId As Integer, pTipo As Integer, pEstado As String, pFechaDesde As Date, pFechaHasta As Date) As DataSet Implements IWCFInventario.Movimiento_ListaXFechasRecepcion

        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Movimiento_ListaXFechasRecepcion(pConexion, pEmpId, pSucId, pTipo, pEstado, pFechaDesde, pFechaHasta)

        Return ds

    End Function

    ''' <summary>
    ''' Applies a movement described by a DataSet. The string returned by the callee is the only
    ''' outcome this operation reports.
    ''' </summary>
    Public Function Movimiento_Aplicar(pConexion As String, pMov As DataSet) As String Implements IWCFInventario.Movimiento_Aplicar

        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Movimiento_Aplicar(pConexion, pMov)

        Return Result

    End Function

    ''' <summary>
    ''' Marks a movement as received using the same DataSet shape as Movimiento_Aplicar, but through
    ''' the receiving method.
    ''' </summary>
    Public Function Movimiento_Recibir(pConexion As String, pMov As DataSet) As String Implements IWCFInventario.Movimiento_Recibir

        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Movimiento_Recibir(pConexion, pMov)

        Return Result

    End Function

    ''' <summary>
    ''' General movement query by ParamFilter. Only the connection string and the filter cross into
    ''' TInventario.
    ''' </summary>
    Public Function Movimiento_ConsultaMovimientos(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Movimiento_ConsultaMovimientos

        Dim ds As DataSet
        Dim OTInventario As New TInventario


        ds = OTInventario.Movimiento_ConsultaMovimientos(pConexion, pParam)

        Return ds

    End Function

    ''' <summary>
    ''' Checks availability for a movement using the ParamFilter criteria and returns the callee's
    ''' DataSet.
    ''' </summary>
    Public Function Movimiento_Verifica_Disponibles(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Movimiento_Verifica_Disponibles

        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Movimiento_Verifica_Disponibles(pConexion, pParam)

        Return ds

    End Function

    ''' <summary>
    ''' dsAjuste is declared ByRef, so if the business call replaces the DataSet variable it
    ''' receives, the caller's variable is replaced as well. The string result is returned
    ''' separately.
    ''' </summary>
    Public Function Verificar_CantidadesAjuste(pConexion As String, ByRef dsAjuste As DataSet) As String Implements IWCFInventario.Verificar_CantidadesAjuste

        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Verificar_CantidadesAjuste(pConexion, dsAjuste)

        Return Result

    End Function

    ''' <summary>
    ''' Movement state query driven by ParamFilter.
    ''' </summary>
    Public Function Movimiento_ConsultarEstado(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Movimiento_ConsultarEstado
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Movimiento_ConsultarEstado(pConexion, pParam)
        Return ds
    End Function

    ''' <summary>
    ''' Reads the resolution data for one movement. The key has the same five parts as
    ''' Movimiento_ListKey, in the same order.
    ''' </summary>
    Public Function Movimiento_ListaDatosResolucion(pConexion As String, pEmpId As Integer, pSucId As Integer, pBodegaId As Integer, pTipo As Integer, pMov_Id As Integer) As DataSet Implements IWCFInventario.Movimiento_ListaDatosResolucion
        Dim dsDatos As DataSet
        Dim OTInventario As New TInventario

        dsDatos = OTInventario.Movimiento_ListaDatosResolucion(pConexion, pEmpId, pSucId, pBodegaId, pTipo, pMov_Id)

        Return dsDatos
    End Function

    ''' <summary>
    ''' Validates a bulk spreadsheet load of articles held in a single string. pObtieneExistencia is
    ''' passed through so the callee can decide whether to include existing stock.
    ''' </summary>
    Public Function Movimiento_ValidaExcelMasivo(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pArticulos As String, pObtieneExistencia As Boolean) As DataSet Implements IWCFInventario.Movimiento_ValidaExcelMasivo

        Dim dsDatos As DataSet
        Dim OTInventario As New TInventario

        dsDatos = OTInventario.Movimiento_ValidaExcelMasivo(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pArticulos, pObtieneExistencia)

        Return dsDatos

    End Function

    ' Ajustes
    Function Articulo_CompuestoList(pConexion As String, pEmpId As Integer, pSucId As Integer, pBodegaId As Integer, pAjusteId As Integer) As DataSet Implements IWCFInventario.Articulo_CompuestoList
        ' Adjustment section: lists the composed articles of one adjustment, keyed by company,
        ' branch, warehouse and adjustment id.
        Dim dsDatos As DataSet
        Dim OTInventario As New TInventario

        dsDatos = OTInventario.Articulo_CompuestoList(pConexion, pEmpId, pSucId, pBodegaId, pAjusteId)

        Return dsDatos
    End Function

    ''' <summary>
    ''' Creates an adjustment from a DataSet. Like the movement operations, it returns the callee's
    ''' string without interpreting it.
    ''' </summary>
    Function Ajuste_Insert(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.Ajuste_Insert
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Ajuste_Insert(pConexion, pDatos)

        Return Result
    End Function

    ''' <summary>
    ''' Update counterpart of Ajuste_Insert, using the same DataSet-in, string-out shape.
    ''' </summary>
    Function Ajuste_Update(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.Ajuste_Update
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Ajuste_Update(pConexion, pDatos)

        Return Result
    End Function

    ''' <summary>
    ''' Deletes one adjustment by its four-part key.
    ''' </summary>
    Function Ajuste_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pAjuste_Id As Integer) As String Implements IWCFInventario.Ajuste_Delete
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Ajuste_Delete(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pAjuste_Id)

        Return Result
    End Function

    ''' <summary>
    ''' Reads one adjustment by key. This method names its company parameter pEmp_id, but the
    ''' position matches the other key operations.
    ''' </summary>
    Function Ajuste_ListKey(pConexion As String, pEmp_id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pAjuste_Id As Integer) As DataSet Implements IWCFInventario.Ajuste_ListKey
        Dim dsDatos As DataSet
        Dim OTInventario As New TInventario

        dsDatos = OTInventario.Ajuste_ListKey(pConexion, pEmp_id, pSuc_Id, pBodega_Id, pAjuste_Id)

        Return dsDatos
    End Function

    ''' <summary>
    ''' Adjustment list by ParamFilter.
    ''' </summary>
    Function Ajuste_List(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Ajuste_List
        Dim dsDatos As DataSet
        Dim OTInventario As New TInventario

        dsDatos = OTInventario.Ajuste_List(pConexion, pParam)

        Return dsDatos
    End Function

    ''' <summary>
    ''' Adjustment list by warehouse, state and date range. Unlike Movimiento_ListaXFechas there is
    ''' no type argument; a warehouse id takes its place.
    ''' </summary>
    Function Ajuste_ListaXFechas(pConexion As String, pEmpId As Integer, pSucId As Integer, pBodegaId As Integer, pEstado As String, pFechaDesde As Date, pFechaHasta As Date) As DataSet Implements IWCFInventario.Ajuste_ListaXFechas

        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Ajuste_ListaXFechas(pConexion, pEmpId, pSucId, pBodegaId, pEstado, pFechaDesde, pFechaHasta)

        Return ds

    End Function

    ''' <summary>
    ''' Applies an adjustment described by a DataSet and returns the callee's result string.
    ''' </summary>
    Public Function Ajuste_Aplicar(pConexion As String, pAjuste As DataSet) As String Implements IWCFInventario.Ajuste_Aplicar
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Ajuste_Aplicar(pConexion, pAjuste)

        Return Result
    End Function

    ''' <summary>
    ''' Cost adjustments use a typed TRegAjusteCosto record instead of a DataSet. The record is
    ''' passed to the callee whole.
    ''' </summary>
    Public Function Ajuste_Costo_Insert(pConexion As String, pDatos As AccesoTablas.TRegAjusteCosto) As String Implements IWCFInventario.Ajuste_Costo_Insert

        Dim OTInventario As New TInventario
        Dim Resultado As String

        Resultado = OTInventario.Ajuste_Costo_Insert(pConexion, pDatos)

        Return Resultado

    End Function

    ''' <summary>
    ''' Update counterpart of Ajuste_Costo_Insert, taking the same record type.
    ''' </summary>
    Public Function Ajuste_Costo_Update(pConexion As String, pDatos As AccesoTablas.TRegAjusteCosto) As String Implements IWCFInventario.Ajuste_Costo_Update

        Dim OTInventario As New TInventario
        Dim Resultado As String

        Resultado = OTInventario.Ajuste_Costo_Update(pConexion, pDatos)

        Return Resultado

    End Function

    ''' <summary>
    ''' Deletes a cost adjustment by company, branch and a Long id. There is no warehouse part,
    ''' unlike quantity adjustments.
    ''' </summary>
    Public Function Ajuste_Costo_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pAjuste_Id As Long) As String Implements IWCFInventario.Ajuste_Costo_Delete
        Dim Resultado As String
        Dim OTInventario As New TInventario

        Resultado = OTInventario.Ajuste_Costo_Delete(pConexion, pEmp_Id, pSuc_Id, pAjuste_Id)

        Return Resultado
    End Function

    ''' <summary>
    ''' Returns the TRegAjusteCosto for one key straight from the callee, with no local variable.
    ''' </summary>
    Public Function Ajuste_Costo_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pAjuste_Id As Long) As AccesoTablas.TRegAjusteCosto Implements IWCFInventario.Ajuste_Costo_ListKey
        Dim OTInventario As New TInventario

        Return OTInventario.Ajuste_Costo_ListKey(pConexion, pEmp_Id, pSuc_Id, pAjuste_Id)
    End Function

    ''' <summary>
    ''' Cost adjustment list by ParamFilter.
    ''' </summary>
    Public Function Ajuste_Costo_List(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Ajuste_Costo_List
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Ajuste_Costo_List(pConexion, pParam)

        Return ds
    End Function

    ''' <summary>
    ''' Contract name uses List_X_Fecha, but the callee is Ajuste_Costo_ListaXFechas. The arguments
    ''' are the same: state plus a date range.
    ''' </summary>
    Public Function Ajuste_Costo_List_X_Fecha(pConexion As String, pEmpId As Integer, pSucId As Integer, pEstado As String, pFechaDesde As Date, pFechaHasta As Date) As DataSet Implements IWCFInventario.Ajuste_Costo_List_X_Fecha

        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Ajuste_Costo_ListaXFechas(pConexion, pEmpId, pSucId, pEstado, pFechaDesde, pFechaHasta)

        Return ds

    End Function

    ''' <summary>
    ''' Applies a cost adjustment passed as the typed record. The string result is returned as the
    ''' callee produced it.
    ''' </summary>
    Public Function Ajuste_Costo_Aplicar(pConexion As String, pAjuste As AccesoTablas.TRegAjusteCosto) As String Implements IWCFInventario.Ajuste_Costo_Aplicar

        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Ajuste_Costo_Aplicar(pConexion, pAjuste)

        Return Result

    End Function

    ' Ordenes locales
    Function Orden_Local_Insert(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.Orden_Local_Insert
        ' Local orders section: inserts an order from a DataSet and returns the callee's string.
        Dim Result As String
        Dim OTInventario As New TInventario


        Result = OTInventario.Orden_Local_Insert(pConexion, pDatos)

        Return Result

    End Function

    ''' <summary>
    ''' Updates a local order from a DataSet through the matching TInventario method.
    ''' </summary>
    Function Orden_Local_Update(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.Orden_Local_Update
        Dim Result As String
        Dim OTInventario As New TInventario


        Result = OTInventario.Orden_Local_Update(pConexion, pDatos)

        Return Result
    End Function

    ''' <summary>
    ''' Deletes a local order by company, branch, warehouse and an Integer order id.
    ''' Orden_Local_Anular takes the order id as Long instead.
    ''' </summary>
    Function Orden_Local_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pOrden_Id As Integer) As String Implements IWCFInventario.Orden_Local_Delete
        Dim Result As String
        Dim OTInventario As New TInventario


        Result = OTInventario.Orden_Local_Delete(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pOrden_Id)

        Return Result
    End Function

    ''' <summary>
    ''' Reads one local order by key plus a type value. The order id comes before the type in both
    ''' the signature and the call.
    ''' </summary>
    Function Orden_Local_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pOrden_Id As Integer, pTipo As Integer) As DataSet Implements IWCFInventario.Orden_Local_ListKey
        Dim dsDatos As DataSet
        Dim OTInventario As New TInventario

        dsDatos = OTInventario.Orden_Local_ListKey(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pOrden_Id, pTipo)


        Return dsDatos

    End Function

    ''' <summary>
    ''' Same key and type arguments as Orden_Local_ListKey, but the call returns the counting view
    ''' of the order.
    ''' </summary>
    Function Orden_Local_ListConteo(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pOrden_Id As Integer, pTipo As Integer) As DataSet Implements IWCFInventario.Orden_Local_ListConteo
        Dim dsDatos As DataSet
        Dim OTInventario As New TInventario

        dsDatos = OTInventario.Orden_Local_ListConteo(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pOrden_Id, pTipo)

        Return dsDatos
    End Function

    ''' <summary>
    ''' Local order list by ParamFilter.
    ''' </summary>
    Function Orden_Local_List(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Orden_Local_List
        Dim dsDatos As DataSet
        Dim OTInventario As New TInventario

        dsDatos = OTInventario.Orden_Local_List(pConexion, pParam)

        Return dsDatos
    End Function

    ''' <summary>
    ''' Sales statistics for local ordering. It returns a DataTable rather than a DataSet, as the
    ''' other statistic operations below also do.
    ''' </summary>
    Function Orden_Local_Estadistica_Venta(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataTable Implements IWCFInventario.Orden_Local_Estadistica_Venta
        Dim dt As DataTable
        Dim OTInventario As New TInventario

        dt = OTInventario.Orden_Local_Estadistica_Venta(pConexion, pParam)

        Return dt
    End Function

    ''' <summary>
    ''' Detail-level counterpart of Orden_Local_Estadistica_Venta, using the same ParamFilter input
    ''' and DataTable output.
    ''' </summary>
    Function Orden_Local_Estadistica_Venta_Detalle(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataTable Implements IWCFInventario.Orden_Local_Estadistica_Venta_Detalle
        Dim dt As DataTable
        Dim OTInventario As New TInventario

        dt = OTInventario.Orden_Local_Estadistica_Venta_Detalle(pConexion, pParam)

        Return dt
    End Function

    ''' <summary>
    ''' Cost statistics for local ordering, returned as a DataTable.
    ''' </summary>
    Function Orden_Local_Estadistica_Costo(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataTable Implements IWCFInventario.Orden_Local_Estadistica_Costo
        Dim dt As DataTable
        Dim OTInventario As New TInventario

        dt = OTInventario.Orden_Local_Estadistica_Costo(pConexion, pParam)

        Return dt
    End Function

    ''' <summary>
    ''' Season statistics for local ordering, returned as a DataTable.
    ''' </summary>
    Function Orden_Local_Estadistica_Temporada(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataTable Implements IWCFInventario.Orden_Local_Estadistica_Temporada
        Dim dt As DataTable
        Dim OTInventario As New TInventario

        dt = OTInventario.Orden_Local_Estadistica_Temporada(pConexion, pParam)

        Return dt
    End Function

    ''' <summary>
    ''' Purchase history used by local ordering. It is the only history operation here, and it
    ''' returns the callee's DataTable.
    ''' </summary>
    Public Function Orden_Local_Historico_Compras(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataTable Implements IWCFInventario.Orden_Local_Historico_Compras

        Dim dt As DataTable
        Dim OTInventario As New TInventario

        dt = OTInventario.Orden_Local_Historico_Compras(pConexion, pParam)

        Return dt

    End Function

    ''' <summary>
    ''' Local order list by state and date range, with no warehouse or supplier filter.
    ''' </summary>
    Function Orden_Local_ListXFechas(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pEstado As String, pFecha_Inicial As Date, pFecha_Final As Date) As DataSet Implements IWCFInventario.Orden_Local_ListXFechas
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Orden_Local_ListXFechas(pConexion, pEmp_Id, pSuc_Id, pEstado, pFecha_Inicial, pFecha_Final)

        Return ds
    End Function

    ''' <summary>
    ''' Extends Orden_Local_ListXFechas with a supplier id and an order id. Both are appended after
    ''' the dates in the same order in the call.
    ''' </summary>
    Public Function Orden_Local_ListXFechas_Proveedor(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pEstado As String, pFecha_Inicial As Date, pFecha_Final As Date, pProveedor As Integer, pOrden_Id As Integer) As DataSet Implements IWCFInventario.Orden_Local_ListXFechas_Proveedor

        Dim OTInventario As New TInventario
        Dim ds As DataSet


        ds = OTInventario.Orden_Local_ListXFechas_Proveedor(pConexion, pEmp_Id, pSuc_Id, pEstado, pFecha_Inicial, pFecha_Final, pProveedor, pOrden_Id)

        Return ds

    End Function

    ''' <summary>
    ''' Applies a single local order described by a DataSet.
    ''' </summary>
    Function Orden_Local_Aplicar(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.Orden_Local_Aplicar
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Orden_Local_Aplicar(pConexion, pDatos)

        Return Result
    End Function

    ''' <summary>
    ''' Bulk apply for local orders. It returns a DataSet rather than a string, so per-order
    ''' outcomes can come back together. The callee is named Orden_Local_AplicarMasivamente, without
    ''' the inner underscore.
    ''' </summary>
    Public Function Orden_Local_Aplicar_Masivamente(pConexion As String, pDatos As DataSet, pUsuario_id As Integer) As DataSet Implements IWCFInventario.Orden_Local_Aplicar_Masivamente

        Dim OTInventario As New TInventario
        Dim Ds As DataSet

        Ds = OTInventario.Orden_Local_AplicarMasivamente(pConexion, pDatos, pUsuario_id)

        Return Ds

    End Function

    ''' <summary>
    ''' Bulk cancel for local orders. Its shape mirrors the bulk apply and it forwards to
    ''' Orden_Local_AnularMasivamente.
    ''' </summary>
    Public Function Orden_Local_Anular_Masivamente(pConexion As String, pDatos As DataSet, pUsuario_id As Integer) As DataSet Implements IWCFInventario.Orden_Local_Anular_Masivamente

        Dim OTInventario As New TInventario
        Dim Ds As DataSet

        Ds = OTInventario.Orden_Local_AnularMasivamente(pConexion, pDatos, pUsuario_id)

        Return Ds

    End Function

    ''' <summary>
    ''' Cancels one local order. The order id and user id are Long here, and the warehouse id comes
    ''' after the order id, an order unlike the delete operation.
    ''' </summary>
    Public Function Orden_Local_Anular(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pOrden_id As Long, pBodega_id As Integer, pUsuario_id As Long) As String Implements IWCFInventario.Orden_Local_Anular

        Dim Result As String
        Dim OTInventario As New TInventario


        Result = OTInventario.Orden_Local_Anular(pConexion, pEmp_id, pSuc_id, pOrden_id, pBodega_id, pUsuario_id)

        Return Result

    End Function

    ''' <summary>
    ''' Scans one order line. A TRegOrdenDetalle goes in and the callee's updated record comes out;
    ''' the callee is spelled Orden_Local_Scanea.
    ''' </summary>
    Function Orden_Local_Scanea(pConexion As String, pRegDetalle As AccesoTablas.TRegOrdenDetalle) As AccesoTablas.TRegOrdenDetalle Implements IWCFInventario.Orden_Local_Scanea
        Dim Result As AccesoTablas.TRegOrdenDetalle
        Dim OTInventario As New TInventario

        Result = OTInventario.Orden_Local_Scanea(pConexion, pRegDetalle)

        Return Result
    End Function

    ''' <summary>
    ''' Suggests articles for a local order from ParamFilter criteria.
    ''' </summary>
    Function Orden_Local_SugerirArticulos(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Orden_Local_SugerirArticulos
        Dim dsDatos As DataSet
        Dim OTInventario As New TInventario

        dsDatos = OTInventario.Orden_Local_SugerirArticulos(pConexion, pParam)

        Return dsDatos
    End Function

    ''' <summary>
    ''' Sends a local order using both a filter and a DataSet. The two are passed in that order and
    ''' the callee's string is returned.
    ''' </summary>
    Function Orden_Local_EnviarOrden(pConexion As String, pParam As AccesoTablas.ParamFilter, pDatos As DataSet) As String Implements IWCFInventario.Orden_Local_EnviarOrden
        Dim Result As String
        Dim OTInventario As New TInventario


        Result = OTInventario.Orden_Local_EnviarOrden(pConexion, pParam, pDatos)

        Return Result


    End Function

    ''' <summary>
    ''' Generates a local order from a web pre-invoice through
    ''' TInventario.Genera_Orden_Local_Pedido_Web. The dispatch instructions record is passed
    ''' through whole.
    ''' </summary>
    Public Function Orden_Local_Pedido_Web(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pPreFactura_id As Long, pCliente_Id As Integer, pRegInstruccionEnvio As AccesoTablas.TRegInstruccionDespacho, pUsuario_id As Integer) As String Implements IWCFInventario.Orden_Local_Pedido_Web

        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Genera_Orden_Local_Pedido_Web(pConexion, pEmp_id, pSuc_id, pPreFactura_id, pCliente_Id, pRegInstruccionEnvio, pUsuario_id)

        Return Result

    End Function

    ''' <summary>
    ''' Pending quantities for one local order, returned as a DataSet.
    ''' </summary>
    Public Function Orden_Local_CantidadPendiente(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pOrden_Id As Integer) As DataSet Implements IWCFInventario.Orden_Local_CantidadPendiente

        Dim Result As DataSet
        Dim OTInventario As New TInventario

        Result = OTInventario.Orden_Local_CantidadPendiente(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pOrden_Id)

        Return Result

    End Function

    ' Ordenes Exteriores
    Function Orden_Exterior_Insert(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.Orden_Exterior_Insert
        ' Foreign orders section: inserts an order from a DataSet.
        Dim Result As String
        Dim OTInventario As New TInventario


        Result = OTInventario.Orden_Exterior_Insert(pConexion, pDatos)

        Return Result

    End Function

    ''' <summary>
    ''' Updates a foreign order from a DataSet.
    ''' </summary>
    Function Orden_Exterior_Update(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.Orden_Exterior_Update
        Dim Result As String
        Dim OTInventario As New TInventario


        Result = OTInventario.Orden_Exterior_Update(pConexion, pDatos)

        Return Result
    End Function

    ''' <summary>
    ''' Deletes a foreign order by company, branch and order id. The key has no warehouse part,
    ''' unlike local orders.
    ''' </summary>
    Function Orden_Exterior_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pOrden_Id As Integer) As String Implements IWCFInventario.Orden_Exterior_Delete

        Dim Result As String
        Dim OTInventario As New TInventario


        Result = OTInventario.Orden_Exterior_Delete(pConexion, pEmp_Id, pSuc_Id, pOrden_Id)


        Return Result

    End Function

    ''' <summary>
    ''' Reads one foreign order by its three-part key.
    ''' </summary>
    Function Orden_Exterior_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pOrden_Id As Integer) As DataSet Implements IWCFInventario.Orden_Exterior_ListKey
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Orden_Exterior_ListKey(pConexion, pEmp_Id, pSuc_Id, pOrden_Id)

        Return ds
    End Function

    ''' <summary>
    ''' Foreign order list by ParamFilter.
    ''' </summary>
    Function Orden_Exterior_List(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Orden_Exterior_List
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Orden_Exterior_List(pConexion, pParam)


        Return ds
    End Function


    ''' <summary>
    ''' Foreign order list by state and date range.
    ''' </summary>
    Function Orden_Exterior_ListXFechas(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pEstado As String, pFecha_Inicial As Date, pFecha_Final As Date) As DataSet Implements IWCFInventario.Orden_Exterior_ListXFechas

        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Orden_Exterior_ListXFechas(pConexion, pEmp_Id, pSuc_Id, pEstado, pFecha_Inicial, pFecha_Final)

        Return ds

    End Function

    ''' <summary>
    ''' Applies a foreign order. Unlike Orden_Local_Aplicar, it takes the applying user id as a
    ''' separate argument.
    ''' </summary>
    Function Orden_Exterior_Aplicar(pConexion As String, pDatos As DataSet, pUsuario_Id As Integer) As String Implements IWCFInventario.Orden_Exterior_Aplicar
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Orden_Exterior_Aplicar(pConexion, pDatos, pUsuario_Id)

        Return Result

    End Function

    ''' <summary>
    ''' Bulk apply for foreign orders, forwarded to Orden_Exterior_AplicarMasivamente. Results come
    ''' back as a DataSet.
    ''' </summary>
    Public Function Orden_Exterior_Aplicar_Masivamente(pConexion As String, pDatos As DataSet, pUsuario_id As Integer) As DataSet Implements IWCFInventario.Orden_Exterior_Aplicar_Masivamente

        Dim OTInventario As New TInventario
        Dim Ds As DataSet

        Ds = OTInventario.Orden_Exterior_AplicarMasivamente(pConexion, pDatos, pUsuario_id)

        Return Ds

    End Function

    ''' <summary>
    ''' Bulk cancel for foreign orders, forwarded to Orden_Exterior_AnularMasivamente.
    ''' </summary>
    Public Function Orden_Exterior_Anular_Masivamente(pConexion As String, pDatos As DataSet, pUsuario_id As Integer) As DataSet Implements IWCFInventario.Orden_Exterior_Anular_Masivamente

        Dim OTInventario As New TInventario
        Dim Ds As DataSet

        Ds = OTInventario.Orden_Exterior_AnularMasivamente(pConexion, pDatos, pUsuario_id)

        Return Ds

    End Function


    ''' <summary>
    ''' Finalizes a foreign order. This key includes a warehouse id even though the foreign-order
    ''' delete and lookup do not.
    ''' </summary>
    Public Function Orden_Exterior_Finalizar(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pOrden_Id As Integer) As String Implements IWCFInventario.Orden_Exterior_Finalizar

        Dim Result As String
        Dim OTInventario As New TInventario


        Result = OTInventario.Orden_Exterior_Finalizar(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pOrden_Id)

        Return Result

    End Function

    ''' <summary>
    ''' Cancels one foreign order. It uses Integer ids throughout, whereas the local cancel uses
    ''' Long order and user ids.
    ''' </summary>
    Public Function Orden_Exterior_Anular(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pOrden_Id As Integer, pUsuario_Id As Integer) As String Implements IWCFInventario.Orden_Exterior_Anular
        Dim Result As String
        Dim OTInventario As New TInventario


        Result = OTInventario.Orden_Exterior_Anular(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pOrden_Id, pUsuario_Id)

        Return Result
    End Function

    ''' <summary>
    ''' Contract name ends in Scaneo and the callee in Scanea. A line record goes in and the
    ''' callee's version comes back.
    ''' </summary>
    Function Orden_Exterior_Scaneo(pConexion As String, pRegDetalle As AccesoTablas.TRegOrdenDetalle) As AccesoTablas.TRegOrdenDetalle Implements IWCFInventario.Orden_Exterior_Scaneo
        Dim Result As AccesoTablas.TRegOrdenDetalle
        Dim OTInventario As New TInventario

        Result = OTInventario.Orden_Exterior_Scanea(pConexion, pRegDetalle)
        Return Result

    End Function

    ''' <summary>
    ''' Suggests articles for a foreign order from ParamFilter criteria.
    ''' </summary>
    Function Orden_Exterior_SugerirArticulos(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Orden_Exterior_SugerirArticulos
        Dim dsDatos As DataSet
        Dim OTInventario As New TInventario

        dsDatos = OTInventario.Orden_Exterior_SugerirArticulos(pConexion, pParam)

        Return dsDatos

    End Function

    ''' <summary>
    ''' Sends a foreign order using a filter and a DataSet, passed in that order.
    ''' </summary>
    Function Orden_Exterior_EnviarOrden(pConexion As String, pParam As AccesoTablas.ParamFilter, pDatos As DataSet) As String Implements IWCFInventario.Orden_Exterior_EnviarOrden
        Dim Result As String
        Dim OTInventario As New TInventario


        Result = OTInventario.Orden_Exterior_EnviarOrden(pConexion, pParam, pDatos)

        Return Result


    End Function

    ''' <summary>
    ''' Sends a foreign order to the bonded warehouse through Orden_Exterior_Enviar_AlmacenFiscal,
    ''' along with the acting user id.
    ''' </summary>
    Public Function Orden_Exterior_Enviar_AlmFiscal(pConexion As String, pDatos As DataSet, pUsuario_Id As Integer) As String Implements IWCFInventario.Orden_Exterior_Enviar_AlmFiscal

        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Orden_Exterior_Enviar_AlmacenFiscal(pConexion, pDatos, pUsuario_Id)

        Return Result

    End Function


    ' CalculoS
    Function Calculo_Insert(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.Calculo_Insert
        ' Calculation section: inserts a calculation from a DataSet.
        Dim Result As String
        Dim OTInventario As New TInventario


        Result = OTInventario.Calculo_Insert(pConexion, pDatos)

        Return Result

    End Function

    ''' <summary>
    ''' Updates a calculation from a DataSet.
    ''' </summary>
    Function Calculo_Update(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.Calculo_Update
        Dim Result As String
        Dim OTInventario As New TInventario


        Result = OTInventario.Calculo_Update(pConexion, pDatos)

        Return Result
    End Function

    ''' <summary>
    ''' Deletes a calculation by company, branch and calculation id.
    ''' </summary>
    Function Calculo_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCalculo_Id As Integer) As String Implements IWCFInventario.Calculo_Delete
        Dim Result As String
        Dim OTInventario As New TInventario


        Result = OTInventario.Calculo_Delete(pConexion, pEmp_Id, pSuc_Id, pCalculo_Id)

        Return Result
    End Function

    ''' <summary>
    ''' Reads one calculation by its three-part key.
    ''' </summary>
    Function Calculo_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCalculo_Id As Integer) As DataSet Implements IWCFInventario.Calculo_ListKey
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Calculo_ListKey(pConexion, pEmp_Id, pSuc_Id, pCalculo_Id)


        Return ds
    End Function

    ''' <summary>
    ''' Calculation list by ParamFilter.
    ''' </summary>
    Function Calculo_List(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Calculo_List
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Calculo_List(pConexion, pParam)


        Return ds
    End Function

    ''' <summary>
    ''' Calculation list by state and date range; the callee is named Calculo_ListxFechas, with a
    ''' trailing s.
    ''' </summary>
    Function Calculo_ListxFecha(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pEstado As String, pFechaInicial As Date, pFechaFinal As Date) As DataSet Implements IWCFInventario.Calculo_ListxFecha
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Calculo_ListxFechas(pConexion, pEmp_Id, pSuc_Id, pEstado, pFechaInicial, pFechaFinal)
        Return ds
    End Function

    ''' <summary>
    ''' Print data for a calculation. It takes order, calculation, supplier and warehouse ids; the
    ''' warehouse id comes last in both the signature and the call.
    ''' </summary>
    Function Calculo_Imprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pOrdenId As Integer, pCalculoId As Integer, pProveedorId As Integer, pBodega_Id As Integer) As DataSet Implements IWCFInventario.Calculo_Imprimir
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Calculo_Imprimir(pConexion, pEmp_Id, pSuc_Id, pOrdenId, pCalculoId, pProveedorId, pBodega_Id)
        Return ds
    End Function


    ''' <summary>
    ''' Authorizes a calculation described by a DataSet.
    ''' </summary>
    Function Calculo_Autorizar(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.Calculo_Autorizar
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Calculo_Autorizar(pConexion, pDatos)

        Return Result
    End Function

    ''' <summary>
    ''' Scans an article against an order within a calculation. It returns a
    ''' TRegOrdenExteriorDetalle, the same record type used by foreign order lines.
    ''' </summary>
    Function Calculo_Scaneo(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pArticulo_Id As String, pOrden_Id As Integer) As AccesoTablas.TRegOrdenExteriorDetalle Implements IWCFInventario.Calculo_Scaneo
        Dim Result As AccesoTablas.TRegOrdenExteriorDetalle
        Dim OTInventario As New TInventario

        Result = OTInventario.Calculo_Scaneo(pConexion, pEmp_Id, pSuc_Id, pArticulo_Id, pOrden_Id)
        Return Result
    End Function

    ''' <summary>
    ''' Looks up the values for one code in pNauca_Id, scoped only by company, and returns them in a
    ''' TRegNauca record.
    ''' </summary>
    Function Calculo_Valores_Nauca(pConexion As String, pEmp_Id As Integer, pNauca_Id As String) As AccesoTablas.TRegNauca Implements IWCFInventario.Calculo_Valores_Nauca
        Dim Result As AccesoTablas.TRegNauca
        Dim OTInventario As New TInventario

        Result = OTInventario.Calculo_Valores_Nauca(pConexion, pEmp_Id, pNauca_Id)
        Return Result
    End Function

    ''' <summary>
    ''' Contract name says ModificaValoresNauca, but the callee is Calculo_ModificarNauca. The
    ''' changes travel in a DataSet.
    ''' </summary>
    Function Calculo_ModificaValoresNauca(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.Calculo_ModificaValoresNauca
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Calculo_ModificarNauca(pConexion, pDatos)

        Return Result
    End Function

    ' Calculo Factura
    Function Calculo_Factura_Insert(pConexion As String, pDatos As AccesoTablas.TRegCalculoFactura) As String Implements IWCFInventario.Calculo_Factura_Insert
        ' Calculation invoice section: inserts one invoice record, passed as TRegCalculoFactura
        ' rather than a DataSet.
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Calculo_Factura_Insert(pConexion, pDatos)

        Return Result
    End Function

    ''' <summary>
    ''' Updates one calculation invoice record of the same type.
    ''' </summary>
    Function Calculo_Factura_Update(pConexion As String, pDatos As AccesoTablas.TRegCalculoFactura) As String Implements IWCFInventario.Calculo_Factura_Update
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Calculo_Factura_Update(pConexion, pDatos)

        Return Result
    End Function

    ''' <summary>
    ''' Deletes a calculation invoice. The key is company, branch, a Long calculation id and a
    ''' String invoice id.
    ''' </summary>
    Function Calculo_Factura_Delete(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCalculo_id As Long, pFactura_id As String) As String Implements IWCFInventario.Calculo_Factura_Delete
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Calculo_Factura_Delete(pConexion, pEmp_id, pSuc_id, pCalculo_id, pFactura_id)

        Return Result
    End Function

    ''' <summary>
    ''' Reads one calculation invoice by the same four-part key as the delete.
    ''' </summary>
    Function Calculo_Factura_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCalculo_id As Long, pFactura_id As String) As AccesoTablas.TRegCalculoFactura Implements IWCFInventario.Calculo_Factura_ListKey
        Dim regCalcFact As AccesoTablas.TRegCalculoFactura
        Dim OTInventario As New TInventario

        regCalcFact = OTInventario.Calculo_Factura_ListKey(pConexion, pEmp_id, pSuc_id, pCalculo_id, pFactura_id)

        Return regCalcFact
    End Function

    ''' <summary>
    ''' Calculation invoice list by ParamFilter.
    ''' </summary>
    Function Calculo_Factura_List(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Calculo_Factura_List
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Calculo_Factura_List(pConexion, pParam)

        Return ds
    End Function

    ''' <summary>
    ''' Invoice list for local calculations by ParamFilter.
    ''' </summary>
    Function Calculo_Factura_Locales_List(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Calculo_Factura_Locales_List
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Calculo_Factura_Locales_List(pConexion, pParam)

        Return ds
    End Function


    ''' <summary>
    ''' Saves several calculation invoices at once from a DataSet. The callee's name starts with a
    ''' lowercase g (Calculo_guardarFacturas); Visual Basic ignores case, so it still binds.
    ''' </summary>
    Public Function Calculo_GuardarFacturas(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCalculo_id As Long, pDatos As DataSet) As String Implements IWCFInventario.Calculo_GuardarFacturas

        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Calculo_guardarFacturas(pConexion, pEmp_id, pSuc_id, pCalculo_id, pDatos)

        Return Result

    End Function

    ''' <summary>
    ''' Local counterpart of Calculo_GuardarFacturas, keyed by a Long receipt id instead of a
    ''' calculation id.
    ''' </summary>
    Public Function Calculo_GuardarFacturas_Locales(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBoleta_id As Long, pDatos As DataSet) As String Implements IWCFInventario.Calculo_GuardarFacturas_Locales

        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Calculo_GuardarFacturas_Locales(pConexion, pEmp_id, pSuc_id, pBoleta_id, pDatos)

        Return Result

    End Function


    ''' <summary>
    ''' External expense query for calculations, driven by ParamFilter.
    ''' </summary>
    Public Function CalculoGasto_Externo(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.CalculoGasto_Externo

        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.CalculoGasto_Externo(pConexion, pParam)

        Return ds

    End Function

    ' Boletas locales
    Function Boleta_Local_Insert(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.Boleta_Local_Insert

        ' Local receipts section: inserts a receipt from a DataSet.
        Dim Result As String
        Dim OTInventario As New TInventario


        Result = OTInventario.Boleta_Local_Insert(pConexion, pDatos)

        Return Result

    End Function

    ''' <summary>
    ''' Adds a line to a receipt from a DataSet, which keeps line changes separate from the header
    ''' insert above.
    ''' </summary>
    Function Boleta_Local_Insert_Linea(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.Boleta_Local_Insert_Linea

        Dim Result As String
        Dim OTInventario As New TInventario


        Result = OTInventario.Boleta_Local_Insert_Linea(pConexion, pDatos)

        Return Result

    End Function

    ''' <summary>
    ''' Updates a local receipt from a DataSet.
    ''' </summary>
    Function Boleta_Local_Update(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.Boleta_Local_Update
        Dim Result As String
        Dim OTInventario As New TInventario


        Result = OTInventario.Boleta_Local_Update(pConexion, pDatos)

        Return Result
    End Function

    ''' <summary>
    ''' Modifies invoice data on a local receipt from a DataSet.
    ''' </summary>
    Function Boleta_Local_Modificar_Fact(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.Boleta_Local_Modificar_Fact
        Dim Result As String
        Dim OTInventario As New TInventario


        Result = OTInventario.Boleta_Local_Modificar_Fact(pConexion, pDatos)

        Return Result
    End Function

    ''' <summary>
    ''' Removes one article line from a receipt. The line is identified by the receipt key plus the
    ''' article code string.
    ''' </summary>
    Function Boleta_Local_Borrar_Linea(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer, pArticulo_Id As String) As String Implements IWCFInventario.Boleta_Local_Borrar_Linea
        Dim Result As String
        Dim OTInventario As New TInventario


        Result = OTInventario.Boleta_Local_Borrar_Linea(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pBoleta_Id, pArticulo_Id)

        Return Result
    End Function

    ''' <summary>
    ''' Deletes a local receipt. Besides its own key, the call needs supplier, agency and order ids,
    ''' all forwarded in the declared order.
    ''' </summary>
    Function Boleta_Local_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer, pProv_id As Integer, pAgencia_Id As Integer, pOrden_Id As Integer) As String Implements IWCFInventario.Boleta_Local_Delete

        Dim Result As String
        Dim OTInventario As New TInventario


        Result = OTInventario.Boleta_Local_Delete(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pBoleta_Id, pProv_id, pAgencia_Id, pOrden_Id)


        Return Result

    End Function

    ''' <summary>
    ''' Reads one local receipt by company, branch, warehouse and receipt id.
    ''' </summary>
    Function Boleta_Local_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer) As DataSet Implements IWCFInventario.Boleta_Local_ListKey
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Boleta_Local_ListKey(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pBoleta_Id)

        Return ds
    End Function

    ''' <summary>
    ''' Same key as Boleta_Local_ListKey but routed to Boleta_Local_Lista, so the two return
    ''' different views of one receipt.
    ''' </summary>
    Function Boleta_Local_Lista(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer) As DataSet Implements IWCFInventario.Boleta_Local_Lista
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Boleta_Local_Lista(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pBoleta_Id)

        Return ds
    End Function

    ''' <summary>
    ''' Lists receipts for a supplier invoice. The supplier id comes first here, ahead of company
    ''' and branch, and the call keeps that order.
    ''' </summary>
    Public Function Listar_Boletas_Factura(pConexion As String, pProv_Id As Integer, pEmp_Id As Integer, pSuc_Id As Integer, pNum_Factura As String, pBoleta As Integer) As DataSet Implements IWCFInventario.Listar_Boletas_Factura
        Dim OTInventario As New TInventario
        Dim Ds As DataSet

        Ds = OTInventario.Listar_Boletas_Factura(pConexion, pProv_Id, pEmp_Id, pSuc_Id, pNum_Factura, pBoleta)

        Return Ds

    End Function

    ''' <summary>
    ''' Local receipt list by ParamFilter.
    ''' </summary>
    Function Boleta_Local_List(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Boleta_Local_List
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Boleta_Local_List(pConexion, pParam)

        Return ds
    End Function

    ''' <summary>
    ''' Local receipt list by state and date range.
    ''' </summary>
    Function Boleta_Local_ListXFechas(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pEstado As String, pFecha_Inicial As Date, pFecha_Final As Date) As DataSet Implements IWCFInventario.Boleta_Local_ListXFechas
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Boleta_Local_ListXFechas(pConexion, pEmp_Id, pSuc_Id, pEstado, pFecha_Inicial, pFecha_Final)

        Return ds
    End Function

    ''' <summary>
    ''' Lists the receipts attached to one local order.
    ''' </summary>
    Function List_Boletas_X_Orden_Local(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pOrden_Id As Integer) As DataSet Implements IWCFInventario.List_Boletas_X_Orden_Local
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.List_Boletas_X_Orden_Local(pConexion, pEmp_Id, pSuc_Id, pOrden_Id)

        Return ds
    End Function

    ''' <summary>
    ''' Local receipt list by state, date range and supplier. The supplier id is appended after the
    ''' dates.
    ''' </summary>
    Function Boleta_Local_ListXFechas_Proveedor(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pEstado As String, pFecha_Inicial As Date, pFecha_Final As Date, pProveedor As Integer) As DataSet Implements IWCFInventario.Boleta_Local_ListXFechas_Proveedor
        Dim OTInventario As New TInventario
        Dim ds As DataSet

        ds = OTInventario.Boleta_Local_ListXFechas_Proveedor(pConexion, pEmp_Id, pSuc_Id, pEstado, pFecha_Inicial, pFecha_Final, pProveedor)


        Return ds

    End Function

    ''' <summary>
    ''' Supplier invoices related to local receipts, selected by ParamFilter.
    ''' </summary>
    Function Boleta_Local_Obtener_Facturas(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Boleta_Local_Obtener_Facturas
        Dim OTInventario As New TInventario
        Dim ds As DataSet

        ds = OTInventario.Boleta_Local_Obtener_Facturas(pConexion, pParam)


        Return ds
    End Function

    ''' <summary>
    ''' Invoices for stock entry, selected by ParamFilter, through a separate business method from
    ''' Boleta_Local_Obtener_Facturas.
    ''' </summary>
    Function Boleta_Local_Obtener_Facturas_Entrada_Inventario(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Boleta_Local_Obtener_Facturas_Entrada_Inventario
        Dim OTInventario As New TInventario
        Dim ds As DataSet

        ds = OTInventario.Boleta_Local_Obtener_Facturas_Entrada_Inventario(pConexion, pParam)


        Return ds
    End Function


    ''' <summary>
    ''' Returns the tax list for a company. Only the company id scopes the query.
    ''' </summary>
    Public Function ObtenerListaImpuestos(pConexion As String, pEmp_Id As Integer) As DataSet Implements IWCFInventario.ObtenerListaImpuestos
        Dim OTInventario As New TInventario
        Dim ds As DataSet

        ds = OTInventario.ObtenerListaImpuestos(pConexion, pEmp_Id)

        Return ds
    End Function

    ''' <summary>
    ''' Returns the state of a receipt as a string. The receipt is identified by company, branch and
    ''' a generic pId.
    ''' </summary>
    Function Boleta_Local_Obtiene_Estado(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pId As Integer) As String Implements IWCFInventario.Boleta_Local_Obtiene_Estado
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Boleta_Local_Obtiene_Estado(pConexion, pEmp_id, pSuc_id, pId)

        Return Result
    End Function

    ''' <summary>
    ''' Scans a directed-purchase line: a detail record goes in and the callee's version comes back.
    ''' The callee is spelled Compra_Dirigida_Scanea.
    ''' </summary>
    Function Compra_Dirigida_Scaneo(pConexion As String, pRegDetalle As AccesoTablas.TRegCompraDirigidaDetalle) As AccesoTablas.TRegCompraDirigidaDetalle Implements IWCFInventario.Compra_Dirigida_Scaneo
        Dim OTInventario As New TInventario
        Dim TRegRet As AccesoTablas.TRegCompraDirigidaDetalle

        TRegRet = OTInventario.Compra_Dirigida_Scanea(pConexion, pRegDetalle)

        Return TRegRet

    End Function

    ''' <summary>
    ''' Resolves the equivalent article code for one article in a company and returns it as a
    ''' string.
    ''' </summary>
    Function Determina_Equivalente(pConexion As String, pEmp_id As Integer, pArt_id As String) As String Implements IWCFInventario.Determina_Equivalente
        Dim OTInventario As New TInventario
        Dim varRet As String

        varRet = OTInventario.Determina_Equivalente(pConexion, pEmp_id, pArt_id)

        Return varRet

    End Function

    ''' <summary>
    ''' Applies a local receipt. It takes the full set of identifiers plus the applying user, a
    ''' keep-in-transit flag and the lines DataSet, eleven arguments forwarded positionally.
    ''' </summary>
    Function Boleta_Local_Aplicar(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer, pOrden_Id As Integer, pProv_Id As Integer, pAgencia_Id As Integer, pUsuario_Aplica As Integer, pMantenerTransito As Boolean, pDatos As DataSet) As String Implements IWCFInventario.Boleta_Local_Aplicar
        Dim Result As String
        Dim OTInventario As New TInventario


        ' Seven Integer ids sit side by side in this call. A swap between them would compile and
        ' apply against the wrong receipt, order or supplier.
        Result = OTInventario.Boleta_Local_Aplicar(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pBoleta_Id, pOrden_Id, pProv_Id, pAgencia_Id, pUsuario_Aplica, pMantenerTransito, pDatos)

        Return Result
    End Function

    ''' <summary>
    ''' Same as Boleta_Local_Aplicar without the keep-in-transit flag. It goes to a separate
    ''' business method for receipts awaiting distribution.
    ''' </summary>
    Function Boleta_Local_Aplicar_Pendiente_Distribucion(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer, pOrden_Id As Integer, pProv_Id As Integer, pAgencia_Id As Integer, pUsuario_Aplica As Integer, pDatos As DataSet) As String Implements IWCFInventario.Boleta_Local_Aplicar_Pendiente_Distribucion
        Dim Result As String
        Dim OTInventario As New TInventario


        Result = OTInventario.Boleta_Local_Aplicar_Pendiente_Distribucion(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pBoleta_Id, pOrden_Id, pProv_Id, pAgencia_Id, pUsuario_Aplica, pDatos)

        Return Result
    End Function


    ''' <summary>
    ''' Computes values for a local receipt and returns a DataSet, so the caller gets calculated
    ''' rows back instead of a status string.
    ''' </summary>
    Function Boleta_Local_Calcular(pConexion As String, pDatos As DataSet) As DataSet Implements IWCFInventario.Boleta_Local_Calcular
        Dim Result As DataSet
        Dim OTInventario As New TInventario


        Result = OTInventario.Boleta_Local_Calcular(pConexion, pDatos)

        Return Result
    End Function

    ''' <summary>
    ''' Checks whether a supplier invoice number is already used by that supplier. The call is
    ''' routed to Verifica_Facturas_Duplicadas_Proveedor and any matches come back in a DataSet.
    ''' </summary>
    Function Boleta_Local_Verifica_Facturas_Duplicadas_Proveedor(pConexion As String, pProv_id As Integer, pFactura As String) As DataSet Implements IWCFInventario.Boleta_Local_Verifica_Facturas_Duplicadas_Proveedor
        Dim Result As DataSet
        Dim OTInventario As New TInventario


        Result = OTInventario.Verifica_Facturas_Duplicadas_Proveedor(pConexion, pProv_id, pFactura)

        Return Result

    End Function


    ''' <summary>
    ''' Updates receipt dates from a DataSet.
    ''' </summary>
    Public Function Boleta_Local_Actualizar_Fechas(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.Boleta_Local_Actualizar_Fechas

        Dim Result As String
        Dim OTInventario As New TInventario


        Result = OTInventario.Boleta_Local_Actualizar_Fechas(pConexion, pDatos)

        Return Result

    End Function


    ''' <summary>
    ''' Updates the supplier invoice data on a receipt from a DataSet.
    ''' </summary>
    Public Function Boleta_Local_Actualizar_Datos_Factura_Proveedor(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.Boleta_Local_Actualizar_Datos_Factura_Proveedor

        Dim Result As String
        Dim OTInventario As New TInventario


        Result = OTInventario.Boleta_Local_Actualizar_Datos_Factura_Proveedor(pConexion, pDatos)

        Return Result

    End Function

    ''' <summary>
    ''' Cancels a local receipt described by a DataSet, returning the callee's string.
    ''' </summary>
    Function Boleta_Local_Anular(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.Boleta_Local_Anular
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Boleta_Local_Anular(pConexion, pDatos)
        Return Result
    End Function

    ''' <summary>
    ''' Scans an article for a local receipt in the context of an order, supplier and agency. The
    ''' detail record is built by the callee.
    ''' </summary>
    Function Boleta_Local_Scaneo(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pOrden_Id As Integer, pArticulo_Id As String, pProveedor_Id As Integer, pAgencia_Id As Integer) As AccesoTablas.TRegBoletaLocalDetalle Implements IWCFInventario.Boleta_Local_Scaneo
        Dim OTInventario As New TInventario
        Dim TRegRet As AccesoTablas.TRegBoletaLocalDetalle

        TRegRet = OTInventario.Boleta_Local_Scaneo(pConexion, pEmp_Id, pSuc_Id, pOrden_Id, pArticulo_Id, pProveedor_Id, pAgencia_Id)

        Return TRegRet
    End Function

    ''' <summary>
    ''' Purchase query by article for local receipts; the callee is named
    ''' Boleta_Local_ConsultaBoletasArt.
    ''' </summary>
    Public Function Boleta_Local_ConsultaComprasArt(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Boleta_Local_ConsultaComprasArt
        Dim Ds As DataSet
        Dim OTInventario As New TInventario

        Ds = OTInventario.Boleta_Local_ConsultaBoletasArt(pConexion, pParam)

        Return Ds
    End Function

    ''' <summary>
    ''' Print data for one local receipt by its four-part key.
    ''' </summary>
    Function Boleta_Local_Imprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer) As DataSet Implements IWCFInventario.Boleta_Local_Imprimir
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Boleta_Local_Imprimir(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pBoleta_Id)
        Return ds
    End Function

    ''' <summary>
    ''' Invoice print data for a receipt. It adds an order id and a state string after the receipt
    ''' key.
    ''' </summary>
    Function Boleta_Local_Imprimir_Facturas(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer, pOrden_Id As Integer, pEstado As String) As DataSet Implements IWCFInventario.Boleta_Local_Imprimir_Facturas
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Boleta_Local_Imprimir_Facturas(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pBoleta_Id, pOrden_Id, pEstado)
        Return ds
    End Function

    ''' <summary>
    ''' Difference report for a local receipt, filtered by state.
    ''' </summary>
    Public Function Boleta_Local_Imprimir_Diferencias(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer, pEstado As String) As DataSet Implements IWCFInventario.Boleta_Local_Imprimir_Diferencias
        Dim OTInventario As New TInventario
        Dim dsDatos As DataSet

        dsDatos = OTInventario.Boleta_Local_Imprimir_Diferencias(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pBoleta_Id, pEstado)

        Return dsDatos
    End Function

    ''' <summary>
    ''' Invoice-level difference report for a local receipt, filtered by state.
    ''' </summary>
    Function Boleta_Local_Imprimir_Diferencias_Facturas(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer, pEstado As String) As DataSet Implements IWCFInventario.Boleta_Local_Imprimir_Diferencias_Facturas
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Boleta_Local_Imprimir_Diferencias_Facturas(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pBoleta_Id, pEstado)
        Return ds
    End Function

    ''' <summary>
    ''' Distribution-centre query for a company and branch, routed to Boleta_Local_ConsultaCEDI.
    ''' </summary>
    Function Boleta_Local_Consultar_CEDI(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer) As DataSet Implements IWCFInventario.Boleta_Local_Consultar_CEDI
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Boleta_Local_ConsultaCEDI(pConexion, pEmp_Id, pSuc_Id)
        Return ds
    End Function

    ''' <summary>
    ''' Creates a distribution-centre order from a Long order id, with the user id also passed as
    ''' Long.
    ''' </summary>
    Public Function Boleta_Local_Crea_Orden_CEDI(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPedido As Long, pUsuario_Id As Long) As String Implements IWCFInventario.Boleta_Local_Crea_Orden_CEDI

        Dim OTInventario As New TInventario
        Dim Resultado As String

        Resultado = OTInventario.Boleta_Local_Crea_Orden_CEDI(pConexion, pEmp_Id, pSuc_Id, pPedido, pUsuario_Id)

        Return Resultado

    End Function

    ''' <summary>
    ''' Contract name mentions receipts, but the callee is the general ObtenerDescuentos, fed the
    ''' same ParamFilter.
    ''' </summary>
    Function Boleta_Local_Obtener_Descuentos(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Boleta_Local_Obtener_Descuentos
        Dim OTInventario As New TInventario
        Dim ds As DataSet

        ds = OTInventario.ObtenerDescuentos(pConexion, pParam)

        Return ds
    End Function

    ''' <summary>
    ''' Updates supplier invoice amounts on a receipt from a DataSet.
    ''' </summary>
    Function Boleta_Local_Actualizar_Valores_Factura_Proveedor(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.Boleta_Local_Actualizar_Valores_Factura_Proveedor
        Dim OTInventario As New TInventario
        Dim varRetorno As String

        varRetorno = OTInventario.Boleta_Local_Actualizar_Valores_Factura_Proveedor(pConexion, pDatos)

        Return varRetorno
    End Function

    ''' <summary>
    ''' Lists receipt lines with their lots. It takes a filter, a receipt id and a flag saying
    ''' whether the receipt is already applied, and returns the callee's DataSet directly.
    ''' </summary>
    Function Boleta_Local_ListDetalle_ArticuloLote(pConexion As String, pParam As AccesoTablas.ParamFilter, pBoleta_Id As Integer, pEstadoBoletaAplicada As Boolean) As DataSet Implements IWCFInventario.Boleta_Local_ListDetalle_ArticuloLote
        Dim OTInventario As New TInventario
        Return OTInventario.Boleta_Local_ListDetalle_ArticuloLote(pConexion, pParam, pBoleta_Id, pEstadoBoletaAplicada)
    End Function

    ''' <summary>
    ''' Returns a Boolean for one lot of one article in one receipt. The lot number travels as a
    ''' string after the article code.
    ''' </summary>
    Function Boleta_Local_Detalle_Lote_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_id As Integer, pArticulo_Id As String, pNumeroLote As String) As Boolean Implements IWCFInventario.Boleta_Local_Detalle_Lote_ListKey
        Dim OTInventario As New TInventario
        Dim varRet As Boolean

        varRet = OTInventario.Boleta_Local_Detalle_Lote_ListKey(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pBoleta_id, pArticulo_Id, pNumeroLote)

        Return varRet

    End Function


    ''' <summary>
    ''' Receipt lot section: inserts one lot record passed as TRegBoletaLocalDetalleLote.
    ''' </summary>
    Function Boleta_Local_Detalle_Lote_Insert(pConexion As String, pDatos As AccesoTablas.TRegBoletaLocalDetalleLote) As String Implements IWCFInventario.Boleta_Local_Detalle_Lote_Insert
        Dim OTInventario As New TInventario
        Dim varRetorno As String

        varRetorno = OTInventario.Boleta_Local_Detalle_Lote_Insert(pConexion, pDatos)

        Return varRetorno

    End Function

    ''' <summary>
    ''' Updates one receipt lot record of the same type.
    ''' </summary>
    Function Boleta_Local_Detalle_Lote_Update(pConexion As String, pDatos As AccesoTablas.TRegBoletaLocalDetalleLote) As String Implements IWCFInventario.Boleta_Local_Detalle_Lote_Update
        Dim OTInventario As New TInventario
        Dim varRetorno As String

        varRetorno = OTInventario.Boleta_Local_Detalle_Lote_Update(pConexion, pDatos)

        Return varRetorno

    End Function

    ''' <summary>
    ''' Deletes a receipt lot. The whole record is passed, not a key, so the callee chooses which
    ''' fields identify the row.
    ''' </summary>
    Function Boleta_Local_Detalle_Lote_Delete(pConexion As String, pDatos As AccesoTablas.TRegBoletaLocalDetalleLote) As String Implements IWCFInventario.Boleta_Local_Detalle_Lote_Delete
        Dim OTInventario As New TInventario
        Dim varRetorno As String

        varRetorno = OTInventario.Boleta_Local_Detalle_Lote_Delete(pConexion, pDatos)

        Return varRetorno

    End Function


    ' Boletas exteriores
    Function Boleta_Exterior_Insert(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.Boleta_Exterior_Insert
        ' Foreign receipts section: inserts a receipt from a DataSet.
        Dim Result As String
        Dim OTInventario As New TInventario


        Result = OTInventario.Boleta_Exterior_Insert(pConexion, pDatos)

        Return Result

    End Function

    ''' <summary>
    ''' Updates a foreign receipt from a DataSet.
    ''' </summary>
    Function Boleta_Exterior_Update(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.Boleta_Exterior_Update
        Dim Result As String
        Dim OTInventario As New TInventario


        Result = OTInventario.Boleta_Exterior_Update(pConexion, pDatos)

        Return Result

    End Function

    ''' <summary>
    ''' Deletes a foreign receipt by company, branch, warehouse and receipt id. No supplier or order
    ''' ids are needed here, unlike the local delete.
    ''' </summary>
    Public Function Boleta_Exterior_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer) As String Implements IWCFInventario.Boleta_Exterior_Delete

        Dim Result As String
        Dim OTInventario As New TInventario


        Result = OTInventario.Boleta_Exterior_Delete(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pBoleta_Id)

        Return Result

    End Function

    ''' <summary>
    ''' Reads one foreign receipt by its four-part key.
    ''' </summary>
    Function Boleta_Exterior_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer) As DataSet Implements IWCFInventario.Boleta_Exterior_ListKey
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Boleta_Exterior_ListKey(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pBoleta_Id)

        Return ds
    End Function

    ''' <summary>
    ''' Same key as Boleta_Exterior_ListKey but a different view, through Boleta_Exterior_Lista.
    ''' </summary>
    Function Boleta_Exterior_Lista(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer) As DataSet Implements IWCFInventario.Boleta_Exterior_Lista
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Boleta_Exterior_Lista(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pBoleta_Id)

        Return ds
    End Function

    ''' <summary>
    ''' Foreign receipt list by ParamFilter.
    ''' </summary>
    Function Boleta_Exterior_List(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Boleta_Exterior_List
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Boleta_Exterior_List(pConexion, pParam)

        Return ds
    End Function

    ''' <summary>
    ''' Foreign receipt list by state and date range.
    ''' </summary>
    Function Boleta_Exterior_ListXFechas(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pEstado As String, pFecha_Inicial As Date, pFecha_Final As Date) As DataSet Implements IWCFInventario.Boleta_Exterior_ListXFechas
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Boleta_Exterior_ListXFechas(pConexion, pEmp_Id, pSuc_Id, pEstado, pFecha_Inicial, pFecha_Final)

        Return ds
    End Function

    ''' <summary>
    ''' Applies a foreign receipt. The consignment flag and the keep-in-transit flag are both
    ''' Boolean and adjacent, so their order in the call matters.
    ''' </summary>
    Function Boleta_Exterior_Aplicar(pConexion As String, pDatos As DataSet, pEsConsignacion As Boolean, pMantenerTransito As Boolean) As String Implements IWCFInventario.Boleta_Exterior_Aplicar
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Boleta_Exterior_Aplicar(pConexion, pDatos, pEsConsignacion, pMantenerTransito)

        Return Result

    End Function


    ''' <summary>
    ''' Calculates a foreign receipt. It returns a string, whereas the local calculation returns a
    ''' DataSet.
    ''' </summary>
    Function Boleta_Exterior_Calcular(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.Boleta_Exterior_Calcular
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Boleta_Exterior_Calcular(pConexion, pDatos)

        Return Result

    End Function

    ''' <summary>
    ''' Cancels a foreign receipt described by a DataSet.
    ''' </summary>
    Function Boleta_Exterior_Anular(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.Boleta_Exterior_Anular
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Boleta_Exterior_Anular(pConexion, pDatos)

        Return Result

    End Function

    ''' <summary>
    ''' Scans an article for a foreign receipt within a calculation, a consolidation and an order.
    ''' </summary>
    Function Boleta_Exterior_Scaneo(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCalculo_Id As Integer, pArticulo_Id As String, pConsolidado_Id As Integer, pOrden_Id As Integer) As AccesoTablas.TRegBoletaExteriorDetalle Implements IWCFInventario.Boleta_Exterior_Scaneo
        Dim OTInventario As New TInventario
        Dim TRegRet As AccesoTablas.TRegBoletaExteriorDetalle

        TRegRet = OTInventario.Boleta_Exterior_Scaneo(pConexion, pEmp_Id, pSuc_Id, pCalculo_Id, pArticulo_Id, pConsolidado_Id, pOrden_Id)

        Return TRegRet
    End Function

    ''' <summary>
    ''' Purchase query by article for foreign receipts, forwarded to
    ''' Boleta_Exterior_ConsultaBoletasArt.
    ''' </summary>
    Public Function Boleta_Exterior_ConsultaComprasArt(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Boleta_Exterior_ConsultaComprasArt
        Dim Ds As DataSet
        Dim OTInventario As New TInventario

        Ds = OTInventario.Boleta_Exterior_ConsultaBoletasArt(pConexion, pParam)

        Return Ds
    End Function

    ''' <summary>
    ''' Print data for one foreign receipt.
    ''' </summary>
    Function Boleta_Exterior_Imprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer) As DataSet Implements IWCFInventario.Boleta_Exterior_Imprimir
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Boleta_Exterior_Imprimir(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pBoleta_Id)
        Return ds
    End Function

    ''' <summary>
    ''' Difference report for a foreign receipt, filtered by state.
    ''' </summary>
    Function Boleta_Exterior_Imprimir_Diferencias(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer, pEstado As String) As DataSet Implements IWCFInventario.Boleta_Exterior_Imprimir_Diferencias
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Boleta_Exterior_Imprimir_Diferencias(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pBoleta_Id, pEstado)
        Return ds
    End Function


    ''' <summary>
    ''' Branch operation section: returns the callee's Boolean for whether the branch of the given
    ''' company has an operation open.
    ''' </summary>
    Public Function OperacionSucursalAbierta(pConexion As String, pEmpID As Integer, pSucID As Integer) As Boolean Implements IWCFInventario.OperacionSucursalAbierta

        Dim OTInventario As New TInventario
        Dim Resultado As Boolean

        Resultado = OTInventario.OperacionSucursalAbierta(pConexion, pEmpID, pSucID)

        Return Resultado

    End Function

    ''' <summary>
    ''' Opens a branch operation described by a TRegOperacionSucursal record. It answers only with a
    ''' Boolean, so a refusal carries no reason.
    ''' </summary>
    Public Function OperacionSucursalAbrir(pConexion As String, pData As AccesoTablas.TRegOperacionSucursal) As Boolean Implements IWCFInventario.OperacionSucursalAbrir

        Dim OTInventario As New TInventario
        Dim Resultado As Boolean

        Resultado = OTInventario.OperacionSucursalAbrir(pConexion, pData)

        Return Resultado

    End Function

    ''' <summary>
    ''' Closes a branch operation. Unlike the opening call, it returns a string, which leaves room
    ''' for a message.
    ''' </summary>
    Public Function OperacionSucursalCerrar(pConexion As String, pData As AccesoTablas.TRegOperacionSucursal) As String Implements IWCFInventario.OperacionSucursalCerrar

        Dim OTInventario As New TInventario
        Dim Resultado As String

        Resultado = OTInventario.OperacionSucursalCerrar(pConexion, pData)

        Return Resultado

    End Function

    ''' <summary>
    ''' Returns the open branch operation as a full record, in contrast with
    ''' OperacionSucursalAbierta, which answers only yes or no.
    ''' </summary>
    Public Function OperacionSucursal_Abierta(pConexion As String, pEmp_ID As Integer, pSuc_ID As Integer) As AccesoTablas.TRegOperacionSucursal Implements IWCFInventario.OperacionSucursal_Abierta

        Dim OTInventario As New TInventario
        Dim TRegRet As AccesoTablas.TRegOperacionSucursal

        TRegRet = OTInventario.OperacionSucursal_Abierta(pConexion, pEmp_ID, pSuc_ID)

        Return TRegRet

    End Function


    ''' <summary>
    ''' Card payments for a till, closing and withdrawal. The method name starts with a lowercase
    ''' letter, matching both the contract and the callee.
    ''' </summary>
    Function obtenerPagoXTarjeta(pConexion As String, pEmpID As Integer, pSucID As Integer, pCajaID As Integer, pCierreId As Integer, pRetiroId As Integer) As DataSet Implements IWCFInventario.obtenerPagoXTarjeta

        Dim OTInventario As New TInventario
        Dim Ds As DataSet

        Ds = OTInventario.obtenerPagoXTarjeta(pConexion, pEmpID, pSucID, pCajaID, pCierreId, pRetiroId)

        Return Ds

    End Function

    ''' <summary>
    ''' Returns the callee's Boolean for whether any till of the branch is open.
    ''' </summary>
    Public Function OperacionCaja_CajasAbiertas(pConexion As String, pEmpID As Integer, pSucID As Integer) As Boolean Implements IWCFInventario.OperacionCaja_CajasAbiertas

        Dim OTInventario As New TInventario
        Dim Resultado As Boolean

        Resultado = OTInventario.OperacionCaja_CajasAbiertas(pConexion, pEmpID, pSucID)

        Return Resultado

    End Function

    ''' <summary>
    ''' Till operation list by ParamFilter.
    ''' </summary>
    Function OperacionCaja_List(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.OperacionCaja_List

        Dim OTInventario As New TInventario
        Dim Resultado As DataSet

        Resultado = OTInventario.OperacionCaja_List(pConexion, pParam)

        Return Resultado

    End Function

    ''' <summary>
    ''' Lists open or on-hold till operations by ParamFilter.
    ''' </summary>
    Public Function OperacionCaja_ListOpenHold(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.OperacionCaja_ListOpenHold

        Dim OTInventario As New TInventario
        Dim Resultado As DataSet

        Resultado = OTInventario.OperacionCaja_ListOpenHold(pConexion, pParam)

        Return Resultado

    End Function


    ''' <summary>
    ''' Closes a till using a TRegCajaCierre record and returns the callee's string.
    ''' </summary>
    Function OperacionCaja_Cerrar(pConexion As String, pCajaCierre As AccesoTablas.TRegCajaCierre) As String Implements IWCFInventario.OperacionCaja_Cerrar
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.OperacionCaja_Cerrar(pConexion, pCajaCierre)

        Return Result

    End Function

    ''' <summary>
    ''' Closes a till that has a shortfall, passing the shortfall amount and the allowed shortfall
    ''' as separate Double values after the closing record.
    ''' </summary>
    Function OperacionCaja_CerrarFaltante(pConexion As String, pCajaCierre As AccesoTablas.TRegCajaCierre, pFaltante As Double, pFaltante_Permitido As Double) As String Implements IWCFInventario.OperacionCaja_CerrarFaltante
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.OperacionCaja_CerrarFaltante(pConexion, pCajaCierre, pFaltante, pFaltante_Permitido)

        Return Result

    End Function


    ''' <summary>
    ''' pDatos is ByRef, so if the business call replaces the TRegCajaRetiro it receives, the
    ''' caller's variable is replaced too. The module id follows the record.
    ''' </summary>
    Function OperacionCaja_Retiro(pConexion As String, ByRef pDatos As AccesoTablas.TRegCajaRetiro, pModulo_Id As Integer) As String Implements IWCFInventario.OperacionCaja_Retiro
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.OperacionCaja_Retiro(pConexion, pDatos, pModulo_Id)

        Return Result

    End Function

    ''' <summary>
    ''' Reads one till closing by company, branch, till and closing id.
    ''' </summary>
    Function OperacionCaja_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pCierre_id As Integer) As AccesoTablas.TRegCajaCierre Implements IWCFInventario.OperacionCaja_ListKey

        Dim Oreg As AccesoTablas.TRegCajaCierre
        Dim OTInventario As New TInventario

        Oreg = OTInventario.OperacionCaja_ListKey(pConexion, pEmp_id, pSuc_id, pCaja_id, pCierre_id)

        Return Oreg


    End Function


    ''' <summary>
    ''' Opens a till from a TRegCajaCierre record, the same record type used for closing.
    ''' </summary>
    Function OperacionCaja_Apertura(pConexion As String, pCajaCierre As AccesoTablas.TRegCajaCierre) As String Implements IWCFInventario.OperacionCaja_Apertura
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.OperacionCaja_Apertura(pConexion, pCajaCierre)

        Return Result


    End Function

    ''' <summary>
    ''' Returns the open till record for one till and user; the user id is part of the lookup.
    ''' </summary>
    Function OperacionCaja_Abierta(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pUsuario_id As Integer) As AccesoTablas.TRegCajaCierre Implements IWCFInventario.OperacionCaja_Abierta
        Dim Oreg As AccesoTablas.TRegCajaCierre
        Dim OTInventario As New TInventario

        Oreg = OTInventario.OperacionCaja_Abierta(pConexion, pEmp_id, pSuc_id, pCaja_id, pUsuario_id)

        Return Oreg
    End Function

    ''' <summary>
    ''' Routed to TFacturacion, not TInventario: the withdrawal list comes from the billing business
    ''' object.
    ''' </summary>
    Function RetiroCaja_List(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.RetiroCaja_List
        Dim OTFacturacion As New TFacturacion
        Dim Ds As DataSet

        Ds = OTFacturacion.RetiroCaja_List(pConexion, pParam)

        Return Ds
    End Function

    ''' <summary>
    ''' Reads one withdrawal by its five-part key through TFacturacion.
    ''' </summary>
    Function RetiroCaja_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pCierre_id As Integer, pRetiro_id As Integer) As AccesoTablas.TRegCajaRetiro Implements IWCFInventario.RetiroCaja_ListKey
        Dim OTFacturacion As New TFacturacion
        Dim Oreg As AccesoTablas.TRegCajaRetiro

        Oreg = OTFacturacion.RetiroCaja_ListKey(pConexion, pEmp_id, pSuc_id, pCaja_id, pCierre_id, pRetiro_id)

        Return Oreg
    End Function

    ''' <summary>
    ''' Stores a till shortfall through TFacturacion. It takes the same arguments as
    ''' OperacionCaja_CerrarFaltante but goes to a different business object.
    ''' </summary>
    Public Function OperacionCaja_Almacenar_Caja_Faltante(pConexion As String, pCajaCierre As AccesoTablas.TRegCajaCierre, pFaltante As Double, pFaltante_Permitido As Double) As String Implements IWCFInventario.OperacionCaja_Almacenar_Caja_Faltante

        Dim result As String
        Dim OTFacturacion As New TFacturacion

        result = OTFacturacion.OperacionCaja_Almacenar_Caja_Faltante(pConexion, pCajaCierre, pFaltante, pFaltante_Permitido)

        Return result

    End Function

    ' Conteos 
    Function ConteoEntradaProductos_Existe_Sin_Aplicar(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pTipo As Integer, pConteo_id As Integer) As Boolean Implements IWCFInventario.ConteoEntradaProductos_Existe_Sin_Aplicar
        ' Counts section: returns the callee's Boolean for whether an unapplied product-entry
        ' count exists. The key has no warehouse part.
        Dim OTInventario As New TInventario
        Dim Resultado As Boolean

        Resultado = OTInventario.ConteoEntradaProductos_Existe_Sin_Aplicar(pConexion, pEmp_id, pSuc_id, pTipo, pConteo_id)

        Return Resultado
    End Function

    ''' <summary>
    ''' Returns the callee's Boolean for whether a count with this five-part key, warehouse
    ''' included, exists.
    ''' </summary>
    Public Function ConteoProductos_Existe(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer) As Boolean Implements IWCFInventario.ConteoProductos_Existe

        Dim OTInventario As New TInventario
        Dim Resultado As Boolean

        Resultado = OTInventario.ConteoProductos_Existe(pConexion, pEmp_id, pSuc_id, pBodega_id, pTipo, pConteo_id)

        Return Resultado

    End Function

    ''' <summary>
    ''' Reads a count's state through a callee that takes one more argument than this operation.
    ''' </summary>
    Public Function Conteo_ObtenerEstado(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pConteo_Id As Integer, pTipo As Integer) As DataSet Implements IWCFInventario.Conteo_ObtenerEstado

        Dim Ds As DataSet
        Dim OTInventario As New TInventario

        ' The trailing argument is fixed at 0, so clients of this operation cannot set it; any
        ' other value can only reach the callee from other code.
        Ds = OTInventario.Conteo_ObtenerEstado(pConexion, pEmp_Id, pSuc_Id, pConteo_Id, pTipo, 0)

        Return Ds

    End Function

    ''' <summary>
    ''' Returns, as a DataSet, the user who applied a count, keyed by company, branch and count id.
    ''' </summary>
    Public Function Conteo_ObtenerUsuarioAplica(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pConteo_Id As Integer) As DataSet Implements IWCFInventario.Conteo_ObtenerUsuarioAplica

        Dim OTInventario As New TInventario
        Dim Ds As DataSet

        Ds = OTInventario.Conteo_ObtenerUsuarioAplica(pConexion, pEmp_Id, pSuc_Id, pConteo_Id)

        Return Ds

    End Function

    ''' <summary>
    ''' Web update of one article's quantity in a count. The quantity is a Double and pEfecto is a
    ''' string passed after it.
    ''' </summary>
    Public Function Conteo_WebUpdate(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pConteo_Id As Integer, pTipo As Integer, pArticulo_Id As String, pCantidad As Double, pEfecto As String) As String Implements IWCFInventario.Conteo_WebUpdate

        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Conteo_WebUpdate(pConexion, pEmp_Id, pSuc_Id, pConteo_Id, pTipo, pArticulo_Id, pCantidad, pEfecto)

        Return Result

    End Function

    ''' <summary>
    ''' Applies a count from the web with the applying user id. The count id comes after the type
    ''' here.
    ''' </summary>
    Public Function ConteoProductos_Aplicar_Web(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer, pUsuarioAplica As Integer) As String Implements IWCFInventario.ConteoProductos_Aplicar_Web

        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.ConteoProductos_Aplicar_Web(pConexion, pEmp_id, pSuc_id, pBodega_id, pTipo, pConteo_id, pUsuarioAplica)

        Return Result

    End Function

    ''' <summary>
    ''' Web list of counts. The type is a String here, not an Integer as elsewhere, and the
    ''' warehouse id sits between the state and the dates.
    ''' </summary>
    Public Function ConteoProductos_ListaXFechasWeb(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pTipo As String, pEstado As String, pBodega As Integer, pFechaDesde As Date, pFechaHasta As Date) As DataSet Implements IWCFInventario.ConteoProductos_ListaXFechasWeb

        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.ConteoProductos_ListaXFechasWeb(pConexion, pEmp_Id, pSuc_Id, pTipo, pEstado, pBodega, pFechaDesde, pFechaHasta)

        Return ds

    End Function

    ''' <summary>
    ''' Returns the presentation data for one article, scoped only by company.
    ''' </summary>
    Public Function ConteoProductos_ObtenerPresentacionArticulo(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String) As DataSet Implements IWCFInventario.ConteoProductos_ObtenerPresentacionArticulo

        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.ConteoProductos_ObtenerPresentacionArticulo(pConexion, pEmp_Id, pArticulo_Id)

        Return ds

    End Function

    ''' <summary>
    ''' Scans an article during a web count and returns the callee's DataSet rather than a typed
    ''' record.
    ''' </summary>
    Public Function ConteoProductos_ScaneaArticuloWeb(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pConteo_Id As Integer, pTipo As Integer, pArticulo_Id As String) As DataSet Implements IWCFInventario.ConteoProductos_ScaneaArticuloWeb

        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.ConteoProductos_ScaneaArticuloWeb(pConexion, pEmp_Id, pSuc_Id, pConteo_Id, pTipo, pArticulo_Id)

        Return ds

    End Function

    ''' <summary>
    ''' Searches articles for a physical count using a free-text filter string and a type id,
    ''' forwarded in that order.
    ''' </summary>
    Public Function Lista_Articulos_Busqueda_Toma_Fisica_Web(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pConteo_Id As Integer, pFiltro As String, pTipo_Id As Integer) As DataSet Implements IWCFInventario.Lista_Articulos_Busqueda_Toma_Fisica_Web

        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Lista_Articulos_Busqueda_Toma_Fisica_Web(pConexion, pEmp_Id, pSuc_Id, pConteo_Id, pFiltro, pTipo_Id)

        Return ds

    End Function

    ''' <summary>
    ''' Location-aware count update, fourteen arguments in all. After the quantity and the effect
    ''' string come the equivalence, the presentation type and three position strings for the X, Y
    ''' and Z coordinates.
    ''' </summary>
    Function Conteo_WebUpdateUbicacion(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pConteo_Id As Integer, pTipo As Integer, pArticulo_Id As String, pCantidad As Double, pEfecto As String, pEquivalencia As Double, pTipoPresentacion As Integer, pPosicion_X_Id As String, pPosicion_Y_Id As String, pPosicion_Z_Id As String) As String Implements IWCFInventario.Conteo_WebUpdateUbicacion
        Dim Result As String
        Dim OTInventario As New TInventario

        ' The three position ids are strings of the same type and adjacent. Passing them out of
        ' order compiles but records the article at a different location.
        Result = OTInventario.Conteo_WebUpdateUbicacion(pConexion, pEmp_Id, pSuc_Id, pBodega_Id, pConteo_Id, pTipo, pArticulo_Id, pCantidad, pEfecto, pEquivalencia, pTipoPresentacion, pPosicion_X_Id, pPosicion_Y_Id, pPosicion_Z_Id)

        Return Result

    End Function


    ''' <summary>
    ''' Returns the callee's Boolean for whether an unapplied product count with this key exists.
    ''' Unlike the entry-count check, this one includes a warehouse.
    ''' </summary>
    Public Function ConteoProductos_Existe_Sin_Aplicar(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer) As Boolean Implements IWCFInventario.ConteoProductos_Existe_Sin_Aplicar

        Dim OTInventario As New TInventario
        Dim Resultado As Boolean

        Resultado = OTInventario.ConteoProductos_Existe_Sin_Aplicar(pConexion, pEmp_id, pSuc_id, pBodega_id, pTipo, pConteo_id)

        Return Resultado

    End Function

    ''' <summary>
    ''' Applies a product count passed as a full TRegConteoProducto record.
    ''' </summary>
    Public Function ConteoProductos_Aplicar(pConexion As String, pDatos As AccesoTablas.TRegConteoProducto) As String Implements IWCFInventario.ConteoProductos_Aplicar

        Dim OTInventario As New TInventario
        Dim Resultado As String

        Resultado = OTInventario.ConteoProductos_Aplicar(pConexion, pDatos)

        Return Resultado

    End Function

    ''' <summary>
    ''' Reads one count as a TRegConteoProducto by its five-part key.
    ''' </summary>
    Public Function ConteoProductos_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer) As AccesoTablas.TRegConteoProducto Implements IWCFInventario.ConteoProductos_ListKey

        Dim OTInventario As New TInventario
        Dim Resultado As AccesoTablas.TRegConteoProducto

        Resultado = OTInventario.ConteoProductos_ListKey(pConexion, pEmp_id, pSuc_id, pBodega_id, pTipo, pConteo_id)

        Return Resultado

    End Function

    ''' <summary>
    ''' Count list by ParamFilter.
    ''' </summary>
    Public Function ConteoProductos_List(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.ConteoProductos_List

        Dim OTInventario As New TInventario
        Dim Resultado As DataSet

        Resultado = OTInventario.ConteoProductos_List(pConexion, pParam)

        Return Resultado

    End Function

    ''' <summary>
    ''' Scans an article in a count and returns the line as a TRegConteoProductoDetalle.
    ''' </summary>
    Public Function ConteoProductos_Scaneo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer, pArt_id As String) As AccesoTablas.TRegConteoProductoDetalle Implements IWCFInventario.ConteoProductos_Scaneo

        Dim OTInventario As New TInventario
        Dim Resultado As AccesoTablas.TRegConteoProductoDetalle

        Resultado = OTInventario.ConteoProductos_Scaneo(pConexion, pEmp_id, pSuc_id, pBodega_id, pTipo, pConteo_id, pArt_id)

        Return Resultado

    End Function

    ''' <summary>
    ''' Print data for one count.
    ''' </summary>
    Public Function ConteoProductos_Imprimir(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer) As DataSet Implements IWCFInventario.ConteoProductos_Imprimir

        Dim OTInventario As New TInventario
        Dim Resultado As DataSet

        Resultado = OTInventario.ConteoProductos_Imprimir(pConexion, pEmp_id, pSuc_id, pBodega_id, pTipo, pConteo_id)

        Return Resultado

    End Function

    ''' <summary>
    ''' Count list by state and date range, with no type or warehouse argument.
    ''' </summary>
    Public Function ConteoProductos_ListaXFechas(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pEstado As String, pFechaDesde As Date, pFechaHasta As Date) As DataSet Implements IWCFInventario.ConteoProductos_ListaXFechas
        Dim dsDatos As DataSet
        Dim OTInventario As New TInventario

        dsDatos = OTInventario.ConteoProductos_ListaXFechas(pConexion, pEmp_Id, pSuc_Id, pEstado, pFechaDesde, pFechaHasta)

        Return dsDatos
    End Function

    ''' <summary>
    ''' Adds a string type ahead of the state, so both the type and the state filter the list.
    ''' </summary>
    Function ConteoProductos_ListaXFechasXEstado(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pTipo As String, pEstado As String, pFechaDesde As Date, pFechaHasta As Date) As DataSet Implements IWCFInventario.ConteoProductos_ListaXFechasXEstado

        Dim dsDatos As DataSet
        Dim OTInventario As New TInventario

        dsDatos = OTInventario.ConteoProductos_ListaXFechasXEstado(pConexion, pEmp_Id, pSuc_Id, pTipo, pEstado, pFechaDesde, pFechaHasta)

        Return dsDatos
    End Function

    ''' <summary>
    ''' Updates one count line from the detail record.
    ''' </summary>
    Public Function ConteoProductos_Modify_Detail(pConexion As String, pDatos As AccesoTablas.TRegConteoProductoDetalle) As String Implements IWCFInventario.ConteoProductos_Modify_Detail
        Dim OTInventario As New TInventario
        Dim Result As String

        Result = OTInventario.ConteoProductos_Modify_Detail(pConexion, pDatos)

        Return Result
    End Function

    ''' <summary>
    ''' Separate path for the same record type, through ConteoProductos_Modify_Detail_Mas_Uno. The
    ''' caller chooses which path to use by which operation it calls.
    ''' </summary>
    Public Function ConteoProductos_Modify_Detail_Mas_Uno(pConexion As String, pDatos As AccesoTablas.TRegConteoProductoDetalle) As String Implements IWCFInventario.ConteoProductos_Modify_Detail_Mas_Uno
        Dim OTInventario As New TInventario
        Dim Result As String

        Result = OTInventario.ConteoProductos_Modify_Detail_Mas_Uno(pConexion, pDatos)

        Return Result
    End Function

    ''' <summary>
    ''' Takes the physical count as one XML string and returns the callee's string. Parsing and
    ''' validating the XML happen inside TInventario.
    ''' </summary>
    Public Function ConteoProductos_Toma_Fisica(pConexion As String, pXML As String) As String Implements IWCFInventario.ConteoProductos_Toma_Fisica

        Dim OTInventario As New TInventario
        Dim Resultado As String

        Resultado = OTInventario.ConteoProductos_Toma_Fisica(pConexion, pXML)

        Return Resultado

    End Function

    ''' <summary>
    ''' General count report for one count.
    ''' </summary>
    Function ConteoProductos_Imprimir_Conteo_General(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer) As DataSet Implements IWCFInventario.ConteoProductos_Imprimir_Conteo_General
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.ConteoProductos_Imprimir_Conteo_General(pConexion, pEmp_id, pSuc_id, pBodega_id, pTipo, pConteo_id)

        Return ds
    End Function

    ''' <summary>
    ''' Report of count-to-count differences for one count.
    ''' </summary>
    Function ConteoProductos_Imprimir_Conteo_Diferencia_Conteo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer) As DataSet Implements IWCFInventario.ConteoProductos_Imprimir_Conteo_Diferencia_Conteo
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.ConteoProductos_Imprimir_Conteo_Diferencia_Conteo(pConexion, pEmp_id, pSuc_id, pBodega_id, pTipo, pConteo_id)

        Return ds
    End Function

    ''' <summary>
    ''' Report of differences between the count and the balance.
    ''' </summary>
    Function ConteoProductos_Imprimir_Conteo_Diferencia_Saldo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer) As DataSet Implements IWCFInventario.ConteoProductos_Imprimir_Conteo_Diferencia_Saldo
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.ConteoProductos_Imprimir_Conteo_Diferencia_Saldo(pConexion, pEmp_id, pSuc_id, pBodega_id, pTipo, pConteo_id)

        Return ds
    End Function

    ''' <summary>
    ''' General difference report for one count.
    ''' </summary>
    Function ConteoProductos_Imprimir_Diferencia_General(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer) As DataSet Implements IWCFInventario.ConteoProductos_Imprimir_Diferencia_General
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.ConteoProductos_Imprimir_Diferencia_General(pConexion, pEmp_id, pSuc_id, pBodega_id, pTipo, pConteo_id)

        Return ds
    End Function

    ''' <summary>
    ''' Distribution report for one count.
    ''' </summary>
    Function ConteoProductos_Imprimir_Conteo_Distribucion(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer) As DataSet Implements IWCFInventario.ConteoProductos_Imprimir_Conteo_Distribucion
        Dim ds As DataSet

        Dim OTInventario As New TInventario

        ds = OTInventario.ConteoProductos_Imprimir_Conteo_Distribucion(pConexion, pEmp_id, pSuc_id, pBodega_id, pTipo, pConteo_id)

        Return ds

    End Function

    ''' <summary>
    ''' Separate from ConteoProductos_Imprimir_Conteo_Diferencia_Conteo and routed to its own
    ''' business method with the same key.
    ''' </summary>
    Public Function ConteoProductos_Imprimir_Diferencia_Conteo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer) As DataSet Implements IWCFInventario.ConteoProductos_Imprimir_Diferencia_Conteo
        Dim ds As DataSet

        Dim OTInventario As New TInventario

        ds = OTInventario.ConteoProductos_Imprimir_Diferencia_Conteo(pConexion, pEmp_id, pSuc_id, pBodega_id, pTipo, pConteo_id)

        Return ds

    End Function

    ''' <summary>
    ''' Balance difference report, distinct from ConteoProductos_Imprimir_Conteo_Diferencia_Saldo
    ''' and routed to its own business method.
    ''' </summary>
    Public Function ConteoProductos_Imprimir_Diferencia_Saldo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer) As DataSet Implements IWCFInventario.ConteoProductos_Imprimir_Diferencia_Saldo
        Dim ds As DataSet

        Dim OTInventario As New TInventario

        ds = OTInventario.ConteoProductos_Imprimir_Diferencia_Saldo(pConexion, pEmp_id, pSuc_id, pBodega_id, pTipo, pConteo_id)

        Return ds
    End Function


    ''' <summary>
    ''' Valuation of count differences, limited by a quantity range and a cost range. pEsPrecio is
    ''' forwarded so the callee can choose how to value the lines.
    ''' </summary>
    Function ConteoProductos_Imprimir_Valoracion_Diferencia(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer, pCantidad_Desde As Double, pCantidad_Hasta As Double, pCosto_Desde As Double, pCosto_Hasta As Double, pEsPrecio As Boolean) As DataSet Implements IWCFInventario.ConteoProductos_Imprimir_Valoracion_Diferencia
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.ConteoProductos_Imprimir_Valoracion_Diferencia(pConexion, pEmp_id, pSuc_id, pBodega_id, pTipo, pConteo_id, pCantidad_Desde, pCantidad_Hasta, pCosto_Desde, pCosto_Hasta, pEsPrecio)

        Return ds
    End Function

    ''' <summary>
    ''' Saves edited count lines from a DataSet, along with the user id making the change.
    ''' </summary>
    Public Function ConteoProductos_Guardar_Cambios_Detalle(pConexion As String, pDatos As DataSet, pUsuarioId As Integer) As String Implements IWCFInventario.ConteoProductos_Guardar_Cambios_Detalle
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.ConteoProductos_Guardar_Cambios_Detalle(pConexion, pDatos, pUsuarioId)

        Return Result
    End Function

    ''' <summary>
    ''' Initializes the starting stock for a count by its five-part key.
    ''' </summary>
    Public Function ConteoProductos_Inicializar_Existencia_Inicio(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer) As String Implements IWCFInventario.ConteoProductos_Inicializar_Existencia_Inicio

        Dim OTInventario As New TInventario
        Dim Resultado As String

        Resultado = OTInventario.ConteoProductos_Inicializar_Existencia_Inicio(pConexion, pEmp_id, pSuc_id, pBodega_id, pTipo, pConteo_id)

        Return Resultado

    End Function

    ''' <summary>
    ''' Contract name says Eliminar, but the callee is ConteoProductos_Remove.
    ''' </summary>
    Public Function ConteoProductos_Eliminar(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer) As String Implements IWCFInventario.ConteoProductos_Eliminar

        Dim OTInventario As New TInventario
        Dim Resultado As String

        Resultado = OTInventario.ConteoProductos_Remove(pConexion, pEmp_id, pSuc_id, pBodega_id, pTipo, pConteo_id)

        Return Resultado

    End Function

    ''' <summary>
    ''' Checks whether an article is a child article within a company and returns the callee's
    ''' string.
    ''' </summary>
    Public Function ConteoProductos_Verifica_Articulo_Hijo(pConexion As String, pEmp_id As Integer, pArticulo_Id As String) As String Implements IWCFInventario.ConteoProductos_Verifica_Articulo_Hijo

        Dim OTInventario As New TInventario
        Dim Resultado As String

        Resultado = OTInventario.ConteoProductos_Verifica_Articulo_Hijo(pConexion, pEmp_id, pArticulo_Id)

        Return Resultado

    End Function

    ''' <summary>
    ''' Count state query by ParamFilter.
    ''' </summary>
    Public Function ConteoProductos_ConsultarEstado(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.ConteoProductos_ConsultarEstado
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.ConteoProductos_ConsultarEstado(pConexion, pParam)
        Return ds
    End Function

    ''' <summary>
    ''' Verifies the sub-counts of a count and returns the callee's string.
    ''' </summary>
    Public Function ConteoProductos_VerificarSubConteos(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer) As String Implements IWCFInventario.ConteoProductos_VerificarSubConteos
        Dim OTInventario As New TInventario
        Dim Resultado As String

        Resultado = OTInventario.ConteoProductos_VerificarSubConteos(pConexion, pEmp_id, pSuc_id, pBodega_id, pTipo, pConteo_id)

        Return Resultado

    End Function

    ''' <summary>
    ''' Reads one sub-count header. The key has six parts, ending with the sub-count id.
    ''' </summary>
    Public Function ConteoProductosDistribucion_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer, pSubConteo_id As Integer) As AccesoTablas.TRegSubConteoEncabezado Implements IWCFInventario.ConteoProductosDistribucion_ListKey
        Dim OTInventario As New TInventario
        Dim Resultado As AccesoTablas.TRegSubConteoEncabezado

        Resultado = OTInventario.ConteoProductosDistribucion_ListKey(pConexion, pEmp_id, pSuc_id, pBodega_id, pTipo, pConteo_id, pSubConteo_id)

        Return Resultado
    End Function


    ''' <summary>
    ''' Sub-count list by ParamFilter.
    ''' </summary>
    Public Function ConteoProductosDistribucion_List(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.ConteoProductosDistribucion_List

        Dim OTInventario As New TInventario
        Dim Resultado As DataSet

        Resultado = OTInventario.ConteoProductosDistribucion_List(pConexion, pParam)

        Return Resultado

    End Function

    ''' <summary>
    ''' Loads the distribution of a count for a user. It returns a DataSet, so the caller gets the
    ''' loaded rows back.
    ''' </summary>
    Public Function ConteoProductosDistribucion_Cargar(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer, pUsuario_id As Integer) As DataSet Implements IWCFInventario.ConteoProductosDistribucion_Cargar

        Dim OTInventario As New TInventario
        Dim Resultado As DataSet

        Resultado = OTInventario.ConteoProductosDistribucion_Cargar(pConexion, pEmp_id, pSuc_id, pBodega_id, pTipo, pConteo_id, pUsuario_id)

        Return Resultado

    End Function

    ''' <summary>
    ''' Inserts sub-count data from a DataSet.
    ''' </summary>
    Public Function ConteoProductosDistribucion_Insert(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.ConteoProductosDistribucion_Insert

        Dim OTInventario As New TInventario
        Dim Resultado As String

        Resultado = OTInventario.ConteoProductosDistribucion_Insert(pConexion, pDatos)

        Return Resultado

    End Function

    ''' <summary>
    ''' Saves sub-count detail from a DataSet.
    ''' </summary>
    Public Function ConteoProductosDistribucion_GuardarDetalle(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.ConteoProductosDistribucion_GuardarDetalle

        Dim OTInventario As New TInventario
        Dim Resultado As String

        Resultado = OTInventario.ConteoProductosDistribucion_GuardarDetalle(pConexion, pDatos)

        Return Resultado

    End Function

    ''' <summary>
    ''' Scans an article against a count's distribution without naming a sub-count. Compare
    ''' ConteoProductosDistribucion_Scaneo_SubConteo.
    ''' </summary>
    Public Function ConteoProductosDistribucion_Scaneo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer, pArt_id As String) As AccesoTablas.TRegSubConteoDetalle Implements IWCFInventario.ConteoProductosDistribucion_Scaneo

        Dim OTInventario As New TInventario
        Dim Resultado As AccesoTablas.TRegSubConteoDetalle

        Resultado = OTInventario.ConteoProductosDistribucion_Scaneo(pConexion, pEmp_id, pSuc_id, pBodega_id, pTipo, pConteo_id, pArt_id)

        Return Resultado

    End Function

    ''' <summary>
    ''' Applies a count distribution described by a DataSet.
    ''' </summary>
    Public Function ConteoProductosDistribucion_Aplicar(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.ConteoProductosDistribucion_Aplicar

        Dim OTInventario As New TInventario
        Dim Resultado As String

        Resultado = OTInventario.ConteoProductosDistribucion_Aplicar(pConexion, pDatos)

        Return Resultado

    End Function

    ''' <summary>
    ''' Saves the distribution for a whole count, identified by its key and the acting user.
    ''' </summary>
    Public Function ConteoProductosDistribucion_GuardarPorConteo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer, pUsuario_id As Integer) As String Implements IWCFInventario.ConteoProductosDistribucion_GuardarPorConteo

        Dim OTInventario As New TInventario
        Dim Resultado As String

        Resultado = OTInventario.ConteoProductosDistribucion_GuardarPorConteo(pConexion, pEmp_id, pSuc_id, pBodega_id, pTipo, pConteo_id, pUsuario_id)

        Return Resultado

    End Function

    ''' <summary>
    ''' Updates one sub-count line from a TRegSubConteoDetalle.
    ''' </summary>
    Public Function ConteoProductosDistribucion_Modify_Detail(pConexion As String, pDatos As AccesoTablas.TRegSubConteoDetalle) As String Implements IWCFInventario.ConteoProductosDistribucion_Modify_Detail

        Dim OTInventario As New TInventario
        Dim Resultado As String

        Resultado = OTInventario.ConteoProductosDistribucion_Modify_Detail(pConexion, pDatos)

        Return Resultado

    End Function

    ''' <summary>
    ''' Separate path for the same sub-count record type, through the _Mas_Uno business method.
    ''' </summary>
    Public Function ConteoProductosDistribucion_Modify_Detail_Mas_Uno(pConexion As String, pDatos As AccesoTablas.TRegSubConteoDetalle) As String Implements IWCFInventario.ConteoProductosDistribucion_Modify_Detail_Mas_Uno

        Dim OTInventario As New TInventario
        Dim Resultado As String

        Resultado = OTInventario.ConteoProductosDistribucion_Modify_Detail_Mas_Uno(pConexion, pDatos)

        Return Resultado

    End Function

    ''' <summary>
    ''' Scans an article into a specific sub-count. The sub-count id is placed before the article
    ''' code in both the signature and the call.
    ''' </summary>
    Public Function ConteoProductosDistribucion_Scaneo_SubConteo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer, pSubConteo_id As Integer, pArt_id As String) As AccesoTablas.TRegSubConteoDetalle Implements IWCFInventario.ConteoProductosDistribucion_Scaneo_SubConteo

        Dim OTInventario As New TInventario
        Dim Resultado As AccesoTablas.TRegSubConteoDetalle

        Resultado = OTInventario.ConteoProductosDistribucion_Scaneo_SubConteo(pConexion, pEmp_id, pSuc_id, pBodega_id, pTipo, pConteo_id, pSubConteo_id, pArt_id)

        Return Resultado

    End Function

    ''' <summary>
    ''' Count category list by state and date range.
    ''' </summary>
    Public Function Categoria_Conteo_ListaXFechas(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pEstado As String, pFechaDesde As Date, pFechaHasta As Date) As DataSet Implements IWCFInventario.Categoria_Conteo_ListaXFechas
        Dim dsDatos As DataSet
        Dim OTInventario As New TInventario

        dsDatos = OTInventario.Categoria_Conteo_ListaXFechas(pConexion, pEmp_Id, pSuc_Id, pEstado, pFechaDesde, pFechaHasta)

        Return dsDatos
    End Function

    ''' <summary>
    ''' Looks up a count category by a full TRegCategoriaConteo record and returns the record the
    ''' callee builds.
    ''' </summary>
    Public Function Categoria_Conteo_ListKey(pConexion As String, pDatos As AccesoTablas.TRegCategoriaConteo) As AccesoTablas.TRegCategoriaConteo Implements IWCFInventario.Categoria_Conteo_ListKey

        Dim OT As New TInventario
        Dim Oreg As AccesoTablas.TRegCategoriaConteo

        Oreg = OT.Categoria_Conteo_ListKey(pConexion, pDatos)

        Return Oreg

    End Function


    ''' <summary>
    ''' Inserts a count category from its record.
    ''' </summary>
    Public Function Categoria_Conteo_Insert(pConexion As String, pDatos As AccesoTablas.TRegCategoriaConteo) As String Implements IWCFInventario.Categoria_Conteo_Insert
        Dim Result As String
        Dim OT As New TInventario

        Result = OT.Categoria_Conteo_Insert(pConexion, pDatos)

        Return Result

    End Function

    ''' <summary>
    ''' Contract name says Modify, but the callee is Categoria_Conteo_Update.
    ''' </summary>
    Public Function Categoria_Conteo_Modify(pConexion As String, pDatos As AccesoTablas.TRegCategoriaConteo) As String Implements IWCFInventario.Categoria_Conteo_Modify

        Dim Result As String
        Dim OT As New TInventario


        Result = OT.Categoria_Conteo_Update(pConexion, pDatos)

        Return Result

    End Function

    ' Pedidos
    Function Pedido_Asigna_Preparador(pConexion As String, pParam As AccesoTablas.ParamFilter, pUsuario As String, pContraseña As String) As String Implements IWCFInventario.Pedido_Asigna_Preparador
        ' Orders section: assigns a preparer using a filter plus a user name and password. These
        ' are forwarded to TInventario.Asignar_Preparador as received.
        Dim Resultado As String
        Dim OTInventario As New TInventario
        Resultado = OTInventario.Asignar_Preparador(pConexion, pParam, pUsuario, pContraseña)
        Return Resultado
    End Function

    ''' <summary>
    ''' Creates an order from a DataSet.
    ''' </summary>
    Function Pedido_Insert(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.Pedido_Insert

        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Pedido_Insert(pConexion, pDatos)

        Return Result

    End Function

    ''' <summary>
    ''' Updates an order from a DataSet.
    ''' </summary>
    Function Pedido_Update(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.Pedido_Update
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Pedido_Update(pConexion, pDatos)

        Return Result
    End Function

    ''' <summary>
    ''' Deletes an order by company, branch and an Integer order id.
    ''' </summary>
    Function Pedido_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer) As String Implements IWCFInventario.Pedido_Delete

        Dim Result As String
        Dim OTInventario As New TInventario


        Result = OTInventario.Pedido_Delete(pConexion, pEmp_Id, pSuc_Id, pPedido_Id)

        Return Result
    End Function


    ''' <summary>
    ''' Reads one order by its three-part key.
    ''' </summary>
    Function Pedido_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer) As DataSet Implements IWCFInventario.Pedido_ListKey
        Dim dsDatos As DataSet
        Dim OTInventario As New TInventario

        dsDatos = OTInventario.Pedido_ListKey(pConexion, pEmp_Id, pSuc_Id, pPedido_Id)

        Return dsDatos

    End Function

    ''' <summary>
    ''' Reads order data by pre-invoice. The pre-invoice id is Integer here.
    ''' </summary>
    Function Pedido_ListPreFactura(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPrefactura_Id As Integer) As DataSet Implements IWCFInventario.Pedido_ListPreFactura
        Dim dsDatos As DataSet
        Dim OTInventario As New TInventario

        dsDatos = OTInventario.Pedido_ListPreFactura(pConexion, pEmp_Id, pSuc_Id, pPrefactura_Id)

        Return dsDatos

    End Function


    ''' <summary>
    ''' Order list by ParamFilter.
    ''' </summary>
    Function Pedido_List(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Pedido_List
        Dim dsDatos As DataSet
        Dim OTInventario As New TInventario

        dsDatos = OTInventario.Pedido_List(pConexion, pParam)

        Return dsDatos
    End Function

    ''' <summary>
    ''' Pending orders for a distribution centre in a date range, optionally narrowed by customer.
    ''' The callee is named Pedido_ListaPendientes.
    ''' </summary>
    Function Pedido_Lista_Pendientes(pConexion As String, pEmp_Id As Integer, pCedi_Id As Integer, pFecha_Desde As Date, pFecha_Hasta As Date, pCliente_Id As Integer) As DataSet Implements IWCFInventario.Pedido_Lista_Pendientes
        Dim ds As DataSet
        Dim OTInventario As New TInventario
        ds = OTInventario.Pedido_ListaPendientes(pConexion, pEmp_Id, pCedi_Id, pFecha_Desde, pFecha_Hasta, pCliente_Id)
        Return ds
    End Function

    ''' <summary>
    ''' Builds the dispatch picking list for one order. The transport flag and user id are passed
    ''' after the order id.
    ''' </summary>
    Public Function Pedido_Despacho_PickingList(pConexion As String, pEmp_id As Integer, pSuc_Id As Integer, pPedido_Id As Integer, pTransporte As Boolean, pUsuario_Id As Integer) As DataSet Implements IWCFInventario.Pedido_Despacho_PickingList

        Dim Lista As DataSet
        Dim OTInventario As New TInventario

        Lista = OTInventario.Pedido_Despacho_PickingList(pConexion, pEmp_id, pSuc_Id, pPedido_Id, pTransporte, pUsuario_Id)

        Return Lista

    End Function

    ''' <summary>
    ''' Reprints a picking list for one order and sub-order.
    ''' </summary>
    Function ReimpresionPicking(pConexion As String, pEmp_id As Integer, pSuc_Id As Integer, pPedido_Id As Integer, pSubPedido As Integer) As DataSet Implements IWCFInventario.ReimpresionPicking
        Dim Lista As DataSet
        Dim OTInventario As New TInventario

        Lista = OTInventario.ReimpresionPicking(pConexion, pEmp_id, pSuc_Id, pPedido_Id, pSubPedido)

        Return Lista
    End Function

    ''' <summary>
    ''' Generates picking lists automatically for a distribution centre and returns the callee's
    ''' Boolean.
    ''' </summary>
    Public Function GenerarPickingListAuto(pConexion As String, pEmp_id As Integer, pCEDI_Id As Integer, pUsuario_Id As Integer) As Boolean Implements IWCFInventario.GenerarPickingListAuto

        Dim Resultado As Boolean
        Dim OTInventario As New TInventario

        Resultado = OTInventario.GenerarPickingListAuto(pConexion, pEmp_id, pCEDI_Id, pUsuario_Id)

        Return Resultado

    End Function

    ''' <summary>
    ''' Marks an order as not to be dispatched, recording the acting user.
    ''' </summary>
    Public Function Pedido_NoDespachar(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer, pUsuario_id As Integer) As String Implements IWCFInventario.Pedido_NoDespachar

        Dim Resultado As String
        Dim OTInventario As New TInventario

        Resultado = OTInventario.Pedido_NoDespachar(pConexion, pEmp_Id, pSuc_Id, pPedido_Id, pUsuario_id)

        Return Resultado

    End Function

    ''' <summary>
    ''' Implements Pedido_ArticuloEnCEDI under a name that differs only in letter case. Visual Basic
    ''' names are case-insensitive, so the binding holds.
    ''' </summary>
    Function Pedido_ArticuloEnCedi(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Pedido_ArticuloEnCEDI
        Dim dsDatos As DataSet
        Dim OTInventario As New TInventario
        dsDatos = OTInventario.Pedido_ArticuloEnCEDI(pConexion, pParam)
        Return dsDatos
    End Function

    ''' <summary>
    ''' Scans an article for an order from a ParamFilter and returns a TRegOrdenDetalle.
    ''' </summary>
    Function Pedido_Articulo_Scaneo(pConexion As String, pParam As AccesoTablas.ParamFilter) As AccesoTablas.TRegOrdenDetalle Implements IWCFInventario.Pedido_Articulo_Scaneo
        Dim OTInventario As New TInventario
        Dim vRegDetalle As AccesoTablas.TRegOrdenDetalle
        vRegDetalle = OTInventario.Pedido_Articulo_Scaneo(pConexion, pParam)
        Return vRegDetalle
    End Function

    ''' <summary>
    ''' Returns the callee's Boolean for whether the distribution centre has stock for the
    ''' ParamFilter criteria.
    ''' </summary>
    Function Pedido_Cedi_Existencia(pConexion As String, pParam As AccesoTablas.ParamFilter) As Boolean Implements IWCFInventario.Pedido_Cedi_Existencia
        Dim lExiste As Boolean
        Dim OTInventario As New TInventario
        lExiste = OTInventario.Pedido_Cedi_Existencia(pConexion, pParam)
        Return lExiste
    End Function

    ''' <summary>
    ''' Order list by dates, forwarded to Pedido_Consultar_X_Fechas with the filter unchanged.
    ''' </summary>
    Public Function Pedido_Lista_x_Fechas(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Pedido_Lista_x_Fechas
        Dim Ds As DataSet
        Dim OT As New TInventario

        Ds = OT.Pedido_Consultar_X_Fechas(pConexion, pParam)

        Return Ds
    End Function

    ''' <summary>
    ''' Suggests articles for an order from ParamFilter criteria.
    ''' </summary>
    Function Pedido_SugerirArticulos(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Pedido_SugerirArticulos
        Dim dsDatos As DataSet
        Dim OTInventario As New TInventario
        dsDatos = OTInventario.Pedido_SugerirArticulos(pConexion, pParam)
        Return dsDatos
    End Function

    ''' <summary>
    ''' Applies an order from a DataSet. The warehouse is passed separately rather than read from
    ''' the data.
    ''' </summary>
    Public Function Pedido_Aplicar(pConexion As String, pDatos As DataSet, pBodega_Id As Integer) As String Implements IWCFInventario.Pedido_Aplicar
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Pedido_Aplicar(pConexion, pDatos, pBodega_Id)

        Return Result
    End Function

    ''' <summary>
    ''' Cancels an order. Company, branch, distribution centre, warehouse, order and user ids are
    ''' all Integer and kept in declared order.
    ''' </summary>
    Public Function Pedido_Anular(pConexion As String, pEmp_Id As Integer, pSuc_id As Integer, pCedi_id As Integer, pBodega_Id As Integer, pPedido_Id As Integer, pUsuario_Id As Integer) As String Implements IWCFInventario.Pedido_Anular
        Dim sRet As String
        Dim OT As New TInventario
        sRet = OT.Pedido_Anular(pConexion, pEmp_Id, pSuc_id, pCedi_id, pBodega_Id, pPedido_Id, pUsuario_Id)
        Return sRet
    End Function

    ''' <summary>
    ''' Validates a bulk spreadsheet order against the distribution centre. The transit and
    ''' committed flags are forwarded so the callee can include those quantities.
    ''' </summary>
    Public Function Pedido_Cedi_ValidaExcelMasivo(pConexion As String, Param As AccesoTablas.ParamFilter, pDatos As DataSet, pTransito As Boolean, pComprometido As Boolean) As DataSet Implements IWCFInventario.Pedido_Cedi_ValidaExcelMasivo
        Dim dsDatos As DataSet
        Dim OTInventario As New TInventario

        ' Only the first table of pDatos reaches the callee, and any other tables are ignored. If
        ' pDatos is Nothing or has no tables, evaluating Tables(0) throws before the business
        ' method runs.
        dsDatos = OTInventario.Pedido_Cedi_ValidaExcelMasivo(pConexion, Param, pDatos.Tables(0), pTransito, pComprometido)

        Return dsDatos
    End Function

    ''' <summary>
    ''' Runs automatic picking for a distribution centre and returns the callee's string.
    ''' </summary>
    Public Function Pedido_Cedi_Picking_Automatico(pConexion As String, pEmp_Id As Integer, pCedi_id As Integer, pUsuario_Id As Integer) As String Implements IWCFInventario.Pedido_Cedi_Picking_Automatico
        Dim sRet As String
        Dim OT As New TInventario
        sRet = OT.Pedido_Cedi_Picking_Automatico(pConexion, pEmp_Id, pCedi_id, pUsuario_Id)
        Return sRet
    End Function

    ''' <summary>
    ''' Takes the till's previous number and a document-number id, both as Long, and forwards them
    ''' with company, branch, till and user.
    ''' </summary>
    Function Caja_Numero_Documento(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pUsuario_Id As Integer, pNumero_Anterior As Long, pNumeroDoc_Id As Long) As String Implements IWCFInventario.Caja_Numero_Documento
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Caja_Numero_Documento(pConexion, pEmp_Id, pSuc_Id, pCaja_Id, pUsuario_Id, pNumero_Anterior, pNumeroDoc_Id)

        Return Result
    End Function

    ''' <summary>
    ''' Reprints an invoice. The document type comes second, before the branch, and the call keeps
    ''' that order.
    ''' </summary>
    Public Function Factura_Reimprimir(pConexion As String, pEmp_Id As Integer, pTipoDoc_id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Integer) As AccesoTablas.TRegFactura Implements IWCFInventario.Factura_Reimprimir
        Dim Reg As AccesoTablas.TRegFactura
        Dim OTInventario As New TInventario

        Reg = OTInventario.Factura_Reimprimir(pConexion, pEmp_Id, pTipoDoc_id, pSuc_Id, pCaja_Id, pFactura_Id)

        Return Reg

    End Function


    ''' <summary>
    ''' Redoes an invoice: the old and new invoice ids plus operation, closing and user ids are all
    ''' Long and forwarded in declared order.
    ''' </summary>
    Public Function Factura_ReHacer(pConexion As String, pEmp_id As Integer, pTipoDoc_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFactura_id As Long, pFactura_id_New As Long, pOperacion_id As Long, pCierre_id As Long, pUsuario_id As Long) As String Implements IWCFInventario.Factura_ReHacer
        Dim result As String
        Dim OTInventario As New TInventario

        result = OTInventario.Factura_ReHacer(pConexion, pEmp_id, pTipoDoc_id, pSuc_id, pCaja_id, pFactura_id, pFactura_id_New, pOperacion_id, pCierre_id, pUsuario_id)

        Return result

    End Function

    ''' <summary>
    ''' Invoice detail lines from TFacturacion.
    ''' </summary>
    Public Function Factura_Solo_Detalle_List(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pTipoDoc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataSet Implements IWCFInventario.Factura_Solo_Detalle_List

        Dim ds As DataSet
        Dim OTFacturacion As New TFacturacion

        ' The callee receives the document type second and the branch third, the reverse of this
        ' method's parameter order. Any edit must keep the positions the callee expects.
        ds = OTFacturacion.Factura_Solo_Detalle_List(pConexion, pEmp_Id, pTipoDoc_Id, pSuc_Id, pCaja_Id, pFactura_Id)

        Return ds

    End Function

    ''' <summary>
    ''' Credit or return note for an invoice, read through TFacturacion as a TRegDevolucion.
    ''' </summary>
    Function Devolucion_List_Nota(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFactura_id As Long) As AccesoTablas.TRegDevolucion Implements IWCFInventario.Devolucion_List_Nota

        Dim Reg As AccesoTablas.TRegDevolucion
        Dim OTFacturacion As New TFacturacion

        Reg = OTFacturacion.Devolucion_List_Nota(pConexion, pEmp_id, pSuc_id, pCaja_id, pFactura_id)

        Return Reg

    End Function

    ''' <summary>
    ''' Sponsored promotion articles for a pre-invoice or quote. It is scoped by company, branch,
    ''' user and customer and served by TFacturacion.
    ''' </summary>
    Public Function PrefacProforma_Lista_Articulo_Promocion_Patrocinador(pConexion As String, pEmpID As Integer, pSucID As Integer, pUsuarioId As Integer, pClienteId As Integer) As DataSet Implements IWCFInventario.PrefacProforma_Lista_Articulo_Promocion_Patrocinador

        Dim dsDatos As DataSet
        Dim OTFacturacion As New TFacturacion

        dsDatos = OTFacturacion.PrefacProforma_Lista_Articulo_Promocion_Patrocinador(pConexion, pEmpID, pSucID, pUsuarioId, pClienteId)

        Return dsDatos

    End Function

    ''' <summary>
    ''' Returns the Date that TFacturacion.Obtiene_FechaServer produces for the given connection.
    ''' </summary>
    Public Function Obtiene_FechaServer(pConexion As String) As Date Implements IWCFInventario.Obtiene_FechaServer
        Dim OTFacturacion As New TFacturacion
        Dim res As Date
        res = OTFacturacion.Obtiene_FechaServer(pConexion)
        Return res
    End Function

    'Compra Dirigida
    Public Function CompraDirigida_Insert(pConexion As String, pDatos As AccesoTablas.TRegCompraDirigida) As String Implements IWCFInventario.CompraDirigida_Insert
        ' Directed purchase section: inserts from a typed TRegCompraDirigida record.
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.CompraDirigida_Insert(pConexion, pDatos)

        Return Result
    End Function

    ''' <summary>
    ''' Calls the same business method name as CompraDirigida_Insert but with a DataSet. Overload
    ''' resolution on the argument type selects the DataSet version of the callee.
    ''' </summary>
    Public Function CompraDirigida_Insertar(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.CompraDirigida_Insertar
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.CompraDirigida_Insert(pConexion, pDatos)

        Return Result
    End Function

    ''' <summary>
    ''' Updates a directed purchase from a DataSet.
    ''' </summary>
    Public Function CompraDirigida_Update(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.CompraDirigida_Update
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.CompraDirigida_Update(pConexion, pDatos)

        Return Result
    End Function

    ''' <summary>
    ''' Deletes a directed purchase by company, branch and a Long id.
    ''' </summary>
    Public Function CompraDirigida_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCDirigida_Id As Long) As String Implements IWCFInventario.CompraDirigida_Delete
        Dim result As String
        Dim OTInventario As New TInventario

        result = OTInventario.CompraDirigida_Delete(pConexion, pEmp_Id, pSuc_Id, pCDirigida_Id)

        Return result
    End Function

    ''' <summary>
    ''' Reads a directed purchase as a typed record by its three-part key.
    ''' </summary>
    Public Function CompraDirigida_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCDirigida_Id As Long) As AccesoTablas.TRegCompraDirigida Implements IWCFInventario.CompraDirigida_ListKey
        Dim reg As AccesoTablas.TRegCompraDirigida
        Dim OTInventario As New TInventario

        reg = OTInventario.CompraDirigida_ListKey(pConexion, pEmp_Id, pSuc_Id, pCDirigida_Id)

        Return reg
    End Function

    ''' <summary>
    ''' Same key as CompraDirigida_ListKey but returns a DataSet instead of a typed record.
    ''' </summary>
    Public Function CompraDirigidaXNumero(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCDirigida_Id As Long) As DataSet Implements IWCFInventario.CompraDirigidaXNumero
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.CompraDirigidaXNumero(pConexion, pEmp_Id, pSuc_Id, pCDirigida_Id)

        Return ds
    End Function

    ''' <summary>
    ''' Directed purchase list by ParamFilter.
    ''' </summary>
    Public Function CompraDirigida_List(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.CompraDirigida_List
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.CompraDirigida_List(pConexion, pParam)

        Return ds
    End Function

    ''' <summary>
    ''' Directed purchase detail by ParamFilter.
    ''' </summary>
    Public Function List_Detalle_Compra_Dirigida(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.List_Detalle_Compra_Dirigida
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.List_Detalle_Compra_Dirigida(pConexion, pParam)

        Return ds
    End Function

    ''' <summary>
    ''' Lists directed purchases linked to one order.
    ''' </summary>
    Public Function List_Compra_Dirigida_Orden(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pOrden_Id As Integer) As DataSet Implements IWCFInventario.List_Compra_Dirigida_Orden
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.List_Compra_Dirigida_Orden(pConexion, pEmp_Id, pSuc_Id, pOrden_Id)

        Return ds
    End Function

    ''' <summary>
    ''' The reverse link of List_Compra_Dirigida_Orden: lists orders linked to one directed
    ''' purchase, given its Integer id.
    ''' </summary>
    Public Function List_Orden_Compra_Dirigida(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCompra_Dirigida_Id As Integer) As DataSet Implements IWCFInventario.List_Orden_Compra_Dirigida
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.List_Orden_Compra_Dirigida(pConexion, pEmp_Id, pSuc_Id, pCompra_Dirigida_Id)

        Return ds
    End Function

    ''' <summary>
    ''' Article-level detail of directed purchases by ParamFilter.
    ''' </summary>
    Public Function List_Detalle_Articulo_Compra_Dirigida(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.List_Detalle_Articulo_Compra_Dirigida
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.List_Detalle_Articulo_Compra_Dirigida(pConexion, pParam)

        Return ds
    End Function

    ''' <summary>
    ''' Directed purchase totals by ParamFilter.
    ''' </summary>
    Public Function Totales_Compra_Dirigida(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Totales_Compra_Dirigida
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Totales_Compra_Dirigida(pConexion, pParam)

        Return ds
    End Function

    ''' <summary>
    ''' Applies a directed purchase from a ParamFilter and returns a DataSet.
    ''' </summary>
    Public Function Aplicar_Compra_Dirigida(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Aplicar_Compra_Dirigida
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Aplicar_Compra_Dirigida(pConexion, pParam)

        Return ds
    End Function

    ''' <summary>
    ''' Also reaches the business method Aplicar_Compra_Dirigida, but with a DataSet and a Boolean.
    ''' Overload resolution picks the three-argument version, which returns a string rather than a
    ''' DataSet.
    ''' </summary>
    Public Function CDirigida_Aplicar(pConexion As String, pDatos As DataSet, CrearOrden As Boolean) As String Implements IWCFInventario.CDirigida_Aplicar
        Dim result As String
        Dim OTInventario As New TInventario

        result = OTInventario.Aplicar_Compra_Dirigida(pConexion, pDatos, CrearOrden)

        Return result
    End Function

    ''' <summary>
    ''' Cancels a directed purchase from a ParamFilter and returns a DataSet.
    ''' </summary>
    Public Function Anular_Compra_Dirigida(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Anular_Compra_Dirigida
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Anular_Compra_Dirigida(pConexion, pParam)

        Return ds
    End Function

    ''' <summary>
    ''' Reads the directed purchase header by ParamFilter.
    ''' </summary>
    Public Function Obtener_Encabezado_Compra_Dirigida(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Obtener_Encabezado_Compra_Dirigida
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Obtener_Encabezado_Compra_Dirigida(pConexion, pParam)

        Return ds
    End Function

    ''' <summary>
    ''' Removes an article from a directed purchase using ParamFilter criteria and returns a
    ''' DataSet.
    ''' </summary>
    Public Function Eliminar_Articulo_Compra_Dirigida(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.Eliminar_Articulo_Compra_Dirigida
        Dim ds As DataSet
        Dim OTInventario As New TInventario

        ds = OTInventario.Eliminar_Articulo_Compra_Dirigida(pConexion, pParam)

        Return ds
    End Function

    ''' <summary>
    ''' Adds an article line to a directed purchase from the whole typed record.
    ''' </summary>
    Public Function Compra_Dirigida_Agregar_Articulo_Detalle(pConexion As String, pCompraDirigida As AccesoTablas.TRegCompraDirigida) As String Implements IWCFInventario.Compra_Dirigida_Agregar_Articulo_Detalle
        Dim Result As String
        Dim OTInventario As New TInventario

        Result = OTInventario.Compra_Dirigida_Agregar_Articulo_Detalle(pConexion, pCompraDirigida)

        Return Result
    End Function

    ''' <summary>
    ''' Verifies a directed purchase described by a DataSet and returns the callee's string.
    ''' </summary>
    Public Function Verifica_Compra_Dirigida(pConexion As String, pDatos As DataSet) As String Implements IWCFInventario.Verifica_Compra_Dirigida
        Dim OTInventario As New TInventario
        Dim varRet As String

        varRet = OTInventario.Verifica_Compra_Dirigida(pConexion, pDatos)

        Return varRet
    End Function

    '--Cierres de Caja-Inicio
    Public Function OperacionCaja_ListCierres_X(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.OperacionCaja_ListCierres_X

        ' Till closing section: lists X closings by ParamFilter through TInventario.
        Dim OTInventario As New TInventario
        Dim Resultado As DataSet

        Resultado = OTInventario.OperacionCaja_ListCierres_X(pConexion, pParam)

        Return Resultado

    End Function

    ''' <summary>
    ''' Closing documents from TFacturacion. A chain id sits between company and branch, and the
    ''' call keeps that position.
    ''' </summary>
    Public Function obtenerDocumentosDeCierre(pConexion As String, pEmp_id As Integer, pCadenaID As Integer, pSuc_id As Integer, pCaja_Id As Integer, pCierre_id As Integer) As DataSet Implements IWCFInventario.obtenerDocumentosDeCierre

        Dim Ds As DataSet
        Dim OTFacturacion As New TFacturacion

        Ds = OTFacturacion.obtenerDocumentosDeCierre(pConexion, pEmp_id, pCadenaID, pSuc_id, pCaja_Id, pCierre_id)

        Return Ds

    End Function

    ''' <summary>
    ''' X-closing variant of obtenerDocumentosDeCierre, with the same arguments in the same order.
    ''' </summary>
    Public Function obtenerDocumentosDeCierre_X(pConexion As String, pEmp_id As Integer, pCadenaID As Integer, pSuc_id As Integer, pCaja_Id As Integer, pCierre_id As Integer) As DataSet Implements IWCFInventario.obtenerDocumentosDeCierre_X

        Dim DS As DataSet
        Dim OTFacturacion As New TFacturacion

        DS = OTFacturacion.obtenerDocumentosDeCierre_X(pConexion, pEmp_id, pCadenaID, pSuc_id, pCaja_Id, pCierre_id)

        Return DS

    End Function

    ''' <summary>
    ''' Runs a Z closing for a till. The local name OperacionCierres still holds a TInventario.
    ''' </summary>
    Public Function OperacionCaja_Cerrar_CierreZ(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_Id As Integer, pUsuario_id As Integer) As String Implements IWCFInventario.OperacionCaja_Cerrar_CierreZ

        Dim OperacionCierres As New TInventario
        Dim retorno As String

        retorno = OperacionCierres.OperacionCaja_Cerrar_CierreZ(pConexion, pEmp_id, pSuc_id, pCaja_Id, pUsuario_id)

        Return retorno

    End Function

    'Cierres de Caja Z
    Public Function OperacionCajaCierreZ_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pCierre_id As Integer) As DataSet Implements IWCFInventario.OperacionCajaCierreZ_ListKey

        ' Z closing by key, returned as a DataSet.
        Dim OTOperacion As New TInventario
        Dim ds As DataSet
        ds = OTOperacion.OperacionCajaCierreZ_ListKey(pConexion, pEmp_id, pSuc_id, pCaja_id, pCierre_id)

        Return ds


    End Function

    ''' <summary>
    ''' Lists Z closings by ParamFilter.
    ''' </summary>
    Public Function OperacionCaja_ListCierres_Z(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.OperacionCaja_ListCierres_Z

        Dim OTOperacion As New TInventario
        Dim ds As DataSet

        ds = OTOperacion.OperacionCaja_ListCierres_Z(pConexion, pParam)

        Return ds

    End Function

    ''' <summary>
    ''' Monthly Z closing for a till. The year and month are appended after the user id as separate
    ''' Integers.
    ''' </summary>
    Public Function OperacionCaja_Cerrar_CierreZMensual(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_Id As Integer, pUsuario_id As Integer, pAnio As Integer, pMes As Integer) As String Implements IWCFInventario.OperacionCaja_Cerrar_CierreZMensual

        Dim OperacionCierres As New TInventario
        Dim retorno As String

        retorno = OperacionCierres.OperacionCaja_Cerrar_CierreZMensual(pConexion, pEmp_id, pSuc_id, pCaja_Id, pUsuario_id, pAnio, pMes)

        Return retorno

    End Function

    'Cierres de Caja ZMensual
    Public Function OperacionCajaCierreZMensual_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pCierre_id As Integer) As DataSet Implements IWCFInventario.OperacionCajaCierreZMensual_ListKey

        ' Monthly Z closing by key.
        Dim OTOperacion As New TInventario
        Dim ds As DataSet
        ds = OTOperacion.OperacionCajaCierreZMensual_ListKey(pConexion, pEmp_id, pSuc_id, pCaja_id, pCierre_id)

        Return ds


    End Function

    ''' <summary>
    ''' Card breakdown of a monthly Z closing, using the same key as its ListKey.
    ''' </summary>
    Public Function OperacionCajaCierreZMensual_Tarjeta(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pCierre_id As Integer) As DataSet Implements IWCFInventario.OperacionCajaCierreZMensual_Tarjeta

        Dim OTOperacion As New TInventario
        Dim ds As DataSet
        ds = OTOperacion.OperacionCajaCierreZMensual_Tarjeta(pConexion, pEmp_id, pSuc_id, pCaja_id, pCierre_id)

        Return ds

    End Function

    ''' <summary>
    ''' Bank breakdown of a monthly Z closing, using the same key as its ListKey.
    ''' </summary>
    Public Function OperacionCajaCierreZMensual_Banco(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pCierre_id As Integer) As DataSet Implements IWCFInventario.OperacionCajaCierreZMensual_Banco

        Dim OTOperacion As New TInventario
        Dim ds As DataSet
        ds = OTOperacion.OperacionCajaCierreZMensual_Banco(pConexion, pEmp_id, pSuc_id, pCaja_id, pCierre_id)

        Return ds


    End Function

    ''' <summary>	
    ''' 	Devuelve True si hay una operacion de venta sin cerrar que no pertenezca a la caja que se recibe	
    ''' </summary>	
    Public Function OperacionCaja_CajaOpenHold(pConexion As String, pParam As AccesoTablas.ParamFilter) As Boolean Implements IWCFInventario.OperacionCaja_CajaOpenHold

        ' The Boolean comes straight from the callee, and the criteria, including the till to
        ' exclude, travel in the ParamFilter.
        Dim OTInventario As New TInventario
        Dim Resultado As Boolean

        Resultado = OTInventario.OperacionCaja_CajaOpenHold(pConexion, pParam)

        Return Resultado

    End Function

    ''' <summary>
    ''' Contract name says ObtenerCierres_X, but the callee is OperacionCaja_ObtieneCierres_X.
    ''' </summary>
    Public Function OperacionCaja_ObtenerCierres_X(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.OperacionCaja_ObtenerCierres_X

        Dim OTInventario As New TInventario
        Dim ds As DataSet

        ds = OTInventario.OperacionCaja_ObtieneCierres_X(pConexion, pParam)

        Return ds

    End Function

    ''' <summary>
    ''' Z counterpart of OperacionCaja_ObtenerCierres_X, forwarded to
    ''' OperacionCaja_ObtieneCierres_Z.
    ''' </summary>
    Public Function OperacionCaja_ObtenerCierres_Z(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.OperacionCaja_ObtenerCierres_Z

        Dim OTInventario As New TInventario
        Dim ds As DataSet

        ds = OTInventario.OperacionCaja_ObtieneCierres_Z(pConexion, pParam)

        Return ds

    End Function

    ''' <summary>
    ''' Monthly Z counterpart, forwarded to OperacionCaja_ObtieneCierres_Z_Mensual.
    ''' </summary>
    Public Function OperacionCaja_ObtenerCierres_Z_Mensual(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet Implements IWCFInventario.OperacionCaja_ObtenerCierres_Z_Mensual

        Dim OTInventario As New TInventario
        Dim ds As DataSet

        ds = OTInventario.OperacionCaja_ObtieneCierres_Z_Mensual(pConexion, pParam)

        Return ds

    End Function

    ''' <summary>
    ''' Returns the callee's Boolean for whether a Z closing is pending for the filter's criteria.
    ''' </summary>
    Public Function OperacionCaja_PendienteCierreZ(pConexion As String, pParam As AccesoTablas.ParamFilter) As Boolean Implements IWCFInventario.OperacionCaja_PendienteCierreZ
        Dim Resultado As Boolean
        Dim OTInventario As New TInventario

        Resultado = OTInventario.OperacionCaja_PendienteCierreZ(pConexion, pParam)

        Return Resultado


    End Function


    ''' <summary>
    ''' Label print data for one document string, forwarded to Etiqueta_Datos and returned as a
    ''' DataTable.
    ''' </summary>
    Function Etiqueta_DatosImpresion(pConexion As String, pDocumento As String) As DataTable Implements IWCFInventario.Etiqueta_DatosImpresion
        Dim OTInventario As New TInventario
        Dim dt As DataTable

        dt = OTInventario.Etiqueta_Datos(pConexion, pDocumento)

        Return dt
    End Function

    ''' <summary>
    ''' Label detail lines for the same document string, through Etiqueta_DatosDetalle.
    ''' </summary>
    Function Etiqueta_DatosImpresionDet(pConexion As String, pDocumento As String) As DataTable Implements IWCFInventario.Etiqueta_DatosImpresionDet
        Dim OTInventario As New TInventario
        Dim dt As DataTable

        dt = OTInventario.Etiqueta_DatosDetalle(pConexion, pDocumento)

        Return dt
    End Function


    ''' <summary>
    ''' Shelf-card header data for a document string, returned as a DataTable.
    ''' </summary>
    Function DatosHablador(pConexion As String, pDocumento As String) As DataTable Implements IWCFInventario.DatosHablador

        Dim OTInventario As New TInventario
        Dim dt As DataTable

        dt = OTInventario.DatosHablador(pConexion, pDocumento)

        Return dt
    End Function
    ''' <summary>
    ''' Shelf-card detail for a document string; the callee is DatosHabladorDetalle.
    ''' </summary>
    Function DatosHabladorDet(pConexion As String, pDocumento As String) As DataTable Implements IWCFInventario.DatosHabladorDet

        Dim OTInventario As New TInventario
        Dim dt As DataTable

        dt = OTInventario.DatosHabladorDetalle(pConexion, pDocumento)

        Return dt

    End Function

    ''' <summary>
    ''' Routed to TCatalogo. It validates a scanned text against a format number, or against all
    ''' formats when pTodosFormatos is True, and returns a TRegDataMatrix.
    ''' </summary>
    Function Validar_DataMatrix(pConexion As String, pEmp_Id As Integer, pTexto As String, pFormato As Integer, pTodosFormatos As Boolean) As AccesoTablas.TRegDataMatrix Implements IWCFInventario.Validar_DataMatrix
        Dim tRetorno As AccesoTablas.TRegDataMatrix
        Dim OTCatalogo As New TCatalogo

        tRetorno = OTCatalogo.Validar_DataMatrix(pConexion, pEmp_Id, pTexto, pFormato, pTodosFormatos)
        Return tRetorno
    End Function

    ''' <summary>
    ''' Reads one lot of an article in a warehouse through TCatalogo, with the lot number passed as
    ''' a string after the article code.
    ''' </summary>
    Function AxB_Detalle_Lote(pConexion As String, pEmpId As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pArticulo_Id As String, pLote_Numero As String) As AccesoTablas.TRegArticuloXBodegaXLote Implements IWCFInventario.AxB_Detalle_Lote
        Dim tRetorno As AccesoTablas.TRegArticuloXBodegaXLote
        Dim OTCatalogo As New TCatalogo

        tRetorno = OTCatalogo.AxB_Detalle_Lote(pConexion, pEmpId, pSuc_Id, pBodega_Id, pArticulo_Id, pLote_Numero)
        Return tRetorno
    End Function

    ''' <summary>
    ''' Returns True without creating a business object or using a connection; it takes no arguments
    ''' at all. A successful call shows only that the service answers, not that any database is
    ''' reachable.
    ''' </summary>
    Public Function Inventario_Eco() As Boolean Implements IWCFInventario.Inventario_Eco
        Return True
    End Function
End Class
