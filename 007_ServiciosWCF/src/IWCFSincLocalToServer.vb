' Declares a WCF contract of upload-style operations. Most Sincr_ operations receive pConexion and
' a payload, either a typed AccesoTablas record or a DataSet, and answer with a String. Each
' declared operation is request-reply, so the caller waits for every result.
Imports System.ServiceModel
Imports WELVAVEX.AccesoTablas
<ServiceContract()>
Public Interface IWCFSincLocalToServer

    ''' <summary>
    ''' A Sub without IsOneWay is still request-reply, so the caller waits for completion and
    ''' receives any fault.
    ''' </summary>
    <OperationContract()>
    Sub DoWork()

    <OperationContract()>
    Function Sincr_OperacionCaja(pConexion As String, ByVal pCajaCierre As TRegCajaCierre) As String

    <OperationContract()>
    Function Sincr_OperacionCajaAct_Estado(pConexion As String, ByVal pCajaCierre As TRegCajaCierre) As String

    <OperationContract()>
    Function Sincr_BitacoraConteos(ByVal pConexion As String, ByVal pDatos As TRegBitacoraConteoTablas) As String

    ''' <summary>
    ''' Invoices and returns also take pUrlApiPlanLealtad, an extra URL string that the other
    ''' uploads lack.
    ''' </summary>
    <OperationContract()>
    Function Sincr_Factura(pConexion As String, ByVal pDatos As DataSet, pUrlApiPlanLealtad As String) As String

    ''' <summary>
    ''' The invoice check answers with a String, while Sincr_Verifica_Sincr_Devolucion answers with
    ''' a Boolean.
    ''' </summary>
    <OperationContract()>
    Function Sincr_Verifica_Sincr_Factura(pConexion As String, ByVal pDatos As DataSet) As String

    <OperationContract()>
    Function Sincr_Apartado(pConexion As String, ByVal pDatos As DataSet) As String

    <OperationContract()>
    Function Sincr_Recibo(pConexion As String, ByVal pDatos As DataSet) As String

    <OperationContract()>
    Function Sincr_Caja_Retiro(pConexion As String, ByVal pDatos As TRegCajaRetiro) As String

    <OperationContract()>
    Function Sincr_Devoluciones(pConexion As String, ByVal pDatos As DataSet, pUrlApiPlanLealtad As String) As String

    <OperationContract()>
    Function Sincr_Verifica_Sincr_Devolucion(pConexion As String, ByVal pDatos As DataSet) As Boolean

    <OperationContract()>
    Function Sincr_Devoluciones_Apartado(pConexion As String, ByVal pDatos As DataSet) As String

    <OperationContract()>
    Function Sincr_Incidencia(pConexion As String, pDatos As TRegIncidencia) As String

    ''' <summary>
    ''' The only operation in this contract that returns an Integer.
    ''' </summary>
    <OperationContract()>
    Function Sincr_Cliente(pConexion As String, ByVal pDatos As TRegCliente) As Integer

    <OperationContract()>
    Function Sincr_Mensajes(ByVal pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function Sincr_sckTarjeta(ByVal pConexion As String, ByVal pDatos As TRegsckTarjeta_Autorizada) As String

    <OperationContract()>
    Function Sincr_CajaResolucion(pConexion As String, pCajaResolucion As TRegCajaResolucion) As String

    <OperationContract()>
    Function Sincr_CajaCierre_AutorizadorCierre(pConexion As String, pDatos As TRegCajaCierreAutorizadorCierre) As String

    <OperationContract()>
    Function Sinc_LocalToServer_Eco() As Boolean

    <OperationContract()>
    Function Sincr_BitacoraGeneral(pConexion As String, pLista As TRegBitacoraGeneral) As String

End Interface
