Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Point-of-sale alert type (table PV_Tipo_Alerta), written from its user, 011 TPVTipoAlerta.
''' </summary>
Public Class TRegPVTipoAlerta
    Public Property Emp_Id As Integer
    Public Property Tipo_Alerta_Id As Integer
    Public Property Nombre As String
    Public Property Prioridad As Integer
    Public Property Activa As Boolean
    Public Property Fecha_Actualizacion As DateTime

    Public Sub Initialize()
        Emp_Id = 0
        Tipo_Alerta_Id = 0
        Nombre = ""
        Prioridad = 0
        Activa = False
        Fecha_Actualizacion = Nothing
    End Sub
End Class
End Namespace
