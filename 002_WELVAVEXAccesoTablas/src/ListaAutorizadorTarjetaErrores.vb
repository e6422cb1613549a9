' Public-field record pairing an Autorizador_Id with one error id and its message.
Namespace WELVAVEX.AccesoTablas
Public Class ListaAutorizadorTarjetaErrores
    Public Autorizador_Id As Integer
    Public Autorizador_Error_Id As String
    Public Autorizador_Error_Mensaje As String
End Class
End Namespace
