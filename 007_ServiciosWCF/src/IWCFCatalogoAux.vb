' Declares the WCF service contract that clients call to read and maintain master tables: trucks,
' drivers, currencies and exchange rates, registers, clients, taxes, article links by branch,
' warehouse and supplier, discounts, promotions, alerts and employees. Every operation except
' DoWork and Impresor_PickinList_List_Sin_Ingresar takes a connection string first, so the caller
' chooses the database on each call and the contract holds no connection state between calls. Most
' tables follow one pattern. Insert, Update and Delete return a String. ListKey returns one record
' for a key. List takes a ParamFilter and returns either a typed list or a DataSet. Operation
' names, parameter names, parameter order and types together form the wire contract, so changing
' any of them means regenerating client proxies.
Imports System.ServiceModel

''' <summary>
''' ServiceContract sets no Name or Namespace, so the contract takes the interface name and the
''' default namespace. Renaming the interface therefore changes what existing clients send and
''' expect.
''' </summary>
<ServiceContract()>
Public Interface IWCFCatalogoAux
    ''' <summary>
    ''' DoWork has no parameters and no result, but it is not marked IsOneWay, so it is still
    ''' request-reply. A caller blocks until the service answers or returns a fault.
    ''' </summary>
    <OperationContract()>
    Sub DoWork()

#Region "Tabla LDControlDBLocal_Tmp"

    ''' <summary>
    ''' LDControlDBLocal rows are keyed by a single integer id with no company id, unlike most
    ''' groups below. Records are serialized, so ByVal gives the service its own copy. Changes the
    ''' service makes to pDatos never reach the caller, and only the String result returns anything.
    ''' </summary>
    <OperationContract>
    Function LDControlDBLocal_Insert(pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegLDControlDBLocal) As String

    <OperationContract>
    Function LDControlDBLocal_Update(pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegLDControlDBLocal) As String

    ''' <summary>
    ''' Delete takes the same single id that ListKey accepts. A caller can read, edit and remove one
    ''' row with one key value. The id is a value type, so it can never arrive as Nothing.
    ''' </summary>
    <OperationContract>
    Function LDControlDBLocal_Delete(pConexion As String, ByVal pLDControlDBLocal_Id As Integer) As String

    <OperationContract>
    Function LDControlDBLocal_ListKey(pConexion As String, ByVal pLDControlDBLocal_Id As Integer) As WELVAVEX.AccesoTablas.TRegLDControlDBLocal

    ''' <summary>
    ''' LDControlDBLocal_List and LDControlDBLocalAutomatico_List have identical signatures and both
    ''' take a ParamFilter. Any field added to ParamFilter therefore reaches both operations, and
    ''' every other List operation that shares the filter type.
    ''' </summary>
    <OperationContract>
    Function LDControlDBLocal_List(pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    <OperationContract>
    Function LDControlDBLocalAutomatico_List(pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    ''' <summary>
    ''' Obtener_Server_Online takes only the connection string, with no company, branch or filter.
    ''' Its result depends only on which database the caller points to.
    ''' </summary>
    <OperationContract>
    Function Obtener_Server_Online(pConexion As String) As DataSet

#End Region

#Region "Tabla Camion"

    ''' <summary>
    ''' Camion, Chofer, Moneda, Marca, Impuesto, Descuento and the promotion groups address a row by
    ''' company id plus the row's own integer id, as their Delete and ListKey signatures show. A
    ''' caller must send both values, in that order, to every keyed operation.
    ''' </summary>
    <OperationContract>
    Function Camion_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegCamion) As String

    <OperationContract>
    Function Camion_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegCamion) As String

    ''' <summary>
    ''' The pair passed here must match the pair ListKey accepts. None of these operations declares
    ''' a FaultContract, so any failure other than what the String result reports reaches the client
    ''' as a generic WCF fault.
    ''' </summary>
    <OperationContract>
    Function Camion_Delete(pConexion As String, pEmp_Id As Integer, pCamion_Id As Integer) As String

    <OperationContract>
    Function Camion_ListKey(pConexion As String, pEmp_Id As Integer, pCamion_Id As Integer) As WELVAVEX.AccesoTablas.TRegCamion

    ''' <summary>
    ''' Camion_List returns a typed list. Clients generated with default proxy settings usually see
    ''' a List(Of T) in a contract as an array.
    ''' </summary>
    <OperationContract>
    Function Camion_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegCamion)

#End Region

#Region "Tabla Chofer"

    <OperationContract>
    Function Chofer_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegChofer) As String

    <OperationContract>
    Function Chofer_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegChofer) As String

    <OperationContract>
    Function Chofer_Delete(pConexion As String, pEmp_Id As Integer, pChofer_Id As Integer) As String

    <OperationContract>
    Function Chofer_ListKey(pConexion As String, pEmp_Id As Integer, pChofer_Id As Integer) As WELVAVEX.AccesoTablas.TRegChofer

    <OperationContract>
    Function Chofer_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegChofer)

#End Region

#Region "Tabla Moneda"

    <OperationContract>
    Function Moneda_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegMoneda) As String

    <OperationContract>
    Function Moneda_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegMoneda) As String

    <OperationContract>
    Function Moneda_Delete(pConexion As String, pEmp_Id As Integer, pMoneda_Id As Integer) As String

    <OperationContract>
    Function Moneda_ListKey(pConexion As String, pEmp_Id As Integer, pMoneda_Id As Integer) As WELVAVEX.AccesoTablas.TRegMoneda

    ''' <summary>
    ''' Moneda_List and Moneda_ListNoLocal share one signature. The same ParamFilter fields drive
    ''' both, and only the service side tells them apart.
    ''' </summary>
    <OperationContract>
    Function Moneda_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegMoneda)

    <OperationContract>
    Function Moneda_ListNoLocal(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegMoneda)

    ''' <summary>
    ''' Moneda_ListBase takes only a company id and returns a single currency record, so the
    ''' contract expects at most one such record per company.
    ''' </summary>
    <OperationContract>
    Function Moneda_ListBase(pConexion As String, pEmp_Id As Integer) As WELVAVEX.AccesoTablas.TRegMoneda

    ''' <summary>
    ''' pId is a Long here, while every other Moneda operation identifies a currency by Integer. A
    ''' caller cannot pass the same variable type to both without conversion.
    ''' </summary>
    <OperationContract>
    Function Moneda_ListExtranjera(pConexion As String, pEmp_Id As Integer, pId As Long) As WELVAVEX.AccesoTablas.TRegMoneda

    ''' <summary>
    ''' Exchange-rate rows use their own record type, TRegMonedaCambio, separate from the currency
    ''' record used by Moneda_Insert.
    ''' </summary>
    <OperationContract>
    Function Moneda_Cambio_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegMonedaCambio) As String

    <OperationContract>
    Function Moneda_Cambio_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegMonedaCambio) As String

    ''' <summary>
    ''' This parameter is named Id, without the p prefix the other parameters use. Parameter names
    ''' become message element names in WCF, so renaming it changes the wire contract even though
    ''' the Visual Basic signature would still compile.
    ''' </summary>
    <OperationContract>
    Function Moneda_Cambio_Delete(pConexion As String, pEmp_Id As Integer, Id As Integer) As String

    ''' <summary>
    ''' An exchange-rate row is read here by company, currency and date, but Moneda_Cambio_Delete
    ''' removes one by a single Id. A caller holding only the date key needs the Id from a list
    ''' result before it can delete.
    ''' </summary>
    <OperationContract>
    Function Moneda_Cambio_ListKey(pConexion As String, pEmp_Id As Integer, pMoneda_Id As Integer, pFecha As Date) As WELVAVEX.AccesoTablas.TRegMonedaCambio

    <OperationContract>
    Function Moneda_Cambio_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegMonedaCambio)

    ''' <summary>
    ''' Despite the Cambio prefix, this and Moneda_Cambio_ListMoneda return currency records
    ''' (TRegMoneda), not exchange-rate records.
    ''' </summary>
    <OperationContract>
    Function Moneda_Cambio_ListNoLocal(pConexion As String, pEmp_id As Integer) As List(Of WELVAVEX.AccesoTablas.TRegMoneda)

    <OperationContract>
    Function Moneda_Cambio_ListMoneda(pConexion As String, pEmp_Id As Integer, pMoneda_Id As Integer) As List(Of WELVAVEX.AccesoTablas.TRegMoneda)

    ''' <summary>
    ''' The result is a non-nullable Double. "No rate found" cannot arrive as Nothing, so any such
    ''' case has to be encoded as a numeric value that callers must agree on.
    ''' </summary>
    <OperationContract>
    Function Moneda_Cambio_Ultimo(pConexion As String, pEmp_id As Integer, pMoneda_Id As Integer) As Double

    ''' <summary>
    ''' Both currency ids, the date and the amount are value types, so every call sends all of them.
    ''' The Date crosses the wire with its DateTimeKind, so a local date sent from a client in
    ''' another time zone can be read differently on the service side. Send dates consistently.
    ''' </summary>
    <OperationContract>
    Function Moneda_Cambio_Convertir(pConexion As String, pEmp_id As Integer, pMoneda_Origen As Integer, pMoneda_Destino As Integer, pFecha As Date, pMonto As Double) As Double

