Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Which register of a branch holds the express control (table PV_Bitacora_Control_Express),
''' written from its user, 011 TPVBitacoraControlExpress.
''' </summary>
Public Class TRegPVBitacoraControlExpress
    Public Property Emp_Id As Integer
    Public Property Suc_Id As Integer
    Public Property Caja_Id As Integer
End Class
End Namespace
