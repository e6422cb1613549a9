' Works through the pending invoice e-mail queue. It selects up to a given number of queue rows
' below the attempt limit, checks their addresses, renders each invoice's XML lines into an HTML
' receipt with a PDF attachment, and sends the mails in batches on parallel workers. Sending runs
' concurrently, but every database write after a send goes through ProcesarCorreo under the shared
' bdProceso lock, because all workers use the one inherited connection. A sent row is copied to
' the history table and deleted from the queue, while a failed row stays queued with its attempt
' counter raised and its error text stored. A separate template path (Genera_HTML,
' Replace_Parametros, Replace_Valores) fills HTML placeholders from stored SQL queries.
Imports System.Convert
Imports System.Net.Mail
Imports System.Threading.Tasks
Imports System.Xml
Imports NReco.PdfGenerator
Imports System.IO
Imports Neodynamic.WinControls.BarcodeProfessional
Imports System.Drawing.Imaging
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Imports QRCoder
Imports WELVAVEX.MENSAJES

Public Class TEnvioCorreo
    Inherits TManagerTable

    ''' <summary>
    ''' After ProcesaColaCorreo returns, this holds the joined error text of the failed rows, or an
    ''' empty string on success. During the row loop it is reused as the message for the current
    ''' row's address check.
    ''' </summary>
    Public MensajeError As String = ""

    ''' <summary>
    ''' Consecutivo of the row read most recently; it is used only to label the message when an
    ''' exception stops the run.
    ''' </summary>
    Private Id As Long = 0
    ''' <summary>
    ''' Lock object shared by all parallel send workers, so that database work on the single
    ''' inherited connection runs one worker at a time.
    ''' </summary>
    Private bdProceso As New Object
    ''' <summary>
    ''' Name of the last step reached; it is appended to the error text when an exception stops the
    ''' run, to show how far processing got.
    ''' </summary>
    Private MensajeProgreso As String = ""
    ''' <summary>
    ''' Queue rows are selected only while Cola_Intento is below this value.
    ''' </summary>
    Private Const NumMaxIntentos = 3
    ''' <summary>
    ''' The connection is handed to TManagerTable, and every query in this class uses the inherited
    ''' _Transaccion.Conexion.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' pCantidadSimultanea caps how many queue rows one run reads. pHilos is the number of workers
    ''' per dispatch. pImagenes_URL is the base URL for the logo images.
    ''' </summary>
    Public Function ProcesaColaCorreo(ByVal pCantidadSimultanea As Integer, ByVal pHilos As Integer, ByVal pImagenes_URL As String) As Boolean
        ' Batch size per dispatch. VB's / gives a Double that is rounded to Integer: 10 and 3 give
        ' 3.33, so 3, and 10 and 4 give 2.5, so 2 (round half to even). If the result is 0, the
        ' batch-full check never matches and every mail goes out in the final dispatch.
        Dim vError As String = "", vCantidadXHilo As Integer = pCantidadSimultanea / pHilos


        Try


            ' The mail server settings and the brand-logo switch come from the general parameters;
            ' without them no queue row is read.
            Dim pParam As New Welvavex.Parametros.TParametrosGeneral(Me._Transaccion.Conexion)
            If Not pParam.Load() Then
                MensajeError = "No existen parámetros definidos para enviar correo"
                Return False
            End If


            ' Two alternative join pairs, both using the aliases B and C: branch plus chain for
            ' the chain logo, or the branch's commercial brand plus its logo record. Only one pair
            ' is added to the query, so the aliases never clash.
            Dim vTable As New TJoin(TTipoJoin.Left, "Sucursal", "B", True)
            vTable.Where(New TField("A", "Emp_Id"), New TField("B", "Emp_Id"))
            vTable.Where(New TField("A", "Suc_Id"), New TField("B", "Suc_Id"))

            Dim vTableCadena As New TJoin(TTipoJoin.Left, "Cadena", "C", True)
            vTableCadena.Where(New TField("B", "Emp_Id"), New TField("C", "Emp_Id"))
            vTableCadena.Where(New TField("B", "Cadena_Id"), New TField("C", "Cadena_Id"))

            ' Joined on Suc_Id only and limited to the row flagged Marca_Principal, so each queue
            ' row picks up its branch's main brand.
            Dim vTableMarca As New TJoin(TTipoJoin.Left, "Marca_Comercial_x_Sucursal", "B", True)
            vTableMarca.Where(New TField("A", "Suc_Id"), New TField("B", "Suc_Id"))
            vTableMarca.Where(New TField("B", "Marca_Principal"), New TValue(True))
            Dim vTableMarcaLogo As New TJoin(TTipoJoin.Left, "Marca_Comercial", "C", True)
            vTableMarcaLogo.Where(New TField("B", "Marca_Comercial_Id"), New TField("C", "Marca_Comercial_Id"))

            Dim miSQL As New TQuery(Me._Transaccion.Conexion)
            ' The field name carries "top N" before the alias, so the generated select returns at
            ' most pCantidadSimultanea rows.
            miSQL.Selected(New TField("top " & pCantidadSimultanea.ToString & " A", "Consecutivo"))
            miSQL.Selected(New TField("A", "Emp_Id"))
            miSQL.Selected(New TField("A", "TipoDoc_Id"))
            miSQL.Selected(New TField("A", "Suc_Id"))
            miSQL.Selected(New TField("A", "Caja_Id"))
            miSQL.Selected(New TField("A", "Factura_Id"))
            miSQL.Selected(New TField("A", "Cola_Monto"))
            miSQL.Selected(New TField("A", "Cola_Detalle"))
            miSQL.Selected(New TField("A", "Cola_Fecha"))
            miSQL.Selected(New TField("A", "Cola_Ultimo_Envio"))
            miSQL.Selected(New TField("A", "Cola_Correo"))
            miSQL.Selected(New TField("A", "Cola_Intento"))
            miSQL.Selected(New TField("A", "Cola_MSG_Error"))
            miSQL.Selected(New TField("A", "FacturaTipo_Id"))
            miSQL.Selected(New TField("A", "Cola_Telefono"))
            miSQL.From(New TFrom("PV_Cola_Envio_Correo", "A", True))
            If pParam.Param.Utiliza_Marcas_Comerciales Then
                ' Both branches expose the logo columns under the same aliases, Imagen_Logo and
                ' Imagen_Logo_Pie, so the row loop reads them without knowing which join was used.
                miSQL.Selected(New TField("C", "Marca_Logo_Path", "Imagen_Logo"))
                miSQL.Selected(New TField("C", "Marca_Logo_Pie_Path", "Imagen_Logo_Pie"))
                miSQL.From(vTableMarca)
                miSQL.From(vTableMarcaLogo)
            Else
                miSQL.Selected(New TField("C", "Cadena_Imagen_Logo_Path", "Imagen_Logo"))
                miSQL.Selected(New TField("C", "Cadena_Imagen_Logo_Pie_Path", "Imagen_Logo_Pie"))

                miSQL.From(vTable)
                miSQL.From(vTableCadena)
            End If
            'Solo se envia correo de las facturas de contado
            miSQL.Where(New TField("A", "FacturaTipo_id"), New TValue(1))
            ' Rows that already failed NumMaxIntentos times are left out. Each failure raises
            ' Cola_Intento by one in Actualizo_Cola_Actual, so a row starting at 0 is tried at
            ' most three times.
            miSQL.Where(New TField("A", "Cola_Intento"), OperadoresFiltros.Menor, New TValue(NumMaxIntentos))
            ' Oldest entries first; together with TOP, each run takes the oldest pending rows.
            miSQL.OrdenBy(New TField("Consecutivo"))
            If miSQL.Open Then
                Dim ListaCorreos As New List(Of EmailToSend)
                If miSQL.Data.Rows.Count > 0 Then
                    For Each Row As DataRow In miSQL.Data.Rows
                        Dim vCorreo As New EmailToSend
                        ' Reset for each row, because the check below only sets the message and
                        ' never clears it.
                        MensajeError = ""
                        vCorreo.Id = CLng(Row.Item("Consecutivo"))
                        Id = vCorreo.Id
                        vCorreo.pEmp_Id = Row.Item("Emp_Id")
                        vCorreo.pTipoDoc_Id = Row.Item("TipoDoc_Id")
                        vCorreo.pSuc_Id = Row.Item("Suc_Id")
                        vCorreo.pCaja_Id = Row.Item("Caja_Id")
                        vCorreo.pFactura_Id = Row.Item("Factura_Id")
                        vCorreo.pCola_Monto = Row.Item("Cola_Monto")
                        vCorreo.Fecha = Row.Item("Cola_Fecha")
                        vCorreo.FechaUltimoEnvio = Row.Item("Cola_Ultimo_Envio")
                        vCorreo.Correo_Origen = Row.Item("Cola_Correo")

                        vCorreo.MensajeError = Row.Item("Cola_MSG_Error")
                        vCorreo.pFactura_Tipo = Row.Item("FacturaTipo_Id")
                        vCorreo.Correo_Copia = ""

                        vCorreo.TipoCuerpo = TipoEmail.CuerpoFacturaElectronica
                        vCorreo.TipoSubject = TipoEmail.SubjectFacturaElectronica

                        vCorreo.FacturaXML = Row.Item("Cola_Detalle")
                        vCorreo.pTelefono = Row.Item("Cola_Telefono")
                        ' The logo columns hold bare file names. They become URLs under
                        ' pImagenes_URL, in a folder chosen by the same switch as the join.
                        If pParam.Param.Utiliza_Marcas_Comerciales Then
                            vCorreo.Imagen_Logo = pImagenes_URL & "/Archivos/Imagenes/MarcasComerciales/" & Row.Item("Imagen_Logo")
                            vCorreo.Imagen_Logo_Pie = pImagenes_URL & "/Archivos/Imagenes/MarcasComerciales/" & Row.Item("Imagen_Logo_Pie")
                        Else
                            vCorreo.Imagen_Logo = pImagenes_URL & "/Archivos/Imagenes/Logos/" & Row.Item("Imagen_Logo")
                            vCorreo.Imagen_Logo_Pie = pImagenes_URL & "/Archivos/Imagenes/Logos/" & Row.Item("Imagen_Logo_Pie")
                        End If
                        Dim correos() As String = vCorreo.Correo_Origen.Split(";")
                        For Each Correo In correos
                            If Not String.IsNullOrEmpty(Correo) Then 'Validar correos vacio
                                If Not EsMailValido(Correo) Then
                                    MensajeError = "El correo tiene algún caracter inválido"
                                End If
                            Else
                                MensajeError = "El correo es inválido"
                            End If
                        Next
                        ' An invalid row is not sent. Its attempt counter is raised and its
                        ' message stored straight on the queue row, not added to vError, and it
                        ' counts toward NumMaxIntentos like a failed send.
                        If Not String.IsNullOrEmpty(MensajeError) Then
                            vCorreo.MensajeError = MensajeError
                            Actualizo_Cola_Actual(vCorreo)
                        Else
                            ' The body and subject are the stored template HTML for their type,
                            ' used as they are; Get_HTML replaces no placeholders.
                            vCorreo.Cuerpo = Get_HTML(TipoEmail.CuerpoFacturaElectronica)
                            MensajeProgreso = "Genere Cuerpo"
                            vCorreo.Subject = Get_HTML(TipoEmail.SubjectFacturaElectronica)
                            MensajeProgreso = "Genere Subject"
                            vCorreo.Adjunto = New List(Of String)
                            vCorreo.AdjuntoStream = New List(Of ArchivosStream)
                            MensajeProgreso = "Antes de parametros"
                            ' Each mail carries its own copy of the SMTP settings, so Send needs
                            ' no shared state while running in parallel.
                            vCorreo.Correo_Servidor = pParam.Param.MailServerAddress
                            vCorreo.Correo_Remitente = pParam.Param.MailUsername
                            vCorreo.Correo_Puerto = pParam.Param.MailPort
                            vCorreo.Correo_Password = pParam.Param.MailPassword
                            vCorreo.Correo_SSL = pParam.Param.MailRequiereSSL
                            vCorreo.Correo_Dominio = pParam.Param.MailDomain
                            MensajeProgreso = "Genere PDF"
                            ' Renders the receipt PDF and adds it to AdjuntoStream. The QR and
                            ' barcode image files it writes are needed only during this rendering.
                            CrearPDF(vCorreo, vCorreo.pTipoDoc_Id)
                            ListaCorreos.Add(vCorreo)
                            ' Once a batch reaches vCantidadXHilo mails, it is sent with pHilos
                            ' workers, its errors are collected, and the list is emptied for the
                            ' next batch.
                            If ListaCorreos.Count = vCantidadXHilo Then
                                DispatchMails(ListaCorreos, pHilos)
                                vError &= ErroresEnvio(ListaCorreos)
                                ListaCorreos.Clear()
                            End If

                            If MensajeError <> "" Then vError &= "Error en consecutivo #" & vCorreo.Id.ToString & ". " & MensajeError & ". "
                            ' The QR and barcode images saved for this row are removed once the
                            ' PDF bytes exist; the later send uses only the in-memory PDF.
                            If File.Exists(My.Application.Info.DirectoryPath & "\Imagen_QR\" & "QR" & vCorreo.Id) Then My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\Imagen_QR\" & "QR" & vCorreo.Id)
                            If File.Exists(My.Application.Info.DirectoryPath & "\Imagen_QR\" & "CB" & vCorreo.Id) Then My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\Imagen_QR\" & "CB" & vCorreo.Id)
                        End If
                    Next
                    ' Sends what is left in the last partial batch, or every mail when
                    ' vCantidadXHilo is 0.
                    If ListaCorreos.Count > 0 Then
                        DispatchMails(ListaCorreos, pHilos)
                        vError &= ErroresEnvio(ListaCorreos)
                    End If
                    MensajeProgreso = "ENVIANDO"
                End If
            Else
                Throw New Exception(miSQL.MSG_Error)
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(ex)
            vError &= "Error en factura #" & Id.ToString & ". " & ex.Message & ". " & MensajeProgreso
        End Try
        MensajeError = vError
        ' True only when no error text was gathered from any batch.
        Return MensajeError = ""
    End Function

    ''' <summary>
    ''' Relies on MailAddress rejecting malformed text with a FormatException; the caller skips
    ''' empty strings before calling.
    ''' </summary>
    Private Function EsMailValido(ByVal pEmail As String) As Boolean
        Try
            Dim maddress = New MailAddress(pEmail)
            Return True
        Catch ex As FormatException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the MensajeError that Send or ProcesarCorreo left on each mail of the batch.
    ''' </summary>
    Private Function ErroresEnvio(ByVal Correos As List(Of EmailToSend)) As String
        Dim vTexto As String = ""
        For Each vCorreo As EmailToSend In Correos
            If vCorreo.MensajeError <> "" Then vTexto &= "Error en consecutivo #" & vCorreo.Id.ToString & ". " & vCorreo.MensajeError & ". "
        Next
        Return vTexto
    End Function

    ''' <summary>
    ''' Send runs outside the lock, so SMTP traffic overlaps across workers, while the database
    ''' update for each result is serialized on bdProceso. ProcesarCorreo takes the same lock again,
    ''' which Monitor allows on the thread that already holds it.
    ''' </summary>
    Private Sub DispatchMails(ByVal Correos As List(Of EmailToSend), pHilos As Short)
        Dim opciones As New ParallelOptions
        opciones.MaxDegreeOfParallelism = pHilos
        Parallel.ForEach(Correos, opciones,
                         Sub(Mail As EmailToSend)
                             Dim vResultado As Boolean = Send(Mail)
                             SyncLock bdProceso
                                 Try
                                     ProcesarCorreo(vResultado, Mail)
                                 Catch ex As Exception
                                     ' If recording the outcome throws, the open transaction on
                                     ' the shared connection is rolled back before the next worker
                                     ' begins its own.
                                     _Transaccion.Conexion.RollBack()
                                 End Try
                             End SyncLock
                         End Sub)
    End Sub

    Private Sub ProcesarCorreo(ByVal pResultado As Boolean, ByVal pMail As EmailToSend)
        ' All workers share one connection and transaction, so only one thread at a time may begin
        ' and commit. The history insert and the queue delete share a transaction. The history
        ' insert rethrows its errors, so a failed insert skips the delete and counts a failed
        ' attempt instead.
        SyncLock bdProceso
            _Transaccion.Conexion.BeginTransaction()
            If pResultado Then
                Try
                    Insertar_Cola_Histo(pMail)
                    Borra_Cola_Actual(pMail)
                Catch ex As Exception
                    pMail.MensajeError = ex.Message
                    ' Reusing Actualizo_Cola_Actual keeps the row queued with the insert's error
                    ' text, so a later run retries it while it is under the attempt limit.
                    Actualizo_Cola_Actual(pMail)
                End Try
            Else
                ' A failed send leaves the row in the queue. Send has already put its reason in
                ' MensajeError, which is stored along with the raised attempt count.
                Actualizo_Cola_Actual(pMail)
            End If
            _Transaccion.Conexion.Commit()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Turns the invoice XML into the receipt HTML for the PDF. Each child of a Documento element
    ''' is one printed line: attribute 0 is the text, attribute 1 the alignment and attribute 2 the
    ''' text format, read by position, not by name.
    ''' </summary>
    Private Function XmlToHttp(ByRef pEmail As EmailToSend) As String
        Dim vRetorno As String = ""
        Dim vCodigoBarra As String = ""
        Dim vQR As String = ""

        Dim doc As New System.Xml.XmlDocument
        ' With no resolver, the parser does not load external DTDs or entities referenced by the
        ' queued XML.
        doc.XmlResolver = Nothing
        doc.LoadXml(pEmail.FacturaXML)

        vRetorno = "<!DOCTYPE html> <html lang='en'> <head>"
        vRetorno &= "<meta charset='utf-8'><meta http-equiv='X-UA-Compatible' content='IE=edge'><title>Factura</title><meta content='width=device-width, initial-scale=1, maximum-scale=1, user-scalable=no' name='viewport'>"
        vRetorno &= "<style type='text/css'>html, body{margin: 5px; width: 410px; font-family: courier, courier new, serif; line-height: 5px; font-size: 14px;padding: 10px;} img{display:block;margin:auto;}</style></head>"
        vRetorno &= "<body><div>"
        vRetorno &= "<img src='" + pEmail.Imagen_Logo + "' alt='imgFactura' width='220' height='135' />"
        vRetorno &= "</div></br><div>"
        Try
            Dim NodosDocumento = doc.GetElementsByTagName("Documento")
            Dim vTexto As String = ""

            For Each Documento As XmlNode In NodosDocumento
                For Each NodoDatos As XmlNode In Documento.ChildNodes
                    vTexto = NodoDatos.Attributes(0).Value
                    ' Blank lines become line breaks, so the receipt keeps its vertical spacing.
                    If vTexto.Trim() = "" Then
                        vRetorno &= "</br>"
                    ElseIf InStr(1, vTexto.Trim(), "LDQR:") > 0 Then 'Imagenes
                        vQR = Mid(vTexto.Trim(), 7)

                    ElseIf InStr(1, vTexto.Trim(), "LDCB:") > 0 Then 'Imagenes
                        vCodigoBarra = Mid(vTexto.Trim(), 7)
                    Else
                        ' Spaces become &nbsp; so the column layout of the fixed-width receipt
                        ' survives HTML's collapsing of whitespace.
                        vTexto = Replace(vTexto, " ", "&nbsp;", 1)
                        ' Normal and Encabezado both print bold and Cabezote prints plain; a line
                        ' with any other format value is dropped.
                        If NodoDatos.Attributes(2).Value = TFormatoTextoFactura.Normal Then
                            vRetorno &= "<p style='" & TextAlign(NodoDatos.Attributes(1).Value) & "'><strong>" & vTexto & "</strong></p>"
                        ElseIf NodoDatos.Attributes(2).Value = TFormatoTextoFactura.Encabezado Then
                            vRetorno &= "<p style='" & TextAlign(NodoDatos.Attributes(1).Value) & "'><strong>" & vTexto & "</strong></p>"
                        ElseIf NodoDatos.Attributes(2).Value = TFormatoTextoFactura.Cabezote Then
                            vRetorno &= "<p style='" & TextAlign(NodoDatos.Attributes(1).Value) & "'>" & vTexto & "</p>"
                        End If
                    End If

                Next
            Next
            Dim vStremImage As MemoryStream
            Dim vFileImagenCB As String = ""
            ' The images are written to files and referenced by their local path in the img tag.
            ' If saving fails, the path is empty and the img has no source.
            If vQR.Trim <> "" Then
                vStremImage = CrearQR(vQR.Trim)
                vFileImagenCB = Guardar_Imagen_QRyCB(vStremImage, "QR" & pEmail.Id)
                vRetorno &= "<img src='" & vFileImagenCB & "' alt='imgQR' width='220' height='135' />"
            End If

            If vCodigoBarra.Trim <> "" Then
                vStremImage = CrearCodigoBarra(vCodigoBarra.Trim)
                vFileImagenCB = Guardar_Imagen_QRyCB(vStremImage, "CB" & pEmail.Id)
                vRetorno &= "<img src='" & vFileImagenCB & "' alt='imgCB' width='220' height='135' />"
            End If

            vRetorno &= "<img src='" + pEmail.Imagen_Logo_Pie + "' alt='imgFactura' width='220' height='135' />"

            vRetorno &= "</div></body></html>"
        Catch ex As Exception
            ' Any error, such as a line node with fewer than three attributes, surfaces with this
            ' prefix and ends the whole run in ProcesaColaCorreo.
            Throw New Exception("Genera_HTML->" & ex.Message)
        End Try
        Return vRetorno
    End Function


    ''' <summary>
    ''' Left and centered map to their CSS values; any other value aligns right.
    ''' </summary>
    Private Function TextAlign(pAling As Integer) As String
        If pAling = TAlineacion.Izquierda Then
            Return "text-align: left;"
        ElseIf pAling = TAlineacion.Centrado Then
            Return "text-align: center;"
        Else
            Return "text-align: right;"
        End If
    End Function

    Private Function getXMLToPDF(pFactura As Integer, pTipo As TipoEmail) As String
        Dim vRetorno As String
        vRetorno = Genera_HTML(pTipo, pFactura)
        Return vRetorno
    End Function

    ''' <summary>
    ''' Returns the PDF stream and also adds it to the mail's attachments; Send disposes that stream
    ''' after a successful send.
    ''' </summary>
    Private Function CrearPDF(ByRef pEmail As EmailToSend, PTipoDocumento As String) As System.IO.MemoryStream
        Dim vLines As String
        vLines = XmlToHttp(pEmail)

        Dim vDocumento As String
        ' Returns and credit notes are attached as a return slip and everything else as an invoice
        ' slip; only the attachment's file name changes.
        If PTipoDocumento = TTipoDoc.Devolucion Or PTipoDocumento = TTipoDoc.Nota_Credito Then
            vDocumento = "Tiquete_Devolución"
        Else
            vDocumento = "Tiquete_Factura"
        End If

        Dim htmlToPdf = New NReco.PdfGenerator.HtmlToPdfConverter()
        htmlToPdf.License.SetLicenseKey(
           "YOUR_PDF_LICENSE_OWNER",
           "YOUR_PDF_LICENSE_KEY")

        htmlToPdf.Margins.Bottom = 1
        htmlToPdf.Margins.Top = 1
        htmlToPdf.Margins.Right = 1
        htmlToPdf.Margins.Left = 1
        htmlToPdf.Orientation = PageOrientation.Portrait
        htmlToPdf.Size = PageSize.Letter

        ' Converts the whole HTML page to PDF in one call, using the page size, orientation and
        ' margins set above.
        Dim pdfByte() As Byte = htmlToPdf.GeneratePdf(vLines)
        Dim pdfStream As New MemoryStream(pdfByte)
        Dim vAdjunto As New ArchivosStream(String.Format("{0}.pdf", vDocumento), ETipoContenido.PDF)


        Try
            vAdjunto.Archivo = pdfStream
            ' The null check lets the method produce a PDF without a mail object. An exception
            ' here is recorded only in MensajeProgreso.
            If Not pEmail Is Nothing Then pEmail.AdjuntoStream.Add(vAdjunto)
        Catch ex As Exception
            MensajeProgreso = "PDF" & ex.Message
        Finally
        End Try
        Return vAdjunto.Archivo
    End Function

    ''' <summary>
    ''' Produces a Code 39 barcode as JPEG bytes, with no check digit and no start/stop characters
    ''' shown, and with the code text printed under the bars.
    ''' </summary>
    Private Function CrearCodigoBarra(ByVal pTexto As String) As MemoryStream
        Dim vBarCode As New BarcodeProfessional
        BarcodeProfessional.LicenseOwner = "YOUR_BARCODE_LICENSE_OWNER"
        BarcodeProfessional.LicenseKey = "YOUR_BARCODE_LICENSE_KEY"
        With vBarCode
            .Symbology = Symbology.Code39
            .BarWidth = 0.0212
            .BarHeight = 0.635
            .GuardBar = True
            .GuardBarHeight = 0.365
            .QuietZoneWidth = 0.091
            .CodeAlignment = Alignment.BelowJustify
            .Text = ""
            .Code = pTexto
            .AddChecksum = False
            .DisplayLightMarginIndicator = False
            .DisplayStartStopChar = False
            .DisplayCode = True
            ' This later assignment replaces the BelowJustify set above, so the text ends up
            ' centered.
            .CodeAlignment = Alignment.BelowCenter
        End With
        Dim img = vBarCode.GetBarcodeImage(ImageFormat.Jpeg)
        Dim ms As New MemoryStream(img)
        Return ms
    End Function

    ''' <summary>
    ''' Uses error-correction level Q and 20 pixels per module, and saves the image as JPEG into the
    ''' returned stream.
    ''' </summary>
    Private Function CrearQR(pTexto As String) As MemoryStream
        Dim vCodigoQR As New QRCodeGenerator
        Dim vaux = vCodigoQR.CreateQrCode(pTexto, QRCodeGenerator.ECCLevel.Q)
        Dim ms As New MemoryStream()
        Using vGrafico As New QRCode(vaux)
            Using vImagen As Bitmap = vGrafico.GetGraphic(20)
                vImagen.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
            End Using
        End Using
        'Devuelvo el maco con la imagen
        Return ms
    End Function

    ''' <summary>
    ''' Returns the full path of the saved file, or an empty string if anything fails. Files live in
    ''' Imagen_QR beside the application and are named by prefix and queue Id, so an older file with
    ''' the same name is replaced first.
    ''' </summary>
    Private Function Guardar_Imagen_QRyCB(pStream As MemoryStream, pNombreArchivo As String) As String
        Dim vPathDLL As String = My.Application.Info.DirectoryPath
        Try
            If Not System.IO.Directory.Exists(vPathDLL & "\Imagen_QR") Then
                System.IO.Directory.CreateDirectory(vPathDLL & "\Imagen_QR")
            End If
            If System.IO.File.Exists(vPathDLL & "\Imagen_QR\" & pNombreArchivo) Then
                My.Computer.FileSystem.DeleteFile(vPathDLL & "\Imagen_QR\" & pNombreArchivo)
            End If
            Using img As System.Drawing.Image = System.Drawing.Image.FromStream(pStream)
                img.Save(vPathDLL & "\Imagen_QR\" & pNombreArchivo)
            End Using
            Return vPathDLL & "\Imagen_QR\" & pNombreArchivo
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Takes the Email_Html of the last row returned for the type, or an empty string when no row
    ''' matches. Query errors are rethrown with a GET_HTML prefix.
    ''' </summary>
    Private Function Get_HTML(pTipo As Integer) As String
        Dim vTexto As String = ""
        Dim vParam As Integer = 0
        Try
            Dim miSQL As New TQuery(Me._Transaccion.Conexion)
            miSQL.Selected(New TField("Email_Html"))
            miSQL.From(New TFrom("EsquemaEmailDetalle", True))
            miSQL.Where(New TField("Email_Tipo"), New TValue(pTipo))

            If miSQL.Open Then
                For Each Row As DataRow In miSQL.Data.Rows
                    vTexto = Row.Item("Email_Html")
                Next
            Else
                Throw New Exception(miSQL.MSG_Error)
            End If
        Catch ex As Exception
            Throw New Exception("GET_HTML->" & ex.Message)
        End Try
        Return vTexto
    End Function

    ''' <summary>
    ''' Joins the template fragments of one type in Email_Posicion order. It then fills their
    ''' placeholders through Replace_Parametros, using the parameter id from the last fragment row
    ''' and pId as the value for the stored queries.
    ''' </summary>
    Private Function Genera_HTML(pTipo As Integer, pId As Integer) As String
        Dim vTexto As String = ""
        Dim vParam As Integer = 0
        Try
            Dim miSQL As New TQuery(Me._Transaccion.Conexion)
            miSQL.Selected(New TField("B", "Email_Html"))
            miSQL.Selected(New TField("A", "Email_Parametros"))
            miSQL.From(New TFrom("EsquemaEmail", "A", True))
            miSQL.From(New TFrom("EsquemaEmailDetalle", "B", True))

            miSQL.Where(New TField("A", "Email_Tipo"), New TField("B", "Email_Tipo"))
            miSQL.Where(New TField("A", "Email_Tipo"), New TValue(pTipo))
            miSQL.OrdenBy(New TField("Email_Posicion"))
            If miSQL.Open Then
                For Each Row As DataRow In miSQL.Data.Rows
                    vTexto += Row.Item("Email_Html")
                    vParam = Row.Item("Email_Parametros")
                Next
            Else
                Throw New Exception(miSQL.MSG_Error)
            End If
        Catch ex As Exception
            Throw New Exception("Genera_HTML->" & ex.Message)
        End Try
        vTexto = Replace_Parametros(vParam, vTexto, pId)

        Return vTexto
    End Function

    Private Function Replace_Parametros(pTipo As String, pHTML As String, pId As Integer, Optional pValorReemplazo As String = "", Optional pHTMLRepite As String = "") As String
        Dim vTexto As String
        Try
            vTexto = ""
            Dim vParam() As String = pTipo.Split(";")
            For Each vItem As String In vParam
                Dim miSQL As New TQuery(Me._Transaccion.Conexion)
                miSQL.Selected(New TField("Email_Parametro_Query"))
                miSQL.From(New TFrom("EsquemaEmail_ParametroSQL", True))
                miSQL.Where(New TField("Email_Parametro_ID"), New TValue(vItem))
                If miSQL.Open Then
                    ' An id with no stored query is skipped without error.
                    If miSQL.Data.Rows.Count > 0 Then
                        Dim miSQL2 As New TQuery(Me._Transaccion.Conexion)
                        ' The stored statement, after the [@Variable] replacement, becomes the
                        ' only selected expression of miSQL2.
                        miSQL2.Selected(New TField(miSQL.Data.Rows(0).Item("Email_Parametro_Query").ToString.Replace("[@Variable]", pId.ToString)))
                        If miSQL2.Open Then
                            For Each Row As DataRow In miSQL2.Data.Rows
                                ' Replace substitutes every occurrence, so in this mode the
                                ' placeholders are usually gone after the first result row, and
                                ' later rows find nothing left to replace.
                                If pValorReemplazo = "" Then
                                    pHTML = Replace_Valores(pTipo, pHTML, Row, pId)
                                Else
                                    vTexto &= Replace_Valores(pTipo, pHTMLRepite, Row, pId)
                                End If
                            Next
                        Else
                            Throw New Exception(miSQL2.MSG_Error)
                        End If
                        If pValorReemplazo <> "" Then
                            pHTML = pHTML.Replace(pValorReemplazo, vTexto)
                        End If
                    End If
                Else
                    Throw New Exception(miSQL.MSG_Error)
                End If
            Next
        Catch ex As Exception
            Throw New Exception("Replace_Parametros->" & ex.Message)
        End Try
        Return pHTML
    End Function

    ''' <summary>
    ''' Loads every parameter defined for id pTipo and substitutes those whose name occurs in pHTML.
    ''' A parameter with Email_Parametro_Detalle above zero is a nested repeating section, handled
    ''' by Replace_Parametros with the detail id, the parameter name as placeholder and
    ''' Email_Parametro_Valor as the template to repeat. Otherwise, Email_Parametro_Valor names the
    ''' column of pData whose value replaces the placeholder, with a few names handled specially.
    ''' </summary>
    Private Function Replace_Valores(pTipo As Integer, pHTML As String, pData As DataRow, pId As Integer) As String
        Try
            Dim miSQL As New TQuery(Me._Transaccion.Conexion)
            miSQL.Selected(New TField("A", "Email_Parametro_Nombre"))
            miSQL.Selected(New TField("A", "Email_Parametro_Detalle"))
            miSQL.Selected(New TField("A", "Email_Parametro_Valor"))
            miSQL.From(New TFrom("EsquemaEmail_Parametro", "A", True))
            miSQL.Where(New TField("A", "Email_Parametro_ID"), New TValue(pTipo))
            If miSQL.Open Then
                For Each Row As DataRow In miSQL.Data.Rows
                    If pHTML.Contains(Row.Item("Email_Parametro_Nombre")) Then
                        If Row.Item("Email_Parametro_Detalle") > 0 Then
                            pHTML = Replace_Parametros(Row.Item("Email_Parametro_Detalle"), pHTML, pId, Row.Item("Email_Parametro_Nombre"), Row.Item("Email_Parametro_Valor"))
                        Else
                            Select Case Row.Item("Email_Parametro_Nombre")
                                Case "[ImagenQR]"
                                    ' The QR encodes the configured value text itself, not a
                                    ' column of pData, and is embedded inline as a base64 JPEG
                                    ' data URI.
                                    Dim vStreamQR As MemoryStream = CrearQR(Row.Item("Email_Parametro_Valor"))
                                    pHTML = pHTML.Replace("[ImagenQR]", " " & String.Format("data:image/jpeg;base64,{0}", Convert.ToBase64String(vStreamQR.ToArray())))
                                Case "[Codigo_Interno]"
                                    pHTML = pHTML.Replace(Row.Item("Email_Parametro_Nombre"), "")

                                Case "[Emisor_NumTelefono]"
                                    ' The column value is parsed as a number and split with a
                                    ' hyphen. All digits beyond the last four go into the first
                                    ' group, so 22223333 becomes "2222-3333".
                                    pHTML = pHTML.Replace(Row.Item("Email_Parametro_Nombre"), String.Format("{0:###-####}", Long.Parse(RetornaValor(pData, Row.Item("Email_Parametro_Valor")))))
                                Case "[Moneda]"
                                    Dim vSimbolo As Object = RetornaValor(pData, Row.Item("Email_Parametro_Valor"))
                                    ' The currency code replaces [Moneda] and also picks the
                                    ' symbol for [Moneda_Simbolo]: "CRC" gives "₡" and any other
                                    ' code gives "$".
                                    pHTML = pHTML.Replace(Row.Item("Email_Parametro_Nombre"), vSimbolo).Replace("[Moneda_Simbolo]", IIf(vSimbolo.Equals("CRC"), "₡", "$"))
                                Case Else
                                    pHTML = pHTML.Replace(Row.Item("Email_Parametro_Nombre"), RetornaValor(pData, Row.Item("Email_Parametro_Valor")))
                            End Select
                        End If

                    End If
                Next
            Else
                Throw New Exception(miSQL.MSG_Error)
            End If
        Catch ex As Exception
            Throw New Exception("Replace_Valores->" & ex.Message)
        End Try
        Return pHTML
    End Function

    ''' <summary>
    ''' Decimal values get two decimals and group separators under the current culture, so 1234.5
    ''' becomes "1,234.50". Dates use day/month/year with a 12-hour time.
    ''' </summary>
    Private Function RetornaValor(pData As DataRow, pCampo As String) As String
        Dim vRetorno As String = ""
        Try
            Select Case pData.Item(pCampo).GetType.ToString
                Case GetType(Decimal).ToString
                    vRetorno = Format(pData.Item(pCampo), "#,##0.00")
                Case GetType(DateTime).ToString
                    vRetorno = Format(pData.Item(pCampo), "dd/MM/yyyy hh:mm tt")
                Case Else
                    vRetorno = pData.Item(pCampo)
            End Select
        Catch ex As Exception
            vRetorno = pCampo
        End Try
        Return vRetorno
    End Function

    ''' <summary>
    ''' Copies the queue row to the history table and stamps Cola_Fecha_Procesado through TGetDate.
    ''' Errors are logged and rethrown, so ProcesarCorreo keeps the row queued.
    ''' </summary>
    Private Sub Insertar_Cola_Histo(ByVal pRow As EmailToSend)
        Try
            Dim miSQL As New TInsert(Me._Transaccion.Conexion)
            miSQL.Table = "PV_Cola_Envio_Correo_Histo"

            miSQL.Into("Emp_Id", New TValue(pRow.pEmp_Id))
            miSQL.Into("TipoDoc_Id", New TValue(pRow.pTipoDoc_Id))
            miSQL.Into("Suc_Id", New TValue(pRow.pSuc_Id))
            miSQL.Into("Caja_Id", New TValue(pRow.pCaja_Id))
            miSQL.Into("Factura_Id", New TValue(pRow.pFactura_Id))
            miSQL.Into("Cola_Monto", New TValue(pRow.pCola_Monto))
            miSQL.Into("Cola_Fecha", New TValue(pRow.Fecha))
            miSQL.Into("Cola_Ultimo_Envio", New TValue(pRow.FechaUltimoEnvio))
            miSQL.Into("Cola_Fecha_Procesado", New TGetDate)
            miSQL.Into("Cola_Correo", New TValue(pRow.Correo_Origen))
            miSQL.Into("FacturaTipo_ID", New TValue(pRow.pFactura_Tipo))
            miSQL.Into("Cola_Telefono", New TValue(pRow.pTelefono))
            If Not miSQL.Execute Then
                Throw New Exception(miSQL.MSG_Error)
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Raises Cola_Intento by one inside the database expression, not from the loaded value, and
    ''' stores the error text and the time of this attempt. Errors are logged, not rethrown.
    ''' </summary>
    Private Sub Actualizo_Cola_Actual(ByVal pRow As EmailToSend)
        Try
            Dim miSQL As New TUpdate(Me._Transaccion.Conexion)
            miSQL.Table = "PV_Cola_Envio_Correo"
            miSQL.SetValue("Cola_Intento", New TExpOperation(New TField("Cola_Intento"), OperacionExp.Suma, New TValue(1)))
            miSQL.SetValue("Cola_MSG_Error", New TValue(pRow.MensajeError))
            miSQL.SetValue("Cola_Ultimo_Envio", New TGetDate)
            miSQL.Where(New TField("Consecutivo"), New TValue(pRow.Id))
            If Not miSQL.Execute Then
                Throw New Exception(miSQL.MSG_Error)
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the sent row from the queue. Errors are only logged, so ProcesarCorreo still commits
    ''' the history insert.
    ''' </summary>
    Private Sub Borra_Cola_Actual(ByVal pRow As EmailToSend)
        Try
            Dim miSQL As New TDelete(Me._Transaccion.Conexion)
            miSQL.Where(New TField("Consecutivo"), New TValue(pRow.Id))
            miSQL.Table = "PV_Cola_Envio_Correo"
            If Not miSQL.Execute Then
                Throw New Exception(miSQL.MSG_Error)
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the SMTP client sends the mail without throwing, and leaves the reason in
    ''' MensajeError otherwise. The settings and recipient are checked first, so a missing server,
    ''' user or recipient never opens a connection.
    ''' </summary>
    Private Function Send(ByVal pMail As EmailToSend) As Boolean
        Dim vResultado = True
        ' Cleared first so the text loaded from Cola_MSG_Error does not carry into ErroresEnvio
        ' after a successful send.
        pMail.MensajeError = ""
        If pMail.Correo_Servidor = "" Then
            pMail.MensajeError = "El servidor de correo no esta definido."
            vResultado = False
        ElseIf pMail.Correo_Remitente = "" Then
            pMail.MensajeError = "El usuario de correo no esta definido."
            vResultado = False
        ElseIf pMail.Correo_Origen = "" Then
            pMail.MensajeError = "Sin correo destinatario"
            vResultado = False
        End If

        If vResultado Then
            Using msgCorreo As New System.Net.Mail.MailMessage()
                Try
                    msgCorreo.From = New MailAddress(pMail.Correo_Remitente)

                    Dim correos() As String = pMail.Correo_Origen.Split(";")

                    For Each correo As String In correos
                        ' Empty entries, such as the one a trailing semicolon leaves, are skipped
                        ' here.
                        If Not String.IsNullOrEmpty(correo) Then 'Validar correos vacio
                            msgCorreo.[To].Add(correo)
                        End If
                    Next

                    ' Copies come from Correo_Copia split on ";" if it holds one, else on ",";
                    ' ProcesaColaCorreo sets Correo_Copia to empty, so queue mails get no copies.
                    If pMail.ConCopia Then
                        If pMail.Correo_Copia.Trim <> String.Empty Then
                            Dim multi As Char = IIf(pMail.Correo_Copia.IndexOf(";") >= 0, ";", IIf(pMail.Correo_Copia.IndexOf(",") >= 0, ",", ""))
                            Dim correosBCC As String() = pMail.Correo_Copia.Split(multi)
                            For Each correoBCC As String In correosBCC
                                msgCorreo.CC.Add(correoBCC)
                            Next
                        End If
                    End If

                    'Apply subject
                    msgCorreo.Subject = pMail.Subject

                    'True if the message is in html
                    msgCorreo.IsBodyHtml = True

                    'Gets the body of the message
                    msgCorreo.Body = pMail.Cuerpo
                    msgCorreo.Priority = MailPriority.Normal

                    'Agrega los archivos (Factura electronica)
                    For Each archivo As String In pMail.Adjunto
                        ' These are file-path attachments. ProcesaColaCorreo leaves this list
                        ' empty, and the PDF arrives through AdjuntoStream.
                        msgCorreo.Attachments.Add(New Attachment(archivo))
                    Next
                    For Each archivo As ArchivosStream In pMail.AdjuntoStream
                        ' Each in-memory file is attached with its stream and content type, named
                        ' from Nombre, so the receiver sees for example Tiquete_Factura.pdf.
                        msgCorreo.Attachments.Add(New Attachment(archivo.Archivo, archivo.ContentType) With {.Name = archivo.Nombre})
                    Next

                    ' Realiza el envio del correo

                    Using smtpObj As New SmtpClient With {
                            .Host = pMail.Correo_Servidor,
                            .Port = pMail.Correo_Puerto,
                            .EnableSsl = pMail.Correo_SSL,
                            .Credentials = New System.Net.NetworkCredential(pMail.Correo_Remitente, pMail.Correo_Password)
                        }
                        smtpObj.Send(msgCorreo)
                    End Using
                    ' The PDF streams are released only after a successful send.
                    For Each archivo As ArchivosStream In pMail.AdjuntoStream
                        archivo.Archivo.Dispose()
                    Next
                    vResultado = True

                Catch ex As Exception
                    msgCorreo.Dispose()
                    ' The SMTP exception text is kept in the message, which ProcesarCorreo stores
                    ' in Cola_MSG_Error.
                    pMail.MensajeError = "Problemas al enviar el correo, favor validar los parámetros de envío de correo" & "" & " (" & ex.Message & ")"
                    vResultado = False
                End Try
            End Using
        End If
        Return vResultado
    End Function
End Class