#End Region

#Region "Video"

    ''' <summary>
    ''' Video rows are keyed by company and video id, the same pair used by Video_Delete,
    ''' Video_ListKey and VideoFS_ListKey.
    ''' </summary>
    <OperationContract()>
    Function Video_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegVideo) As String

    <OperationContract()>
    Function Video_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegVideo) As String

    <OperationContract()>
    Function Video_Delete(pConexion As String, pEmp_Id As Integer,
                          pVideo_Id As Integer) As String

    <OperationContract()>
    Function Video_ListKey(pConexion As String, pEmp_Id As Integer,
                           pVideo_Id As Integer) As WELVAVEX.AccesoTablas.TRegVideo

    <OperationContract()>
    Function Video_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegVideo)

    ''' <summary>
    ''' VideoFS_ListKey takes exactly the same key as Video_ListKey but returns a different record
    ''' type, TRegVideoFS. The two are separate reads of one video key.
    ''' </summary>
    <OperationContract()>
    Function VideoFS_ListKey(pConexion As String, pEmp_Id As Integer,
                           pVideo_Id As Integer) As WELVAVEX.AccesoTablas.TRegVideoFS

#End Region

#Region "Caja"

    ''' <summary>
    ''' Registers (Caja) are keyed by company, branch and register id. Int32 and Integer are the
    ''' same type in Visual Basic, so the mixed spelling in this group makes no difference on the
    ''' wire.
    ''' </summary>
    <OperationContract()>
    Function Caja_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegCaja) As String

    <OperationContract()>
    Function Caja_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegCaja) As String

    <OperationContract()>
    Function Caja_Delete(pConexion As String, pEmp_Id As Int32, pSuc_Id As Int32,
                         pCaja_Id As Int32) As String

    <OperationContract()>
    Function Caja_ListKey(pConexion As String, pEmp_Id As Int32, pSuc_Id As Int32,
                          pCaja_Id As Int32) As WELVAVEX.AccesoTablas.TRegCaja

    <OperationContract()>
    Function Caja_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    ''' <summary>
    ''' The three Caja_Actualizar_Consecutivo operations share the register key and take the new
    ''' value as a Long, wider than the Integer key. Passing an Integer id widens implicitly, but
    ''' reading the value back into an Integer can overflow.
    ''' </summary>
    <OperationContract()>
    Function Caja_Actualizar_Consecutivo_Apartado(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer,
                                                  pCaja_Id As Integer, pApartado_Id As Long) As String

    <OperationContract()>
    Function Caja_Actualizar_Consecutivo_Factura(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer,
                                                 pCaja_Id As Integer, pFactura_Id As Long) As String

    <OperationContract()>
    Function Caja_Actualizar_Consecutivo_Devolucion(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer,
                                                    pCaja_Id As Integer, pDevolucion_Id As Long) As String

    ''' <summary>
    ''' Caja_ListKey_FecCierre takes the same three-part key as Caja_ListKey and returns the same
    ''' record type. The two are distinct reads of one register.
    ''' </summary>
    <OperationContract()>
    Function Caja_ListKey_FecCierre(pConexion As String, pEmp_Id As Integer,
                          pSuc_Id As Integer, pCaja_Id As Integer) As WELVAVEX.AccesoTablas.TRegCaja

    ''' <summary>
    ''' Caja_FechaCierreZ and Caja_FechaCierreZMensual return only a Boolean for a register key. No
    ''' date or detail comes back, so the caller learns only true or false.
    ''' </summary>
    <OperationContract()>
    Function Caja_FechaCierreZ(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer) As Boolean

    <OperationContract()>
    Function Caja_FechaCierreZMensual(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer) As Boolean

    ''' <summary>
    ''' Caja_Obtener_FacturaNumero, Caja_Actualiza_NumeroTipoConsecutivo and
    ''' Caja_InicializaNum_TipoConsecutivo share the register key plus pSubDoc_Tipo_Consecutivo. The
    ''' same type string must be used to read and update one sequence. The number itself is a Long.
    ''' </summary>
    <OperationContract>
    Function Caja_Obtener_FacturaNumero(pConexion As String, pEmp_Id As Int32, pSuc_Id As Int32, pCaja_Id As Int32,
                                        pSubDoc_Tipo_Consecutivo As String) As Long

    <OperationContract>
    Function Caja_Actualiza_NumeroTipoConsecutivo(pConexion As String, pEmp_Id As Int32, pSuc_Id As Int32, pCaja_Id As Int32,
                                      pSubDoc_Tipo_Consecutivo As String) As Boolean

    ''' <summary>
    ''' pDoc_Inicio is a Long, matching the Long returned by Caja_Obtener_FacturaNumero. The result
    ''' is only a Boolean, so the caller does not get the stored value back.
    ''' </summary>
    <OperationContract>
    Function Caja_InicializaNum_TipoConsecutivo(pConexion As String, pEmp_Id As Int32, pSuc_Id As Int32, pCaja_Id As Int32,
                                                pSubDoc_Tipo_Consecutivo As String, pDoc_Inicio As Long) As Boolean

#End Region

#Region "Tipo Cliente"

    ''' <summary>
    ''' Client types are keyed by company and type id. Their list operation is named
    ''' TipoCliente_Lista, not _List, and WCF matches operations by exact name.
    ''' </summary>
    <OperationContract()>
    Function TipoCliente_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTipoCliente) As String

    <OperationContract()>
    Function TipoCliente_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegTipoCliente) As String

    <OperationContract()>
    Function TipoCliente_Delete(pConexion As String, pEmp_Id As Integer,
                                pTipo_Id As Integer) As String

    <OperationContract()>
    Function TipoCliente_ListKey(pConexion As String, pEmp_Id As Integer,
                                 pTipo_Id As Integer) As WELVAVEX.AccesoTablas.TRegTipoCliente

    <OperationContract()>
    Function TipoCliente_Lista(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegTipoCliente)

#End Region

#Region "Cliente"

    <OperationContract()>
    Function Cliente_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegCliente) As String

    <OperationContract()>
    Function Cliente_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegCliente) As String

    ''' <summary>
    ''' Cliente_Delete identifies a client by company and client id. Cliente_ListKey also needs
    ''' pCadena_Id, so a caller that only deletes does not need that third value.
    ''' </summary>
    <OperationContract()>
    Function Cliente_Delete(pConexion As String, pEmp_Id As Int32, pCliente_Id As Integer) As String

    <OperationContract()>
    Function Cliente_ListKey(pConexion As String, pEmp_Id As Int32, pCadena_Id As Int32,
                             pCliente_Id As Int32) As WELVAVEX.AccesoTablas.TRegCliente

    ''' <summary>
    ''' Cliente_ListKey_Identificacion looks a client up by a string identification within a company
    ''' and pCadena_Id, not by the integer client id.
    ''' </summary>
    <OperationContract()>
    Function Cliente_ListKey_Identificacion(pConexion As String, pEmp_Id As Int32, pCadena_Id As Int32,
                                             pIdentificacion_Id As String) As WELVAVEX.AccesoTablas.TRegCliente

    ''' <summary>
    ''' Cliente_ListKeyMayoreo takes a ParamFilter yet returns a single record, so the filter has to
    ''' narrow the result to one client.
    ''' </summary>
    <OperationContract()>
    Function Cliente_ListKeyMayoreo(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As WELVAVEX.AccesoTablas.TRegCliente

    <OperationContract>
    Function Cliente_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    <OperationContract>
    Function Cliente_Lista_Sin_Cadena(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    ''' <summary>
    ''' The parameters here are named _EmpId and _ClienteId, unlike the p prefix used elsewhere.
    ''' Those names are what clients send on the wire, so keep them as they are.
    ''' </summary>
    <OperationContract()>
    Function Cliente_Consulta(pConexion As String, _EmpId As Integer, _ClienteId As Integer) As DataSet

    ''' <summary>
    ''' Every filter is sent on every call. The string filters can be Nothing, but the Boolean
    ''' flags, both dates and both Double amounts cannot, so pMontoDesde and pMontoHasta travel even
    ''' when pFiltroMonto is False.
    ''' </summary>
    <OperationContract()>
    Function ConsultaEnvioCorreos(pConexion As String, pEmp_Id As Integer, pEstado_Civil As String, pSexo As String, pTipoCliente As String,
                                  pProfesion As String, pMes As String, pFiltroMonto As Boolean, pFechaDesde As Date, pFechaHasta As Date,
                                  pMontoDesde As Double, pMontoHasta As Double, pRecibeCorreos As Boolean) As DataSet

    ''' <summary>
    ''' Cliente_Insert_ID takes the same record as Cliente_Insert but returns an Integer instead of
    ''' a String. It is the one client write here whose result is numeric.
    ''' </summary>
    <OperationContract>
    Function Cliente_Insert_ID(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegCliente) As Integer

    ''' <summary>
    ''' Cliente_ListFrecuenteKey and Cliente_ListCliente both return a client record, one by string
    ''' identification and one by integer id. Each takes pCargar_Art_Puntos as a Boolean that the
    ''' caller must always supply.
    ''' </summary>
    <OperationContract()>
    Function Cliente_ListFrecuenteKey(pConexion As String, pEmp_Id As Int32, pCadena_Id As Int32,
                                      pIdentificacion_Id As String,
                                      pCargar_Art_Puntos As Boolean) As WELVAVEX.AccesoTablas.TRegCliente

    <OperationContract()>
    Function Cliente_ListCliente(pConexion As String, pEmp_Id As Int32,
                                       pCliente_Id As Integer,
                                      pCargar_Art_Puntos As Boolean) As WELVAVEX.AccesoTablas.TRegCliente

    <OperationContract()>
    Function Cliente_ObtenerCFActivosXCliente(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    ''' <summary>
    ''' The DataSet sent here carries its own tables and columns. Their layout is not fixed by this
    ''' contract, so client and service must agree on it separately. The same holds for every
    ''' DataSet parameter and result in this interface.
    ''' </summary>
    <OperationContract()>
    Function Cliente_AsociarCFCliente(pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function Cliente_Lista_x_Id_Nombre(pConexion As String, pEmp_Id As Int32, pSuc_Id As Int32, pValor As String) As DataSet

#End Region

#Region "Cliente Frecuente"

    ''' <summary>
    ''' These rows are keyed by company and pCF_Id, but Cliente_Frecuente_List returns
    ''' TRegClienteAfiliado records, a different type from the TRegClienteFrecuente used for insert,
    ''' update and ListKey.
    ''' </summary>
    <OperationContract()>
    Function Cliente_Frecuente_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegClienteFrecuente) As String

    <OperationContract()>
    Function Cliente_Frecuente_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegClienteFrecuente) As String

    <OperationContract()>
    Function Cliente_Frecuente_Delete(pConexion As String, pEmp_Id As Integer, pCF_Id As Integer) As String

    <OperationContract()>
    Function Cliente_Frecuente_ListKey(pConexion As String, pEmp_Id As Integer, pCF_Id As Integer) As WELVAVEX.AccesoTablas.TRegClienteFrecuente

    <OperationContract()>
    Function Cliente_Frecuente_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegClienteAfiliado)

    <OperationContract()>
    Function Cliente_Frecuente_Plan_List(pConexion As String, pEmp_Id As Integer, pCliente_Id As Integer) As WELVAVEX.AccesoTablas.TRegClienteFrecuente

    <OperationContract()>
    Function Cliente_Frecuente_ObtenerClientesActivosXCF(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As Data.DataSet

    <OperationContract()>
    Function Cliente_Frecuente_AsociarClienteCF(pConexion As String, pDatos As Data.DataSet) As String

    <OperationContract()>
    Function Cliente_Frecuente_Obtener_Sucursales(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As Data.DataSet

    ''' <summary>
    ''' Cliente_Frecuente_Salvar_Sucursales is a write that takes a ParamFilter rather than a record
    ''' or DataSet. Whatever it saves must be carried in the filter object's fields.
    ''' </summary>
    <OperationContract()>
    Function Cliente_Frecuente_Salvar_Sucursales(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As String

    ''' <summary>
    ''' pTipo is an integer sent alongside the article DataSet. Its accepted values are not
    ''' expressed in the contract, so client and service must agree on them.
    ''' </summary>
    <OperationContract()>
    Function Cliente_Frecuente_Salvar_Articulos(pConexion As String, pEmp_Id As Int32, pCF_Id As Int32, pTipo As Int32, pArticulos As DataSet) As String

    <OperationContract()>
    Function Cliente_Frecuente_Consultar_Articulos_x_Asociar(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    <OperationContract>
    Function Cliente_Frecuente_ConsultaArticulosAsociados(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    <OperationContract>
    Function Cliente_Frecuente_Articulo_Asociado(pConexion As String, pEmp_Id As Int32, pCF_Id As Int32,
                                                 pArticulo_Id As String) As String

    <OperationContract>
    Function Cliente_Frecuente_ActualizarTipo(pConexion As String, pDatos As DataSet) As String

    ''' <summary>
    ''' The record key here is named pMonedero_id, while the other operations in this group name it
    ''' pCF_Id. Callers must use the exact parameter name the contract declares.
    ''' </summary>
    <OperationContract>
    Function Cliente_Frecuente_DeleteAticulo(pConexion As String, pEmp_id As Integer, pMonedero_id As Integer, pArticuloId As String) As String

#End Region

#Region "Cliente Tipo Observación"
    <OperationContract()>
    Function Cliente_TipoObservacion_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegClienteTipoObservacion) As String

    <OperationContract()>
    Function Cliente_TipoObservacion_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegClienteTipoObservacion) As String

    ''' <summary>
    ''' Delete takes company and client id only, while ListKey also takes pTipo_Id. The two keyed
    ''' operations in this group do not take the same key.
    ''' </summary>
    <OperationContract()>
    Function Cliente_TipoObservacion_Delete(pConexion As String, pEmp_Id As Integer, pCliente_Id As Integer) As String

    <OperationContract()>
    Function Cliente_TipoObservacion_ListKey(pConexion As String, pEmp_Id As Integer,
                             pCliente_id As Integer, pTipo_Id As Integer) As WELVAVEX.AccesoTablas.TRegClienteTipoObservacion

    <OperationContract()>
    Function Cliente_TipoObservacion_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegClienteTipoObservacion)

    ''' <summary>
    ''' Cliente_TipoObservacion_Obtener_Restriccion returns a TTipoRestriccionFacturaObservacion,
    ''' the only result of that type in this contract, chosen by the fields set in the ParamFilter.
    ''' </summary>
    <OperationContract()>
    Function Cliente_TipoObservacion_Obtener_Restriccion(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As WELVAVEX.AccesoTablas.TTipoRestriccionFacturaObservacion

#End Region

#Region "Canje Cliente Frecuente"
    ''' <summary>
    ''' Canje insert takes a DataSet for a company and pCF_Id, so it can add several rows in one
    ''' call. Update, Delete and ListKey work on one row keyed by company, pCF_Id and a string
    ''' article id.
    ''' </summary>
    <OperationContract()>
    Function Cliente_Frecuente_Canje_Insert(pConexion As String, pEmp_Id As Int32, pCF_Id As Int32, pDatos As DataSet) As String

    <OperationContract()>
    Function Cliente_Frecuente_Canje_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegClienteFrecuenteCanje) As String

    <OperationContract()>
    Function Cliente_Frecuente_Canje_Delete(pConexion As String, pEmp_Id As Integer, pCF_Id As Integer,
                                            pArticulo_Canje_Id As String) As String

    <OperationContract()>
    Function Cliente_Frecuente_Canje_ListKey(pConexion As String, pEmp_Id As Integer, pCF_Id As Integer,
                                             pArticulo_Canje_Id As String) As WELVAVEX.AccesoTablas.TRegClienteFrecuenteCanje

    <OperationContract()>
    Function Cliente_Frecuente_Canje_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

