Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Date range of one ISO week for a report, written from its user, 029 TFiltros.ListaFecha:
''' Valida False with Mensaje when the week may not be asked for.
''' </summary>
Public Class TRegFiltroReporte
    Public Property Valida As Boolean
    Public Property Mensaje As String
    Public Property FechaInicio As Date
    Public Property FechaFinal As Date
End Class
End Namespace
