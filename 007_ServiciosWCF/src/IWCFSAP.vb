' Declares a service contract made of several groups. Listar operations take a connection string,
' pEmpresa and pCadena and return typed record lists. AsignarNumero operations take back an array
' of the same record types and return a string, and each one accepts the record type that one or
' more Listar operations return. Actualiza operations take a DataSet and return either a DataSet
' or a string. Proceso and Procesos_Parametros operations read and save process records and their
' parameters.
Imports System.ServiceModel
Imports WELVAVEX.AccesoTablas

<ServiceContract()>
Public Interface IWCFSAP

    <OperationContract()>
    Function ListarFacturasCredito(pConexion As String, pEmpresa As Integer, pCadena As Integer) As List(Of TRegSAPFacturaEncabezado)

    <OperationContract()>
    Function ListarNotasCredito(pConexion As String, pEmpresa As Integer, pCadena As Integer) As List(Of TRegSAPFacturaEncabezado)

    ''' <summary>
    ''' Receives the same record type that ListarFacturasCredito and ListarNotasCredito return, so
    ''' both listings feed this one operation.
    ''' </summary>
    <OperationContract()>
    Function AsignarNumeroFactura(pConexion As String, pDatos() As TRegSAPFacturaEncabezado) As String

    <OperationContract()>
    Function ListarNotasCxC(pConexion As String, pEmpresa As Integer, pCadena As Integer) As List(Of TRegSAPNotasCxC)


    ''' <summary>
    ''' Pairs with ListarNotasCxC through their shared record type.
    ''' </summary>
    <OperationContract()>
    Function AsignarNumeroNotaCxC(pConexion As String, pDatos() As TRegSAPNotasCxC) As String

    <OperationContract()>
    Function ListarCompras(pConexion As String, pEmpresa As Integer, pCadena As Integer) As List(Of TRegSAPCompraEncabezado)

    <OperationContract()>
    Function ListarNotasDevolucion(pConexion As String, pEmpresa As Integer, pCadena As Integer) As List(Of TRegSAPCompraEncabezado)

    <OperationContract()>
    Function ListarNotasDebito(pConexion As String, pEmpresa As Integer, pCadena As Integer) As List(Of TRegSAPCompraEncabezado)

    ''' <summary>
    ''' Shared by ListarCompras, ListarNotasDevolucion and ListarNotasDebito, which all return the
    ''' record type this array carries.
    ''' </summary>
    <OperationContract()>
    Function AsignarNumeroCompra(pConexion As String, pDatos() As TRegSAPCompraEncabezado) As String

    <OperationContract()>
    Function ListarAsientosPendientes(pConexion As String, pEmpresa As Integer, pCadena As Integer) As List(Of TRegSAPAsientoEncabezado)

    <OperationContract()>
    Function AsignarNumeroAsiento(pConexion As String, pDatos() As TRegSAPAsientoEncabezado) As String

    <OperationContract()>
    Function ListarRecibosCredito(pConexion As String, pEmpresa As Integer, pCadena As Integer) As List(Of TRegSAPRecibo)

    <OperationContract()>
    Function AsignarNumeroRecibo(pConexion As String, pDatos() As TRegSAPRecibo) As String

    <OperationContract()>
    Function ListarDepositos(pConexion As String, pEmpresa As Integer, pCadena As Integer) As List(Of TRegSAPDeposito)

    <OperationContract()>
    Function AsignarNumeroDeposito(pConexion As String, pDatos() As TRegSAPDeposito) As String

    ''' <summary>
    ''' The only operation here without a connection string; it returns a DataSet given only a
    ''' message text.
    ''' </summary>
    <OperationContract()>
    Function GenereDSError(pMsg As String) As DataSet

    ''' <summary>
    ''' This operation and the Tarjeta, Proveedor and Vendedor updates return a DataSet, while the
    ''' other Actualiza operations return a String, so callers handle the two result kinds
    ''' differently.
    ''' </summary>
    <OperationContract()>
    Function SAPActualizaClienteDS(pConexion As String, pDatos As DataSet) As DataSet

    <OperationContract()>
    Function SAPDocumentoxCliente_Agrega(pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function SAPActualizaBancoDS(pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function SAPActualizaCuentaBancariaDS(pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function SAPActualizaCatalogoDS(pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function SAPActualizaTarjeta(pConexion As String, pDatos As DataSet) As DataSet

    <OperationContract()>
    Function SAPActualizaMoneda(pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function SAPActualizaTipoAsiento(pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function SAPActualizaProveedor(pConexion As String, pDatos As DataSet) As DataSet

    <OperationContract()>
    Function SAPActualizaVendedor(pConexion As String, pDatos As DataSet) As DataSet

    <OperationContract()>
    Function SAPActualizaCentroCosto(pConexion As String, pDatos As DataSet) As String

    <OperationContract()>
    Function SAPActualizaMonedaCambio(pConexion As String, pDatos As DataSet) As String

#Region "Proceso_Modificar"
    <OperationContract()>
    Function Proceso_Modificar(pConexion As String, pDatos As TRegProcesos) As String

    <OperationContract()>
    Function Proceso_Lista(pConexion As String, pParam As ParamFilter) As DataSet

    <OperationContract()>
    Function Proceso_Consulta(pConexion As String, pProceso_id As Long) As TRegProcesos

#End Region

#Region "Procesos_Parametros"
    ''' <summary>
    ''' Procesos_Parametros takes no key, so the record it returns is not selected by any
    ''' caller-supplied id. Procesos_Parametros_Save reports its outcome as a Boolean.
    ''' </summary>
    <OperationContract()>
    Function Procesos_Parametros(pConexion As String) As TRegParamProcesos

    <OperationContract()>
    Function Procesos_Parametros_Save(pConexion As String, pDatos As TRegParamProcesos) As Boolean

#End Region

End Interface
