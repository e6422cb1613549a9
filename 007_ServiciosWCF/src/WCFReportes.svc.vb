' Publishes report generation and the insert, update, delete and lookup of report descriptions as
' a WCF service. Each call goes to a fresh TReport instance, with no state kept between requests
' and no exception handling, so failures surface as service faults.
Imports System
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.ControlBussness

''' <summary>
''' The host must enable ASP.NET compatibility mode, or the service will not activate.
''' </summary>
<System.ServiceModel.Activation.AspNetCompatibilityRequirements(RequirementsMode:=System.ServiceModel.Activation.AspNetCompatibilityRequirementsMode.Required)>
Public Class WCFReportes
    Implements IWCFReportes

    ''' <summary>
    ''' Empty; present only to satisfy IWCFReportes.
    ''' </summary>
    Public Sub DoWork() Implements IWCFReportes.DoWork

    End Sub

    ''' <summary>
    ''' Takes a key, pLlave, rather than the pConexion connection string the other methods receive;
    ''' both arguments go to TReport unchanged.
    ''' </summary>
    Public Function Generar_Reporte(pLlave As String, pParametros As TParamRep) As DataSet Implements IWCFReportes.Generar_Reporte
        Return (New TReport).Generar_Reporte(pLlave, pParametros)
    End Function

    Public Function Report_Descripciones_Insert(pConexion As String, pDatos As TRegDescripciones) As String Implements IWCFReportes.Report_Descripciones_Insert
        Return (New TReport).Report_Descripciones_Insert(pConexion, pDatos)
    End Function

    Public Function Report_Descripciones_Update(pConexion As String, pDatos As TRegDescripciones) As String Implements IWCFReportes.Report_Descripciones_Update
        Return (New TReport).Report_Descripciones_Update(pConexion, pDatos)
    End Function

    Public Function Report_Descripciones_Delete(pConexion As String, pReport_ID As Long) As String Implements IWCFReportes.Report_Descripciones_Delete
        Return (New TReport).Report_Descripciones_Delete(pConexion, pReport_ID)
    End Function

    Public Function Report_Descripciones_ListKey(pConexion As String, pReport_ID As Long) As TRegDescripciones Implements IWCFReportes.Report_Descripciones_ListKey
        Return (New TReport).Report_Descripciones_ListKey(pConexion, pReport_ID)
    End Function

    Public Function Report_Descripciones_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFReportes.Report_Descripciones_List
        Return (New TReport).Report_Descripciones_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Answers True without touching TReport, so it only confirms the endpoint is reachable.
    ''' </summary>
    Public Function Reportes_Eco() As Boolean Implements IWCFReportes.Reportes_Eco
        Return True
    End Function
End Class