#End Region

#Region "Marca"

    ''' <summary>
    ''' Brands follow the plain pattern: company plus integer brand id for Delete and ListKey, and a
    ''' ParamFilter for the typed list.
    ''' </summary>
    <OperationContract>
    Function Marca_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegMarca) As String

    <OperationContract>
    Function Marca_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegMarca) As String

    <OperationContract>
    Function Marca_Delete(pConexion As String, pEmp_Id As Integer, pMarca_Id As Integer) As String

    <OperationContract>
    Function Marca_ListKey(pConexion As String, pEmp_Id As Integer, pMarca_Id As Integer) As WELVAVEX.AccesoTablas.TRegMarca

    <OperationContract>
    Function Marca_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegMarca)

#End Region

#Region "Nauca"
    ''' <summary>
    ''' Nauca ids are strings, not integers. Both the company id and a string must match for Delete
    ''' and ListKey.
    ''' </summary>
    <OperationContract>
    Function Nauca_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegNauca) As String

    <OperationContract>
    Function Nauca_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegNauca) As String

    <OperationContract>
    Function Nauca_Delete(pConexion As String, pEmp_Id As Integer, pNauca_Id As String) As String

    <OperationContract>
    Function Nauca_ListKey(pConexion As String, pEmp_Id As Integer, pNauca_Id As String) As WELVAVEX.AccesoTablas.TRegNauca

    ''' <summary>
    ''' Nauca_ListCalculo looks up by pNauca_Id, while Nauca_ListCalculoNombre takes a differently
    ''' named string, pNauca. Both return a DataSet rather than a record.
    ''' </summary>
    <OperationContract>
    Function Nauca_ListCalculo(pConexion As String, pEmp_Id As Integer, pNauca_Id As String) As DataSet

    <OperationContract>
    Function Nauca_ListCalculoNombre(pConexion As String, pEmp_Id As Integer, pNauca As String) As DataSet

    <OperationContract>
    Function Nauca_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegNauca)

