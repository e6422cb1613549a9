' Declares the reports service contract. Generar_Reporte selects a report by the string key pLlave
' and reads its connection from TParamRep rather than a separate argument. The
' Report_Descripciones operations insert, update, delete, fetch and list records, and Reportes_Eco
' answers a reachability check.
Imports System.ServiceModel
Imports WELVAVEX.AccesoTablas

<ServiceContract()>
Public Interface IWCFReportes

    <OperationContract()>
    Sub DoWork()
#Region "Generar Reporte"
    ''' <summary>
    ''' Only the three keys handled in WCFReportes.Generar_Reporte produce a DataSet; any other key
    ''' returns Nothing.
    ''' </summary>
    <OperationContract()>
    Function Generar_Reporte(pLlave As String, pParametros As TParamRep) As DataSet
#End Region

#Region "Report_Descripciones_Insert"
    <OperationContract()>
    Function Report_Descripciones_Insert(pConexion As String, pDatos As TRegDescripciones) As String
#End Region

#Region "Report_Descripciones_Update"
    <OperationContract()>
    Function Report_Descripciones_Update(pConexion As String, pDatos As TRegDescripciones) As String
#End Region

#Region "Report_Descripciones_Delete"
    <OperationContract()>
    Function Report_Descripciones_Delete(pConexion As String, pReport_ID As Long) As String
#End Region

#Region "Report_Descripciones_ListKey"
    <OperationContract()>
    Function Report_Descripciones_ListKey(pConexion As String, pReport_ID As Long) As TRegDescripciones
#End Region

#Region "Report_Descripciones_List"
    <OperationContract()>
    Function Report_Descripciones_List(pConexion As String, pParam As ParamFilter) As DataSet
#End Region

    <OperationContract>
    Function Reportes_Eco() As Boolean

End Interface
