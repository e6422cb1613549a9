' Implements the reports contract by building a WorkClass per call, except in Reportes_Eco, and
' forwarding to its business objects. Generar_Reporte dispatches on a string key to one of three
' IReportes methods and reads the connection from the parameter object. The Report_Descripciones
' operations map one-to-one onto Insertar, Modificar, Borrar, ListaKey and Listado of
' IReport_Descripciones. Exceptions are rethrown unchanged.
Imports WELVAVEX.ControlBussness
Imports WELVAVEX.AccesoTablas

Partial Public Class WCFReportes
    Implements IWCFReportes

#Region "Generar_Reporte"
    Function Generar_Reporte(pLlave As String, pParametros As TParamRep) As DataSet Implements IWCFReportes.Generar_Reporte
        Dim _Resultado As DataSet
        Try
            ' The connection string comes from pParametros.Conexion, so a Nothing pParametros
            ' fails here with a NullReferenceException that is rethrown.
            Dim worc As New WorkClass(pParametros.Conexion)
            ' Keys are compared as whole strings. For example, pLlave = "Clientes_Reporte_Matrix"
            ' calls Clientes_Reporte_Matrix with the full pParametros, while any unlisted key
            ' matches no Case, leaves _Resultado unassigned and returns Nothing.
            Select Case pLlave
                Case "Saldos_Clientes_Vencidos"
                    _Resultado = worc.IReportes.Saldos_Clientes_Vencidos(pParametros)
                Case "Clientes_Reporte_Matrix"
                    _Resultado = worc.IReportes.Clientes_Reporte_Matrix(pParametros)
                Case "Clientes_Reporte_Consolidado"
                    _Resultado = worc.IReportes.Clientes_Reporte_Consolidado(pParametros)
            End Select

            Return _Resultado
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Report_Descripciones_Insert"
    Function Report_Descripciones_Insert(pConexion As String, pDatos As TRegDescripciones) As String Implements IWCFReportes.Report_Descripciones_Insert
        Try
            Dim worc = New WorkClass(pConexion)
            ' cls is the IReport_Descripciones object; the five Report_Descripciones methods
            ' differ only in which of its methods they call.
            Dim cls = worc.IReport_Descripciones
            Return cls.Insertar(pDatos)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Report_Descripciones_Update"
    Function Report_Descripciones_Update(pConexion As String, pDatos As TRegDescripciones) As String Implements IWCFReportes.Report_Descripciones_Update
        Try
            Dim worc = New WorkClass(pConexion)
            Dim cls = worc.IReport_Descripciones
            Return cls.Modificar(pDatos)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Report_Descripciones_Delete"
    Function Report_Descripciones_Delete(pConexion As String, pReport_ID As Long) As String Implements IWCFReportes.Report_Descripciones_Delete
        Try
            Dim worc = New WorkClass(pConexion)
            Dim cls = worc.IReport_Descripciones
            ' Deletion needs only the Long report id, and the string result comes from Borrar
            ' unchanged.
            Return cls.Borrar(pReport_ID)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Report_Descripciones_ListKey"
    Function Report_Descripciones_ListKey(pConexion As String, pReport_ID As Long) As TRegDescripciones Implements IWCFReportes.Report_Descripciones_ListKey
        Try
            Dim worc = New WorkClass(pConexion)
            Dim cls = worc.IReport_Descripciones
            Return cls.ListaKey(pReport_ID)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Report_Descripciones_List"
    Function Report_Descripciones_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFReportes.Report_Descripciones_List
        Try
            Dim worc = New WorkClass(pConexion)
            Dim cls = worc.IReport_Descripciones
            Return cls.Listado(pParam)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Returns True without a WorkClass or database access, serving only as a reachability check.
    ''' </summary>
    Function Reportes_Eco() As Boolean Implements IWCFReportes.Reportes_Eco
        Return True
    End Function

End Class