#End Region

#Region "Campo Custom"

    ''' <summary>
    ''' Custom fields are identified by company, table and field, which Custom_Delete takes as three
    ''' integers. ByVal is the Visual Basic default, so its presence on some parameters and absence
    ''' on others changes nothing.
    ''' </summary>
    <OperationContract>
    Function Custom_Insert(pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegCampoCustom) As String

    <OperationContract>
    Function Custom_Update(pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegCampoCustom) As String

    <OperationContract>
    Function Custom_Delete(pConexion As String, ByVal pEmpId As Integer, ByVal pTabla As Integer, ByVal pCampo As Integer) As String

    ''' <summary>
    ''' Custom_ListKey takes a whole TRegCampoCustom as its key instead of separate ids. The caller
    ''' fills in the key fields of a record and receives a record back.
    ''' </summary>
    <OperationContract>
    Function Custom_ListKey(pConexion As String, ByVal pReg As WELVAVEX.AccesoTablas.TRegCampoCustom) As WELVAVEX.AccesoTablas.TRegCampoCustom

    <OperationContract>
    Function Custom_ListItems(pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegCampoCustom)

    ''' <summary>
    ''' Custom_ActualizarCamposCustom sends the changed values as a DataSet together with module,
    ''' role and user ids. All three ids are value types and are always sent.
    ''' </summary>
    <OperationContract>
    Function Custom_ActualizarCamposCustom(pConexion As String, ByVal pDatos As DataSet, ByVal pModulo_Id As Integer,
                                           ByVal pRolId As Integer, ByVal pUsuarioId As Integer) As String

    ''' <summary>
    ''' Custom_LimpiarCampoCustom identifies the field through a record, as Custom_ListKey does,
    ''' plus a module id.
    ''' </summary>
    <OperationContract>
    Function Custom_LimpiarCampoCustom(pConexion As String, pReg As WELVAVEX.AccesoTablas.TRegCampoCustom, pModulo_Id As Integer) As String

#End Region

#Region "Custom_Predefinido"

    ''' <summary>
    ''' Predefined values extend the custom field key with a fourth integer, pPredefinido_Id, for
    ''' both delete and single lookup.
    ''' </summary>
    <OperationContract()>
    Function Custom_Predefinido_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegCampoCustomPredefinido) As String

    <OperationContract()>
    Function Custom_Predefinido_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegCampoCustomPredefinido) As String

    <OperationContract()>
    Function Custom_Predefinido_Delete(pConexion As String, ByVal pEmp_Id As Int32, pTabla_Id As Integer, pCampo_Id As Integer,
                                       pPredefinido_Id As Integer) As String

    <OperationContract()>
    Function Custom_Predefinido_ListKey(pConexion As String, ByVal pEmp_Id As Integer,
                                        ByVal pTabla_Id As Int32, ByVal pCampo_Id As Int32, pPredefinido_Id As Integer) As WELVAVEX.AccesoTablas.TRegCampoCustomPredefinido

    <OperationContract()>
    Function Custom_Predefinido_List(pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    ''' <summary>
    ''' Custom_Predefinido_List_Por_Tabla lists by company and table only, without the field id or a
    ''' ParamFilter.
    ''' </summary>
    <OperationContract()>
    Function Custom_Predefinido_List_Por_Tabla(pConexion As String, ByVal pEmp_Id As Integer, ByVal pTabla_Id As Int32) As DataSet

#End Region

#Region "Impuesto"

    <OperationContract>
    Function Impuesto_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegImpuesto) As String

    <OperationContract>
    Function Impuesto_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegImpuesto) As String

    <OperationContract>
    Function Impuesto_Delete(pConexion As String, pEmp_Id As Integer, pImpuesto_Id As Integer) As String

    <OperationContract>
    Function Impuesto_ListKey(pConexion As String, pEmp_Id As Integer, pImpuesto_Id As Integer) As WELVAVEX.AccesoTablas.TRegImpuesto

    ''' <summary>
    ''' Taxes have three list forms: Impuesto_List and Impuesto_List_SoloVenta return typed lists,
    ''' and Impuesto_ListaSoloVenta returns a DataSet. The last two differ by one letter and are
    ''' separate operations with different result types.
    ''' </summary>
    <OperationContract>
    Function Impuesto_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegImpuesto)

    <OperationContract>
    Function Impuesto_List_SoloVenta(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegImpuesto)

    ''' <summary>
    ''' Impuesto_ObtenerListaXCliente returns a typed list, while Impuesto_ObtenerListaXTipoCliente,
    ''' XArticulo, XServicio and XGasto return DataSets.
    ''' </summary>
    <OperationContract>
    Function Impuesto_ObtenerListaXCliente(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegImpuesto)


    <OperationContract>
    Function Impuesto_ObtenerListaXTipoCliente(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    ''' <summary>
    ''' The Impuesto_Guardar operations take a DataSet named pData with no separate key parameters.
    ''' Any company or owner ids must travel inside the DataSet.
    ''' </summary>
    <OperationContract>
    Function Impuesto_GuardarListaXCliente(pConexion As String, pData As DataSet) As String

    <OperationContract>
    Function Impuesto_GuardarListaXTipoCliente(pConexion As String, pData As DataSet) As String

    <OperationContract>
    Function Impuesto_ObtenerListaXArticulo(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    <OperationContract>
    Function Impuesto_ObtenerListaXServicio(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    <OperationContract>
    Function Impuesto_ObtenerListaXGasto(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    ''' <summary>
    ''' Impuesto_ObtenerPorcentajeXArticulo returns a single Double for a company, branch and string
    ''' article id. Impuesto_ObtenerImpuestosXArticulo returns the per-tax rows as a DataSet for the
    ''' same key.
    ''' </summary>
    <OperationContract>
    Function Impuesto_ObtenerPorcentajeXArticulo(pConexion As String, pEmpId As Int32, pSuc_Id As Integer,
                                                 pArticuloId As String) As Double

    <OperationContract>
    Function Impuesto_ObtenerImpuestosXArticulo(pConexion As String, pEmpId As Int32, pSuc_Id As Integer,
                                                pArticuloId As String) As DataSet

    <OperationContract()>
    Function Impuesto_GuardarListaXArticulo(pConexion As String, pData As DataSet) As String

    ''' <summary>
    ''' Impuesto_Obtener_Porcentaje_General returns a non-nullable Double for a company only, with
    ''' no branch or article.
    ''' </summary>
    <OperationContract>
    Function Impuesto_Obtener_Porcentaje_General(pConexion As String, pEmp_Id As Int32) As Double

    <OperationContract>
    Function Impuesto_ObtenerImpuestoArticuloCompra(pConexion As String, pEmpId As Int32, pSuc_Id As Integer,
                                               pArticuloId As String) As DataSet


    ''' <summary>
    ''' Impuesto_VerificaExiste takes a whole tax record and returns a String, not a Boolean.
    ''' Callers must interpret the text.
    ''' </summary>
    <OperationContract()>
    Function Impuesto_VerificaExiste(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegImpuesto) As String


    <OperationContract()>
    Function Impuesto_ListaSoloVenta(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

#End Region

#Region "Impresor"
    ''' <summary>
    ''' Pick-list printers are keyed by company, branch and printer id.
    ''' </summary>
    <OperationContract()>
    Function Impresor_PickinList_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegImpresor_PickinList) As String

    <OperationContract()>
    Function Impresor_PickinList_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegImpresor_PickinList) As String

    <OperationContract()>
    Function Impresor_PickinList_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pImpresor_Id As Integer) As String

    <OperationContract()>
    Function Impresor_PickinList_ListKey(pConexion As String, pEmp_Id As Integer,
                             pSuc_Id As Integer, pImpresor_Id As Integer) As WELVAVEX.AccesoTablas.TRegImpresor_PickinList

    <OperationContract()>
    Function Impresor_PickinList_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegImpresor_PickinList)

    ''' <summary>
    ''' Impresor_PickinList_List_Sin_Ingresar is the only data operation here without pConexion. Its
    ''' result cannot depend on a database chosen by the caller.
    ''' </summary>
    <OperationContract()>
    Function Impresor_PickinList_List_Sin_Ingresar(pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    ''' <summary>
    ''' Impresor_PickinList_Salvar takes its data as a single String. The string's format is not
    ''' expressed in the contract and must be agreed on separately.
    ''' </summary>
    <OperationContract()>
    Function Impresor_PickinList_Salvar(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pDatos As String) As String

#End Region

#Region "AXS: ArticuloXSucursal"

    ''' <summary>
    ''' AXS rows are keyed by company, string article id and branch, in that parameter order for
    ''' Delete, ListKey and AXS_ListKey_Precios.
    ''' </summary>
    <OperationContract()>
    Function AXS_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegArticuloXSucursal) As String

    <OperationContract()>
    Function AXS_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegArticuloXSucursal) As String

    <OperationContract()>
    Function AXS_Delete(pConexion As String, pEmp_Id As Int32, pArticulo_Id As String,
                        pSuc_Id As Int32) As String

    <OperationContract()>
    Function AXS_ListKey(pConexion As String, pEmp_Id As Int32,
                         pArticulo_Id As String, pSuc_Id As Int32) As WELVAVEX.AccesoTablas.TRegArticuloXSucursal

    <OperationContract()>
    Function AXS_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegArticuloXSucursal)

    <OperationContract>
    Function AXS_Obtener_Localizacion(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    <OperationContract>
    Function AXS_UpdatePrecios(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegArticuloXSucursal) As String

    ''' <summary>
    ''' AXS_ActualizarMargenesPrecios takes its data as an XML string plus a user id, with no
    ''' company or branch parameter. Any scope must be carried inside the XML.
    ''' </summary>
    <OperationContract>
    Function AXS_ActualizarMargenesPrecios(pConexion As String, pXml As String, pUsuario_Id As Integer) As String

    ''' <summary>
    ''' AxS_Datos_Articulos and AXS_Verifica_Articulos_Ajuste_Costos receive the article set as one
    ''' String. Verifica_Articulos_Ajuste_Costos, further down, receives it as a DataSet.
    ''' </summary>
    <OperationContract>
    Function AxS_Datos_Articulos(pConexion As String, pEmpId As Int32,
                               pSuc_Id As Int32, pArticulos As String) As DataSet

    <OperationContract>
    Function AXS_Verifica_Articulos_Ajuste_Costos(pConexion As String, pEmpId As Int32,
                               pSuc_Id As Int32, pArticulos As String) As DataSet

    <OperationContract()>
    Function AXS_ListKey_Precios(pConexion As String, pEmp_Id As Int32,
                         pArticulo_Id As String, pSuc_Id As Int32) As WELVAVEX.AccesoTablas.TRegArticuloXSucursal

    ''' <summary>
    ''' The bulk update takes branches as a String, articles as a DataSet, a Double factor and a
    ''' ParamFilter. All four describe its scope, and the Double is always sent.
    ''' </summary>
    <OperationContract()>
    Function AXS_Actualizar_Limite_Descuento_Masivo(pConexion As String, pEmp_Id As Integer, pSucursales As String, pArticulos As DataSet,
                                          pFactor As Double, pParam As WELVAVEX.AccesoTablas.ParamFilter) As String

    <OperationContract>
    Function AXS_Lista_Precios_Costo_x_Sucursal(pConexion As String, pEmp_Id As Int32, pArticulo_Id As String) As DataSet

    <OperationContract>
    Function AXS_Detalle_Articulo_Hablador(pConexion As String, pEmp_Id As Int32, pArticulo_Id As String) As DataSet

    ''' <summary>
    ''' AXS_ListDetalle_Articulo orders its key as company, branch, article, and names the
    ''' parameters pEmpresa_Id and pSucusal_Id. This differs from AXS_ListKey's order, so callers
    ''' must keep the two apart.
    ''' </summary>
    <OperationContract()>
    Function AXS_ListDetalle_Articulo(pConexion As String, pEmpresa_Id As Int32, pSucusal_Id As Int32, pArticulo_Id As String) As WELVAVEX.AccesoTablas.TRegArticuloXSucursal

    ''' <summary>
    ''' Verifica_Articulos_Ajuste_Costos has no AXS prefix, and its operation name differs from
    ''' AXS_Verifica_Articulos_Ajuste_Costos. Both coexist because WCF requires unique operation
    ''' names, not unique signatures.
    ''' </summary>
    <OperationContract()>
    Function Verifica_Articulos_Ajuste_Costos(pConexion As String, ByVal pEmp_Id As Int32, ByVal pSuc_Id As Int32, ByVal pDsArticulos_Ajuste_Costo As DataSet) As DataSet


#End Region

#Region "AXB: ArticuloXBodega"
    ''' <summary>
    ''' AXB rows are keyed by company, branch, warehouse and string article id. AxB_ExisteArticulo
    ''' uses the same four values and returns only a Boolean.
    ''' </summary>
    <OperationContract>
    Function AXB_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegArticuloXBodega) As String

    <OperationContract>
    Function AXB_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegArticuloXBodega) As String

    <OperationContract>
    Function AXB_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer,
                        pBodega_Id As Integer, pArticulo_Id As String) As String

    <OperationContract>
    Function AXB_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer,
                         pBodega_Id As Integer, pArticulo_Id As String) As WELVAVEX.AccesoTablas.TRegArticuloXBodega

    <OperationContract>
    Function AXB_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegArticuloXBodega)

    <OperationContract>
    Function AXB_Obtener_Localizacion(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    <OperationContract>
    Function AXB_Salvar_LocalizacionXArt(pConexion As String, pData As DataSet) As String

    <OperationContract>
    Function AXB_ObtenerPosicionesArticulo(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As Data.DataSet

    <OperationContract>
    Function AXB_UpdatePosiciones(pConexion As String, pDatos As Data.DataSet) As String

    ''' <summary>
    ''' AXB_ObtenerPosicionesConjArticulos returns a TRegDataSet rather than a DataSet.
    ''' AXB_ObtenerPosConjArt_DistSuc returns the same type and takes two ParamFilters, one per
    ''' branch side.
    ''' </summary>
    <OperationContract>
    Function AXB_ObtenerPosicionesConjArticulos(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As WELVAVEX.AccesoTablas.TRegDataSet

    <OperationContract>
    Function AXB_ObtenerPosConjArt_DistSuc(pConexion As String, pParamS1 As WELVAVEX.AccesoTablas.ParamFilter,
                                           pParamS2 As WELVAVEX.AccesoTablas.ParamFilter) As WELVAVEX.AccesoTablas.TRegDataSet

    <OperationContract>
    Function AxB_ExisteArticulo(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer,
                                pBodega_Id As Integer, pArticulo_Id As String) As Boolean

    ''' <summary>
    ''' AxB_Datos_Articulos takes a source branch and warehouse and a destination branch and
    ''' warehouse, plus the article set as a String.
    ''' </summary>
    <OperationContract>
    Function AxB_Datos_Articulos(pConexion As String, pEmpId As Int32, pSuc_Id As Int32, pBodega_Id As Int32,
                            pArticulos As String, pSuc_Id_Destino As Int32, pBodega_Id_Destino As Int32) As DataSet

#End Region

#Region "AxP ArticuloProveedor"
    'Proveedor
    <OperationContract>
    Function AXP_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegArticuloXProveedor) As String

    ''' <summary>
    ''' AXP_Update also takes a DataSet of discounts, so a supplier-article record and its discounts
    ''' arrive together. AXP_Modificar_Completo adds a Boolean that is always sent.
    ''' </summary>
    <OperationContract>
    Function AXP_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegArticuloXProveedor, pDsDescuentos As DataSet) As String

    <OperationContract>
    Function AXP_Modificar_Completo(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegArticuloXProveedor, pDsDescuentos As DataSet, pModificar_Agencias As Boolean) As String

    ''' <summary>
    ''' AXP_Delete takes the supplier id as Integer, while AXP_Eliminar_Articulo_Proveedor takes it
    ''' as Int64. The same supplier id travels at two widths.
    ''' </summary>
    <OperationContract>
    Function AXP_Delete(pConexion As String, pEmp_Id As Int32, pArticulo_Id As String,
                        pProv_Id As Integer) As String

    <OperationContract>
    Function AXP_ListKey(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String,
                         pProv_Id As Integer) As WELVAVEX.AccesoTablas.TRegArticuloXProveedor

    <OperationContract>
    Function AXP_ListAXP(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    <OperationContract>
    Function AXP_ListPXA(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    <OperationContract>
    Function AXP_ListArtPXAXS(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    <OperationContract>
    Function AXP_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegArticuloXProveedor)

    ''' <summary>
    ''' AXP_Asociar takes a DataSet for one article and two Booleans. Because Booleans cannot be
    ''' Nothing, pEsAXP and pAsociar_Agencias are part of every call.
    ''' </summary>
    <OperationContract>
    Function AXP_Asociar(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String,
                         pData As DataSet, pEsAXP As Boolean, pAsociar_Agencias As Boolean) As String

    <OperationContract>
    Function AXP_Eliminar_Articulo_Proveedor(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pProv_Id As Int64) As String

    <OperationContract>
    Function AXP_ActualizarParteFactor(pConexion As String, pData As DataSet) As String

    <OperationContract()>
    Function AXP_Obtener_Precio_Pritarix(pConexion As String, ByVal pEmp_Id As Integer, pArticulo_Id As String,
                             ByVal pCliente_Id As Integer, pSucBase_Id As Integer, pSucCliente_Id As Integer) As DataSet

    ''' <summary>
    ''' AXP_Asociar_Articulos_Masivamente is a write that returns a DataSet instead of a String, so
    ''' its result carries rows rather than a single message.
    ''' </summary>
    <OperationContract>
    Function AXP_Asociar_Articulos_Masivamente(pConexion As String, pEmp_Id As Integer, pProv_Id As Integer,
                                               pActualizar As Boolean, pArticulos As DataSet) As DataSet

    <OperationContract>
    Function AXP_ListAXPXSXB(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    <OperationContract>
    Function AXP_ListARXSUCXBOD(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As Data.DataSet
#End Region


#Region "Articulo Sugerido"

    ''' <summary>
    ''' Articulo_Sugerido_Insert takes a ParamFilter in addition to the record.
    ''' Articulo_Sugerido_Update takes the record alone.
    ''' </summary>
    <OperationContract()>
    Function Articulo_Sugerido_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegArticuloSugerido, pParam As WELVAVEX.AccesoTablas.ParamFilter) As String

    <OperationContract()>
    Function Articulo_Sugerido_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegArticuloSugerido) As String

    <OperationContract()>
    Function Articulo_Sugerido_Actualizar_Sugerencia(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pMensaje As String) As String

    <OperationContract()>
    Function Articulo_Sugerido_Delete(pConexion As String, pEmp_Id As Int32, pArticulo_Id As String, _
                                      pSustituto_Id As String) As String

    ''' <summary>
    ''' The key is company, string article id and string substitute id. The trailing underscore is
    ''' only Visual Basic line continuation and does not affect the contract.
    ''' </summary>
    <OperationContract()>
    Function Articulo_Sugerido_ListKey(pConexion As String, pEmp_Id As Int32, pArticulo_Id As String, _
                                                pSustituto_Id As String) As WELVAVEX.AccesoTablas.TRegArticuloSugerido

    <OperationContract()>
    Function Articulo_Sugerido_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet


    <OperationContract()>
    Function Articulo_Sugerido_ObtenerSugerencia(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    <OperationContract()>
    Function Articulo_Sugerido_ObtenerSugerenciaDetalle(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    <OperationContract()>
    Function Articulo_Sugerido_AgregarSugerencia(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter, pDatos As DataSet) As String


#End Region

#Region "Artículos sustitutos"

    ''' <summary>
    ''' A substitute header is inserted together with one detail record.
    ''' Articulo_Sustituto_Detalle_Insert takes the detail plus its header, so each insert receives
    ''' both records.
    ''' </summary>
    <OperationContract()>
    Function Articulo_Sustituto_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegArticuloSustituto,
                                       pDetalle As WELVAVEX.AccesoTablas.TRegArticuloSustitutoDetalle) As String

    <OperationContract()>
    Function Articulo_Sustituto_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegArticuloSustituto) As String

    <OperationContract()>
    Function Articulo_Sustituto_Delete(pConexion As String, pEmp_Id As Int32, pSustituto_Id As Int32) As String

    <OperationContract()>
    Function Articulo_Sustituto_ListKey(pConexion As String, pEmp_Id As Int32, pSustituto_Id As Int32) As WELVAVEX.AccesoTablas.TRegArticuloSustituto

    <OperationContract()>
    Function Articulo_Sustituto_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegArticuloSustituto)

