' Drains the WhatsApp invoice send queue. ProcesaColaWhatsApp reads up to N pending rows of
' FacturaTipo 2 that have fewer than three attempts. For each row, Crear_Enviar_PDF_WA renders the
' stored receipt XML to HTML through XmlToHttp, converts it to a PDF file in a public folder, and
' passes that file's URL to Enviar_Factura_WA, which calls the WhatsApp API. Every outcome goes to
' ProcesarWA, which, under a lock and in one transaction, either moves the row into the history
' table or raises its attempt counter and stores the error text. The history table also counts
' earlier sends, so repeat sends get a "COPIA-n" document id.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Public Class TEnvioWhatsApp : Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "VARIABLES"

    ''' <summary>
    ''' Holds the text returned by the last ProcesaColaWhatsApp run; empty means the run finished
    ''' without an exception escaping.
    ''' </summary>
    Public MensajeError As String = ""

    ''' <summary>
    ''' Consecutivo of the queue row being read, kept so an exception anywhere in the loop is
    ''' reported against that invoice.
    ''' </summary>
    Private Id As Long = 0
    ''' <summary>
    ''' Lock object for ProcesarWA, so one row's begin-transaction/commit pair on the shared
    ''' connection never overlaps another call through this instance.
    ''' </summary>
    Private bdProceso As New Object

    ''' <summary>
    ''' Progress or failure detail appended to the error text: set to "ENVIANDO" after the loop and
    ''' to "PDF" plus the converter message when PDF creation fails.
    ''' </summary>
    Dim MensajeProgreso As String = ""

    ''' <summary>
    ''' Rows whose Cola_Intento has reached this value are no longer selected. Failures raise it
    ''' 0→1→2→3, so a row is tried at most three times.
    ''' </summary>
    Const NumMaxIntentos = 3

    ''' <summary>
    ''' Replaced with a new API client, built from the company's URL and token, on each send.
    ''' </summary>
    Private _TEnvioFacturaWA As InterfazAPI.WhatsApp.Proceso.TEnvioFacturaWA

#End Region

#Region "CONSTRUCTOR"

    ''' <summary>
    ''' The connection is handed to the base class, whose _Transaccion connection is used by every
    ''' query, insert, update and delete here.
    ''' </summary>
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)


    End Sub

#End Region

#Region "CONST"


#End Region

#Region "Procesa la cola de envio de factura"

    ''' <summary>
    ''' Reads up to pCantidadSimultanea queue rows and sends them one by one. Returns True only when
    ''' no exception escaped; per-row send failures are recorded in the queue table, not in the
    ''' return value. pImagenes_URL is the public base for both logo images and generated PDFs.
    ''' </summary>
    Public Function ProcesaColaWhatsApp(pCantidadSimultanea As Integer, pHilos As Integer, pImagenes_URL As String) As Boolean

        Dim respuesta As String = ""
        Dim CantidadHistorico As Integer = CInt(pCantidadSimultanea / pHilos)
        Dim CantidadcopiasFac As Integer = 0
        Dim ParamGeneral As WELVAVEX.Parametros.TParametrosGeneral

        Try

            ' The general parameters decide which logo source the query joins; without them
            ' nothing is read.
            ParamGeneral = New WELVAVEX.Parametros.TParametrosGeneral(Me._Transaccion.Conexion)

            If Not ParamGeneral.Load Then
                MensajeError = "No existen parámetros definidos para enviar correo"
                Return False
            End If

            ' Two alternative join sets reuse aliases B and C; only one set is added to the query,
            ' chosen below by Utiliza_Marcas_Comerciales.
            Dim JoinSucursal As New WELVAVEX.AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Inner, "Sucursal", "B", True)
            JoinSucursal.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            JoinSucursal.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))

            Dim JoinCadena As New WELVAVEX.AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Inner, "Cadena", "C", True)
            JoinCadena.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            JoinCadena.Where(New TField("B", "Cadena_Id"), OperadoresFiltros.Igual, New TField("C", "Cadena_Id"))

            ' Only the branch's principal commercial brand is joined, so each queue row yields a
            ' single logo.
            Dim JoinSucursalMarcas As New WELVAVEX.AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Inner, "Marca_Comercial_x_Sucursal", "B", True)
            JoinSucursalMarcas.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            JoinSucursalMarcas.Where(New TField("B", "Marca_Principal"), OperadoresFiltros.Igual, New TValue(True))

            Dim JoinMarcas As New WELVAVEX.AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Inner, "Marca_Comercial", "C", True)
            JoinMarcas.Where(New TField("B", "Marca_Comercial_Id"), OperadoresFiltros.Igual, New TField("C", "Marca_Comercial_Id"))

            Dim Query As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

            ' The TOP clause rides in the first selected field's alias text to limit the batch;
            ' for example, 20 gives "top 20 A.Consecutivo".
            Query.Selected(New TField("top " + pCantidadSimultanea.ToString + " A", "Consecutivo"))
            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "TipoDoc_Id"))
            Query.Selected(New TField("A", "Suc_Id"))
            Query.Selected(New TField("A", "Caja_Id"))
            Query.Selected(New TField("A", "Factura_Id"))
            Query.Selected(New TField("A", "Cola_Monto"))
            Query.Selected(New TField("A", "Cola_Detalle"))
            Query.Selected(New TField("A", "Cola_Fecha"))
            Query.Selected(New TField("A", "Cola_Ultimo_Envio"))
            Query.Selected(New TField("A", "Cola_Correo"))
            Query.Selected(New TField("A", "Cola_Intento"))
            Query.Selected(New TField("A", "Cola_MSG_Error"))
            Query.Selected(New TField("A", "FacturaTipo_Id"))
            Query.Selected(New TField("A", "Cola_Telefono"))
            Query.From(New TFrom("PV_Cola_Envio_Correo", "A", True))

            If ParamGeneral.Param.Utiliza_Marcas_Comerciales Then
                Query.Selected(New TField("C", "Marca_Logo_Path", "Imagen_Logo"))
                Query.From(JoinSucursalMarcas)
                Query.From(JoinMarcas)
            Else
                Query.Selected(New TField("C", "Cadena_Imagen_Logo_Path", "Imagen_Logo"))
                Query.From(JoinSucursal)
                Query.From(JoinCadena)
            End If

            ' Only rows still under the attempt limit and of FacturaTipo 2 are taken, oldest
            ' Consecutivo first.
            Query.Where(New TField("A", "Cola_Intento"), OperadoresFiltros.Menor, New TValue(NumMaxIntentos))
            Query.Where(New TField("A", "FacturaTipo_id"), OperadoresFiltros.Igual, New TValue(2))
            Query.OrdenBy(New TField("Consecutivo"))

            If Query.Open Then

                Dim ListaTMails As New List(Of EmailToSend)

                If Query.Data.Rows.Count > 0 Then

                    ' Each row is copied into an EmailToSend that carries the keys later used for
                    ' the history insert, the attempt update and the delete.
                    For Each FilaTmp As DataRow In Query.Data.Rows
                        Dim FilaEmail As New EmailToSend

                        MensajeError = ""

                        FilaEmail.Id = CLng(FilaTmp("Consecutivo"))
                        ' Kept on the instance so the catch block can name the invoice that was in
                        ' progress.
                        Me.Id = FilaEmail.Id
                        FilaEmail.pEmp_Id = CShort(FilaTmp("Emp_Id"))
                        FilaEmail.pTipoDoc_Id = CShort(FilaTmp("TipoDoc_Id"))
                        FilaEmail.pSuc_Id = CShort(FilaTmp("Suc_Id"))
                        FilaEmail.pCaja_Id = CShort(FilaTmp("Caja_Id"))
                        FilaEmail.pFactura_Id = CInt(FilaTmp("Factura_Id"))
                        FilaEmail.pCola_Monto = CDbl(FilaTmp("Cola_Monto"))
                        FilaEmail.Fecha = CDate(FilaTmp("Cola_Fecha"))
                        FilaEmail.FechaUltimoEnvio = CDate(FilaTmp("Cola_Ultimo_Envio"))
                        FilaEmail.Correo_Origen = CStr(FilaTmp("Cola_Correo"))
                        FilaEmail.MensajeError = CStr(FilaTmp("Cola_MSG_Error"))
                        FilaEmail.pFactura_Tipo = CShort(FilaTmp("FacturaTipo_Id"))
                        FilaEmail.Correo_Copia = ""
                        FilaEmail.TipoCuerpo = TipoEmail.CuerpoFacturaElectronica
                        FilaEmail.TipoSubject = TipoEmail.SubjectFacturaElectronica
                        FilaEmail.FacturaXML = CStr(FilaTmp("Cola_Detalle"))
                        FilaEmail.pTelefono = CStr(FilaTmp("Cola_Telefono"))

                        If ParamGeneral.Param.Utiliza_Marcas_Comerciales Then
                            ' The logo folder follows the same switch as the joins: brand logos or
                            ' chain logos.
                            FilaEmail.Imagen_Logo = pImagenes_URL + "/Archivos/Imagenes/MarcasComerciales/" + FilaTmp("Imagen_Logo")
                        Else
                            FilaEmail.Imagen_Logo = pImagenes_URL + "/Archivos/Imagenes/Logos/" + FilaTmp("Imagen_Logo")
                        End If

                        If Not String.IsNullOrEmpty(MensajeError) Then
                            Actualizo_Cola_Actual(FilaEmail, FilaEmail.MensajeError)
                        Else

                            ' Number of earlier successful sends of this document, read from the
                            ' history table.
                            CantidadcopiasFac = Cantidad_Envios(FilaEmail)

                            If CantidadcopiasFac > 0 Then
                                ' Repeat send: the document id gets a "COPIA-n-" prefix, so the
                                ' PDF file name differs from earlier ones. TipoDoc 1, Emp 1, Suc
                                ' 2, Caja 3, Factura 45 with two history rows gives
                                ' "COPIA-2-FAC-1-1-2-3-45". TipoDoc 1 or 4 is labelled FAC, any
                                ' other DEV.
                                Crear_Enviar_PDF_WA(FilaEmail, CStr(FilaEmail.pTipoDoc_Id),
                                                    CStr(FilaEmail.pSuc_Id) + "-" + CStr(FilaEmail.pCaja_Id) + "-" + CStr(FilaEmail.pFactura_Id),
                                                    FilaEmail.pEmp_Id, CStr(IIf(((FilaTmp("TipoDoc_Id") = 1) Or (FilaTmp("TipoDoc_Id") = 4)), "COPIA-" + CantidadcopiasFac.ToString + "-FAC", "COPIA-" + CantidadcopiasFac.ToString + "-DEV") & "-" & FilaTmp("TipoDoc_Id") & "-" & FilaTmp("Emp_Id") & "-" & FilaTmp("Suc_Id") & "-" & FilaTmp("Caja_Id") & "-" & FilaTmp("Factura_Id")), pImagenes_URL,
                                                    CStr(FilaTmp("Cola_Telefono")))
                            Else
                                ' First send: the same id without the prefix, for example
                                ' "FAC-1-1-2-3-45"; for TipoDoc 2 it would start with "DEV".
                                Crear_Enviar_PDF_WA(FilaEmail, CStr(FilaEmail.pTipoDoc_Id),
                                                    CStr(FilaEmail.pSuc_Id) + "-" + CStr(FilaEmail.pCaja_Id) + "-" + CStr(FilaEmail.pFactura_Id),
                                                    FilaEmail.pEmp_Id, CStr(IIf(((FilaTmp("TipoDoc_Id") = 1) Or (FilaTmp("TipoDoc_Id") = 4)), "FAC", "DEV") & "-" & FilaTmp("TipoDoc_Id") & "-" & FilaTmp("Emp_Id") & "-" & FilaTmp("Suc_Id") & "-" & FilaTmp("Caja_Id") & "-" & FilaTmp("Factura_Id")), pImagenes_URL,
                                                    CStr(FilaTmp("Cola_Telefono")))
                            End If


                        End If

                    Next

                    MensajeProgreso = "ENVIANDO"

                End If
            Else
                ' A failed read is raised so it is logged and reported through the catch below.
                Throw New Exception(Query.MSG_Error)
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(ex)
            ' Message format is "Error en factura #<Id>. <exception>. <progress>", where Id is the
            ' last row read.
            respuesta = respuesta + "Error en factura #" + Me.Id.ToString + ". " + ex.Message + ". " + MensajeProgreso
        End Try

        Me.MensajeError = respuesta

        ' True only when respuesta stayed empty, meaning no exception reached the catch.
        Return (Me.MensajeError = "")

    End Function

    ''' <summary>
    ''' Final step for each queue row. On success it inserts into history and then deletes the queue
    ''' row; on failure it increments Cola_Intento and stores the error. Both paths run in one
    ''' transaction under the instance lock.
    ''' </summary>
    Private Sub ProcesarWA(pResultado As Boolean, pMail As EmailToSend, pMensaje_Error As String)

        SyncLock Me.bdProceso
            Me._Transaccion.Conexion.BeginTransaction()

            If pResultado Then
                'transfiere a histórico
                Try
                    ' The insert runs before the delete so a row is never removed without its
                    ' history copy. Insertar_Cola_Histo rethrows, which sends control to the
                    ' attempt update instead.
                    Me.Insertar_Cola_Histo(pMail)
                    Me.Borra_Cola_Actual(pMail)
                Catch ex As Exception
                    Me.Actualizo_Cola_Actual(pMail, ex.Message)
                End Try
            Else
                'Actualizar intento
                Me.Actualizo_Cola_Actual(pMail, pMensaje_Error)
            End If

            ' Commit runs on every path, because the update and delete helpers log their own
            ' errors rather than throw.
            Me._Transaccion.Conexion.Commit()
        End SyncLock

    End Sub

    ''' <summary>
    ''' Turns the receipt XML stored in the queue row into a fixed-width HTML page: header logo, one
    ''' paragraph per line node, footer logo. Malformed XML fails in LoadXml before the Try; errors
    ''' inside the loop are rethrown prefixed with "Genera_HTML-&gt;".
    ''' </summary>
    Private Function XmlToHttp(ByRef pEmail As EmailToSend) As String

        Dim s As String = ""
        Dim xml As New System.Xml.XmlDocument
        xml.LoadXml(pEmail.FacturaXML)

        s = "<!DOCTYPE html> <html lang='en'> <head>"
        s = s + "<meta charset='utf-8'><meta http-equiv='X-UA-Compatible' content='IE=edge'><title>Factura</title><meta content='width=device-width, initial-scale=1, maximum-scale=1, user-scalable=no' name='viewport'>"
        ' A 410px width with a monospaced font keeps the receipt columns aligned in the PDF.
        s = s + "<style type='text/css'>html, body{margin: 5px; width: 410px; font-family: courier, courier new, serif; line-height: 5px; font-size: 14px;padding: 10px;} img{display:block;margin:auto;}</style></head>"
        s = s + "<body><div>"
        s = s + "<img src='" + pEmail.Imagen_Logo + "' alt='imgFactura' width='220' height='135' />"
        s = s + "</div></br><div>"

        Try

            Dim NodosDocumento As System.Xml.XmlNodeList = xml.GetElementsByTagName("Documento")
            Dim _Descripcion As String = ""

            ' Each child of each Documento element is one receipt line, read by attribute
            ' position: 0 is the text, 1 the alignment, 2 the format. A non-blank line with fewer
            ' than three attributes raises an exception.
            For Each Documento As System.Xml.XmlNode In NodosDocumento
                For Each NodoDatos As System.Xml.XmlNode In Documento.ChildNodes

                    _Descripcion = NodoDatos.Attributes.Item(0).Value

                    ' Blank text becomes a line break, keeping the receipt's vertical spacing.
                    If _Descripcion.Trim = "" Then
                        s = s + "</br>"
                    Else
                        ' Spaces become &nbsp; so the fixed-width column layout of the receipt
                        ' survives HTML whitespace collapsing.
                        _Descripcion = Replace(_Descripcion, " ", "&nbsp;")

                        ' Normal and Encabezado both render bold, Cabezote renders plain, and any
                        ' other format value drops the line.
                        If NodoDatos.Attributes.Item(2).Value = TFormatoTextoFactura.Normal Then
                            'Formato normal
                            s = s + "<p style='" + TextAlign(NodoDatos.Attributes.Item(1).Value) + "'>" + "<strong>" + _Descripcion + "</strong>" + "</p>"
                        ElseIf NodoDatos.Attributes.Item(2).Value = TFormatoTextoFactura.Encabezado Then
                            'Negrita
                            s = s + "<p style='" + TextAlign(NodoDatos.Attributes.Item(1).Value) + "'><strong>" + _Descripcion + "</strong></p>"
                        ElseIf NodoDatos.Attributes.Item(2).Value = TFormatoTextoFactura.Cabezote Then
                            'Normal
                            s = s + "<p style='" + TextAlign(NodoDatos.Attributes.Item(1).Value) + "'>" + _Descripcion + "</p>"
                        End If
                    End If

                Next
            Next

            ' The footer image uses Imagen_Logo_Pie; ProcesaColaWhatsApp assigns only Imagen_Logo.
            s = s + "<img src='" + pEmail.Imagen_Logo_Pie + "' alt='imgFactura' width='220' height='135' />"

            s = s + "</div></body></html>"

        Catch ex As Exception
            Throw New Exception("Genera_HTML->" + ex.Message)

        End Try

        Return s

    End Function

    ''' <summary>
    ''' Maps the alignment code: Izquierda to left, Centrado to center, any other value to right.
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


    ''' <summary>
    ''' Builds the PDF for one row and sends it, returning the PDF stream or Nothing. Each early
    ''' Return Nothing is preceded by a ProcesarWA failure call, so the row's attempt count rises
    ''' before leaving. pRuta_Envio_Factura is the public base URL the PDF is published under.
    ''' </summary>
    Private Function Crear_Enviar_PDF_WA(ByRef pEmail As EmailToSend, PTipoDocumento As String, pFactura_Id_Completo As String, pEmp_Id As Short, pDocumento_Id As String, pRuta_Envio_Factura As String, pNumero_Telefono As String) As IO.MemoryStream

        ' A rendering or PDF generation error records a failed attempt for this row.
        Dim _Html As String = ""
        Try
            _Html = Me.XmlToHttp(pEmail)
        Catch ex As Exception
            Me.ProcesarWA(False, pEmail, ex.Message)
            Return Nothing
        End Try
        Dim _Nombre_Archivo As String

        ' Returns and credit notes get a different attachment name.
        If PTipoDocumento = WELVAVEX.AccesoTablas.TTipoDoc.Devolucion Or PTipoDocumento = WELVAVEX.AccesoTablas.TTipoDoc.Nota_Credito Then
            _Nombre_Archivo = "Tiquete_Devolución"
        Else
            _Nombre_Archivo = "Tiquete_Factura"
        End If

        Dim WApdfConverter As New NReco.PdfGenerator.HtmlToPdfConverter
        WApdfConverter.License.SetLicenseKey(
            "LICENSE_OWNER",
            "LICENSE_KEY")

        WApdfConverter.Margins.Bottom = 1
        WApdfConverter.Margins.Top = 1
        WApdfConverter.Margins.Right = 1
        WApdfConverter.Margins.Left = 1
        WApdfConverter.Orientation = NReco.PdfGenerator.PageOrientation.Portrait
        WApdfConverter.Size = NReco.PdfGenerator.PageSize.Letter

        ' The PDF is written under the application folder and published at the same relative path
        ' under pRuta_Envio_Factura. The API receives only the public URL.
        Dim _Ruta_Archivo As String = My.Application.Info.DirectoryPath + "/" + "Facturas_WA/" + pDocumento_Id + ".pdf"
        Dim _Ruta_Archivo_Web As String = pRuta_Envio_Factura + "/Archivos/" + "Facturas_WA/" + pDocumento_Id + ".pdf"

        Dim TParamEmpresa As WELVAVEX.AccesoTablas.TRegParamEmpresa = Nothing
        Dim Manager As Welvavex.Parametros.TParametrosEmpresa = New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)

        ' If Load fails, a failed attempt is recorded for this row and nothing is sent.
        If Manager.Load(pEmp_Id) Then
            TParamEmpresa = Manager.Param
        Else
            Me.ProcesarWA(False, pEmail, "Error: No existen parámetros definidos para la empresa.")
            Return Nothing
        End If

        ' The URL template's placeholders are filled from the company parameters before the fields
        ' are validated.
        Dim _URL_WA As String = TParamEmpresa.URL_WA
        _URL_WA = _URL_WA.Replace("{{wolkvox_server}}", TParamEmpresa.WV_Server_WA)
        _URL_WA = _URL_WA.Replace("{{type_campaign}}", TParamEmpresa.Tipo_Campana_WA)
        _URL_WA = _URL_WA.Replace("{{campaign_id}}", TParamEmpresa.Id_Campana_WA)

        'Validar parametros whatsApp
        If TParamEmpresa.WV_Server_WA.Trim = "" Then
            Me.ProcesarWA(False, pEmail, "Error: Parametrice el campo 'Wolkvox Server', en la Interfaz WhatsApp.")
            Return Nothing
        End If

        If TParamEmpresa.Tipo_Campana_WA.Trim = "" Then
            Me.ProcesarWA(False, pEmail, "Error: Parametrice el campo 'Tipo Campaña', en la Interfaz WhatsApp.")
            Return Nothing
        End If

        If TParamEmpresa.Id_Campana_WA.Trim = "" Then
            Me.ProcesarWA(False, pEmail, "Error: Parametrice el campo 'Id Campaña', en la Interfaz WhatsApp.")
            Return Nothing
        End If

        If TParamEmpresa.URL_WA.Trim = "" Then
            Me.ProcesarWA(False, pEmail, "Error: Parametrice el campo 'URL', en la Interfaz WhatsApp.")
            Return Nothing
        End If

        If TParamEmpresa.Token_WA.Trim = "" Then
            Me.ProcesarWA(False, pEmail, "Error: Parametrice el campo 'Token', en la Interfaz WhatsApp.")
            Return Nothing
        End If

        ' This is the attachment name only; the saved file is named by the document id.
        Dim arch As New ArchivosStream(String.Format("{0}.pdf", _Nombre_Archivo), ETipoContenido.PDF)
        Try
            Dim Contenido_PDF As New IO.MemoryStream(WApdfConverter.GeneratePdf(_Html))

            ' An existing file with the same document id is kept, not overwritten; the COPIA-n
            ' prefix keeps repeat sends from reusing an earlier file.
            If Not My.Computer.FileSystem.FileExists(_Ruta_Archivo) Then
                arch.Archivo = Contenido_PDF
                Using PdfFile As New IO.FileStream(_Ruta_Archivo, IO.FileMode.CreateNew)

                    arch.Archivo.CopyTo(PdfFile)
                    PdfFile.Close()
                End Using

            End If

            ' The document id is passed as both customer id and customer name.
            Me.Enviar_Factura_WA(_URL_WA, TParamEmpresa.Token_WA, pDocumento_Id, pDocumento_Id,
                                 _Ruta_Archivo_Web, pNumero_Telefono, pEmail)

        Catch ex As Exception
            ' The converter's detail goes to MensajeProgreso, while the queue row gets a generic
            ' message.
            MensajeProgreso = "PDF" + ex.Message
            Me.ProcesarWA(False, pEmail, "Error: Verifique la parametrización de la Interfaz WhatsApp.")

        End Try

        Return arch.Archivo

    End Function

    ''' <summary>
    ''' Formats a column for display: decimals as "#,##0.00" (1234.5 becomes "1,234.50" under a
    ''' comma-grouping culture), dates as "dd/MM/yyyy hh:mm tt", anything else via CStr. A missing
    ''' column or a DBNull value makes the lookup or cast throw, and the field name itself is
    ''' returned.
    ''' </summary>
    Private Function RetornaValor(ByVal pData As DataRow, pCampo As String) As String

        Dim s As String = ""

        Try

            Dim _Tipo As String = pData.Item(pCampo).GetType.ToString

            If _Tipo = GetType(Decimal).ToString Then
                s = Format(pData.Item(pCampo), "#,##0.00")
            ElseIf _Tipo = GetType(Date).ToString Then
                s = Format(pData.Item(pCampo), "dd/MM/yyyy hh:mm tt")
            Else
                s = CStr(pData.Item(pCampo))
            End If

        Catch
            s = pCampo

        End Try

        Return s

    End Function

    ''' <summary>
    ''' Counts history rows matching the document's full key and FacturaTipo, meaning earlier
    ''' successful sends. Errors are logged and the function ends without a Return, so it yields 0
    ''' and the row is treated as a first send.
    ''' </summary>
    Private Function Cantidad_Envios(pRow As EmailToSend) As Integer

        Try
            Dim cantidad As Integer = 0
            Dim Query As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

            Query.Selected(New TField("Count(*) AS Copias"))
            Query.From(New TFrom("PV_Cola_Envio_Correo_Histo", True))
            Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pRow.pEmp_Id))
            Query.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pRow.pSuc_Id))
            Query.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(pRow.pCaja_Id))
            Query.Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(pRow.pFactura_Id))
            Query.Where(New TField("TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(pRow.pTipoDoc_Id))
            Query.Where(New TField("FacturaTipo_ID"), OperadoresFiltros.Igual, New TValue(pRow.pFactura_Tipo))

            If Query.Open Then
                ' Count(*) returns one row; the check only guards the indexing.
                If Query.RowCount > 0 Then
                    cantidad = CInt(Query.Data.Rows(0).Item("Copias"))
                End If
            Else
                Throw New Exception(Query.MSG_Error)
            End If

            Return cantidad

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(ex)
        End Try

    End Function
#End Region

#Region "Sub Rutinas"

    ''' <summary>
    ''' Copies the queue row into history, with the processing time set by the database through
    ''' TGetDate.
    ''' </summary>
    Private Sub Insertar_Cola_Histo(pRow As EmailToSend)

        Dim Insert As WELVAVEX.AccesoDatos.TInsert

        Try

            Insert = New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)
            Insert.Table = "PV_Cola_Envio_Correo_Histo"

            Insert.Into("Emp_Id", New TValue(pRow.pEmp_Id))
            Insert.Into("TipoDoc_Id", New TValue(pRow.pTipoDoc_Id))
            Insert.Into("Suc_Id", New TValue(pRow.pSuc_Id))
            Insert.Into("Caja_Id", New TValue(pRow.pCaja_Id))
            Insert.Into("Factura_Id", New TValue(pRow.pFactura_Id))
            Insert.Into("Cola_Monto", New TValue(pRow.pCola_Monto))
            Insert.Into("Cola_Fecha", New TValue(pRow.Fecha))
            Insert.Into("Cola_Ultimo_Envio", New TValue(pRow.FechaUltimoEnvio))
            Insert.Into("Cola_Fecha_Procesado", New TGetDate)
            Insert.Into("Cola_Correo", New TValue(pRow.Correo_Origen))
            Insert.Into("FacturaTipo_ID", New TValue(pRow.pFactura_Tipo))
            Insert.Into("Cola_Telefono", New TValue(pRow.pTelefono))

            ' Errors are logged and rethrown, so ProcesarWA keeps the queue row when this row was
            ' not written.
            If Not Insert.Execute Then
                Throw New Exception(Insert.MSG_Error)
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(ex)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Raises Cola_Intento by one in SQL (Cola_Intento + 1), stores the error and stamps
    ''' Cola_Ultimo_Envio, matching the row by Consecutivo. Errors are logged and not rethrown, so
    ''' ProcesarWA still commits.
    ''' </summary>
    Private Sub Actualizo_Cola_Actual(pRow As EmailToSend, pMensaje_Error As String)

        Dim Update As WELVAVEX.AccesoDatos.TUpdate

        Try

            Update = New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)
            Update.Table = "PV_Cola_Envio_Correo"
            Update.SetValue("Cola_Intento", New TExpOperation(New TField("Cola_Intento"), OperacionExp.Suma, New TValue(1)))
            Update.SetValue("Cola_MSG_Error", New TValue(pMensaje_Error))
            Update.SetValue("Cola_Ultimo_Envio", New TGetDate)

            Update.Where(New TField("Consecutivo"), OperadoresFiltros.Igual, New TValue(pRow.Id))

            If Not Update.Execute Then
                Throw New Exception(Update.MSG_Error)
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Removes the sent row by Consecutivo. Errors are logged, which leaves the row queued even
    ''' though its history copy was written.
    ''' </summary>
    Private Sub Borra_Cola_Actual(pRow As EmailToSend)

        Dim Delete As WELVAVEX.AccesoDatos.TDelete

        Try

            Delete = New WELVAVEX.AccesoDatos.TDelete(Me._Transaccion.Conexion)

            Delete.Where(New TField("Consecutivo"), OperadoresFiltros.Igual, New TValue(pRow.Id))

            Delete.Table = "PV_Cola_Envio_Correo"

            If Not Delete.Execute Then
                Throw New Exception(Delete.MSG_Error)
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Wraps one recipient in a list for the API client and passes the response's success flag and
    ''' error message to ProcesarWA. Returns empty when the call completes; otherwise returns the
    ''' exception message, which is also recorded as a failed attempt.
    ''' </summary>
    Private Function Enviar_Factura_WA(pUrl_API As String, pToken As String, pUsuario_Id As String, pUsuario_Nombre As String, pUrl_Publico_PDF As String, pNumero_Telefono As String, ByRef pDatos_Cola As EmailToSend) As String

        Dim s As String = ""

        Try

            _TEnvioFacturaWA = New InterfazAPI.WhatsApp.Proceso.TEnvioFacturaWA(pUrl_API, pToken)

            ' opt1 carries the public PDF link, and tel1 the phone number from the queue row's
            ' Cola_Telefono.
            Dim Importar_Clientes_WA As New InterfazAPI.WhatsApp.Modelo.TRegEnvioFacturaWA With {
                .customer_name = pUsuario_Nombre,
                .customer_id = pUsuario_Id,
                .tel1 = pNumero_Telefono,
                .opt1 = pUrl_Publico_PDF}

            Dim _ListImportar_Clientes_WA As New List(Of InterfazAPI.WhatsApp.Modelo.TRegEnvioFacturaWA)

            _ListImportar_Clientes_WA.Add(Importar_Clientes_WA)

            Dim _Respuesta As InterfazAPI.Util.TRegResponse = _TEnvioFacturaWA.Envia_Factura_WA(_ListImportar_Clientes_WA)

            ProcesarWA(_Respuesta.IsSuccessful, pDatos_Cola, _Respuesta.ErrorMessage)

        Catch ex As Exception
            ' _MsgError is not declared in this class; it is overwritten here with the send error.
            _MsgError = ex.Message
            s = _MsgError

            ProcesarWA(False, pDatos_Cola, _MsgError)

            Return s

        End Try

        Return s

    End Function

#End Region

End Class
