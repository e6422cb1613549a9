' Publishes, as one WCF service contract, the maintenance and query operations for many separate
' catalogs, among them Licencia, Monedero, Dum14, Posicion, Lista_Precios, COMI_Comision and
' Asiento. Nearly every operation takes a pConexion string first. After that it takes either a
' whole record type from AccesoTablas or ControlBussness (for inserts and updates), the key
' columns (for deletes and single-record lookups), a DataSet (for batch saves), or a ParamFilter
' (for listings). Writes return a String, lookups return one record, and listings return either a
' DataSet or a typed List, with no fixed rule between the two. The interface fixes only the
' signatures, so any ordering between calls, such as creating a plan before saving its branches,
' depends on the data and not on this contract.
Imports System.ServiceModel
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.ControlBussness
''' <summary>
''' ServiceContract makes WCF publish the interface under its own name, and OperationContract does
''' the same for each method. Renaming either one changes the contract that existing clients were
''' generated against, and WCF contracts cannot expose two methods under the same name.
''' </summary>
<ServiceContract()>
Public Interface IWCFCatalogoAux2
    ''' <summary>
    ''' A Sub with OperationContract and no IsOneWay is still request-reply, so the caller waits
    ''' until the server finishes and receives any fault it raises.
    ''' </summary>
    <OperationContract()>
    Sub DoWork()
#Region "TRegLicencia"
    ''' <summary>
    ''' This region has only an update, a single lookup and a listing. There is no insert or delete
    ''' for TRegLicencia in this contract.
    ''' </summary>
    <OperationContract()>
    Function Licencia_Update(pConexion As String, pDatos As TRegLicencia) As String

    ''' <summary>
    ''' The lookup is keyed by a single String, with no company id, unlike most lookups in this
    ''' contract.
    ''' </summary>
    <OperationContract()>
    Function Licencia_ListKey(pConexion As String, pLicencia As String) As TRegLicencia

    ''' <summary>
    ''' An untyped DataSet travels with its schema. The client must therefore know the table and
    ''' column names the implementation fills, because the contract does not declare them.
    ''' </summary>
    <OperationContract()>
    Function Licencia_List(pConexion As String, pParam As ParamFilter) As DataSet
#End Region

#Region "TRegMonederoPlan"
    ''' <summary>
    ''' The String returned by writes in this contract has no type-level meaning. Callers must
    ''' follow whatever convention the implementation uses to report success or failure.
    ''' </summary>
    <OperationContract()>
    Function Monedero_Insert(pConexion As String, pDatos As TRegMonederoPlan) As String

    <OperationContract()>
    Function Monedero_Update(pConexion As String, pDatos As TRegMonederoPlan) As String

    ''' <summary>
    ''' A plan is identified by the pair of company id and plan id. The same pair is the key for the
    ''' single lookup just below.
    ''' </summary>
    <OperationContract()>
    Function Monedero_Delete(pConexion As String, pEmp_id As Integer, pMonedero_id As Integer) As String

    <OperationContract()>
    Function Monedero_ListKey(pConexion As String, pEmp_id As Integer, pMonedero_id As Integer) As TRegMonederoPlan

    ''' <summary>
    ''' Cards are keyed by a String card id within a company, unlike plans, which use Integer ids.
    ''' </summary>
    <OperationContract()>
    Function Tarjeta_Monedero_ListKey(pConexion As String, pEmp_id As Integer, pTarjeta_Id As String) As TRegMonederoTarjeta

    ''' <summary>
    ''' Returns a Boolean existence check on an identification within a company, without any card
    ''' id.
    ''' </summary>
    <OperationContract()>
    Function Tarjeta_Monedero_ExisteIdentificacion(pConexion As String, pEmp_id As Integer, pIdentificacion As String) As Boolean

    ''' <summary>
    ''' Differs from the previous check only by also receiving a card id alongside the
    ''' identification. Passing the wrong id changes which row the check is compared against.
    ''' </summary>
    <OperationContract()>
    Function Monedero_Tarjeta_ValidaIdentificacionOtraTarjeta(pConexion As String, pEmp_id As Integer, pTarjetaId As String, pIdentificacion As String) As Boolean

    <OperationContract()>
    Function Monedero_Tarjeta_Insert(pConexion As String, pDatos As TRegMonederoTarjeta) As String

    <OperationContract()>
    Function Monedero_Tarjeta_Update(pConexion As String, pDatos As TRegMonederoTarjeta) As String

    ''' <summary>
    ''' This listing returns a typed list, while most listings in this region return DataSets.
    ''' </summary>
    <OperationContract()>
    Function Monedero_List(pConexion As String, pParam As ParamFilter) As List(Of TRegMonederoPlan)

    ''' <summary>
    ''' Has the same signature as Monedero_List, so only the implementation distinguishes which
    ''' plans come back.
    ''' </summary>
    <OperationContract()>
    Function Monedero_List_SoloPOS(pConexion As String, pParam As ParamFilter) As List(Of TRegMonederoPlan)

    <OperationContract()>
    Function Monedero_Obtener_Sucursales(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' No company or plan id is passed separately, so any key the save needs has to be carried
    ''' inside the DataSet's rows.
    ''' </summary>
    <OperationContract()>
    Function Monedero_Salvar_Sucursales(pConexion As String, pData As DataSet) As String

    ''' <summary>
    ''' A single pPorcentaje value accompanies the whole article DataSet. Per-row percentages go
    ''' through Monedero_ActualizarPorcentajes instead, which takes only a DataSet.
    ''' </summary>
    <OperationContract()>
    Function Monedero_Salvar_Articulos(pConexion As String, pEmp_Id As Integer, pMonedero_Id As Integer, pPorcentaje As Double, pArticulos As DataSet) As String

    ''' <summary>
    ''' ByVal on one parameter changes nothing, because Visual Basic parameters are ByVal by
    ''' default.
    ''' </summary>
    <OperationContract()>
    Function Monedero_Salvar_Categorias(pConexion As String, pEmp_Id As Integer, ByVal pMonedero_Id As Integer, pCategorias As DataSet) As String

    <OperationContract()>
    Function Monedero_ConsultaArticulosAsociados(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Monedero_DevuelveCategoriasAsociadas(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Monedero_ActualizarPorcentajes(pConexion As String, pDatos As DataSet) As String

    ''' <summary>
    ''' The article id is a String, so removing an article from a plan needs the company id, the
    ''' plan id and that text key.
    ''' </summary>
    <OperationContract()>
    Function Monedero_DeleteArticulo(pConexion As String, pEmp_id As Integer, pMonedero_id As Integer, pArticuloId As String) As String

    <OperationContract()>
    Function Monedero_ListaTarjetas(pConexion As String, pEmp_id As Integer) As DataSet

    <OperationContract()>
    Function Monedero_ListaTarjetas_Plan(pConexion As String, pEmp_id As Integer, pMonedero_Id As Integer) As DataSet

    ''' <summary>
    ''' Takes only a company id. Monedero_ReiniciarTarjetas_Plan just below narrows the same
    ''' operation to one plan id.
    ''' </summary>
    <OperationContract()>
    Function Monedero_ReiniciarTarjetas(pConexion As String, pEmp_id As Integer) As String

    <OperationContract()>
    Function Monedero_ReiniciarTarjetas_Plan(pConexion As String, pEmp_id As Integer, pMonedero_ID As Integer) As String
#End Region

#Region "TRegMonederoTarjetaActiva"
    ''' <summary>
    ''' These operations work on TRegMonederoTarjetaActiva records keyed by company id and
    ''' pMonederoAct_id, which is a separate id from the plan's pMonedero_id.
    ''' </summary>
    <OperationContract()>
    Function MonederoTarjetasActivas_Insert(pConexion As String, pDatos As TRegMonederoTarjetaActiva) As String

    <OperationContract()>
    Function MonederoTarjetasActivas_Update(pConexion As String, pDatos As TRegMonederoTarjetaActiva) As String

    <OperationContract()>
    Function MonederoTarjetasActivas_Delete(pConexion As String, pEmp_id As Integer, pMonederoAct_id As Integer) As String

    <OperationContract()>
    Function MonederoTarjetasActivas_ListKey(pConexion As String, pEmp_id As Integer, pMonederoAct_id As Integer) As TRegMonederoTarjetaActiva

    <OperationContract()>
    Function MonederoTarjetasActivas_List(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Sits in the same region but has a different name prefix. It shares the ParamFilter signature
    ''' of the active-card listing above it.
    ''' </summary>
    <OperationContract()>
    Function MonederoTarjetas_List(pConexion As String, pParam As ParamFilter) As DataSet
#End Region

#Region "TRegDum14"
    ''' <summary>
    ''' Insert takes the TRegDum14 record and a DataSet together, while Update takes only the
    ''' record. Whatever the DataSet carries can therefore be sent only at creation time.
    ''' </summary>
    <OperationContract()>
    Function Dum14_Insert(pConexion As String, pReg As TRegDum14, pDatos As DataSet) As String

    <OperationContract()>
    Function Dum14_Update(pConexion As String, pDatos As TRegDum14) As String

    ''' <summary>
    ''' The full key is company id, a String article id and a String Dum id, and the delete and
    ''' single lookup share it.
    ''' </summary>
    <OperationContract()>
    Function Dum14_Delete(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pDum_Id As String) As String

    <OperationContract()>
    Function Dum14_ListKey(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pDum_Id As String) As TRegDum14

#End Region

    ''' <summary>
    ''' Looks up by company id and Dum id alone, without the article id that Dum14_ListKey requires.
    ''' </summary>
    <OperationContract()>
    Function Dum14_Consultar(pConexion As String, pEmp_Id As Integer, pDum_Id As String) As TRegDum14

    <OperationContract()>
    Function Dum14_List(pConexion As String, pParam As ParamFilter) As List(Of TRegDum14)
