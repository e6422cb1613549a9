' Holds one claim reason with its creation and modification audit fields. Initialize puts every
' field back to 0, False, an empty string or the default DateTime, so a reused instance starts
' clean.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Claim reason (table Motivo_Reclamo), written from its user, 011 TMotivoReclamo.
''' </summary>
Public Class TRegMotivoReclamo
    Public Property Emp_Id As Integer
    Public Property Id As Integer
    Public Property Descripcion As String
    Public Property AplicaEn As Integer
    Public Property Activo As Boolean
    Public Property Fecha_Creacion As DateTime
    Public Property Usuario_Creacion As Integer
    Public Property Fecha_Modificacion As DateTime
    Public Property Usuario_Modificacion As Integer
    Public Property Aplica_Condicion_Danado As Boolean
    Public Property Aplica_Fecha_Vencimiento As Boolean

    Public Sub Initialize()
        Emp_Id = 0
        Id = 0
        Descripcion = ""
        AplicaEn = 0
        Activo = False
        ' Nothing sets the DateTime to its default of midnight on 1 January of year 1. This is not
        ' a null and not the 1900 date the payroll records use.
        Fecha_Creacion = Nothing
        Usuario_Creacion = 0
        Fecha_Modificacion = Nothing
        Usuario_Modificacion = 0
        Aplica_Condicion_Danado = False
        Aplica_Fecha_Vencimiento = False
    End Sub
End Class
End Namespace
