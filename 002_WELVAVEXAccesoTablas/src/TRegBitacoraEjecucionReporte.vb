' Carries one report run for the execution log: the company, branch, user, warehouse and document
' involved. Initialize clears every field to 0 or an empty string.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Report execution log record (table Bitacora_Ejecucion_Reporte), written from its user, 029
''' TBitacoraEjecucion.
''' </summary>
Public Class TRegBitacoraEjecucionReporte
    Public Property Emp_Id As Integer
    Public Property Suc_Id As Integer
    ''' <summary>
    ''' Report_ID and Documento_Id are Long, while the other ids are Integer.
    ''' </summary>
    Public Property Report_ID As Long
    Public Property Usuario_Id As Integer
    Public Property Bodega_Id As Integer
    Public Property Documento_Id As Long
    Public Property Documento_Tipo As String

    Public Sub Initialize()
        Emp_Id = 0
        Suc_Id = 0
        Report_ID = 0
        Usuario_Id = 0
        Bodega_Id = 0
        Documento_Id = 0
        Documento_Tipo = ""
    End Sub
End Class
End Namespace
