Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Report opening log record (table Report_Bitacora_Accesos), written from its user, 029
''' TReportBitacoraAccesos.
''' </summary>
Public Class TRegReportBitacoraAccesos
    Public Property Report_Id As Long
    Public Property Reporte_Nombre As String
    Public Property Usuario_Id As Integer
    Public Property Modulo_Id As Integer
    Public Property Menu_Id As Integer

    Public Sub Initialize()
        Report_Id = 0
        Reporte_Nombre = ""
        Usuario_Id = 0
        Modulo_Id = 0
        Menu_Id = 0
    End Sub
End Class
End Namespace