#Region "TRegTareaDefinicion"
    ''' <summary>
    ''' Regions affect only the editor. This Dum14 check belongs to the same contract whether or not
    ''' it falls inside the TRegTareaDefinicion region.
    ''' </summary>
    <OperationContract()>
    Function Dum14_Verificar_Codigo(pConexion As String, pEmp_Id As Integer, pDum_Id As String) As String

    <OperationContract()>
    Function TareaDefinicion_Insert(pConexion As String, pDatos As TRegTareaDefinicion) As String

    <OperationContract()>
    Function TareaDefinicion_Update(pConexion As String, pDatos As TRegTareaDefinicion) As String

    ''' <summary>
    ''' A task definition is keyed by company, branch and task id, so the same task id can appear
    ''' once per branch.
    ''' </summary>
    <OperationContract()>
    Function TareaDefinicion_Delete(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pTarea_id As Integer) As String

    <OperationContract()>
    Function TareaDefinicion_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pTarea_id As Integer) As TRegTareaDefinicion

    <OperationContract()>
    Function TareaDefinicion_List(pConexion As String, pParam As ParamFilter) As DataSet
#End Region

#Region "TRegArticuloBonificacion"
    <OperationContract()>
    Function Bonificacion_Insert(pConexion As String, pDatos As TRegArticuloBonificacion) As String

    ''' <summary>
    ''' Batch save for one company, supplier and article combination. The individual rows arrive in
    ''' the DataSet.
    ''' </summary>
    <OperationContract()>
    Function Bonificacion_GuardarBonificaciones(pConexion As String, pEmp_Id As Integer, pProv_Id As Integer, pArticulo_Id As String, pDatos As DataSet) As String

    <OperationContract()>
    Function Bonificacion_Update(pConexion As String, pDatos As TRegArticuloBonificacion) As String

    ''' <summary>
    ''' The key includes pCantidad, so each quantity for a company, article and supplier is a
    ''' distinct row.
    ''' </summary>
    <OperationContract()>
    Function Bonificacion_Delete(pConexion As String, pemp_id As Integer, pArticulo_id As String, pProv_Id As Integer, pCantidad As Integer) As String

    <OperationContract()>
    Function Bonificacion_ListKey(pConexion As String, pemp_id As Integer, pArticulo_id As String, pProv_Id As Integer, pCantidad As Integer) As TRegArticuloBonificacion

    <OperationContract()>
    Function Bonificacion_List(pConexion As String, pParam As ParamFilter) As List(Of TRegArticuloBonificacion)

    ''' <summary>
    ''' Unlike the other bonification operations, this one takes the supplier as Long and the
    ''' quantity as Double. Integer values from callers widen implicitly, but a fractional quantity
    ''' can be passed here that the Integer-keyed delete and lookup cannot address.
    ''' </summary>
    <OperationContract()>
    Function Bonificacion_ObtieneSiguiente(pConexion As String, pemp_id As Integer, pArticulo_id As String, pProv_Id As Long, pCantidad As Double) As TRegArticuloBonificacion

#End Region

#Region "Preguntas"
    <OperationContract()>
    Function Preguntas_Insert(pConexion As String, pDatos As TRegPreguntas) As String

    <OperationContract()>
    Function Preguntas_Update(pConexion As String, pDatos As TRegPreguntas) As String

    <OperationContract()>
    Function Preguntas_Delete(pConexion As String, pEmp_id As Integer, pPregunta_id As Integer) As String

    <OperationContract()>
    Function Preguntas_ListKey(pConexion As String, pEmp_id As Integer, pPregunta_id As Integer) As TRegPreguntas

    ''' <summary>
    ''' Takes company and branch ids directly instead of a ParamFilter.
    ''' </summary>
    <OperationContract()>
    Function Preguntas_PV_List(pConexion As String, pEmp_id As Integer, pSuc_Id As Integer) As DataSet

    ''' <summary>
    ''' Preguntas_List returns a DataSet and Preguntas_Lista returns typed TRegPreguntas. Both take
    ''' the same filter, so callers pick by the result shape they need.
    ''' </summary>
    <OperationContract()>
    Function Preguntas_List(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Preguntas_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegPreguntas)

    <OperationContract()>
    Function Preguntas_Obtener_Localizacion(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' As with the Monedero branch save, no key is passed beside the DataSet.
    ''' </summary>
    <OperationContract()>
    Function Preguntas_Salvar_Localizaciones(pConexion As String, pData As DataSet) As String
#End Region

#Region "TRegArticuloPrecioFuturoEncabezado"
    ''' <summary>
    ''' The header key differs between operations here. The delete takes company, branch and PF id,
    ''' while the single lookup takes company and PF id only.
    ''' </summary>
    <OperationContract()>
    Function Articulo_Precio_Futuro_Encabezado_Insert(pConexion As String, pDatos As TRegArticuloPrecioFuturoEncabezado) As String
    <OperationContract()>
    Function Articulo_Precio_Futuro_Encabezado_Update(pConexion As String, pDatos As TRegArticuloPrecioFuturoEncabezado) As String
    <OperationContract()>
    Function Articulo_Precio_Futuro_Encabezado_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPF_Id As Integer) As String
    <OperationContract()>
    Function Articulo_Precio_Futuro_Encabezado_ListKey(pConexion As String, pEmp_Id As Integer, pPF_Id As Integer) As TRegArticuloPrecioFuturoEncabezado
    <OperationContract()>
    Function Articulo_Precio_Futuro_Encabezado_List(pConexion As String, pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function Articulo_Precio_Futuro_Encabezado_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegArticuloPrecioFuturoEncabezado)
    ''' <summary>
    ''' Takes only a branch id, with no company id, and returns TRegArticuloPrecioFuturoSucursal
    ''' rows.
    ''' </summary>
    <OperationContract()>
    Function Articulo_Precio_Futuro_Sucursal_X_Sucursal(pConexion As String, pSucursalId As Integer) As List(Of TRegArticuloPrecioFuturoSucursal)

#End Region

#Region "TRegEmpresaMinMax"
    <OperationContract()>
    Function Empresa_Min_Max_Insert(pConexion As String, pDatos As TRegEmpresaMinMax) As String

    <OperationContract()>
    Function Empresa_Min_Max_Update(pConexion As String, pDatos As TRegEmpresaMinMax) As String

    ''' <summary>
    ''' The delete also receives pRango_Dias, which the single lookup does not take, so the two key
    ''' shapes are not interchangeable.
    ''' </summary>
    <OperationContract()>
    Function Empresa_Min_Max_Delete(pConexion As String, pEmp_Id As Integer, pPV_Min As Double, pPV_Max As Double, pRango_Dias As Boolean) As String

    ''' <summary>
    ''' Part of the key consists of the Double bounds pPV_Min and pPV_Max, so a row is addressed by
    ''' the exact numeric values it was stored with.
    ''' </summary>
    <OperationContract()>
    Function Empresa_Min_Max_ListKey(pConexion As String, pEmp_Id As Integer, pPV_Min As Double, pPV_Max As Double) As TRegEmpresaMinMax

    <OperationContract()>
    Function Empresa_Min_Max_List(pConexion As String, pParam As ParamFilter) As List(Of TRegEmpresaMinMax)

    ''' <summary>
    ''' Batch save of the company's ranges from a DataSet. The single-row insert, update and delete
    ''' above are separate operations.
    ''' </summary>
    <OperationContract()>
    Function Empresa_Min_Max_Salvar(pConexion As String, pEmp_Id As Integer, pDatos As DataSet) As String
#End Region

#Region "TRegSucursalMinMax"
    <OperationContract()>
    Function Sucursal_Min_Max_Insert(pConexion As String, pDatos As TRegSucursalMinMax) As String

    <OperationContract()>
    Function Sucursal_Min_Max_Update(pConexion As String, pDatos As TRegSucursalMinMax) As String

    ''' <summary>
    ''' Unlike the company-level delete, this one takes the whole TRegSucursalMinMax record rather
    ''' than its key columns.
    ''' </summary>
    <OperationContract()>
    Function Sucursal_Min_Max_Delete(pConexion As String, pDatos As TRegSucursalMinMax) As String

    <OperationContract()>
    Function Sucursal_Min_Max_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPV_Min As Double, pPV_Max As Double) As TRegSucursalMinMax

    <OperationContract()>
    Function Sucursal_Min_Max_List(pConexion As String, pParam As ParamFilter) As List(Of TRegSucursalMinMax)

    ''' <summary>
    ''' Same batch pattern as Empresa_Min_Max_Salvar, narrowed by an added branch id.
    ''' </summary>
    <OperationContract()>
    Function Sucursal_Min_Max_Salvar(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pDatos As DataSet) As String
#End Region

#Region "TRegSubDocumento"
    <OperationContract()>
    Function SubDocumento_Insert(pConexion As String, pDatos As TRegSubDocumento) As String

    <OperationContract()>
    Function SubDocumento_Update(pConexion As String, pDatos As TRegSubDocumento) As String

    ''' <summary>
    ''' A sub-document is keyed by company, document and sub-document id.
    ''' </summary>
    <OperationContract()>
    Function SubDocumento_Delete(pConexion As String, pEmp_Id As Integer, pDoc_Id As Integer, pSubDoc_Id As Integer) As String

    <OperationContract()>
    Function SubDocumento_ListKey(pConexion As String, pEmp_Id As Integer, pDoc_Id As Integer, pSubDoc_Id As Integer) As TRegSubDocumento

    ''' <summary>
    ''' Has exactly the same parameters and return type as SubDocumento_ListKey.
    ''' </summary>
    <OperationContract()>
    Function SubDocumento_GetSubDocumento(pConexion As String, pEmp_Id As Integer, pDoc_Id As Integer, pSubDoc_Id As Integer) As TRegSubDocumento

    ''' <summary>
    ''' The pSuc_Id_FE flag travels next to the filter instead of inside it. SubDocumento_List_PV
    ''' repeats the same pair but returns a DataSet.
    ''' </summary>
    <OperationContract()>
    Function SubDocumento_List(pConexion As String, pParam As ParamFilter, pSuc_Id_FE As Boolean) As List(Of TRegSubDocumento)

    <OperationContract()>
    Function SubDocumento_List_PV(pConexion As String, pParam As ParamFilter, pSuc_Id_FE As Boolean) As DataSet

    <OperationContract()>
    Function SubDocumento_List_X_Tipo(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Neither consecutive-type listing takes a filter or a company id; only the pConexion value is
    ''' passed.
    ''' </summary>
    <OperationContract()>
    Function SubDocumentoTipoConse_Lista(pConexion As String) As List(Of TRegSubDocumentoTipoConsecutivo)
    <OperationContract()>
    Function SubDocumentoTipoConse_ListaSuc(pConexion As String) As List(Of TRegSubDocumentoTipoConsecutivo)
#End Region

#Region "Incoterm"
    <OperationContract()>
    Function Incoterm_Insert(pConexion As String, pDatos As TRegIncoterm) As String

    <OperationContract()>
    Function Incoterm_Update(pConexion As String, pDatos As TRegIncoterm) As String

    ''' <summary>
    ''' An Incoterm is keyed by company id and Integer Incoterm id.
    ''' </summary>
    <OperationContract()>
    Function Incoterm_Delete(pConexion As String, pEmp_Id As Integer, pIncoterm_Id As Integer) As String

    <OperationContract()>
    Function Incoterm_ListKey(pConexion As String, pEmp_Id As Integer, pIncoterm_Id As Integer) As TRegIncoterm

    <OperationContract()>
    Function Incoterm_List(pConexion As String, pParam As ParamFilter) As DataSet
#End Region

#Region "Transporte"

    <OperationContract()>
    Function Transporte_Insert(pConexion As String, pDatos As TRegTransporte) As String

    <OperationContract()>
    Function Transporte_Update(pConexion As String, pDatos As TRegTransporte) As String

    ''' <summary>
    ''' A transport is keyed by company id and Integer transport id. Its listing returns typed
    ''' TRegTransporte records rather than a DataSet.
    ''' </summary>
    <OperationContract()>
    Function Transporte_Delete(pConexion As String, pEmp_Id As Integer, pTransporte_Id As Integer) As String

    <OperationContract()>
    Function Transporte_ListKey(pConexion As String, pEmp_Id As Integer, pTransporte_Id As Integer) As TRegTransporte

    <OperationContract()>
    Function Transporte_List(pConexion As String, pParam As ParamFilter) As List(Of TRegTransporte)

#End Region

#Region "Posicion"
    ''' <summary>
    ''' The Normal and Overflow updates take the same TRegArticuloXBodega argument, so the operation
    ''' chosen decides which position the record updates.
    ''' </summary>
    <OperationContract()>
    Function Actualiza_Posicion_Normal_Articulo(pConexion As String, pAxB As TRegArticuloXBodega) As String
    <OperationContract()>
    Function Actualiza_Posicion_Overflow_Articulo(pConexion As String, pAxB As TRegArticuloXBodega) As String
    <OperationContract()>
    Function List_Posicion_Articulo(pConexion As String, pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function List_Posicion_Articulo_OverFlow(pConexion As String, pParam As ParamFilter) As DataSet
    ''' <summary>
    ''' The assignment arrives as an XML string. Its format is fixed by the implementation, not by
    ''' the contract.
    ''' </summary>
    <OperationContract()>
    Function Asigna_Posicion_Articulo(pConexion As String, pXML As String) As String
    <OperationContract()>
    Function Busca_Posicion_Articulo(pConexion As String, pParam As ParamFilter) As DataSet
    ''' <summary>
    ''' Both removal operations take only a ParamFilter, so the filter must carry enough to identify
    ''' the article and position.
    ''' </summary>
    <OperationContract()>
    Function AXB_Quitar_Posicion_Articulo_Asignado(pConexion As String, pParam As ParamFilter) As String
    <OperationContract()>
    Function AXB_Quitar_Posicion_Articulo_Overflow(pConexion As String, pParam As ParamFilter) As String

    ''' <summary>
    ''' Takes the same kind of XML string as Asigna_Posicion_Articulo but returns a Double instead
    ''' of a String.
    ''' </summary>
    <OperationContract()>
    Function Asigna_Posicion_Articulo_Cantidad(pConexion As String, pXML As String) As Double
    <OperationContract()>
    Function AXB_Consulta_Articulo_Ubicar_Bodega(pConexion As String, pParam As ParamFilter) As DataSet

#Region "INV_Posicion_X"
    ''' <summary>
    ''' Positions nest by key. X is keyed by company, branch, warehouse and X id, Y adds an X id,
    ''' and Z adds both X and Y ids.
    ''' </summary>
    <OperationContract()>
    Function Posicion_X_Insert(pConexion As String, pDatos As TRegInvPosicionX) As String

    ''' <summary>
    ''' Update and delete on a position also carry a TRegArticuloXBodega, so article-per-warehouse
    ''' data is sent with every change to an X, Y or Z position.
    ''' </summary>
    <OperationContract()>
    Function Posicion_X_Update(pConexion As String, pDatos As TRegInvPosicionX, pDatosAxB As TRegArticuloXBodega) As String

    <OperationContract()>
    Function Posicion_X_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pPosicion_X_Id As Integer, pDatosAxB As TRegArticuloXBodega) As String

    <OperationContract()>
    Function Posicion_X_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pPosicion_X_Id As Integer) As TRegInvPosicionX

    <OperationContract()>
    Function Posicion_X_List(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Takes a ParamFilter and returns the X, Y and Z levels together in one DataSet.
    ''' </summary>
    <OperationContract()>
    Function Posicion_XYZ_PorBodega(pConexion As String, pParam As ParamFilter) As DataSet

#End Region

#Region "INV_Posicion_Y"

    ''' <summary>
    ''' A Y position is inserted with its record alone. Its update and delete additionally take the
    ''' TRegArticuloXBodega.
    ''' </summary>
    <OperationContract()>
    Function Posicion_Y_Insert(pConexion As String, pDatos As TRegInvPosicionY) As String

    <OperationContract()>
    Function Posicion_Y_Update(pConexion As String, pDatos As TRegInvPosicionY, pDatosAxB As TRegArticuloXBodega) As String

    ''' <summary>
    ''' The _Impresores variant updates from the record alone, without the TRegArticuloXBodega that
    ''' the plain update needs.
    ''' </summary>
    <OperationContract()>
    Function Posicion_Y_Update_Impresores(pConexion As String, pDatos As TRegInvPosicionY) As String

    <OperationContract()>
    Function Posicion_Y_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pPosicion_X_Id As Integer, pPosicion_Y_Id As Integer, pDatosAxB As TRegArticuloXBodega) As String

    <OperationContract()>
    Function Posicion_Y_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pPosicion_X_Id As Integer, pPosicion_Y_Id As Integer) As TRegInvPosicionY

    <OperationContract()>
    Function Posicion_Y_List(pConexion As String, pParam As ParamFilter) As DataSet