#End Region

#Region "Articulo Sustituto Detalle"

    <OperationContract()>
    Function Articulo_Sustituto_Detalle_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegArticuloSustitutoDetalle, pArtSustituto As WELVAVEX.AccesoTablas.TRegArticuloSustituto) As String

    <OperationContract()>
    Function Articulo_Sustituto_Detalle_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegArticuloSustitutoDetalle) As String

    <OperationContract()>
    Function Articulo_Sustituto_Detalle_Delete(pConexion As String, pEmp_Id As Int32, pSustituto_Id As Int32, pArticulo_Id As String) As String

    <OperationContract()>
    Function Articulo_Sustituto_Detalle_ListKey(pConexion As String, pEmp_Id As Int32, pSustituto_Id As Int32, pArticulo_Id As String) As WELVAVEX.AccesoTablas.TRegArticuloSustitutoDetalle

    <OperationContract()>
    Function Articulo_Sustituto_Detalle_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegArticuloSustitutoDetalle)

#End Region

#Region "Descuento"
    ''' <summary>
    ''' Discounts are keyed by company and discount id, but Descuento_List additionally takes
    ''' pTipoId, as do DescuentoDetails_List and DescuentoDetail_Save.
    ''' </summary>
    <OperationContract()>
    Function Descuento_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegDescuento) As String

    <OperationContract()>
    Function Descuento_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegDescuento) As String

    <OperationContract()>
    Function Descuento_Delete(pConexion As String, pEmp_Id As Integer, pDescuento_Id As Integer) As String

    <OperationContract()>
    Function Descuento_ListKey(pConexion As String, pEmp_Id As Integer, pDescuento_Id As Integer) As WELVAVEX.AccesoTablas.TRegDescuento

    <OperationContract()>
    Function Descuento_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter, pTipoId As Integer) As List(Of WELVAVEX.AccesoTablas.TRegDescuento)

    <OperationContract()>
    Function Descuento_ListXEmpresa(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    <OperationContract()>
    Function Descuento_Generar_Datos(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegDescuento) As DataSet

    <OperationContract()>
    Function DescuentoDetails_List(pConexion As String, pEmpId As Integer, pDescuendoID As Integer, pTipoId As Integer) As DataSet

    <OperationContract()>
    Function DescuentoDetail_Save(pConexion As String, pData As DataSet, pEmpId As Integer, pDescuentoId As Integer, pTipoId As Integer) As String

    ''' <summary>
    ''' The four DescuentoDetail_Delete operations differ in what they remove. Articles are
    ''' identified by a string id, while department, category and supplier all use an integer pId.
    ''' </summary>
    <OperationContract()>
    Function DescuentoDetail_DeleteArticulo(pConexion As String, pEmp_Id As Integer, pDescuento_Id As Integer,
                                            pArticulo_Id As String) As String

    <OperationContract()>
    Function DescuentoDetail_DeleteDepto(pConexion As String, pEmp_Id As Integer, pDescuento_Id As Integer,
                                         pId As Integer) As String

    <OperationContract()>
    Function DescuentoDetail_DeleteCategoria(pConexion As String, pEmp_Id As Integer, pDescuento_Id As Integer,
                                         pId As Integer) As String

    <OperationContract()>
    Function DescuentoDetail_DeleteProveedor(pConexion As String, pEmp_Id As Integer, pDescuento_Id As Integer,
                                         pId As Integer) As String

    <OperationContract()>
    Function DescuentoSucursal_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegDescVenta_Sucursal)

    ''' <summary>
    ''' DescuentoSucursal_Save takes the branch rows as a DataSet plus a Boolean pEsCedi that every
    ''' call must supply.
    ''' </summary>
    <OperationContract()>
    Function DescuentoSucursal_Save(pConexion As String, pData As DataSet, pEmp_Id As Integer, pDescuento_Id As Integer, pEsCedi As Boolean) As String

