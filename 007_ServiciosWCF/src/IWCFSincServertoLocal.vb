' Declares a WCF contract for pulling table data down to a register, identified by company, branch
' and register ids. The Data operations return DataSets for one table, with a retry count and a
' field list, and the ActualizaFecha and ActualizaConsecutivo calls record a date or a Long
' sequence per table and register. Sinc_ServerToLocal_GetDate returns the server's DateTime for
' use as that date. Every operation here is request-reply, including the two Subs.
Imports System.ServiceModel
Imports WELVAVEX.AccesoTablas
<ServiceContract()>
Public Interface IWCFSincServertoLocal

    ''' <summary>
    ''' A Sub without IsOneWay still blocks until the service finishes and raises faults to the
    ''' caller.
    ''' </summary>
    <OperationContract()>
    Sub DoWork()


    ''' <summary>
    ''' Selects tables by a priority passed as a String, not an Integer.
    ''' </summary>
    <OperationContract()>
    Function Sinc_ServerToLocal_Tablas_Prioridad(ByVal pConexion As String, ByVal pPrioridad As String) As DataSet

    <OperationContract()>
    Function Sinc_ServerToLocal_Tablas(pConexion As String, ByVal pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer) As DataSet

    ''' <summary>
    ''' This older marker update records only a date. Sincronizacion_ServerToLocal_ActualizaFecha
    ''' also takes a Long sequence number.
    ''' </summary>
    <OperationContract()>
    Function Sinc_ServerToLocal_ActualizaFecha(pConexion As String, pTabla As String, pEmp_id As Integer, pSuc_id As Integer,
                                                pCaja_id As Integer, pFecha As DateTime) As Boolean

    <OperationContract()>
    Function Sinc_ServerToLocal_GetDate(ByVal pConexion As String) As DateTime

    ''' <summary>
    ''' Differs from SincronizacionInicial_ServerToLocal_Data only by pObtenerCantidad. Both carry a
    ''' warehouse id, a retry count and a field list as a String.
    ''' </summary>
    <OperationContract()>
    Function Sincronizacion_ServerToLocal_Data(pConexion As String,
                                               pTabla As String,
                                               pEmp_id As Integer,
                                               pSuc_id As Integer,
                                               pCaja_id As Integer,
                                               pBodega_id As Integer,
                                               pIntento As Integer,
                                               pTablaCampos As String,
                                               pObtenerCantidad As Boolean) As DataSet

    <OperationContract()>
    Function SincronizacionInicial_ServerToLocal_Data(pConexion As String,
                                               pTabla As String,
                                               pEmp_id As Integer,
                                               pSuc_id As Integer,
                                               pCaja_id As Integer,
                                               pBodega_id As Integer,
                                               pIntento As Integer,
                                               pTablaCampos As String) As DataSet

    <OperationContract()>
    Function Sincronizacion_ServerToLocal_ActualizaFecha(pConexion As String,
                                                        pTabla As String,
                                                        pEmp_id As Integer,
                                                        pSuc_id As Integer,
                                                        pCaja_id As Integer,
                                                        pFecha As DateTime,
                                                        pConsecutivo As Long) As Boolean

    ''' <summary>
    ''' Records only the Long sequence for the table and register, without touching a date.
    ''' </summary>
    <OperationContract()>
    Function Sincronizacion_ServerToLocal_ActualizaConsecutivo(pConexion As String,
                                                        pTabla As String,
                                                        pEmp_id As Integer,
                                                        pSuc_id As Integer,
                                                        pCaja_id As Integer,
                                                        pConsecutivo As Long) As Boolean

    <OperationContract()>
    Function Sinc_ServertoLocal_Eco() As Boolean

    ''' <summary>
    ''' Branches arrive as one String, pSucursales_Id, rather than as integer ids. As a Sub, the
    ''' call returns nothing, and failures reach the caller only as faults.
    ''' </summary>
    <OperationContract()>
    Sub Sincronizar_ServerToChatBot_Data(pConexion As String,
                                               pTabla As String,
                                               pEmp_Id As Integer,
                                               pSucursales_Id As String,
                                               pFecha As DateTime)

End Interface
