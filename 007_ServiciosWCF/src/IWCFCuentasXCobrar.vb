' Declares a WCF service contract for receivables data: receipts, invoices, notes, clients,
' agents, currencies and receipts from external services. Most operations take a connection string
' first, but Recibo_Obtener_Cuenta_id and CxC_Eco do not, and DoWork takes nothing. Receipts,
' invoices and notes share one key shape of company, type and String number. For each of them,
' Insert and Update take a whole TReg record, ListKey returns one, and List takes a ParamFilter.
' External-service receipts are mostly keyed by company, branch, till and receipt id instead, and
' the id types differ from one operation to another.
Imports System.ServiceModel
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.ControlBussness
<ServiceContract()>
Public Interface IWCFCuentasXCobrar

    <OperationContract()>
    Sub DoWork()

#Region "Facturas por Cobrar"

#Region "Recibo"

    ''' <summary>
    ''' Insert and update take the whole TRegRecibo and return a String, so the key travels inside
    ''' the record rather than as separate arguments.
    ''' </summary>
    <OperationContract()>
    Function cxc_Recibos_Insert(ByVal pConexion As String, ByVal pDatos As TRegRecibo) As String


    <OperationContract()>
    Function cxc_Recibos_Update(ByVal pConexion As String, ByVal pDatos As TRegRecibo) As String


    ''' <summary>
    ''' Receipts are keyed by company, type and a String number. A numeric receipt number must be
    ''' sent as text.
    ''' </summary>
    <OperationContract()>
    Function cxc_Recibos_Delete(ByVal pConexion As String, ByVal pEmpresa As Long, ByVal pTipo As Long, ByVal pNumero As String) As String


    ''' <summary>
    ''' Takes the same key as cxc_Recibos_Delete and returns one record rather than a DataSet.
    ''' </summary>
    <OperationContract()>
    Function cxc_Recibos_ListKey(ByVal pConexion As String, ByVal pEmpresa As Long, ByVal pTipo As Long, ByVal pNumero As String) As TRegRecibo


    <OperationContract()>
    Function cxc_Recibos_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Adds pSucursal and pCaja_id ahead of the type and number, so a reprint looks a receipt up by
    ''' a wider key than ListKey uses.
    ''' </summary>
    <OperationContract()>
    Function cxc_Recibos_Reimpresion(ByVal pConexion As String, ByVal pEmpresa As Long, ByVal pSucursal As Long,
                                     ByVal pCaja_id As Long, ByVal pTipo As Long, ByVal pNumero As String) As TRegRecibo


    <OperationContract()>
    Function cxc_Recibos_ListFacturas(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
#End Region

#End Region

    ''' <summary>
    ''' Parameters written without ByVal are still passed by value, the Visual Basic default, so
    ''' this operation and the next two behave like the ByVal ones.
    ''' </summary>
    <OperationContract()>
    Function SiguienteReciboId(pConexion As String, pEmp_id As Integer) As Integer

    <OperationContract()>
    Function SiguienteNotaId(pConexion As String, pEmp_id As Integer) As Integer

    <OperationContract()>
    Function SiguienteNotaDebitoId(pConexion As String, pEmp_id As Integer) As Integer


    ''' <summary>
    ''' Takes the receipt plus two TRegCxCNotas records, each with its own Integer account argument,
    ''' while pCuenta is a String. The argument order pairs pRegNotas with pCuenta_Nota and
    ''' pRegNotaMora with pCuenta_NotaMora.
    ''' </summary>
    <OperationContract()>
    Function AplicarRecibo(ByVal pConexion As String, ByVal pDatos As TRegRecibo, ByVal pRegNotas As TRegCxCNotas,
                            ByVal pCuenta As String, ByVal pDescripcion As String, ByVal pCuenta_Nota As Integer,
                            ByVal pRegNotaMora As TRegCxCNotas, ByVal pCuenta_NotaMora As Integer) As String

    ''' <summary>
    ''' Takes only the receipt record, with none of the note or account arguments of AplicarRecibo.
    ''' </summary>
    <OperationContract()>
    Function AplicarReciboLDCOM(ByVal pConexion As String, ByVal pDatos As TRegRecibo) As String


    ''' <summary>
    ''' Uses the company, type and String number key of the receipt operations, but with Integer ids
    ''' instead of Long.
    ''' </summary>
    <OperationContract()>
    Function cxc_Recibos_Obtener_Lista_Notas_Credito(ByVal pConexion As String, ByVal pEmp_Id As Integer,
                                                     ByVal pTipoDoc As Integer, ByVal pNumero As String) As DataSet


    ''' <summary>
    ''' This takes no connection string, only chain and account.
    ''' </summary>
    <OperationContract()>
    Function Recibo_Obtener_Cuenta_id(ByVal pCadena_Id As Integer, ByVal pCuenta As String) As String

    ''' <summary>
    ''' pEmp_Id is a String in this operation and in the four print operations below, while other
    ''' operations take the company id as Integer or Long, so callers must convert it.
    ''' </summary>
    <OperationContract()>
    Function Obtiene_ReciboServicioExterno(pConexion As String,
                                           pEmp_Id As String,
                                           pSuc_Id As Integer,
                                           pCaja_Id As Integer,
                                           pRecibo_Id As Long,
                                           pAutorizador_Id As Integer,
                                           pServicio_Id As Integer,
                                           pAnulacion_Recibo As Boolean) As DataSet

    <OperationContract()>
    Function Impresion_ServicioExterno_Alo(pConexion As String, pEmp_Id As String, pSuc_Id As Integer,
                                       pCaja_Id As Integer, pRecibo_Id As Long, pReimpresion As Boolean) As DataSet

    ''' <summary>
    ''' Unlike the three other print operations, this one takes no pReimpresion flag.
    ''' </summary>
    <OperationContract()>
    Function Impresion_ServicioExterno_BN(pConexion As String, pEmp_Id As String, pSuc_Id As Integer,
                                          pCaja_Id As Integer, pRecibo_Id As Long) As DataSet

    <OperationContract()>
    Function Impresion_ServicioExterno_TeleDolar(pConexion As String, pEmp_Id As String, pSuc_Id As Integer,
                                          pCaja_Id As Integer, pRecibo_Id As Long, pReimpresion As Boolean) As DataSet

    <OperationContract()>
    Function Impresion_ServicioExterno_Local(pConexion As String, pEmp_Id As String, pSuc_Id As Integer,
                                          pCaja_Id As Integer, pRecibo_Id As Long, pReimpresion As Boolean) As DataSet

    ''' <summary>
    ''' The DataTable must have a TableName, or WCF cannot serialize it.
    ''' </summary>
    <OperationContract()>
    Function Recibo_ServExterno_Insert(ByVal pConexion As String, pReciboServExterno As DataTable) As String

    ''' <summary>
    ''' Carries two pairs of ids: pCaja_Id with pCierre_Id, and pCaja_Id_Anula with
    ''' pCierre_Id_Anula. pEstado is free text that the contract does not restrict.
    ''' </summary>
    <OperationContract()>
    Function Recibo_CxC_UpdateEstado(ByVal pConexion As String, ByVal pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer,
                      pRecibo_Id As Long, ByVal pEstado As String, ByVal pUsuario_Id As Integer, ByVal pCierre_Id As Long,
                                     ByVal pCaja_Id_Anula As Integer, ByVal pCierre_Id_Anula As Long) As String

    <OperationContract()>
    Function Recibo_CxC_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer,
                      pRecibo_Id As Long) As DataSet

    ''' <summary>
    ''' pRecibo_Id is Integer here and in Actualiza_Recibo_ServExterno but Long in
    ''' Recibo_CxC_ListKey. Receipt ids above 2,147,483,647 cannot pass through these two.
    ''' </summary>
    <OperationContract()>
    Function CxCRecibo_ServExterno_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, pRecibo_Id As Integer) As DataSet

    ''' <summary>
    ''' Returns a Boolean rather than the String that other writes return, so no message comes back.
    ''' </summary>
    <OperationContract()>
    Function Actualiza_Recibo_ServExterno(ByVal pConexion As String, ByVal pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer,
                      pRecibo_Id As Integer) As Boolean
    <OperationContract()>
    Function Recibo_CxC_ListKey_Anulacion(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer,
                      ByVal pRecibo_Id As Long) As DataSet

#Region "Agentes"

    ''' <summary>
    ''' Agents are keyed by company and a Long id, not by the type and number used for receipts.
    ''' </summary>
    <OperationContract()>
    Function cxc_Agentes_ListKey(ByVal pConexion As String, ByVal pEmpresa As Long, ByVal pID As Long) As TRegAgente


    <OperationContract()>
    Function cxc_Agentes_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