#End Region

#Region "INV_Posicion_Z"
    ''' <summary>
    ''' The Z insert takes only the record. The six-part key of company, branch, warehouse, X, Y and
    ''' Z is used for delete and lookup.
    ''' </summary>
    <OperationContract()>
    Function Posicion_Z_Insert(pConexion As String, pDatos As TRegInvPosicionZ) As String

    <OperationContract()>
    Function Posicion_Z_Update(pConexion As String, pDatos As TRegInvPosicionZ, pDatosAxB As TRegArticuloXBodega) As String

    <OperationContract()>
    Function Posicion_Z_Update_Impresores(pConexion As String, pDatos As TRegInvPosicionZ) As String

    ''' <summary>
    ''' A third update form for Z that, like _Impresores, takes only the record.
    ''' </summary>
    <OperationContract()>
    Function Posicion_Z_Update_Impresores_Codigo_X(pConexion As String, pDatos As TRegInvPosicionZ) As String

    <OperationContract()>
    Function Posicion_Z_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pPosicion_X_Id As Integer, pPosicion_Y_Id As Integer, pPosicion_Z_Id As Integer, pDatosAxB As TRegArticuloXBodega) As String

    <OperationContract()>
    Function Posicion_Z_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pPosicion_X_Id As Integer, pPosicion_Y_Id As Integer, pPosicion_Z_Id As Integer) As TRegInvPosicionZ

    <OperationContract()>
    Function Posicion_Z_List(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' A further Z listing, separate from Posicion_Z_List, with the same ParamFilter input.
    ''' </summary>
    <OperationContract()>
    Function Posicion_Z_Lista_Nombre_Con_Codigo(pConexion As String, pParam As ParamFilter) As DataSet

