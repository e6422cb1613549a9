Imports System.Net
Imports System.Net.Mail
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Namespace WELVAVEX.Comunicacion
''' <summary>
''' Sends one message (Col) through the SMTP server of the general parameters: MailServerAddress,
''' MailPort, MailRequiereSSL and the account MailUsername/MailPassword/MailDomain. A failed send
''' returns False and leaves the reason in MsgError.
''' </summary>
Public Class TEmail
    Private _Param As TRegParamGenerales
    Private _Cols As New TRegEmail
    Private _MsgError As String = ""

    Public Sub New(pParam As TRegParamGenerales)
        _Param = pParam
    End Sub

    Public Property Col As TRegEmail
        Get
            Return _Cols
        End Get
        Set(value As TRegEmail)
            _Cols = value
        End Set
    End Property

    Public ReadOnly Property MsgError As String
        Get
            Return _MsgError
        End Get
    End Property

    Public Function Send() As Boolean
        Try
            ' Attachment is the message itself: files added to it by the caller go out with it.
            Dim Mensaje As MailMessage = _Cols.Attachment
            Mensaje.From = New MailAddress(_Cols.From, _Cols.AliasFrom)
            Mensaje.To.Clear()
            For Each Direccion As String In _Cols._To.Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                Mensaje.To.Add(Direccion.Trim())
            Next
            Mensaje.ReplyToList.Clear()
            If _Cols.ReplyTo <> "" Then Mensaje.ReplyToList.Add(_Cols.ReplyTo)
            Mensaje.Subject = _Cols.Subject
            Mensaje.Body = _Cols.Body
            Mensaje.IsBodyHtml = (_Cols.Format = EmailFormat.Html)
            If _Cols.Content IsNot Nothing Then
                Mensaje.Attachments.Add(New Attachment(New IO.MemoryStream(_Cols.Content), _Cols.ContentName))
            End If

            Using Cliente As New SmtpClient(_Param.MailServerAddress)
                If _Param.MailPort > 0 Then Cliente.Port = _Param.MailPort
                Cliente.EnableSsl = _Param.MailRequiereSSL
                If _Param.MailUsername <> "" Then
                    Cliente.Credentials = New NetworkCredential(_Param.MailUsername, _Param.MailPassword, _Param.MailDomain)
                End If
                Cliente.Send(Mensaje)
            End Using

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Send")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
End Namespace