#End Region

#Region "Reglamento Promoción"

    <OperationContract()>
    Function Reglamento_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegReglamentoPromocion) As String

    <OperationContract()>
    Function Reglamento_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegReglamentoPromocion) As String

    ''' <summary>
    ''' Reglamento_Delete names its id pRegla_Id, while Reglamento_ListKey names it pPromocion_Id.
    ''' Both are Int32 with the company id, but the wire names differ.
    ''' </summary>
    <OperationContract()>
    Function Reglamento_Delete(pConexion As String, pEmp_Id As Int32, pRegla_Id As Int32) As String

    <OperationContract()>
    Function Reglamento_ListKey(pConexion As String, pEmp_Id As Int32, pPromocion_Id As Int32) As WELVAVEX.AccesoTablas.TRegReglamentoPromocion

    <OperationContract()>
    Function Reglamento_Lista(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegReglamentoPromocion)

    <OperationContract()>
    Function Reglamento_InsertarOrdenReglamento(pConexion As String, pDatos As DataSet) As String

#End Region

#Region "Equivalente"

    <OperationContract()>
    Function Equivalente_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegEquivalente) As String

    <OperationContract()>
    Function Equivalente_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegEquivalente) As String

    ''' <summary>
    ''' Equivalente_Delete needs both the article and the equivalent string ids, while
    ''' Equivalente_ListKey takes only the equivalent id with the company.
    ''' </summary>
    <OperationContract()>
    Function Equivalente_Delete(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pEquivalente_Id As String) As String

    <OperationContract()>
    Function Equivalente_ListKey(pConexion As String, pEmp_Id As Integer, pEquivalente_Id As String) As WELVAVEX.AccesoTablas.TRegEquivalente

    <OperationContract()>
    Function Equivalente_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegEquivalente)

    <OperationContract()>
    Function Equivalente_Guardar_Codigos(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pDatos As DataSet) As String