#End Region

    ''' <summary>
    ''' Currency lists use a ParamFilter, while obtieneTipoCambio takes a currency id, a date and a
    ''' company id.
    ''' </summary>
    <OperationContract()>
    Function Monedas_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet


    ''' <summary>
    ''' The exchange rate comes back as a Double, a binary floating value, so 0.1 is not held
    ''' exactly.
    ''' </summary>
    <OperationContract()>
    Function obtieneTipoCambio(pConexion As String, pMoneda As Integer, pFecha As Date, pEmp_id As Integer) As Double


    ''' <summary>
    ''' Takes no company id, unlike obtieneTipoCambio.
    ''' </summary>
    <OperationContract()>
    Function obtenerMonedaBaseID(pConexion As String) As Integer

#Region "Clientes"
    <OperationContract()>
    Function cxc_Clientes_Insert(ByVal pConexion As String, ByVal pDatos As TRegCliente) As String


    <OperationContract()>
    Function cxc_Clientes_Update(ByVal pConexion As String, ByVal pDatos As TRegCliente) As String


    ''' <summary>
    ''' The argument order is number then company, the reverse of the other ListKey operations. This
    ''' returns TRegCxCCliente, while insert and update take TRegCliente.
    ''' </summary>
    <OperationContract()>
    Function cxc_Clientes_ListKey(ByVal pConexion As String, ByVal pNumero As String, ByVal pEmpresa As Long) As TRegCxCCliente


    <OperationContract()>
    Function cxc_Clientes_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

#End Region

#Region "Facturas"
    ''' <summary>
    ''' Invoices use the same company, type and String number key as receipts and notes, with Long
    ''' company and type ids.
    ''' </summary>
    <OperationContract()>
    Function CxC_Facturas_Insert(ByVal pConexion As String, ByVal pDatos As TRegCxCFacturas) As String


    <OperationContract()>
    Function CxC_Facturas_Update(ByVal pConexion As String, ByVal pDatos As TRegCxCFacturas) As String


    <OperationContract()>
    Function CxC_Facturas_Delete(ByVal pConexion As String, ByVal pEmpresa As Long, ByVal pTipo As Long, ByVal pNumero As String) As String


    <OperationContract()>
    Function CxC_Facturas_ListKey(ByVal pConexion As String, ByVal pEmpresa As Long, ByVal pTipo As Long, ByVal pNumero As String) As TRegCxCFacturas


    <OperationContract()>
    Function CxC_Facturas_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

    ''' <summary>
    ''' Takes the invoice record together with a DataSet of account rows in one call, unlike
    ''' CxC_Facturas_Insert, which takes the record alone.
    ''' </summary>
    <OperationContract()>
    Function CxC_Facturas_Insertar_Factura(ByVal pConexion As String, ByVal pDatosFact As TRegCxCFacturas, ByVal pDatosCuentas As DataSet) As String

#End Region

#Region "Notas"
    ''' <summary>
    ''' Notes follow the invoice pattern: a record in for insert and update, and company, type and
    ''' String number for delete and ListKey.
    ''' </summary>
    <OperationContract()>
    Function CxC_Notas_Insert(ByVal pConexion As String, ByVal pDatos As TRegCxCNotas) As String


    <OperationContract()>
    Function CxC_Notas_Update(ByVal pConexion As String, ByVal pDatos As TRegCxCNotas) As String


    <OperationContract()>
    Function CxC_Notas_Delete(ByVal pConexion As String, ByVal pEmpresa As Long, ByVal pTipo As Long, ByVal pNumero As String) As String


    <OperationContract()>
    Function CxC_Notas_ListKey(ByVal pConexion As String, ByVal pEmpresa As Long, ByVal pTipo As Long, ByVal pNumero As String) As TRegCxCNotas


    <OperationContract()>
    Function CxC_Notas_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet


    ''' <summary>
    ''' pFactura_Origen is passed beside the note record rather than inside it.
    ''' </summary>
    <OperationContract()>
    Function CxC_Notas_Insertar_Notas(ByVal pConexion As String, ByVal pDatosNota As TRegCxCNotas, ByVal pDatosCuentas As DataSet, ByVal pFactura_Origen As String) As String


#End Region

    ''' <summary>
    ''' pEmpresa is Integer here but Long in the invoice and note operations, so a company id above
    ''' 2,147,483,647 cannot reach this one.
    ''' </summary>
    <OperationContract()>
    Function CxC_Parametros_Pantalla_ListColores(ByVal pConexion As String, pEmpresa As Integer) As DataSet

    ''' <summary>
    ''' This takes no arguments and no connection string, so a caller can use it to check that the
    ''' service answers.
    ''' </summary>
    <OperationContract()>
    Function CxC_Eco() As Boolean


End Interface
