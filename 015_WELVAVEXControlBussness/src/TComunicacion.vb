' Sends one email record through Comunicacion.TEmail, set up from general parameters loaded over
' the validated connection, and reports the outcome as a string: empty on success, otherwise the
' sender's MsgError, a fixed invalid-connection text or an exception message.
Imports WELVAVEX.AccesoDatos

Public Class TComunicacion
    Inherits TControlBusiness

    Sub New()
        MyBase.New(GalvoVel.Comunicacion)
    End Sub

    Public Function Email_Send(pConexion As String, pEmail As AccesoTablas.TRegEmail) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim oParametros As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)
                oParametros.Load()

                Dim oSend As New Comunicacion.TEmail(oParametros.Param)
                oSend.Col = pEmail
                If Not oSend.Send() Then
                    result = oSend.MsgError
                End If
            Else
                result = "Conexión Invalida"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            ' Runs on every exit path, including an invalid connection or a thrown exception.
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function
End Class