#End Region

#Region "Composicion"

    <OperationContract()>
    Function Composicion_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegComposicion) As String

    <OperationContract()>
    Function Composicion_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegComposicion) As String

    ''' <summary>
    ''' Composition rows are keyed by company, article and primary id, all strings except the
    ''' company. Composicion_Guardar replaces the set for one article from a DataSet.
    ''' </summary>
    <OperationContract()>
    Function Composicion_Delete(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pPrimario_Id As String) As String

    <OperationContract>
    Function Composicion_ListKey(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pPrimario_Id As String) As WELVAVEX.AccesoTablas.TRegComposicion

    <OperationContract>
    Function Composicion_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    <OperationContract>
    Function Composicion_Guardar(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pDatos As DataSet) As String

#End Region

#Region "Promocion General"

    <OperationContract()>
    Function Promocion_General_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegPromocionGeneral) As String

    <OperationContract()>
    Function Promocion_General_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegPromocionGeneral) As String

    <OperationContract()>
    Function Promocion_General_Delete(pConexion As String, pEmp_Id As Integer, pPromocion_Id As Integer) As String

    <OperationContract()>
    Function Promocion_General_ListKey(pConexion As String, pEmp_Id As Integer, pPromocion_Id As Integer) As WELVAVEX.AccesoTablas.TRegPromocionGeneral

    <OperationContract()>
    Function Promocion_General_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    <OperationContract()>
    Function Promocion_General_Obtener_Localizacion(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    <OperationContract>
    Function Promocion_General_Salvar_Localizacion(pConexion As String, pData As DataSet) As String

#End Region

#Region "Promocion Volumen"

    <OperationContract()>
    Function Promocion_Volumen_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegPromocionVolumen) As String

    <OperationContract()>
    Function Promocion_Volumen_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegPromocionVolumen) As String

    <OperationContract()>
    Function Promocion_Volumen_Delete(pConexion As String, pEmp_Id As Integer, pPromocion_Id As Integer) As String

    <OperationContract()>
    Function Promocion_Volumen_ListKey(pConexion As String, pEmp_Id As Integer, pPromocion_Id As Integer) As WELVAVEX.AccesoTablas.TRegPromocionVolumen

    <OperationContract()>
    Function Promocion_Volumen_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegPromocionVolumen)

    ''' <summary>
    ''' Promocion_Volumen_Obtener_Localizacion takes Long ids, while the rest of this group uses
    ''' Integer. It exchanges typed TRegPromoVolumenSucursal lists instead of DataSets.
    ''' </summary>
    <OperationContract()>
    Function Promocion_Volumen_Obtener_Localizacion(pConexion As String, pEmpresa_Id As Long, pPromocion_Id As Long) As List(Of WELVAVEX.AccesoTablas.TRegPromoVolumenSucursal)

    ''' <summary>
    ''' The branch list comes back from the client as List(Of TRegPromoVolumenSucursal). With
    ''' default proxy settings, clients usually build it as an array of that type.
    ''' </summary>
    <OperationContract>
    Function Promocion_Volumen_Salvar_Localizacion(pConexion As String, pListaSuc As List(Of WELVAVEX.AccesoTablas.TRegPromoVolumenSucursal)) As String

    <OperationContract>
    Function Promocion_Volumen_ListArticulosXPromocion(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As Data.DataSet

    <OperationContract>
    Function Promocion_Volumen_AsociarArticulo(pConexion As String, pData As DataSet) As String

    <OperationContract>
    Function Promocion_Volumen_BorrarArticulo(pConexion As String, pEmp_Id As Integer, pPromocion_Id As Integer, pArticuloId As String) As String

#End Region

#Region "Promoción Patrocinador"

    <OperationContract()>
    Function Promocion_Patrocinador_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegPromocionPatrocinador) As String

    <OperationContract()>
    Function Promocion_Patrocinador_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegPromocionPatrocinador) As String

    <OperationContract()>
    Function Promocion_Patrocinador_Delete(pConexion As String, pEmp_Id As Integer, pPromocion_Id As Integer) As String

    <OperationContract()>
    Function Promocion_Patrocinador_ListKey(pConexion As String, pEmp_Id As Integer, pPromocion_Id As Integer) As WELVAVEX.AccesoTablas.TRegPromocionPatrocinador

    <OperationContract()>
    Function Promocion_Patrocinador_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegPromocionPatrocinador)

    ''' <summary>
    ''' Sponsor promotions follow the general promotion pattern, with locations and associated
    ''' articles exchanged as DataSets and article removal keyed by company, promotion and string
    ''' article id.
    ''' </summary>
    <OperationContract()>
    Function Promocion_Patrocinador_Obtener_Localizacion(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    <OperationContract>
    Function Promocion_Patrocinador_Salvar_Localizacion(pConexion As String, pData As DataSet) As String

    <OperationContract>
    Function Promocion_Patrocinador_BorrarArticulo(pConexion As String, pEmp_Id As Integer, pPromocion_Id As Integer, pArticuloId As String) As String

    <OperationContract>
    Function Promocion_Patrocinador_ListArticulosXPromocion(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    <OperationContract>
    Function Promocion_Patrocinador_AsociarArticulo(pConexion As String, pData As DataSet) As String

#End Region

#Region "PV Alerta"

    <OperationContract()>
    Function PV_Alerta_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegPVAlerta) As String

    ''' <summary>
    ''' The update operation is named PVAlerta_Incentivo_Update, while the others in this group use
    ''' the PV_Alerta prefix. WCF dispatches by exact name, so clients must call it as spelled.
    ''' </summary>
    <OperationContract()>
    Function PVAlerta_Incentivo_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegPVAlerta) As String

    <OperationContract()>
    Function PV_Alerta_Delete(pConexion As String, pEmp_Id As Integer, pPromocion_Id As Integer) As String

    <OperationContract()>
    Function PV_Alerta_ListKey(pConexion As String, pEmp_Id As Integer, pPromocion_Id As Integer) As WELVAVEX.AccesoTablas.TRegPVAlerta

    <OperationContract()>
    Function PV_Alerta_Lista(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegPVAlerta)

    <OperationContract()>
    Function PV_Alerta_ListArticulosXAlerta(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

    ''' <summary>
    ''' Alert article operations identify the alert by pAlerta_Id alone, with no company id.
    ''' PV_Alerta_AsociarArticulo also always sends a Double percentage.
    ''' </summary>
    <OperationContract()>
    Function PV_Alerta_AsociarArticulo(pConexion As String, pAlerta_Id As Integer, pPorcentaje As Double, pData As DataSet) As String

    <OperationContract()>
    Function PV_Alerta_Actualizar_Datos_Articulos_Asociados(pConexion As String, pData As DataSet) As String

    <OperationContract()>
    Function PV_Alerta_Agregar_Articulo_Especifico(pConexion As String, pAlerta_Id As Integer, pArticulo_Id As String) As String

    <OperationContract()>
    Function PV_Alerta_Quitar_Articulo_Especifico(pConexion As String, pAlerta_Id As Integer, pArticulo_Id As String) As String

#End Region

#Region "Incidencia"

    ''' <summary>
    ''' Incidencia_Aplicar is the only incidence operation. It takes one record and returns a
    ''' String.
    ''' </summary>
    <OperationContract()>
    Function Incidencia_Aplicar(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegIncidencia) As String

#End Region

#Region "Empleado"

    ''' <summary>
    ''' Employees are keyed by employee id alone, with no company id, for delete and lookup.
    ''' </summary>
    <OperationContract()>
    Function Empleado_Insert(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegEmpleado) As String

    <OperationContract()>
    Function Empleado_Update(pConexion As String, pDatos As WELVAVEX.AccesoTablas.TRegEmpleado) As String

    <OperationContract()>
    Function Empleado_Delete(pConexion As String, pEmpleado_Id As Integer) As String

    <OperationContract()>
    Function Empleado_ListKey(pConexion As String, pEmpleado_Id As Integer) As WELVAVEX.AccesoTablas.TRegEmpleado

    <OperationContract()>
    Function Empleado_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegEmpleado)

    ''' <summary>
    ''' Empleado_Actualizar_Empleado_Huellas takes both fingerprint values as strings in one call,
    ''' so a client updating one must still send the other.
    ''' </summary>
    <OperationContract()>
    Function Empleado_Actualizar_Empleado_Huellas(pConexion As String, pEmpleado_Id As Int32, pHuella1 As String, pHuella2 As String) As String

    <OperationContract>
    Function Empleado_Lista_Empleados_Huella(pConexion As String) As DataSet

    ''' <summary>
    ''' Empleado_Valida_Existencia looks an employee up by a string identifier, not by the integer
    ''' id used for delete and lookup, and returns a DataSet.
    ''' </summary>
    <OperationContract>
    Function Empleado_Valida_Existencia(pConexion As String, pEmpleado_Identificador As String) As DataSet

#End Region

    ''' <summary>
    ''' AXS_ListKey_Precios_Etiquetas sits outside any region. It takes a warehouse id that
    ''' AXS_ListKey_Precios does not, but returns the same TRegArticuloXSucursal type.
    ''' </summary>
    <OperationContract()>
    Function AXS_ListKey_Precios_Etiquetas(pConexion As String, pEmp_Id As Int32,
                         pSuc_Id As Int32, pBodega_Id As Integer, pArticulo_Id As String) As WELVAVEX.AccesoTablas.TRegArticuloXSucursal

    ''' <summary>
    ''' The result is a non-nullable Date. For a company, article and lot with no match, the caller
    ''' cannot receive Nothing, so any such case has to be encoded as a date value both sides agree
    ''' on.
    ''' </summary>
    <OperationContract()>
    Function Datamatrix_Buscar_Lote_Fecha_Vencimiento(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pLote As String) As Date

End Interface