#End Region

#End Region

#Region "TRegFormat_Doc_Encabezado"
    ''' <summary>
    ''' Reprint formats are looked up by a String document value.
    ''' </summary>
    <OperationContract()>
    Function Insert_Formato_Reimpresion(pConexion As String, pDatos As TRegFormat_Doc_Encabezado) As String
    <OperationContract()>
    Function Update_Formato_Reimpresion(pConexion As String, pDatos As TRegFormat_Doc_Encabezado) As String
    ''' <summary>
    ''' The delete receives no key at all, only the pConexion value, so it cannot target a single
    ''' format.
    ''' </summary>
    <OperationContract()>
    Function Delete_Formato_Reimpresion(pConexion As String) As String
    <OperationContract()>
    Function ListKey_Formato_Reimpresion(pConexion As String, pDocumento As String) As TRegFormat_Doc_Encabezado
    <OperationContract()>
    Function List_Formato_Reimpresion(pConexion As String, pParam As ParamFilter) As DataSet
#End Region

#Region "TRegFormat_Ticket_Encabezado"
    ''' <summary>
    ''' Formats in this region are deleted by an Integer format id but looked up by a String
    ''' document, so a caller needs both values to manage one row.
    ''' </summary>
    <OperationContract()>
    Function Insert_Formato_Ticket_Encabezado(pConexion As String, pDatos As TRegFormat_Ticket_Encabezado) As String
    <OperationContract()>
    Function Update_Formato_Ticket_Encabezado(pConexion As String, pDatos As TRegFormat_Ticket_Encabezado) As String
    <OperationContract()>
    Function Delete_Formato_Ticket_Encabezado(pConexion As String, pformato_Id As Integer) As String
    <OperationContract()>
    Function ListKey_Formato_Ticket_Encabezado(pConexion As String, pDocumento As String) As TRegFormat_Ticket_Encabezado
    <OperationContract()>
    Function List_Formato_Ticket_Encabezado(pConexion As String, pParam As ParamFilter) As List(Of TRegFormat_Ticket_Encabezado)

#End Region

#Region "TRegListaPrecios"
    ''' <summary>
    ''' A price list is keyed by company id and Integer list id.
    ''' </summary>
    <OperationContract()>
    Function Lista_Precios_Insert(pConexion As String, pDatos As TRegListaPrecios) As String

    <OperationContract()>
    Function Lista_Precios_Update(pConexion As String, pDatos As TRegListaPrecios) As String

    <OperationContract()>
    Function Lista_Precios_Delete(pConexion As String, pEmp_id As Integer, pListaP_id As Integer) As String

    <OperationContract()>
    Function Lista_Precios_ListKey(pConexion As String, pEmp_id As Integer, pListaP_id As Integer) As TRegListaPrecios

    <OperationContract()>
    Function Lista_Precios_List(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Generates a list's detail from a DataSet for the given company and list.
    ''' </summary>
    <OperationContract()>
    Function Lista_Precios_Generar_Detalle(pConexion As String, pEmp_Id As Integer, pListaP_Id As Integer, pData As DataSet) As String

    <OperationContract()>
    Function Lista_Precios_Consultar_Detalle(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Removes one article, identified by a String id, from a list.
    ''' </summary>
    <OperationContract()>
    Function Lista_Precios_Delete_Articulo(pConexion As String, pEmp_id As Integer, pLista_id As Integer, pArticuloId As String) As String

    <OperationContract()>
    Function Lista_Precios_Actualizar_Articulo(pConexion As String, pEmp_Id As Integer, pLista_Id As Integer, pDatos As DataSet) As String

    ''' <summary>
    ''' The destination list comes before the source list, and both are Integer. Swapping the
    ''' arguments type-checks but copies in the opposite direction.
    ''' </summary>
    <OperationContract()>
    Function Lista_Precio_Copiar_Detalle(pConexion As String, pEmp_Id As Integer, pListaDestino As Integer, pListaFuente As Integer) As String

    ''' <summary>
    ''' Clients are added in bulk through a DataSet but removed one at a time through an Integer,
    ''' despite the parameter name pDatos.
    ''' </summary>
    <OperationContract()>
    Function Lista_Precios_Agregar_Clientes(pConexion As String, pEmp_Id As Integer, pLista_Id As Integer, pDatos As DataSet) As String

    <OperationContract()>
    Function Lista_Precios_Remover_Clientes(pConexion As String, pEmp_Id As Integer, pLista_Id As Integer, pDatos As Integer) As String

    <OperationContract()>
    Function Lista_Precios_Consultar_Clientes(pConexion As String, pEmp_Id As Integer, pLista_Id As Integer) As DataSet
#End Region

#Region "TRegRedondeoRangos"
    ''' <summary>
    ''' The insert takes a company id separately from the TRegRedondeoRangos record, while the
    ''' update takes only the record.
    ''' </summary>
    <OperationContract()>
    Function Redondeo_Rangos_Insert(pConexion As String, pEmp_Id As Integer, pDatos As TRegRedondeoRangos) As String

    <OperationContract()>
    Function Redondeo_Rangos_Update(pConexion As String, pDatos As TRegRedondeoRangos) As String

    ''' <summary>
    ''' A rounding range is keyed by company and its Double from and to bounds.
    ''' </summary>
    <OperationContract()>
    Function Redondeo_Rangos_Delete(pConexion As String, pEmp_id As Integer, pRedondeo_Desde As Double, pRedondeo_Hasta As Double) As String

    <OperationContract()>
    Function Redondeo_Rangos_ListKey(pConexion As String, pEmp_id As Integer, pRedondeo_Desde As Double, pRedondeo_Hasta As Double) As TRegRedondeoRangos

    <OperationContract()>
    Function Redondeo_Rangos_List(pConexion As String, pParam As ParamFilter) As List(Of TRegRedondeoRangos)

    ''' <summary>
    ''' Takes only a company id, with no filter, and returns typed ranges.
    ''' </summary>
    <OperationContract()>
    Function Redondeo_Rangos_Lista_Aplicacion(pConexion As String, pEmp_Id As Integer) As List(Of TRegRedondeoRangos)

    ''' <summary>
    ''' Returns TRegRedondeoRangosVentas, a different record type from the other range listings.
    ''' </summary>
    <OperationContract()>
    Function Redondeo_Rangos_Ventas_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegRedondeoRangosVentas)
#End Region

#Region "TRegImpuestoSucursal"
    ''' <summary>
    ''' The branch-tax update works on a whole DataSet. The single-row version below takes one
    ''' TRegImpuestoSucursal plus the pAsociado string.
    ''' </summary>
    <OperationContract()>
    Function Impuesto_Sucursal_Update(pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function Impuesto_Sucursal_UpdateOneRow(pConexion As String, pDatos As TRegImpuestoSucursal, pAsociado As String) As String

    <OperationContract()>
    Function Impuesto_Sucursal_List(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Impuesto_Sucursal_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegImpuestoSucursal)
#End Region

#Region "TRegBonificacion"
    ''' <summary>
    ''' These operations manage TRegBonificacion, keyed by company and bonification id. They are a
    ''' separate type from the TRegArticuloBonificacion operations earlier in this contract.
    ''' </summary>
    <OperationContract()>
    Function BonificacionCEDI_Insert(pConexion As String, pDatos As TRegBonificacion) As String

    <OperationContract()>
    Function BonificacionCEDI_Update(pConexion As String, pDatos As TRegBonificacion) As String

    <OperationContract()>
    Function BonificacionCEDI_Delete(pConexion As String, pEmp_id As Integer, pBonificacion_id As Integer) As String

    <OperationContract()>
    Function BonificacionCEDI_ListKey(pConexion As String, pEmp_id As Integer, pBonificacion_id As Integer) As TRegBonificacion

    <OperationContract()>
    Function BonificacionCEDI_List(pConexion As String, pParam As ParamFilter) As List(Of TRegBonificacion)

    <OperationContract()>
    Function BonificacionCEDI_List_Clientes(pConexion As String, pEmp_Id As Integer, pBonificacion_Id As Integer) As DataSet

    ''' <summary>
    ''' Client association is sent as a DataSet for one company and bonification.
    ''' BonificacionCEDI_List_Clientes above returns the current set for the same pair.
    ''' </summary>
    <OperationContract()>
    Function BonificacionCEDI_Asociar_Clientes(pConexion As String, pEmp_Id As Integer, pBonificacion_Id As Integer, pClientes As DataSet) As String
#End Region

#Region "Bitacora Cambio de Precios"
    ''' <summary>
    ''' The price change log has lookups, queries and a restore here, but no insert, update or
    ''' delete.
    ''' </summary>
    <OperationContract()>
    Function Bitacora_Precios_ListKey(pConexion As String, pEmp_Id As Integer, pBitacora_Id As Integer) As TRegBitacoraPrecios

    <OperationContract()>
    Function Bitacora_Precios_List(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Bitacora_Precios_Consultar_Filtros(pConexion As String, pEmp_Id As Integer, pBitacora_Id As Integer) As DataSet

    ''' <summary>
    ''' The detail query narrows by branch, String article id and price id as well as company and
    ''' log id.
    ''' </summary>
    <OperationContract()>
    Function Bitacora_Precios_Consultar_Detalle(pConexion As String, pEmp_Id As Integer, pBitacora_Id As Integer, pSuc_Id As Integer, pArticulo_Id As String, pPrecio_Id As Integer) As DataSet

    ''' <summary>
    ''' Takes a user id as well as the log entry key.
    ''' </summary>
    <OperationContract()>
    Function Bitacora_Precios_Restaurar(pConexion As String, pEmp_Id As Integer, pBitacora_Id As Integer, pUsuario_Id As Integer) As String
#End Region

#Region "Servicios"
    ''' <summary>
    ''' Services use a String id within a company, and that id keys every service-specific operation
    ''' in this region.
    ''' </summary>
    <OperationContract()>
    Function Servicio_Insert(pConexion As String, pDatos As TRegServicio) As String
    <OperationContract()>
    Function Servicio_Update(pConexion As String, pDatos As TRegServicio) As String
    <OperationContract()>
    Function Servicio_Delete(pConexion As String, pEmp_Id As Integer, pServicio_Id As String) As String
    <OperationContract()>
    Function Servicio_ListKey(pConexion As String, pEmp_Id As Integer, pServicio_Id As String) As TRegServicio
    <OperationContract()>
    Function Servicio_List(pConexion As String, pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function Servicio_Lista_Express(pConexion As String, pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function Servicio_ListaConImpuesto(pConexion As String, pParam As ParamFilter) As DataSet
    ''' <summary>
    ''' Takes company, branch and client ids directly instead of a ParamFilter.
    ''' </summary>
    <OperationContract()>
    Function Servicio_ListaImpuesto(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pCliente_Id As Integer) As DataSet
    <OperationContract()>
    Function Servicio_Impuestos(pConexion As String, pEmp_Id As Integer, pServicio_Id As String) As DataSet
    ''' <summary>
    ''' Replaces or adds a service's taxes from a DataSet. Servicio_Impuestos returns them as a
    ''' DataSet, and Servicio_Lista_ImpuestoxServicio returns them as typed TRegServicioImpuesto.
    ''' </summary>
    <OperationContract()>
    Function Servicio_Asociar_Impuestos(pConexion As String, pEmp_Id As Integer, pServicio_Id As String, pImpuestos As DataSet) As String
    <OperationContract()>
    Function Servicio_Lista_Cobrar(pConexion As String, pEmp_Id As Integer) As DataSet
    <OperationContract()>
    Function Servicio_Lista_ImpuestoxServicio(pConexion As String, pEmp_Id As Integer, pServicio_Id As String) As List(Of TRegServicioImpuesto)
#End Region

#Region "Ruta"
    <OperationContract()>
    Function Ruta_Insert(pConexion As String, pDatos As TRegRuta) As String
    <OperationContract()>
    Function Ruta_Update(pConexion As String, pDatos As TRegRuta) As String
    ''' <summary>
    ''' A route is keyed by company and route id. A route-client row adds a Long client id.
    ''' </summary>
    <OperationContract()>
    Function Ruta_Delete(pConexion As String, pEmp_id As Integer, pRuta_id As Integer) As String
    <OperationContract()>
    Function Ruta_ListKey(pConexion As String, pEmp_id As Integer, pRuta_id As Integer) As TRegRuta
    <OperationContract()>
    Function Ruta_List(pConexion As String, pParam As ParamFilter) As List(Of TRegRuta)

    <OperationContract()>
    Function INV_Ruta_Cliente_Insert(pConexion As String, pDatos As TRegRutaCliente) As String
    <OperationContract()>
    Function INV_Ruta_Cliente_Update(pConexion As String, pDatos As TRegRutaCliente) As String
    <OperationContract()>
    Function INV_Ruta_Cliente_Delete(pConexion As String, pEmp_id As Integer, pRuta_id As Integer, pCliente_id As Long) As String
    <OperationContract()>
    Function INV_Ruta_Cliente_ListKey(pConexion As String, pEmp_id As Integer, pRuta_id As Integer, pCliente_id As Long) As TRegRutaCliente
    <OperationContract()>
    Function Ruta_Cliente_List(pConexion As String, pParam As ParamFilter) As DataSet
    ''' <summary>
    ''' Bulk client changes for one route go through a DataSet. The single-row route-client
    ''' operations above exist alongside it.
    ''' </summary>
    <OperationContract()>
    Function Ruta_Actualizar_Clientes(pConexion As String, pEmp_Id As Integer, pRuta_Id As Integer, pDatos As DataSet) As String
    <OperationContract()>
    Function Ruta_Consultar_Clientes(pConexion As String, pEmp_Id As Integer, pRuta_Id As Integer) As DataSet
    <OperationContract()>
    Function Ruta_Cliente_List_x_Cliente(pConexion As String, pParam As ParamFilter) As DataSet

#End Region

#Region "TRegComisiones"
    ''' <summary>
    ''' Takes a commission id, a date range and a user id.
    ''' </summary>
    <OperationContract()>
    Function COMI_Comision_Calcula(pConexion As String, pEmp_id As Integer, pComision_id As Integer, pDesde As Date, pHasta As Date, pUsuario_Id As Integer) As String

    <OperationContract()>
    Function COMI_Comision_Insert(pConexion As String, pDatos As TRegComision) As String

    <OperationContract()>
    Function COMI_Comision_Update(pConexion As String, pDatos As TRegComision) As String

    <OperationContract()>
    Function COMI_Comision_Delete(pConexion As String, pEmp_Id As Integer, pComision_Id As Integer) As String

    <OperationContract()>
    Function COMI_Comision_ListKey(pConexion As String, pEmp_Id As Integer, pComision_Id As Integer) As TRegComision

    <OperationContract()>
    Function COMI_Comision_List(pConexion As String, pParam As ParamFilter) As DataSet
#End Region

#Region "TRegComisionesXSucursal"
    ''' <summary>
    ''' In the branch and seller inserts the DataSet comes before the ids. This is the reverse of
    ''' most batch operations in this contract, which put the ids first.
    ''' </summary>
    <OperationContract()>
    Function COMI_Comision_X_Sucursal_Insert(pConexion As String, pDatos As DataSet, pEmp_Id As Integer, pSuc_id As Integer, pComision_id As Integer) As String

    ''' <summary>
    ''' The delete also takes pRango_min, so a single range within a branch commission is addressed
    ''' by its minimum.
    ''' </summary>
    <OperationContract()>
    Function COMI_Comision_X_Sucursal_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pComision_Id As Integer, pRango_min As Integer) As String

    ''' <summary>
    ''' The single lookup takes only company, branch and commission, with no range minimum.
    ''' </summary>
    <OperationContract()>
    Function COMI_Comision_X_Sucursal_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pComision_Id As Integer) As TRegComision_X_Sucursal

    <OperationContract()>
    Function COMI_Comision_X_Sucursal_List(pConexion As String, pParam As ParamFilter) As DataSet
#End Region

#Region "TRegComisionesXVendedor"
    <OperationContract()>
    Function COMI_Comision_X_Vendedor_Insert(pConexion As String, pDatos As DataSet, pEmp_Id As Integer, pSuc_id As Integer, pComision_id As Integer) As String

    <OperationContract()>
    Function COMI_Comision_X_Vendedor_Update(pConexion As String, pDatos As TRegComision_X_Vendedor) As String

    ''' <summary>
    ''' Seller operations order their key as company, commission, branch and seller, while branch
    ''' operations use company, branch and commission. Positional calls must follow each signature.
    ''' </summary>
    <OperationContract()>
    Function COMI_Comision_X_Vendedor_Delete(pConexion As String, pEmp_Id As Integer, pComision_Id As Integer, pSuc_Id As Integer, pVendedor_Id As Integer) As String

    <OperationContract()>
    Function COMI_Comision_X_Vendedor_ListKey(pConexion As String, pEmp_Id As Integer, pComision_Id As Integer, pSuc_Id As Integer, pVendedor_Id As Integer) As TRegComision_X_Vendedor

    <OperationContract()>
    Function COMI_Comision_X_Vendedor_List(pConexion As String, pParam As ParamFilter) As DataSet
#End Region

    ''' <summary>
    ''' Table sync entries are keyed only by a String table name, with no company id.
    ''' </summary>
    <OperationContract()>
    Function PV_Sincroniza_Tablas_Insert(pConexion As String, pDatos As TRegSincroniza_Tablas) As String
    <OperationContract()>
    Function PV_Sincroniza_Tablas_Update(pConexion As String, pDatos As TRegSincroniza_Tablas) As String
    <OperationContract()>
    Function PV_Sincroniza_Tablas_Delete(pConexion As String, pTabla_Nombre As String) As String
    <OperationContract()>
    Function PV_Sincroniza_Tablas_ListKey(pConexion As String, pTabla_Nombre As String) As TRegSincroniza_Tablas
    <OperationContract()>
    Function PV_Sincroniza_Tablas_List(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function PV_Cajas_X_Tabla_List(pConexion As String, pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Applies the per-register table settings from a DataSet. PV_Cajas_X_Tabla_List above reads
    ''' them with a filter.
    ''' </summary>
    <OperationContract()>
    Function PV_Cajas_X_Tabla_Sincronizar(pConexion As String, pDatos As DataSet) As String

#Region "TRegImpuesto_Cuenta_Conta"
    ''' <summary>
    ''' The insert takes a DataSet of rows while the update takes a single
    ''' TRegImpuesto_Cuenta_Conta. The key is company, chain, tax and an Integer type.
    ''' </summary>
    <OperationContract()>
    Function Cadena_Impuesto_Cuenta_Conta_Insert(pConexion As String, pDatos As DataSet) As String
    <OperationContract()>
    Function Cadena_Impuesto_Cuenta_Conta_Update(pConexion As String, pDatos As TRegImpuesto_Cuenta_Conta) As String
    <OperationContract()>
    Function Cadena_Impuesto_Cuenta_Conta_Delete(pConexion As String, pEmp_id As Integer, pCadena_id As Integer, pImpuesto_id As Integer, pTipo As Integer) As String
    <OperationContract()>
    Function Cadena_Impuesto_Cuenta_Conta_ListKey(pConexion As String, pEmp_id As Integer, pCadena_id As Integer, pImpuesto_id As Integer, pTipo As Integer) As TRegImpuesto_Cuenta_Conta
    <OperationContract()>
    Function Cadena_Impuesto_Cuenta_Conta_List(pConexion As String, pParam As ParamFilter) As DataSet
#End Region
#Region "TRegTarjeta_Cuenta_Conta"
    ''' <summary>
    ''' Follows the same pattern as the tax accounts, keyed by company, chain and card id.
    ''' </summary>
    <OperationContract()>
    Function Cadena_Tarjeta_Cuenta_Conta_Insert(pConexion As String, pDatos As DataSet) As String
    <OperationContract()>
    Function Cadena_Tarjeta_Cuenta_Conta_Update(pConexion As String, pDatos As TRegTarjeta_Cuenta_Conta) As String
    <OperationContract()>
    Function Cadena_Tarjeta_Cuenta_Conta_Delete(pConexion As String, pEmp_id As Integer, pCadena_id As Integer, pTarjeta_id As Integer) As String
    <OperationContract()>
    Function Cadena_Tarjeta_Cuenta_Conta_ListKey(pConexion As String, pEmp_id As Integer, pCadena_id As Integer, pTarjeta_id As Integer) As TRegTarjeta_Cuenta_Conta
    <OperationContract()>
    Function Cadena_Tarjeta_Cuenta_Conta_List(pConexion As String, pParam As ParamFilter) As DataSet
#End Region

#Region "Asientos Contables"
    ''' <summary>
    ''' Entry definitions are saved in bulk from a DataSet.
    ''' </summary>
    <OperationContract()>
    Function Asiento_Definicion_Insert(pConexion As String, pDatos As DataSet) As String
    <OperationContract()>
    Function Asiento_Definicion_Lista_x_Sucursal(pConexion As String, pParam As ParamFilter) As DataSet
    ''' <summary>
    ''' This operation and the next two take no pConexion argument, unlike the rest of the contract,
    ''' so the caller cannot choose the connection for them.
    ''' </summary>
    <OperationContract()>
    Function Asiento_Obtener_Cuenta_Recibos(pEmp_Id As Integer, pSuc_Id As Integer) As String
    <OperationContract()>
    Function Asiento_Obtener_Cuenta_Notas_Pronto_Pago(pEmp_Id As Integer, pSuc_Id As Integer) As String
    <OperationContract()>
    Function Asiento_Verifica_Cuenta_Tarjeta(pEmp_Id As Integer, pSuc_Id As Integer, pTarjeta As Integer, pAutorizador As Integer) As Boolean
    ''' <summary>
    ''' An entry is keyed by company, chain, branch, a String entry type and a Long entry id.
    ''' </summary>
    <OperationContract()>
    Function Asiento_ListKey(pConexion As String, pEmp_id As Integer, pCadena_id As Integer, pSuc_id As Integer, pAsiento_Tipo As String, pAsiento_Id As Long) As TRegAsiento
    <OperationContract()>
    Function Asiento_List(pConexion As String, pParam As ParamFilter) As DataSet
    ''' <summary>
    ''' Branches and entry types are each passed as a single String rather than as typed lists.
    ''' </summary>
    <OperationContract()>
    Function Asiento_Generar(pConexion As String, pEmp_Id As Integer, pSucursales As String, pTipos_Asiento As String, pUsuario_Crea As Integer) As String
    ''' <summary>
    ''' Entries to send are described by one String, and the Boolean selects consolidated sending.
    ''' </summary>
    <OperationContract()>
    Function Asiento_Enviar(pConexion As String, pAsientos_Info As String, pConsolidado As Boolean) As String
    <OperationContract()>
    Function Asiento_Tiene_Cuentas_Vacias(pConexion As String, pAsiento As TRegAsiento) As Boolean
    ''' <summary>
    ''' Takes a name, an account and an entry type along with a filter.
    ''' </summary>
    <OperationContract()>
    Function Asiento_Modificar(pConexion As String, pNombre As String, pCuenta As String, pTipoAsiento As String, Param As ParamFilter) As String
#End Region

#Region "Facturas"
    ''' <summary>
    ''' TregFacturaTipo and TRegFacturaTipo name the same type, because Visual Basic identifiers are
    ''' case-insensitive.
    ''' </summary>
    <OperationContract()>
    Function Factura_Tipo_Insert(pConexion As String, pDatos As TregFacturaTipo) As String

    <OperationContract()>
    Function Factura_Tipo_Update(pConexion As String, pDatos As TregFacturaTipo) As String

    <OperationContract()>
    Function Factura_Tipo_Delete(pConexion As String, pEmp_id As Integer, pFactura_Tipo_id As Integer) As String

    <OperationContract()>
    Function Factura_Tipo_ListKey(pConexion As String, pEmp_id As Integer, pFactura_Tipo_id As Integer) As TRegFacturaTipo

    <OperationContract()>
    Function Factura_Tipo_List(pConexion As String, pParam As ParamFilter) As List(Of TRegFacturaTipo)
#End Region

#Region "TRegFormat_Ticket_Encabezado"
    ''' <summary>
    ''' This second region for TRegFormat_Ticket_Encabezado has its own operations. Here delete and
    ''' lookup share an Integer ticket format id, unlike the earlier region's String lookup.
    ''' </summary>
    <OperationContract()>
    Function Format_Ticket_Insert(pConexion As String, pDatos As TRegFormat_Ticket_Encabezado) As String

    <OperationContract()>
    Function Format_Ticket_Update(pConexion As String, pDatos As TRegFormat_Ticket_Encabezado) As String

    <OperationContract()>
    Function Format_Ticket_Delete(pConexion As String, pFormat_ticket_id As Integer) As String

    <OperationContract()>
    Function Format_Ticket_ListKey(pConexion As String, pFormat_ticket_id As Integer) As TRegFormat_Ticket_Encabezado

    <OperationContract()>
    Function Format_Ticket_List(pConexion As String, pParam As ParamFilter) As List(Of TRegFormat_Ticket_Encabezado)

    ''' <summary>
    ''' Returns one TRegFormat_Ticket_Detalle, selected by format id and a String part name.
    ''' </summary>
    <OperationContract()>
    Function Format_Ticket_ListParte(pConexion As String, pformatTicket_Id As Integer, pFormato_Parte As String) As TRegFormat_Ticket_Detalle
#End Region

#Region "TRegDenominacion"

    ''' <summary>
    ''' Denominations are keyed by an Integer id alone, with no company id.
    ''' </summary>
    <OperationContract()>
    Function Denominacion_Insert(pConexion As String, pDatos As TRegDenominacion) As String
    <OperationContract()>
    Function Denominacion_Update(pConexion As String, pDatos As TRegDenominacion) As String
    <OperationContract()>
    Function Denominacion_Delete(pConexion As String, pDenominacion_Id As Integer) As String
    <OperationContract()>
    Function Denominacion_ListKey(pConexion As String, pDenominacion_Id As Integer) As TRegDenominacion
    <OperationContract()>
    Function Denominacion_List(pConexion As String, pParam As ParamFilter) As List(Of TRegDenominacion)

#End Region

#Region "Regla Descuentos"
    <OperationContract()>
    Function Prov_Def_Descuentos_Insert(pConexion As String, pDatos As TRegProvDefDescuento) As String
    <OperationContract()>
    Function Prov_Def_Descuentos_Update(pConexion As String, pDatos As TRegProvDefDescuento) As String
    ''' <summary>
    ''' Discount definitions are keyed by company and definition id.
    ''' </summary>
    <OperationContract()>
    Function Prov_Def_Descuentos_Delete(pConexion As String, pEmp_Id As Integer, pDefDesc_Id As Integer) As String
    <OperationContract()>
    Function Prov_Def_Descuentos_ListKey(pConexion As String, pEmp_Id As Integer, pDefDesc_Id As Integer) As TRegProvDefDescuento
    <OperationContract()>
    Function Prov_Def_Descuentos_List(pConexion As String, pParam As ParamFilter) As DataSet
    <OperationContract()>
    Function Prov_Def_Descuentos_Lista_Articulo_x_Proveedor(pConexion As String, pEmp_Id As Integer, pProv_Id As Integer, pArticulo_Id As String) As DataSet
    ''' <summary>
    ''' Adds agency, article and a Double amount to the supplier filter and returns a DataSet.
    ''' </summary>
    <OperationContract()>
    Function Prov_Def_Descuentos_Lista_AxP_x_Fechas(pConexion As String, pEmp_Id As Integer, pProv_Id As Integer, pAgencia_Id As Integer, pArticulo_Id As String, pMonto As Double) As DataSet
#End Region

#Region "Cambio Precios"
    <OperationContract()>
    Function Cambio_Precio_Encabezado_Insert(pConexion As String, pDatos As TRegCambioPrecios) As String
    <OperationContract()>
    Function Cambio_Precio_Encabezado_Update(pConexion As String, pDatos As TRegCambioPrecios) As String
    ''' <summary>
    ''' Delete and lookup take the price change id as Long, while Cambio_Precio_Anular takes it as
    ''' Integer. Ids beyond the Integer range can be read or deleted but not annulled.
    ''' </summary>
    <OperationContract()>
    Function Cambio_Precio_Encabezado_Delete(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pPrecios_id As Long) As String
    <OperationContract()>
    Function Cambio_Precio_Encabezado_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pPrecios_id As Long) As TRegCambioPrecios
    <OperationContract()>
    Function Cambio_Precio_Encabezado_List(pConexion As String, pParam As ParamFilter) As DataSet
    ''' <summary>
    ''' Applying takes the whole TRegCambioPrecios record rather than its key.
    ''' </summary>
    <OperationContract()>
    Function Cambio_Precio_Aplicar(pConexion As String, pDatos As TRegCambioPrecios) As String
    <OperationContract()>
    Function Cambio_Precio_Anular(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPrecio_Id As Integer, pUsuario_Id As Integer, pPrecio_Corporativo As Boolean) As String
    ''' <summary>
    ''' Checks a DataSet of articles for a company and branch and returns another DataSet.
    ''' </summary>
    <OperationContract()>
    Function Cambio_Precio_Verifica_Articulos(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pDsArticulos As DataSet) As DataSet
#End Region

#Region " Factura_Observacion_Grupo"
    ''' <summary>
    ''' Only a single lookup, keyed by company and observation group id, is exposed for observation
    ''' groups.
    ''' </summary>
    <OperationContract()>
    Function FacturaObservacionGrupo_ListKey(pConexion As String, pEmp_Id As Integer, pGrupoObserv_Id As Integer) As TRegObservacionGrupo
#End Region

#Region "Diagnostico"
    ''' <summary>
    ''' Only a typed listing driven by a ParamFilter is exposed for diagnostics.
    ''' </summary>
    <OperationContract()>
    Function Diagnostico_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegDiagnostico)
#End Region

End Interface
