' Declares the WCF contract for synchronization. Most operations take a TRegSincroniza record; the
' exceptions are DoWork, the three parameterless listings and Insertar_Registros_to_Local. Results
' come back as a TRegSincroniza, a DataTable, a DataSet, a Boolean or a String.
Imports WELVAVEX.AccesoTablas
Imports System.ServiceModel

<ServiceContract()>
Public Interface IWCFSincronizar

    <OperationContract()>
    Sub DoWork()


    <OperationContract()>
    Function Ultima_Sincronizacion(ByVal RegSincroniza As TRegSincroniza) As TRegSincroniza

    ''' <summary>
    ''' DataTable and DataSet travel as serialized XML with their schema, so a DataTable returned
    ''' here must have a TableName set, or serialization fails.
    ''' </summary>
    <OperationContract()>
    Function Lista_Sincronizacion(ByVal RegSincroniza As TRegSincroniza) As DataTable

    <OperationContract()>
    Function Lista_Sincronizacion_Detalle(ByVal RegSincroniza As TRegSincroniza) As DataTable

    <OperationContract()>
    Function Lista_Sucursal() As DataTable

    <OperationContract()>
    Function List_Tablas_Catalogo() As DataTable

    <OperationContract()>
    Function List_Tablas_Transacciones() As DataTable

    <OperationContract()>
    Function Insert_Sincronizacion(ByVal pRegSincroniza As TRegSincroniza) As Boolean

    <OperationContract()>
    Function Consulta_Detalle_General(ByVal RegSincroniza As TRegSincroniza) As DataSet

    <OperationContract()>
    Function Consulta_Detalle_Sucursal(ByVal RegSincroniza As TRegSincroniza) As DataSet

    ''' <summary>
    ''' This is the only operation whose input is a DataSet rather than a TRegSincroniza; it answers
    ''' with a String.
    ''' </summary>
    <OperationContract()>
    Function Insertar_Registros_to_Local(ByVal pDs As DataSet) As String

    <OperationContract()>
    Function Sincronizar_Sucursal_Catalogo(ByVal RegSincroniza As TRegSincroniza) As DataSet

    <OperationContract()>
    Function Actualizar_Sincronizacion_Detalle(ByVal RegSincroniza As TRegSincroniza) As Boolean

    <OperationContract()>
    Function Consulta_Detalle_Transacciones(ByVal RegSincroniza As TRegSincroniza) As DataSet

End Interface
