' Two remote operations: Email_Send passes a TRegEmail to a new TComunicacion unchanged, and
' UploadFile writes bytes into a folder under the site directory using System.IO. The class has no
' fields, and UploadFile reports every outcome only as a Boolean.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.ControlBussness
Imports System.IO
Imports System.ServiceModel.Activation

<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Required)>
Public Class WCFComunicacion
    Implements IWCFComunicacion

    Public Sub DoWork() Implements IWCFComunicacion.DoWork
    End Sub

#Region "COMUNICACION"

#Region "EMAIL"
    Public Function Email_Send(pConexion As String, pEmail As TRegEmail) As String Implements IWCFComunicacion.Email_Send
        Dim tCom As New TComunicacion
        Return tCom.Email_Send(pConexion, pEmail)
    End Function

    Public Function UploadFile(ByVal VirtualPath As String, ByVal Name As String, ByVal Content As Byte()) As Boolean Implements IWCFComunicacion.UploadFile
        Dim vFic As FileStream = Nothing

        Try
            ' The folder is taken from the site's root and must stay inside it, as the file inside the folder.
            Dim vSitio As String = Path.GetFullPath(AppDomain.CurrentDomain.BaseDirectory + "\")
            ' Path.Combine returns VirtualPath unchanged when it is absolute, so the test below is
            ' what rejects such paths. The trailing "\" stops "C:\site2\" from matching
            ' "C:\site\".
            Dim vBase As String = Path.GetFullPath(Path.Combine(vSitio, VirtualPath) + "\")
            Dim vDestino As String = Path.GetFullPath(vBase + Name)
            ' An empty Name resolves to vBase itself and fails the length test. A Name such as
            ' "..\x" resolves above vBase and fails the prefix test.
            If Not vBase.StartsWith(vSitio, StringComparison.OrdinalIgnoreCase) OrElse vDestino.Length <= vBase.Length OrElse Not vDestino.StartsWith(vBase, StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If
            ' FileMode.Create overwrites any existing file with the same name.
            vFic = File.Open(vDestino, FileMode.Create, FileAccess.Write)
            Dim tam As Long = Content.Length
            vFic.Write(Content, 0, CInt(tam))
            vFic.Flush()
            vFic.Close()
            Return True
        Catch ex As UnauthorizedAccessException
            Return False
        Catch ex As Exception
            Return False
        Finally
            ' On success the stream is closed a second time here, which is harmless because
            ' FileStream accepts repeated Close calls.
            If Not vFic Is Nothing Then
                vFic.Close()
            End If
        End Try
    End Function

#End Region
#End Region

End Class
