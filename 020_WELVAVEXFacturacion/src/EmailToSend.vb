' Two data holders describe an outgoing email: ArchivosStream pairs an attachment name with a MIME
' type chosen from an ETipoContenido value, and EmailToSend gathers server settings, message text,
' attachments (as paths or streams) and invoice identifiers.
Imports System.Net.Mime

Public Class ArchivosStream
    Public Nombre As String
    Public ContentType As ContentType


    ''' <summary>
    ''' The constructor never sets this stream, so the caller must assign it before the attachment
    ''' is used.
    ''' </summary>
    Public Archivo As System.IO.MemoryStream

    Public Sub New(ByVal pNombre As String, ByVal pTipo As ETipoContenido)
        ' An ETipoContenido value that matches no case leaves ContentType as Nothing; for example,
        ' PDF gives "application/pdf".
        Select Case pTipo
            Case ETipoContenido.TextoPlano
                Me.ContentType = New ContentType("text/plain")
            Case ETipoContenido.HTML
                Me.ContentType = New ContentType("text/html")
            Case ETipoContenido.XML
                Me.ContentType = New ContentType("text/xml")
            Case ETipoContenido.PDF
                Me.ContentType = New ContentType("application/pdf")
            Case ETipoContenido.Imagen
                ' Every Imagen attachment is labelled image/jpeg, whatever its real format.
                Me.ContentType = New ContentType("image/jpeg")
        End Select

        Nombre = pNombre
    End Sub


End Class
Public Class EmailToSend

    Public Correo_Servidor As String
    ''' <summary>
    ''' The port is kept as text, so any numeric use needs a conversion.
    ''' </summary>
    Public Correo_Puerto As String
    Public Correo_Password As String
    Public Correo_SSL As Boolean
    Public Correo_Dominio As String
    Public Correo_Remitente As String
    Public Correo_Origen As String = ""
    Public ConCopia As Boolean = False
    Public Subject As String = ""
    Public Cuerpo As String = ""
    Public Correo_Copia As String = ""
    ''' <summary>
    ''' Neither attachment list is created here; both stay Nothing until assigned.
    ''' </summary>
    Public Adjunto As List(Of String)
    Public AdjuntoStream As List(Of ArchivosStream)
    Public MensajeError As String = ""
    Public Id As Long = 0
    Public Fecha As DateTime
    Public FechaUltimoEnvio As DateTime
    Public TipoCuerpo As Int16 = 0
    Public TipoSubject As Int16 = 0

    Public FacturaXML As String = String.Empty
    Public Imagen_Logo As String = String.Empty
    Public Imagen_Logo_Pie As String = String.Empty

    Public pEmp_Id As Int16 = 0
    Public pTipoDoc_Id As Int16 = 0
    Public pSuc_Id As Int16 = 0
    Public pCaja_Id As Int16 = 0
    Public pFactura_Id As Int32 = 0
    Public pCola_Monto As Double = 0
    Public pFactura_Tipo As Int16 = 0
    Public pTelefono As String = ""
End Class
