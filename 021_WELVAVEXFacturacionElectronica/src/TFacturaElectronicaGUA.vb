' Sends pending sales documents from a retry queue to an electronic invoicing certification
' service and records the outcome of each try. Procesa_Cola_Contingencia reads the queued rows of
' one company, and for each row Inserta_Factura_Electronica loads parameters and the document into
' the Datos DataSet through Consulta_Factura and the Crea_Query methods, which look in ticket
' tables before invoice tables. Genererar_FEL turns that DataSet into a certification request,
' sends it, and leaves the comma-split reply, the request and reply JSON and an error text in
' shared fields. On success the reply is parsed into the header row, the source document is
' updated, the exchange is logged and the queue row moves to history. On failure the row's attempt
' count and error text are updated and the company's access counter is raised.
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Security

Imports Newtonsoft.Json
Imports WELVAVEX.AccesoTablas


''' <summary>
''' All work goes through the named methods; the table-manager overrides near the end return False
''' or 0. Emp_Id must be set before Procesa_Cola_Contingencia runs. The private fields below are
''' filled by Genererar_FEL and Inserta_Factura_Electronica and read again by the logging and
''' history methods, so those calls depend on the order in which they run.
''' </summary>
Public Class TFacturaElectronicaGUA

    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' These parameter and catalog objects share the base connection. Inserta_Factura_Electronica
    ''' reloads them for the company and branch of every document. Genererar_FEL then reads the
    ''' loaded values for the issuer data and the send keys.
    ''' </summary>
    Private _ParamEmpresa As New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
    Private _ParamSucursal As New Welvavex.Parametros.TParametrosSucursal(_Transaccion.Conexion)
    Private _ParamCadena As New Welvavex.Parametros.TParametrosCadena(_Transaccion.Conexion)
    Private _Sucursal As New WELVAVEX.Catalogos.TSucursal(_Transaccion.Conexion)
    Private _Empresa As New WELVAVEX.Catalogos.TEmpresa(_Transaccion.Conexion)


    ''' <summary>
    ''' Holds the document being certified as named tables: Encabezado, Detalle, optional Servicios,
    ''' FormaPago and Devolucion. Procesa_Cola_Contingencia clears it for each queue row.
    ''' Inserta_Factura_Electronica loads it only when it is Nothing, so a caller can fill it
    ''' beforehand. A successful certification writes serie, number, resolution and authorization
    ''' back into its Encabezado row.
    ''' </summary>
    Public Datos As DataSet

    ''' <summary>
    ''' Holds the reply text split on commas, each element a key:value piece such as 'serie:A1'. It
    ''' stays Nothing until Genererar_FEL receives a reply, which lets the error path tell a failure
    ''' before sending from one after it.
    ''' </summary>
    Private _RespuestaInfile As String()
    ''' <summary>
    ''' Holds the certified-XML element of the reply split on double quotes; index 3 carries the
    ''' Base64 payload.
    ''' </summary>
    Private _XMLNodo As String()
    ''' <summary>
    ''' The request and reply JSON are read back from the work folder after an accepted send.
    ''' Guardar_Bitacora stores them.
    ''' </summary>
    Private _PeticionJSon As String
    Private _RespuestaJSon As String
    ''' <summary>
    ''' _SerieDTE, _NumeroDTE and _UIDDTE are parsed from an accepted reply and read again by
    ''' Insertar_Cola_Histo. That call must therefore follow a successful
    ''' Inserta_Factura_Electronica for the same queue row.
    ''' </summary>
    Private _SerieDTE As String
    Private _NumeroDTE As String
    Private _UIDDTE As String
    ''' <summary>
    ''' The decoded certified XML, which Guardar_Bitacora logs on success.
    ''' </summary>
    Private _XML_Respuesta As String
    ''' <summary>
    ''' The authorization code taken from the signature reference Id. It is empty when the XML
    ''' cannot be read.
    ''' </summary>
    Private _Autorizacion As String
    ''' <summary>
    ''' The error text built from the origin, description, detail and error pieces of a rejected
    ''' reply.
    ''' </summary>
    Private _MensajeErrorDTE As String

    ''' <summary>
    ''' Passes the connection to the base manager and starts with an empty error text. The parameter
    ''' and catalog fields above are created with the base transaction's connection.
    ''' </summary>
    Public Sub New(ByVal pConexion As AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
        Me._MsgError = ""

    End Sub



    Private Property TipoDocumento

    Private _Emp_Id As Integer
    ''' <summary>
    ''' The company whose queue Procesa_Cola_Contingencia reads; set it before that call.
    ''' </summary>
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Processes the company's retry queue in ascending Cola_id order. Certification of each row
    ''' runs before that row's transaction opens. Only the writes that record the outcome sit
    ''' between BeginTransaction and Commit, so a failure there undoes that row's records alone and
    ''' the loop goes on with the next row.
    ''' </summary>
    Public Function Procesa_Cola_Contingencia() As Boolean
        Dim _Resultado As Boolean = False
        Dim Prs_Temp As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

        ' These columns are the ones Insertar_Cola_Histo copies to the history table, so any
        ' column it reads must be selected here.
        Prs_Temp.Selected(New AccesoDatos.TField("Cola_id"))
        Prs_Temp.Selected(New AccesoDatos.TField("Emp_Id"))
        Prs_Temp.Selected(New AccesoDatos.TField("TipoDoc_id"))
        Prs_Temp.Selected(New AccesoDatos.TField("SubDoc_id"))
        Prs_Temp.Selected(New AccesoDatos.TField("Suc_Id"))
        Prs_Temp.Selected(New AccesoDatos.TField("Caja_Id"))
        Prs_Temp.Selected(New AccesoDatos.TField("Factura_Id"))
        Prs_Temp.Selected(New AccesoDatos.TField("Cola_Origen"))
        Prs_Temp.Selected(New AccesoDatos.TField("Cola_Intento"))
        Prs_Temp.Selected(New AccesoDatos.TField("Cola_Fecha"))
        Prs_Temp.Selected(New AccesoDatos.TField("Cola_Ultima_Envio"))
        Prs_Temp.Selected(New AccesoDatos.TField("Cola_MSG_ERROR"))
        Prs_Temp.Selected(New AccesoDatos.TField("Factura_Identificador_FE"))
        Prs_Temp.Selected(New AccesoDatos.TField("Factura_Numero_Acceso"))

        Prs_Temp.From(New AccesoDatos.TFrom("FE_Cola_Contingencia", True))

        ' Limits the queue to this company and to rows with fewer than 20 attempts.
        ' Actualizo_Cola_Actual adds one attempt per failure, so a row whose count goes from 19 to
        ' 20 is not picked up again.
        Prs_Temp.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(_Emp_Id))
        Prs_Temp.Where(New AccesoDatos.TField("Cola_Intento"), AccesoDatos.OperadoresFiltros.Menor, New AccesoDatos.TValue(20))

        Prs_Temp.OrdenBy(New AccesoDatos.TField("Cola_id"), WELVAVEX.AccesoDatos.TipoOrden.Ascendente)


        If Prs_Temp.Open() Then
            If Prs_Temp.Data.Rows.Count > 0 Then
                For Each dr As DataRow In Prs_Temp.Data.Rows
                    ' Clearing Datos makes Inserta_Factura_Electronica reload the document for
                    ' this row instead of reusing the previous row's tables.
                    Datos = Nothing
                    ' Runs outside the transaction. Its failures show up only as False plus
                    ' _MsgError, which Actualizo_Cola_Actual then stores on the queue row.
                    Dim bExito As Boolean = Inserta_Factura_Electronica(dr("Emp_id"), dr("TipoDoc_id"), dr("Suc_id"), dr("Caja_id"), dr("Factura_id"), dr("Cola_Origen"))
                    Try
                        ' Actualiza_Factura, the history insert and the queue update and delete
                        ' throw on an SQL error and trigger the rollback.
                        Me._Transaccion.BeginTransaction()

                        If bExito Then
                            Actualiza_Factura(dr("Emp_id"), dr("TipoDoc_id"), dr("Suc_id"), dr("Caja_id"), dr("Factura_id"), Datos)
                            ' Guardar_Bitacora traps its own errors and returns False. A failed
                            ' log insert therefore does not roll back the document update or the
                            ' queue move.
                            Guardar_Bitacora(Datos, _PeticionJSon, _RespuestaJSon, _XML_Respuesta, "", True)
                            ' The row is copied to history before it is deleted. The history row
                            ' also takes the serie, number and UID that the successful
                            ' certification above left in the shared fields.
                            Insertar_Cola_Histo(dr)
                            Borra_Cola_Actual(dr)
                        Else
                            ' On failure the row stays queued with one more attempt and the
                            ' current error text. The company's Emp_Numero_Acceso_FE counter is
                            ' also raised by one.
                            Me.Actualizo_Cola_Actual(dr)
                            SetNumeroAccesoFE(CInt(dr("Emp_id")))
                        End If

                        Me._Transaccion.Commit()
                    Catch ex As Exception
                        ' The certification call sits outside this transaction, so a rollback here
                        ' undoes only the database records written for this row.
                        Me._Transaccion.RollBack()
                        ' The text saved is the exception's message.
                        _MsgError = ex.Message
                        MENSAJES.Metodos.Save_Msg(Me, _MsgError, "Procesa_Cola_Contingencia")
                    End Try

                Next
            End If
        Else
            ' When the queue itself cannot be read, no row is processed and the query's error is
            ' saved.
            _MsgError = Prs_Temp.MSG_Error
            MENSAJES.Metodos.Save_Msg(Me, _MsgError, "Procesa_Cola_Contingencia")
        End If
        ' The outcome of each row is recorded in the queue, history and log tables rather than in
        ' this value.
        Return _Resultado
    End Function

    ''' <summary>
    ''' Writes one row to Factura_Electronica describing one certification exchange, keyed by the
    ''' first Encabezado row of pDatos. With pExitosa True the error column is blank and the flag is
    ''' 1; otherwise pMensajeError is stored with flag 0. Any failure, including a missing table or
    ''' row, is caught, saved through MENSAJES and reported as False instead of being thrown.
    ''' </summary>
    Public Function Guardar_Bitacora(ByVal pDatos As DataSet,
                                  ByVal pPeticion As String,
                                  ByVal pRespuesta As String,
                                  ByVal pXML_Respuesta As String,
                                  ByVal pMensajeError As String,
                                  Optional ByVal pExitosa As Boolean = False) As Boolean
        Dim _res As Boolean = True
        Try

            Dim Ins_Bitacora As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)
            ' pDatos must contain an Encabezado table with at least one row; otherwise this line
            ' throws and the catch returns False.
            Dim dr As DataRow = pDatos.Tables("Encabezado").Rows(0)

            With Ins_Bitacora
                .Table = "Factura_Electronica"
                .Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(dr.Item("Emp_id")))
                .Into("TipoDoc_Id", New WELVAVEX.AccesoDatos.TValue(dr.Item("TipoDoc_id")))
                .Into("Suc_Id", New WELVAVEX.AccesoDatos.TValue(dr.Item("Suc_id")))
                .Into("Caja_Id", New WELVAVEX.AccesoDatos.TValue(dr.Item("Caja_id")))
                .Into("Factura_Id", New WELVAVEX.AccesoDatos.TValue(dr.Item("Factura_id")))
                .Into("Factura_Identificador_FE", New WELVAVEX.AccesoDatos.TValue(dr.Item("Factura_Identificador_FE")))
                .Into("SubDoc_Id", New WELVAVEX.AccesoDatos.TValue(dr.Item("SubDoc_id")))
                .Into("Factura_Peticion_Infile", New WELVAVEX.AccesoDatos.TValue(pPeticion))
                .Into("Factura_Respuesta_Infile", New WELVAVEX.AccesoDatos.TValue(pRespuesta))
                ' Factura_Fecha is the document date from the header, not the time of logging.
                .Into("Factura_Fecha", New WELVAVEX.AccesoDatos.TValue(dr.Item("Fecha")))

                If pExitosa = False Then
                    .Into("Factura_Error", New WELVAVEX.AccesoDatos.TValue(pMensajeError))
                    .Into("Factura_FE_Exitosa", New WELVAVEX.AccesoDatos.TValue(0))
                Else
                    .Into("Factura_Error", New WELVAVEX.AccesoDatos.TValue(""))
                    .Into("Factura_FE_Exitosa", New WELVAVEX.AccesoDatos.TValue(1))
                End If


                ' Execute reports failure by returning False; throwing here sends its message to
                ' the catch below.
                If Not .Execute() Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

        Catch ex As Exception
            _MsgError = "Guardar_Bitacora:  " + ex.Message
            MENSAJES.Metodos.Save_Msg(Me, _MsgError, "Guardar_Bitacora")
            Return False
        End Try

        Return _res
    End Function

    ''' <summary>
    ''' Certifies one document. It returns True only when the service accepted it and the reply's
    ''' serie, UID and number were parsed into the Encabezado row. Parameters for company, branch
    ''' and chain are loaded first because Genererar_FEL reads them. Every other outcome returns
    ''' False with _MsgError set, except the 'NA' skip. Load and parse errors reach the two catches
    ''' at the end; rejected sends take the explicit branches below.
    ''' </summary>
    Public Function Inserta_Factura_Electronica(ByVal pEmp_id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pFactura_id As Integer, ByVal pOrigen As String) As Boolean

        Dim _resultado As Boolean = False
        Dim bfacturar As Boolean = False
        Dim fechaResolucion As Date
        Dim contingencia As Boolean = False

        Try

            ' Each Load or ListKey call returns False when it cannot load its data; the throw
            ' turns that into a message the outer catch keeps in _MsgError.
            If Not _ParamEmpresa.Load(pEmp_id) Then
                Throw New Exception("No se pudieron cargar los parámetros de empresa")
            End If

            If Not _ParamSucursal.Load(pEmp_id, pSuc_id) Then
                Throw New Exception("No se pudieron cargar los parámetros de sucursal")
            End If

            ' ListKey loads the catalog row whose key was just placed in Col.
            _Empresa.Col.Emp_Id = pEmp_id
            If Not _Empresa.ListKey Then
                Throw New Exception("No se pudo cargar la sucursal")
            End If


            _Sucursal.Col.Emp_Id = pEmp_id
            _Sucursal.Col.Suc_Id = pSuc_id
            If Not _Sucursal.ListKey Then
                Throw New Exception("No se pudo cargar la sucursal")
            End If

            ' Chain parameters are keyed by the branch's Cadena_Id, so the branch must be loaded
            ' before this call.
            If Not _ParamCadena.Load(pEmp_id, _Sucursal.Col.Cadena_Id) Then
                Throw New Exception("No se pudieron cargar los parámetros de sucursal")
            End If

            ' Datos is loaded only when nothing was supplied. Consulta_Factura throws when the
            ' header or detail is found in neither the ticket tables nor the invoice tables.
            If IsNothing(Datos) Then
                Consulta_Factura(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_id, pOrigen)
            End If

            ' A header whose SubDoc_Tipo_Consecutivo is 'NA' is not sent. Exit Try leaves the
            ' outer Try, and the function returns False without setting _MsgError.
            If Datos.Tables("Encabezado").Rows(0).Item("SubDoc_Tipo_Consecutivo") = "NA" Then
                Exit Try
            End If

            Try

                ' Cleared so that an error text from an earlier document is not read as this
                ' document's error.
                _MensajeErrorDTE = ""

                bfacturar = True
                ' These two document types need a Devolucion row for the referenced document. An
                ' empty Serie_Id_Factura there means nothing is sent and False is returned. An
                ' empty Devolucion table makes Rows(0) throw, and the inner catch records that
                ' error.
                If pTipoDoc_Id = TTipoDoc.TiquetsCancelados Or pTipoDoc_Id = TTipoDoc.NotaCredito Then
                    If Datos.Tables("Devolucion").Rows(0).Item("Serie_Id_Factura") = "" Then
                        bfacturar = False
                    End If
                Else
                    bfacturar = True
                End If

                If bfacturar Then
                    ' Sends the header date and the document's Factura_Identificador_FE, which
                    ' also names the JSON files that Genererar_FEL reads back. Inside
                    ' Genererar_FEL the type argument is recomputed from TipoDoc_Id for types 1,
                    ' 3, 4 and 5.
                    If Me.Genererar_FEL(Datos,
                                        Datos.Tables("Encabezado").Rows(0).Item("Fecha"),
                                        "",
                                        False,
                                        Datos.Tables("Encabezado").Rows(0).Item("Factura_Identificador_FE")) Then

                        'El documento ha sido generado satisfactoriamente
                        contingencia = False

                        ' These positions index into _RespuestaInfile.
                        Dim _pos_xml As Integer = 0
                        Dim _pos_serie As Integer = 0
                        Dim _pos_numero As Integer = 0
                        Dim _pos_uuid As Integer = 0
                        Dim bytesXML As Byte()

                        ' Each loop finds the first reply element that contains its key. If a key
                        ' is absent the position stays 0, so element 0, the respuesta piece, is
                        ' used instead.
                        For i = 0 To _RespuestaInfile.Length - 1
                            If _RespuestaInfile(i).Contains("serie:") Then
                                _pos_serie = i
                                Exit For
                            End If
                        Next i

                        For i = 0 To _RespuestaInfile.Length - 1
                            If _RespuestaInfile(i).Contains("numero:") Then
                                _pos_numero = i
                                Exit For
                            End If
                        Next i

                        For i = 0 To _RespuestaInfile.Length - 1
                            If _RespuestaInfile(i).Contains("uuid:") Then
                                _pos_uuid = i
                                Exit For
                            End If
                        Next i

                        For i = 0 To _RespuestaInfile.Length - 1
                            If _RespuestaInfile(i).Contains("xml_certificado") Then
                                _pos_xml = i
                                Exit For
                            End If
                        Next i

                        Try
                            ' When the element has the form "xml_certificado":"value", splitting
                            ' on the double quote gives empty, key, colon, value and empty, so
                            ' index 3 is the Base64 text. This first decode only checks that the
                            ' piece exists and decodes; any failure sets contingencia.
                            _XMLNodo = _RespuestaInfile(_pos_xml).Split(""""c)
                            bytesXML = Convert.FromBase64String(_XMLNodo(3))
                        Catch ex As Exception
                            contingencia = True
                            fechaResolucion = Now.Date
                            _Autorizacion = ""
                        End Try

                        If Not contingencia Then
                            Try
                                ' Decoding as ASCII turns every byte above 127 into '?' in
                                ' _XML_Respuesta.
                                bytesXML = Convert.FromBase64String(_XMLNodo(3))
                                Dim sXML As String = Encoding.ASCII.GetString(bytesXML)
                                _XML_Respuesta = sXML

                                Dim docXML As New XmlDocument
                                ' With no resolver, LoadXml does not fetch external DTDs or
                                ' entities that the reply refers to.
                                docXML.XmlResolver = Nothing
                                docXML.LoadXml(_XML_Respuesta)

                                ' Only the first dte:Certificacion element is read. If there is
                                ' none, valor stays empty.
                                Dim nodos As XmlNodeList = docXML.GetElementsByTagName("dte:Certificacion")
                                Dim valor As String = ""
                                For Each nodo As XmlElement In nodos
                                    valor = nodo("dte:FechaHoraCertificacion").InnerText
                                    Exit For
                                Next

                                ' Keeps the date part before 'T'. For 'YYYY-MM-DDThh:mm:ss',
                                ' IndexOf gives 10 and Mid(valor, 1, 10) returns the ten date
                                ' characters, which CDate converts. A missing 'T' makes Mid fail;
                                ' the catch then leaves _Autorizacion empty and fechaResolucion at
                                ' whatever value it already had.
                                Dim posT As Integer = valor.IndexOf("T")
                                valor = Mid(valor, 1, posT)
                                fechaResolucion = CDate(valor)

                                ' The authorization is the Id of the first ds:Reference with its
                                ' fixed prefix and suffix removed; for example 'xmldsig-ABC-ref0'
                                ' becomes 'ABC'.
                                valor = docXML.GetElementsByTagName("ds:Reference").Item(0).Attributes("Id").Value
                                _Autorizacion = valor.Replace("xmldsig-", "")
                                _Autorizacion = _Autorizacion.Replace("-ref0", "")
                            Catch ex As Exception
                                _Autorizacion = ""
                            End Try
                        Else
                            ' The inner catch copies this message into _MsgError, so the queue row
                            ' keeps it and the row is retried on a later run.
                            Throw New Exception("Contingencia: Error al leer archivo XML de respuesta correcta de INFILE. Se reprocesará")
                        End If

                        Try
                            ' Each value keeps everything after its key text; for example
                            ' 'numero:123' gives '123'.
                            _SerieDTE = _RespuestaInfile(_pos_serie).Replace("serie:", "")
                            _NumeroDTE = _RespuestaInfile(_pos_numero).Replace("numero:", "")
                            _UIDDTE = _RespuestaInfile(_pos_uuid).Replace("uuid:", "")
                        Catch ex As Exception
                            Throw New Exception("Contingencia: Error al leer archivo XML de respuesta correcta de INFILE. Se reprocesará")
                        End Try

                        ' The certified identifiers go back into the header so that
                        ' Actualiza_Factura can copy them to the source document. CLng fails on a
                        ' non-numeric number, and that error ends in the inner catch.
                        Datos.Tables("Encabezado").Rows(0).Item("Serie_id") = _SerieDTE
                        Datos.Tables("Encabezado").Rows(0).Item("Resolucion_id") = _UIDDTE
                        Datos.Tables("Encabezado").Rows(0).Item("Resolucion_Fecha") = fechaResolucion
                        Datos.Tables("Encabezado").Rows(0).Item("Factura_Autorizacion_DTE") = _Autorizacion
                        Datos.Tables("Encabezado").Rows(0).Item("Factura_Numero") = CLng(_NumeroDTE)

                        Return True
                    Else
                        'Determinar si hubo error de comunicación o Dll del Fabricante.
                        'Guarda en contingencia. Espera al siguiente envío.

                        If Not IsNothing(_MsgError) Then
                            ' Genererar_FEL sets _MsgError to Nothing on entry and assigns it only
                            ' in its catch. A non-Nothing value here therefore means it raised an
                            ' exception, while Nothing means the reply itself said respuesta
                            ' false. A name-resolution failure for the service host means no
                            ' request reached the service, and a fixed message replaces the
                            ' exception text.
                            If _MsgError.Contains("The remote name could not be resolved: 'signer-emisores.feel.com.gt'") Then
                                _MsgError = "No hubo comunicación con los procesos de INFILE."
                                Return False
                            Else 'Hubo comunicación con el servidor de INFILE

                                ' _RespuestaInfile is assigned only after a reply arrives. A
                                ' non-Nothing value here means the exception came after the reply,
                                ' for example while reading the JSON files.
                                If Not IsNothing(_RespuestaInfile) Then

                                    Dim mensajeerror As String = ""
                                    Dim _pos_origen As Integer = 0
                                    Dim _pos_descripcion As Integer = 0
                                    Dim _pos_detalle As Integer = 0
                                    Dim _pos_error As Integer

                                    ' The same first-match search as above, run for the error
                                    ' keys. Missing keys fall back to element 0.
                                    For i = 0 To _RespuestaInfile.Length - 1
                                        If _RespuestaInfile(i).Contains("origen:") Then
                                            _pos_origen = i
                                            Exit For
                                        End If
                                    Next i

                                    For i = 0 To _RespuestaInfile.Length - 1
                                        If _RespuestaInfile(i).Contains("descripcion:") Then
                                            _pos_descripcion = i
                                            Exit For
                                        End If
                                    Next i

                                    For i = 0 To _RespuestaInfile.Length - 1
                                        If _RespuestaInfile(i).Contains("detalle:") Then
                                            _pos_detalle = i
                                            Exit For
                                        End If
                                    Next i

                                    _pos_error = 0
                                    For i = 0 To _RespuestaInfile.Length - 1
                                        If _RespuestaInfile(i).Contains("mensaje_error") Then
                                            _pos_error = i
                                            Exit For
                                        End If
                                    Next i

                                    ' Joins the pieces with '. '. With 'origen:A', 'descripcion:B'
                                    ' and 'detalle:C' the text starts 'A. B. C. ' and ends with
                                    ' the whole mensaje_error element, key included.
                                    mensajeerror = _RespuestaInfile(_pos_origen).Replace("origen:", "")
                                    mensajeerror &= ". " & _RespuestaInfile(_pos_descripcion).Replace("descripcion:", "")
                                    mensajeerror &= ". " & _RespuestaInfile(_pos_detalle).Replace("detalle:", "")
                                    mensajeerror &= ". " & _RespuestaInfile(_pos_error)
                                    _MensajeErrorDTE = mensajeerror
                                    _MsgError = _MensajeErrorDTE
                                Else
                                    ' With no reply to parse, the exception text is kept and gets
                                    ' a prefix naming the service.
                                    _MsgError = "Error INFILE: " & _MsgError
                                End If

                            End If

                            ' An empty message would leave the queue row with no reason, so the
                            ' document identifier is used instead.
                            If _MsgError = "" Then
                                _MsgError = "Error al procesar el DTE " & Datos.Tables("Encabezado").Rows(0).Item("Factura_Identificador_FE")
                            End If

                            ' On this path the connection is closed before returning False; the
                            ' name-resolution branch above returns without closing it.
                            Me._Transaccion.Conexion.Close()
                            Return False

                        Else

                            'Aquí hubo una respuesta de la conexión con el servidor de infile, pero el archivo XML trajo un error.
                            If Not IsNothing(_RespuestaInfile) Then
                                ' Reached when the service answered respuesta false. The reply is
                                ' searched for origin, description, detail and error and joined
                                ' with '. ' in the same way as the exception branch.
                                Dim mensajeerror As String = ""
                                Dim _pos_origen As Integer = 0
                                Dim _pos_descripcion As Integer = 0
                                Dim _pos_detalle As Integer = 0
                                Dim _pos_revision As Integer = 0
                                Dim _pos_error As Integer = 0

                                For i = 0 To _RespuestaInfile.Length - 1
                                    If _RespuestaInfile(i).Contains("origen:") Then
                                        _pos_origen = i
                                        Exit For
                                    End If
                                Next i

                                For i = 0 To _RespuestaInfile.Length - 1
                                    If _RespuestaInfile(i).Contains("descripcion:") Then
                                        _pos_descripcion = i
                                        Exit For
                                    End If
                                Next i

                                For i = 0 To _RespuestaInfile.Length - 1
                                    If _RespuestaInfile(i).Contains("detalle:") Then
                                        _pos_detalle = i
                                        Exit For
                                    End If
                                Next i

                                For i = 0 To _RespuestaInfile.Length - 1
                                    If _RespuestaInfile(i).Contains("por favor revise lo siguiente:") Then
                                        _pos_revision = i
                                        Exit For
                                    End If
                                Next i

                                For i = 0 To _RespuestaInfile.Length - 1
                                    If _RespuestaInfile(i).Contains("mensaje_error") Then
                                        _pos_error = i
                                        Exit For
                                    End If
                                Next i

                                mensajeerror = _RespuestaInfile(_pos_origen).Replace("origen:", "")
                                mensajeerror &= ". " & _RespuestaInfile(_pos_descripcion).Replace("descripcion:", "")
                                mensajeerror &= ". " & _RespuestaInfile(_pos_detalle).Replace("detalle:", "")
                                mensajeerror &= ". " & _RespuestaInfile(_pos_error)
                                _MensajeErrorDTE = mensajeerror
                                _MsgError = _MensajeErrorDTE
                            Else
                                _MsgError = "Respuesta de referencia de objecto al procesar dll de INFILE."
                            End If

                            If _MsgError = "" Then
                                ' Falls back to the document identifier when no error text could
                                ' be built.
                                _MsgError = "Error al procesar el DTE " & Datos.Tables("Encabezado").Rows(0).Item("Factura_Identificador_FE")
                            End If

                            Return False

                        End If

                    End If
                End If

            Catch ex As Exception
                ' Errors thrown inside the send block end here, including the contingency messages
                ' and a failed CLng of the number. The function then falls through to Return
                ' False.
                _MsgError = ex.Message
            End Try


        Catch ex As Exception
            ' Parameter, catalog and document-load errors end here.
            _MsgError = ex.Message
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Adds one to the company's Emp_Numero_Acceso_FE in a single UPDATE that sets the column to
    ''' itself plus 1, so the database does the increment. Errors are caught and reported as False
    ''' with _MsgError set and are never thrown. Inside Procesa_Cola_Contingencia they therefore do
    ''' not roll back the queue update.
    ''' </summary>
    Protected Function SetNumeroAccesoFE(ByVal pEmp_Id As Integer) As Boolean
        Dim _resultado As Boolean = True

        Try

            Dim udt_Temp_001 As New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)
            With udt_Temp_001

                .Table = "Empresa"
                .SetValue("Emp_Numero_Acceso_FE", New AccesoDatos.TExpOperation(New AccesoDatos.TField("", "Emp_Numero_Acceso_FE"), AccesoDatos.OperacionExp.Suma, New AccesoDatos.TValue(1)))

                .Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(pEmp_Id))

                If Not .Execute() Then
                    Throw New Exception(.MSG_Error)
                End If

            End With

        Catch ex As Exception
            _MsgError = "Numero de Acceso FE:  " + ex.Message
            _resultado = False
        End Try


        Return _resultado
    End Function

    ''' <summary>
    ''' Reads the company's current Emp_Numero_Acceso_FE. It returns 0 when the company row is
    ''' missing or the query fails; the failure case also sets _MsgError.
    ''' </summary>
    Public Function Get_NumeroAccesoFE(ByVal pEmp_Id As Integer) As Long
        Dim _resultado As Long = 0

        Try
            Dim Sel_Prefijo_01 As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

            Sel_Prefijo_01.Selected(New AccesoDatos.TField("A", "Emp_Numero_Acceso_FE", "Acceso"))

            Sel_Prefijo_01.From(New AccesoDatos.TFrom("Empresa", "A", True))

            Sel_Prefijo_01.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(pEmp_Id))

            If Sel_Prefijo_01.Open Then
                If Sel_Prefijo_01.RowCount > 0 Then 'Carga los datos de la consulta
                    _resultado = CLng(Sel_Prefijo_01.Data.Rows(0).Item("Acceso"))
                End If
            Else
                Throw New Exception(Sel_Prefijo_01.MSG_Error)
            End If
        Catch ex As Exception
            _MsgError = ex.Message
        End Try

        Return _resultado
    End Function


    ''' <summary>
    ''' Round-trips the text through UTF-8 bytes. Well-formed text comes back unchanged, and an
    ''' unpaired surrogate becomes the U+FFFD replacement character. The True flag of UTF8Encoding
    ''' affects only its preamble, not GetString.
    ''' </summary>
    Public Function encode(str As String) As String
        Dim utf8 = New UTF8Encoding(True)
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(str)
        Dim str_utf8 As String = utf8.GetString(bytes)
        Return str_utf8
    End Function

    ''' <summary>
    ''' Builds the certification request from pDatos in a fixed order: general data, issuer,
    ''' receiver, phrases and complements by document type, one item per detail and service row, tax
    ''' total, grand total and addenda. It then sends the request. It returns True only when the
    ''' reply's first element is not 'respuesta:false' and both JSON files were read. An exception
    ''' sets _MsgError; a service rejection leaves it Nothing.
    ''' </summary>
    Private Function Genererar_FEL(ByVal pDatos As DataSet,
                                    ByVal pFecha As Date,
                                    ByVal pTipo As String,
                                    ByVal pEsAseguradora As Boolean,
                                    ByVal pFactura_Identificacion_FEL As String) As Boolean


        Dim bNitProveedor As Boolean = False
        Dim bNitComprador As Boolean = False
        Dim bOtros As Boolean = False
        Dim bFrases As Boolean = False
        Dim bDetalleFactura As Boolean = False
        Dim bDetalleServicios As Boolean = False
        Dim bTotales As Boolean = False
        Dim bAdenda As Boolean = False
        Dim bAgregar_Adendas As Boolean = False
        Dim bFormaPago As Boolean = False
        Dim bTotal_Impuesto As Boolean = False

        With pDatos.Tables("Encabezado").Rows(0)

            Dim dr_Detalle As DataRow
            Dim i_Idx As Integer = 1
            Dim sNombreReceptor As String
            Dim sDireccionReceptor As String
            Dim sCorreoRecpetor As String = ""

            ' Reset so the caller can tell whether an exception occurred in this call.
            _MsgError = Nothing

            Dim sNombreNIT As String
            Dim NumeroAcceso As Long = 0

            Dim response_request As New conectorfelv2.RequestCertificacionFel
            Dim anulacion_request As New conectorfelv2.RequestAnulacionFel

            ' These defaults apply only until the branch's level names are looked up below.
            Dim nivel1 As String = "GUATEMALA"
            Dim nivel2 As String = "GUATEMALA"

            Try
                ' Cleared so that values from a previous document do not survive a failed send.
                _PeticionJSon = Nothing
                _RespuestaJSon = Nothing
                _RespuestaInfile = Nothing

                Dim sEspacios As String = "                         "
                Dim sCeros As String = "00000000"

                ' The work folder is created on first use and emptied on later calls; a file that
                ' cannot be deleted is ignored. Because the folder is emptied first, any JSON file
                ' read at the end was written after this point.
                If Not Directory.Exists("C:\FEL") Then
                    Directory.CreateDirectory("C:\FEL")
                Else
                    Try
                        Kill("C:\FEL\*.*")
                    Catch exArchivos As Exception
                    End Try
                End If

                ' Maps TipoDoc_Id to the request type: 1 gives FACT, 4 gives FCAM, and 3 or 5 give
                ' NCRE. Any other value keeps pTipo as it was passed.
                If .Item("TipoDoc_Id") = 1 Then
                    pTipo = "FACT"
                ElseIf .Item("TipoDoc_Id") = 4 Then
                    pTipo = "FCAM"
                ElseIf .Item("TipoDoc_Id") = 3 Or .Item("TipoDoc_Id") = 5 Then
                    pTipo = "NCRE"
                End If

                '-----------------------------------------
                'Numero de acceso
                '-----------------------------------------
                Dim _Acceso As String = CStr(.Item("Factura_Numero_Acceso"))

                '------------------------------
                'Iniciando datos generales
                '------------------------------
                If Not response_request.Datos_generales("GTQ", Format(pFecha.Date, "yyyy-MM-dd"), pTipo, "", _Acceso, "") Then
                    ' Each builder call returns False when it rejects its input, and each such
                    ' case becomes an exception with its own message, so the final catch reports
                    ' which part failed. The general data use currency GTQ, the document date as
                    ' yyyy-MM-dd and the header's Factura_Numero_Acceso as text.
                    Throw New Exception("Request. No se pudieron procesar los datos generales.")
                End If

                '------------------------------
                'Iniciando datos del emisor
                '------------------------------
                Dim cadDireccion As String = ""


                ' Direccion_FE is used when it has non-blank text; Nothing or only spaces fall
                ' back to the general Direccion.
                If IsNothing(_Sucursal.Col.Direccion_FE) Then
                    cadDireccion = encode(_Sucursal.Col.Direccion)
                Else

                    If _Sucursal.Col.Direccion_FE.Trim.Equals(String.Empty) Then
                        cadDireccion = encode(_Sucursal.Col.Direccion)

                    Else
                        cadDireccion = encode(_Sucursal.Col.Direccion_FE)
                    End If

                End If

                ' "&" must be replaced first, or the entities added after it would be escaped
                ' again. For example, "A&B<C" becomes "A&amp;B&lt;C". An address that ends up
                ' empty becomes "CIUDAD".
                cadDireccion = cadDireccion.Replace("&", "&amp;")
                cadDireccion = cadDireccion.Replace("""", "&quot;")
                cadDireccion = cadDireccion.Replace("<", "&lt;")
                cadDireccion = cadDireccion.Replace(">", "&gt;")
                cadDireccion = cadDireccion.Replace("'", "&apos;")
                cadDireccion = cadDireccion.Replace(Chr(31), "")
                If cadDireccion = "" Then cadDireccion = "CIUDAD"


                ' Names for the branch's two location levels. Both lookups return 'GUATEMALA' when
                ' no row matches or the query fails.
                nivel1 = Devuelve_Nivel1_Nombre(_Sucursal.Col.Emp_Id, _Sucursal.Col.Nivel1_Id)
                nivel2 = Devuelve_Nivel2_Nombre(_Sucursal.Col.Emp_Id, _Sucursal.Col.Nivel1_Id, _Sucursal.Col.Nivel2_Id)

                ' The branch Fax value is converted with CInt, so a non-numeric value throws and
                ' the request is abandoned. The company Cedula is sent without hyphens and in
                ' upper case; for example '1234567-k' becomes '1234567K'.
                If Not response_request.Datos_emisor(
                "GEN",
                CInt(_Sucursal.Col.Fax.ToString()),
                "01001",
                _Empresa.Col.Email,
                "GT",
                nivel1,
                nivel2,
                cadDireccion,
                _Empresa.Col.Cedula.Replace("-", "").ToUpper,
                _Empresa.Col.Nombre,
                _Sucursal.Col.Nombre) Then

                    Throw New Exception("Request. No se pudieron procesar los datos del emisor.")
                End If


                'Datos del receptor
                sNombreReceptor = encode(.Item("NIT_Nombre"))
                ' The receiver name gets the same escaping as the issuer address, with & replaced
                ' first. Unlike the addresses, an empty name is sent as it is.
                sNombreReceptor = sNombreReceptor.Replace("&", "&amp;")
                sNombreReceptor = sNombreReceptor.Replace("""", "&quot;")
                sNombreReceptor = sNombreReceptor.Replace("<", "&lt;")
                sNombreReceptor = sNombreReceptor.Replace(">", "&gt;")
                sNombreReceptor = sNombreReceptor.Replace("'", "&apos;")
                sNombreReceptor = sNombreReceptor.Replace(Chr(31), "")

                sDireccionReceptor = encode(.Item("NIT_Direccion"))
                ' The receiver address is escaped in the same order, and an empty result becomes
                ' 'CIUDAD'.
                sDireccionReceptor = sDireccionReceptor.Replace("&", "&amp;")
                sDireccionReceptor = sDireccionReceptor.Replace("""", "&quot;")
                sDireccionReceptor = sDireccionReceptor.Replace("<", "&lt;")
                sDireccionReceptor = sDireccionReceptor.Replace(">", "&gt;")
                sDireccionReceptor = sDireccionReceptor.Replace("'", "&apos;")
                sDireccionReceptor = sDireccionReceptor.Replace(Chr(31), "")

                If sDireccionReceptor = "" Then
                    sDireccionReceptor = "CIUDAD"
                End If

                ' The e-mail only loses Chr(31) characters; no entity escaping is applied to it.
                sCorreoRecpetor = encode(.Item("NIT_Correo"))
                sCorreoRecpetor = sCorreoRecpetor.Replace(Chr(31), "")

                ' Common spellings of the final-consumer code are rewritten to 'CF' in the header
                ' row itself, so later readers of Datos see the normalized value.
                If .Item("NIT") = "C/F" Or .Item("NIT") = "C-F" Or .Item("NIT") = "C.F." Then
                    .Item("NIT") = "CF"
                End If


                ' Hyphens are removed from the NIT and its letters upper-cased, and the address is
                ' cut to its first 200 characters.
                If Not response_request.Datos_receptor(.Item("NIT").ToString.Replace("-", "").ToUpper,
                                                        sNombreReceptor, "01001",
                                                        sCorreoRecpetor,
                                                        "GT",
                                                        "GUATEMALA",
                                                        "GUATEMALA",
                                                        Mid(sDireccionReceptor, 1, 200),
                                                        "") Then

                    Throw New Exception("Request. No se pudieron procesar los datos del receptor.")

                End If


                ' Tax-free lines are detail rows with Impuesto_Monto 0 and, when a Servicios table
                ' exists, service rows with Impuesto 0. Whether any exist decides if phrase 4 is
                ' added.
                Dim DetalleGT() As DataRow = pDatos.Tables("Detalle").Select("Impuesto_Monto = 0")
                Dim DetalleST() As DataRow = Nothing
                If pDatos.Tables.Contains("Servicios") Then
                    DetalleST = pDatos.Tables("Servicios").Select("Impuesto = 0")
                End If


                'Frases: Valor 1 y 2 siempre deben enviarse.
                If .Item("TipoDoc_Id") = 1 Then

                    ' Types 1 and 4 always carry phrases 1 and 2. They add phrase 4 with code 9
                    ' once when any tax-free detail or service line exists, so one zero-tax
                    ' service line is enough even if every goods line is taxed.
                    If Not response_request.Frases(1, 1, "", "") Then
                        Throw New Exception("Request. No se pudo adjuntar la frase 1.")
                    End If

                    If Not response_request.Frases(2, 1, "", "") Then
                        Throw New Exception("Request. No se pudo adjuntar la frase 2.")
                    End If

                    ' DetalleST is Nothing when there is no Servicios table, and then only the
                    ' detail rows are checked.
                    If Not IsNothing(DetalleST) Then
                        If DetalleGT.Length > 0 Or DetalleST.Length > 0 Then
                            '4 : Única frase que deberá contemplar en los envíos de documentos por servicio de 
                            'facturación electrónica todos los escenarios que se configuren. 
                            If Not response_request.Frases(4, 9, "", "") Then
                                Throw New Exception("Request. No se pudo adjuntar la frase 4.")
                            End If
                        End If
                    Else

                        If DetalleGT.Length > 0 Then

                            '4 : Única frase que deberá contemplar en los envíos de documentos por servicio de 
                            'facturación electrónica todos los escenarios que se configuren. 
                            If Not response_request.Frases(4, 9, "", "") Then
                                Throw New Exception("Request. No se pudo adjuntar la frase 4.")
                            End If

                        End If

                    End If

                ElseIf .Item("TipoDoc_Id") = 4 Then

                    If Not response_request.Frases(1, 1, "", "") Then
                        Throw New Exception("Request. No se pudo adjuntar la frase 1.")
                    End If

                    If Not response_request.Frases(2, 1, "", "") Then
                        Throw New Exception("Request. No se pudo adjuntar la frase 2.")
                    End If


                    If Not IsNothing(DetalleST) Then
                        If DetalleGT.Length > 0 Or DetalleST.Length > 0 Then
                            If Not response_request.Frases(4, 9, "", "") Then
                                Throw New Exception("Request. No se pudo adjuntar la frase 4.")
                            End If
                        End If
                    Else
                        If DetalleGT.Length > 0 Then
                            If Not response_request.Frases(4, 9, "", "") Then
                                Throw New Exception("Request. No se pudo adjuntar la frase 4.")
                            End If

                        End If

                    End If

                    ' Exchange invoices, type 4, add the exchange complement and one installment.
                    ' The installment is due on pFecha plus Cliente_Plazo days and its amount is
                    ' the header Total; with a plazo of 30 it falls 30 days after pFecha.
                    If Not response_request.Complemento_cambiaria("FacturaCambiaria", "Factura Cambiaria", "TEXT") Then
                        Throw New Exception("Request. No se pudo adjuntar el complemento para factura cambiaria.")
                    End If

                    If Not response_request.Abonos_factura_cambiaria(
                                    pFecha.AddDays(.Item("Cliente_Plazo")),
                                    "1",
                                    .Item("Total")) Then

                        Throw New Exception("Request. No se pudo adjuntar el abono a factura cambiaria.")
                    End If


                ElseIf .Item("TipoDoc_Id") = 3 Or .Item("TipoDoc_Id") = 5 Then

                    ' Types 3 and 5 carry phrases 1 and 2 only, plus a note complement that
                    ' references the original document through the Devolucion row.
                    If Not response_request.Frases(1, 1, "", "") Then
                        Throw New Exception("Request. No se pudo adjuntar la frase 1.")
                    End If

                    If Not response_request.Frases(2, 1, "", "") Then
                        Throw New Exception("Request. No se pudo adjuntar la frase 2.")
                    End If

                    Dim dr_Devolucion As DataRow = pDatos.Tables("Devolucion").Rows(0)

                    ' When the original's Factura_Autorizacion_DTE is '0' the complement is
                    ' flagged 'Antiguo'; otherwise that argument is empty. In both branches a
                    ' blank or single-space Nota_Encabezado becomes 'NC' in the header row before
                    ' it is sent.
                    If dr_Devolucion.Item("Factura_Autorizacion_DTE") = "0" Then

                        If .Item("Nota_Encabezado") = "" Or .Item("Nota_Encabezado") = " " Then
                            .Item("Nota_Encabezado") = "NC"
                        End If
                        If Not response_request.Complemento_notas("TEXT",
                                                                       "TEXT",
                                                                       "TEXT",
                                                                       Format(dr_Devolucion.Item("Fecha_Referencia"), "yyyy-MM-dd"),
                                                                       .Item("Nota_Encabezado"),
                                                                       dr_Devolucion.Item("Resolucion_id_Factura"),
                                                                       "Antiguo",
                                                                       dr_Devolucion.Item("Serie_id_Factura"),
                                                                       dr_Devolucion.Item("Factura_Numero")) _
                        Then
                            Throw New Exception("Request. No se pudo adjuntar el complemento para NC.")
                        End If

                    Else

                        If .Item("Nota_Encabezado") = "" Or .Item("Nota_Encabezado") = " " Then
                            .Item("Nota_Encabezado") = "NC"
                        End If

                        If Not response_request.Complemento_notas("TEXT",
                                                                       "TEXT",
                                                                       "TEXT",
                                                                       Format(dr_Devolucion.Item("Fecha_Referencia"), "yyyy-MM-dd"),
                                                                       .Item("Nota_Encabezado"),
                                                                       dr_Devolucion.Item("Resolucion_id_Factura"),
                                                                       "",
                                                                       dr_Devolucion.Item("Serie_id_Factura"),
                                                                       dr_Devolucion.Item("Factura_Numero")) _
                        Then
                            Throw New Exception("Request. No se pudo adjuntar el complemento para NC.")
                        End If
                    End If

                End If

                'Totales
                Dim iTotalBienes As Double = 0
                ' Running sums over all items: iTotalesImpuestos adds each line's tax,
                ' iTotalLinea, and iTotalBienes adds each line's final amount, iImpuestoLinea.
                ' They feed total_impuestos and Totales after the loops.
                Dim iTotalesImpuestos As Double = 0


                'Detalle de la factura
                Dim iCantidad As Double = 0
                ' These per-line values are all reset at the top of each row so nothing carries
                ' over from the previous line. Each Format call rounds to six decimals, and the
                ' string converts back to Double on assignment.
                Dim iTotal_Exento As Double = 0
                Dim iTotal_Gravado As Double = 0
                Dim iTotal As Double = 0
                Dim iTotalLinea As Double = 0
                Dim iPrecioTotalItem As Double = 0
                Dim iPrecioAntesImpuesto As Double = 0
                Dim iPrecioUnitario As Double
                Dim iPorcDescuento As Double = 0
                Dim iFactorImpuesto As Double = 0
                Dim iPorcImpuesto As Double = 0
                Dim iMontoImpuesto As Double
                Dim iImpuestoLinea As Double = 0
                Dim iTotalItem As Double = 0

                Dim iDescuentoTotal As Double = 0
                Dim iPrecioConImpuesto As Double = 0
                Dim iTotalBruto As Double = 0
                Dim iTotalConDescuento As Double = 0

                Dim iPrecioAntesImpuestoConDescuento As Double


                ' Quantity is taken as an absolute value, so lines stored with negative quantities
                ' send positive amounts.
                For Each dr_Detalle In pDatos.Tables("Detalle").Rows

                    iCantidad = Math.Abs(dr_Detalle("Cantidad"))
                    iPrecioConImpuesto = 0
                    iTotalBruto = 0
                    iDescuentoTotal = 0
                    iTotalConDescuento = 0
                    iPrecioUnitario = 0
                    iPorcDescuento = 0
                    iPorcImpuesto = 0
                    iFactorImpuesto = 0
                    iPrecioAntesImpuestoConDescuento = 0
                    iMontoImpuesto = 0
                    iPrecioTotalItem = 0
                    iTotal = 0
                    iTotal_Gravado = 0
                    iTotalItem = 0
                    iTotal_Exento = 0
                    iPrecioAntesImpuesto = 0
                    iImpuestoLinea = 0

                    'Incluye impuestos
                    If dr_Detalle("Descuento_Monto") > 0 Then

                        '----------------------------------------------------
                        'Esta funcionalidad solo aplica para cuando hay descuentos.
                        '----------------------------------------------------
                        iPrecioConImpuesto = dr_Detalle("Precio_Unitario") + dr_Detalle("Impuesto_Monto")

                        ' iTotalBruto, iDescuentoTotal and iTotalConDescuento are computed from
                        ' the stored tax amount, while the values actually sent are recomputed
                        ' below from the percentages.
                        iTotalBruto = iPrecioConImpuesto * Math.Abs(dr_Detalle("Cantidad"))

                        iDescuentoTotal = dr_Detalle("Descuento_Monto") * dr_Detalle("Cantidad")

                        iTotalConDescuento = Format(iTotalBruto - iDescuentoTotal, "####0.00")

                        iPrecioUnitario = Format(dr_Detalle("Precio_Unitario"), "####0.000000")

                        iPorcDescuento = Format(dr_Detalle("Descuento_Porc") / 100, "####0.000000")

                        iPorcImpuesto = Format(dr_Detalle("Impuesto_Porc") / 100, "####0.000000")
                        ' iFactorImpuesto is not rounded; with 12 percent it is 1.12 and is used
                        ' to take the tax back out of iTotalItem.
                        iFactorImpuesto = 1 + (dr_Detalle("Impuesto_Porc") / 100)

                        ' Traced with Precio_Unitario 100, Descuento_Porc 10, Impuesto_Porc 12 and
                        ' Cantidad 2. Unit discount is 10 and tax (100 − 10) × 0.12 = 10.8, giving
                        ' price 110.8 and total 221.6. iTotal_Gravado is 20, the discount, so
                        ' iTotalItem is 201.6. Tax iTotalLinea is 21.6, base iTotal_Exento is 180,
                        ' and iImpuestoLinea is (90 + 10.8) × 2 = 201.6.
                        iPrecioAntesImpuestoConDescuento = Format(iPrecioUnitario * iPorcDescuento, "####0.000000")
                        iMontoImpuesto = Format((iPrecioUnitario - iPrecioAntesImpuestoConDescuento) * iPorcImpuesto, "####0.000000")

                        iPrecioTotalItem = Format(iPrecioUnitario + iMontoImpuesto, "####0.000000")

                        iTotal = Format(iPrecioTotalItem * Math.Abs(dr_Detalle("Cantidad")), "####0.000000")

                        iTotal_Gravado = Format(iPrecioAntesImpuestoConDescuento * Math.Abs(dr_Detalle("Cantidad")), "####0.000000")

                        iTotalItem = Format(iTotal - iTotal_Gravado, "####0.000000")

                        iTotalLinea = Format(iMontoImpuesto * Math.Abs(dr_Detalle("Cantidad")), "####0.000000")

                        ' With zero tax the line amount is already the base; otherwise dividing by
                        ' the factor removes the tax, for example 201.6 / 1.12 = 180.
                        If iMontoImpuesto = 0 Then
                            iTotal_Exento = Format(iTotalItem, "####0.000000")
                        Else
                            iTotal_Exento = Format(iTotalItem / iFactorImpuesto, "####0.000000")
                        End If

                        iPrecioAntesImpuesto = Format((Format(iPrecioUnitario, "####0.000000") - Format(iPrecioAntesImpuestoConDescuento, "####0.000000")) + Format(iMontoImpuesto, "####0.000000"), "####0.000000")

                        iImpuestoLinea = Format(iPrecioAntesImpuesto * Math.Abs(dr_Detalle("Cantidad")), "####0.000000")

                    Else

                        ' Undiscounted line traced with Precio_Unitario 100, Impuesto_Monto 12 and
                        ' Cantidad 2. This gives price 112, total 224, discount 0, tax 24, base
                        ' 224 − 24 = 200 and iImpuestoLinea 224. Here the stored tax amount is
                        ' used directly instead of the percentage.
                        iMontoImpuesto = Format(dr_Detalle("Impuesto_Monto"), "####0.000000")
                        iPrecioAntesImpuestoConDescuento = 0
                        iPrecioUnitario = Format(dr_Detalle("Precio_Unitario"), "####0.000000")
                        iPrecioTotalItem = Format(iPrecioUnitario + iMontoImpuesto, "####0.000000")
                        iTotal = Format(iPrecioTotalItem * Math.Abs(dr_Detalle("Cantidad")), "####0.000000")
                        iTotal_Gravado = 0
                        iTotalItem = Format(iTotal, "####0.000000")
                        iTotalLinea = Format(iMontoImpuesto * Math.Abs(dr_Detalle("Cantidad")), "####0.000000")
                        If iMontoImpuesto = 0 Then
                            iTotal_Exento = Format(iTotal, "####0.000000")
                        Else
                            iTotal_Exento = Format(iTotal - iTotalLinea, "####0.000000")
                        End If

                        iPrecioAntesImpuesto = Format((Format(iPrecioUnitario, "####0.000000") - Format(iPrecioAntesImpuestoConDescuento, "####0.000000")) + Format(iMontoImpuesto, "####0.000000"), "####0.000000")

                        iImpuestoLinea = Format(iPrecioAntesImpuesto * Math.Abs(dr_Detalle("Cantidad")), "####0.000000")

                    End If

                    'Acumulados
                    sNombreNIT = dr_Detalle.Item("Articulo_Nombre")
                    ' The article name is escaped like the addresses, but it is not passed through
                    ' encode and keeps any Chr(31).
                    sNombreNIT = sNombreNIT.Replace("&", "&amp;")
                    sNombreNIT = sNombreNIT.Replace("""", "&quot;")
                    sNombreNIT = sNombreNIT.Replace("<", "&lt;")
                    sNombreNIT = sNombreNIT.Replace(">", "&gt;")
                    sNombreNIT = sNombreNIT.Replace("'", "&apos;")

                    ' Zero-tax items are sent with code 2 and taxed items with 1; apart from that
                    ' the two calls are identical. Es_Servicio 1 gives 'S' and any other value
                    ' gives 'B'. Rows loaded by Crea_Query_Detalle always carry 0.
                    If iMontoImpuesto = 0 Then
                        If Not response_request.Item_un_impuesto(
                            IIf(dr_Detalle("Es_Servicio") = 1, "S", "B"),
                            "UND",
                            CStr(iCantidad),
                            sNombreNIT,
                            i_Idx,
                            CStr(iPrecioTotalItem),
                            CStr(iTotal),
                            CStr(iTotal_Gravado),
                            CStr(iImpuestoLinea),
                            "IVA",
                            2,
                            "",
                            CStr(iTotal_Exento),
                            CStr(iTotalLinea)) Then

                            Throw New Exception("Request. Problemas al procesar el detalle de la factura.")
                        End If

                    Else
                        If Not response_request.Item_un_impuesto(
                            IIf(dr_Detalle("Es_Servicio") = 1, "S", "B"),
                            "UND",
                            CStr(iCantidad),
                            sNombreNIT,
                            i_Idx,
                            CStr(iPrecioTotalItem),
                            CStr(iTotal),
                            CStr(iTotal_Gravado),
                            CStr(iImpuestoLinea),
                            "IVA",
                            1,
                            "",
                            CStr(iTotal_Exento),
                            CStr(iTotalLinea)) Then

                            Throw New Exception("Request. Problemas al procesar el detalle de la factura.")

                        End If

                    End If

                    iTotalesImpuestos = iTotalesImpuestos + iTotalLinea
                    iTotalBienes = iTotalBienes + iImpuestoLinea

                    ' i_Idx numbers items from 1 across the detail rows and then the service rows;
                    ' three detail rows and two services give 1 to 5.
                    i_Idx += 1

                Next

                ' A table named Servicios exists only when Crea_Query_Servicios found rows.
                ' Otherwise Consulta_Factura_Servicios supplies an unnamed empty table, the
                ' DataSet gives it a default name, and this block is skipped.
                If pDatos.Tables.Contains("Servicios") Then

                    'Aquí procesará el detalle de servicios que aplicaron cuando no existe impuesto.
                    Dim _Articulo_Nombre As String = ""
                    For Each dr_Detalle In pDatos.Tables("Servicios").Rows
                        ' Each service counts as one unit.
                        iCantidad = 1
                        iPrecioConImpuesto = 0
                        iTotalBruto = 0
                        iDescuentoTotal = 0
                        iTotalConDescuento = 0
                        iPrecioUnitario = 0
                        iPorcDescuento = 0
                        iPorcImpuesto = 0
                        iFactorImpuesto = 0
                        iPrecioAntesImpuestoConDescuento = 0
                        iMontoImpuesto = 0
                        iPrecioTotalItem = 0
                        iTotal = 0
                        iTotal_Gravado = 0
                        iTotalItem = 0
                        iTotal_Exento = 0
                        iPrecioAntesImpuesto = 0
                        iImpuestoLinea = 0

                        _Articulo_Nombre = dr_Detalle.Item("Servicio_Nombre")

                        '-------------------------------------------
                        'subtotal  es dr_Detalle.Item("Monto")
                        'total     es dr_Detalle.Item("Total")
                        '-------------------------------------------
                        iMontoImpuesto = CDbl(Format(
                                                    dr_Detalle.Item("Total") -
                                                    dr_Detalle.Item("Monto"),
                                                    "####0.000000"))
                        iPrecioAntesImpuestoConDescuento = 0

                        iPrecioUnitario = CDbl(Format(dr_Detalle.Item("Monto"), "####0.000000"))

                        iPrecioTotalItem = CDbl(Format(iPrecioUnitario + iMontoImpuesto, "####0.000000"))

                        iTotal = CDbl(Format(iPrecioTotalItem * iCantidad, "####0.000000"))

                        iTotal_Gravado = 0

                        iTotalItem = CDbl(Format(iTotal, "####0.000000"))

                        iTotalLinea = CDbl(Format(iMontoImpuesto * iCantidad, "####0.000000"))

                        If iMontoImpuesto = 0 Then
                            iTotal_Exento = CDbl(Format(iTotal, "####0.000000"))
                        Else
                            iTotal_Exento = CDbl(Format(iTotal - iTotalLinea, "####0.000000"))
                        End If

                        iPrecioAntesImpuesto = CDbl(Format(
                                CDbl(Format(iPrecioUnitario, "####0.000000")) -
                                CDbl(Format(iPrecioAntesImpuestoConDescuento, "####0.000000")) +
                                CDbl(Format(iMontoImpuesto, "####0.000000")),
                                "####0.000000"))

                        iImpuestoLinea = CDbl(Format(iPrecioAntesImpuesto * iCantidad, "####0.000000"))

                        'Acumulados
                        sNombreNIT = _Articulo_Nombre
                        sNombreNIT = sNombreNIT.Replace("&", "&amp;")
                        sNombreNIT = sNombreNIT.Replace("""", "&quot;")
                        sNombreNIT = sNombreNIT.Replace("<", "&lt;")
                        sNombreNIT = sNombreNIT.Replace(">", "&gt;")
                        sNombreNIT = sNombreNIT.Replace("'", "&apos;")


                        ' Services are always sent as 'S', and their tax code follows the same 2
                        ' or 1 rule as the detail rows.
                        If iMontoImpuesto = 0 Then
                            If Not response_request.Item_un_impuesto(
                                "S",
                                "UND",
                                CStr(iCantidad),
                                sNombreNIT,
                                i_Idx,
                                CStr(iPrecioTotalItem),
                                CStr(iTotal),
                                CStr(iTotal_Gravado),
                                CStr(iImpuestoLinea),
                                "IVA",
                                2,
                                "",
                                CStr(iTotal_Exento),
                                CStr(iTotalLinea)) Then

                                Throw New Exception("Request. Problemas al procesar el detalle de la factura.")
                            End If

                        Else

                            If Not response_request.Item_un_impuesto(
                               "S",
                               "UND",
                               CStr(iCantidad),
                               sNombreNIT,
                               i_Idx,
                               CStr(iPrecioTotalItem),
                               CStr(iTotal),
                               CStr(iTotal_Gravado),
                               CStr(iImpuestoLinea),
                               "IVA",
                               1,
                               "",
                               CStr(iTotal_Exento),
                               CStr(iTotalLinea)) Then

                                Throw New Exception("Request. Problemas al procesar el detalle de la factura.")
                            End If

                        End If

                        iTotalesImpuestos = iTotalesImpuestos + iTotalLinea
                        iTotalBienes = iTotalBienes + iImpuestoLinea

                        i_Idx += 1

                    Next

                End If

                'Totales de impuesto
                If Not response_request.total_impuestos("IVA", Format(iTotalesImpuestos, "####0.000000")) Then
                    ' The IVA total is the sum of every line's tax formatted to six decimals; for
                    ' the detail and service lines traced above it is 24 + 6 = 30.
                    Throw New Exception("Request. Problemas al procesar el detalle de impuesto de la factura.")
                End If

                ' The document total is the sum of the line amounts, for example 224 + 56 = 280,
                ' rounded to six decimals before it is sent as text.
                iTotalBienes = Format(iTotalBienes, "####0.000000")

                '---------------
                'Totales
                '---------------
                If Not response_request.Totales(CStr(iTotalBienes)) Then
                    Throw New Exception("Request. Problemas al procesar el total de la factura.")
                End If


                ' Two fixed addenda are attached. Their results overwrite each other and are not
                ' checked, so a failed addendum does not stop the send.
                bAdenda = response_request.Adendas("Codigo_cliente", "C01")
                bAdenda = response_request.Adendas("Observaciones", "ESTA ES UNA ADENDA")

                bAgregar_Adendas = response_request.Agregar_adendas()


                ' The chain's prefix is passed in two positions, together with the certificate
                ' key, the document identifier, the company e-mail and the signing key; the last
                ' argument is True.
                Dim responseFact As String = response_request.enviar_peticion_fel(_ParamCadena.Param.Prefijo_FE,
                                                                                _ParamCadena.Param.Llave_Certificado,
                                                                                pFactura_Identificacion_FEL,
                                                                                _Empresa.Col.Email,
                                                                                _ParamCadena.Param.Prefijo_FE,
                                                                                _ParamCadena.Param.Llave_Firma,
                                                                                True) 'Multiemisor

                ' The reply is split on commas into key:value pieces, and element 0 carries the
                ' respuesta flag.
                _RespuestaInfile = responseFact.Split(","c)

                ' For example 'respuesta:False' becomes 'false' and returns False with _MsgError
                ' still Nothing. Any other first element counts as accepted.
                If _RespuestaInfile(0).Replace("respuesta:", "").ToLower = "false" Then
                    Return False
                End If

                ' Both files are named after the document identifier. If either is missing,
                ' ReadAllText throws and the catch returns False even though the reply said true.
                _PeticionJSon = System.IO.File.ReadAllText("C:\FEL\" & pFactura_Identificacion_FEL & "_PETICION.json")
                _RespuestaJSon = System.IO.File.ReadAllText("C:\FEL\" & pFactura_Identificacion_FEL & "_RESPUESTA.json")

                Return True

            Catch ex As Exception
                _MsgError = ex.Message
                ' Saved with the exception's Source as the origin label.
                MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                Return False
            End Try

        End With

    End Function


    ''' <summary>
    ''' These are the table-manager contract members. Each returns 0 or False and Record_Load does
    ''' nothing, so callers must use the named methods above.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

    Public Overrides Function Insert() As Boolean
        Return False
    End Function

    Public Overrides Function List(Param As AccesoTablas.ParamFilter) As Boolean
        Return False
    End Function

    Public Overrides Function ListKey() As Boolean
        Return False
    End Function

    Public Overrides Function Modify() As Boolean
        Return False
    End Function

    Protected Overrides Sub Record_Load()
    End Sub

    Public Overrides Function Remove() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Reads the service lines of one document from the pTabla-prefixed detail-service table joined
    ''' to PV_Servicio by company and service id. It exposes Monto, Total and Impuesto. It returns
    ''' the table named 'Servicios' when there are rows and Nothing when there are none, and it
    ''' throws when the query fails. The prefix 'Ticket' or 'Factura' chooses the source table.
    ''' </summary>
    Private Function Crea_Query_Servicios(ByVal pEmp_id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pFactura_id As Integer, ByVal pTabla As String) As DataTable

        Dim Sel_Prd_TQ_Temp As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

        Sel_Prd_TQ_Temp.Selected(New AccesoDatos.TCast(New AccesoDatos.TField("A", "Servicio_Id"), WELVAVEX.AccesoDatos.TypeField.Int, "Servicio_id"))
        Sel_Prd_TQ_Temp.Selected(New AccesoDatos.TField("B", "Servicio_Nombre"))
        Sel_Prd_TQ_Temp.Selected(New AccesoDatos.TField("A", "Detalle_Monto", "Monto"))
        Sel_Prd_TQ_Temp.Selected(New AccesoDatos.TField("A", "Detalle_Total", "Total"))
        Sel_Prd_TQ_Temp.Selected(New AccesoDatos.TField("A", "Detalle_Impuesto", "Impuesto"))

        Sel_Prd_TQ_Temp.From(New AccesoDatos.TFrom(pTabla + "_Detalle_Servicio", "A", True))
        Sel_Prd_TQ_Temp.From(New AccesoDatos.TFrom("PV_Servicio", "B", True))

        Sel_Prd_TQ_Temp.Where(New AccesoDatos.TField("A", "Emp_id"), AccesoDatos.OperadoresFiltros.igual,
                              New AccesoDatos.TField("B", "Emp_id"))
        Sel_Prd_TQ_Temp.Where(New AccesoDatos.TField("A", "Servicio_Id"), AccesoDatos.OperadoresFiltros.igual,
                              New AccesoDatos.TField("B", "Servicio_Id"))

        Sel_Prd_TQ_Temp.Where(New AccesoDatos.TField("A", "Emp_id"), AccesoDatos.OperadoresFiltros.igual,
                              New AccesoDatos.TField(pEmp_id))
        Sel_Prd_TQ_Temp.Where(New AccesoDatos.TField("A", "TipoDoc_Id"), AccesoDatos.OperadoresFiltros.igual,
                              New AccesoDatos.TField(pTipoDoc_Id))
        Sel_Prd_TQ_Temp.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.igual,
                              New AccesoDatos.TField(pSuc_id))
        Sel_Prd_TQ_Temp.Where(New AccesoDatos.TField("A", "Caja_Id"), AccesoDatos.OperadoresFiltros.igual,
                              New AccesoDatos.TField(pCaja_id))
        Sel_Prd_TQ_Temp.Where(New AccesoDatos.TField("A", "Factura_Id"), AccesoDatos.OperadoresFiltros.igual,
                              New AccesoDatos.TField(pFactura_id))

        If Sel_Prd_TQ_Temp.Open() Then

            If Sel_Prd_TQ_Temp.Data.Rows.Count > 0 Then
                Sel_Prd_TQ_Temp.Data.TableName = "Servicios"
                Return Sel_Prd_TQ_Temp.Data
            Else
                Return Nothing
            End If

        Else
            Throw New Exception("Error al consultar los servicios. " + Sel_Prd_TQ_Temp.MSG_Error)
        End If

    End Function

    Private Function Consulta_Factura_Servicios(ByVal pEmp_id As Integer,
                                                ByVal pTipoDoc_Id As Integer,
                                                ByVal pSuc_id As Integer,
                                                ByVal pCaja_id As Integer,
                                                ByVal pFactura_id As Integer) As DataTable
        ' Tries the ticket service table first, then the invoice one. With no rows in either it
        ' returns a new empty table, so services are optional for every document.
        Dim sdt As DataTable = Crea_Query_Servicios(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_id, "Ticket")

        If sdt Is Nothing Then
            sdt = Crea_Query_Servicios(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_id, "Factura")
            If sdt Is Nothing Then
                sdt = New DataTable
            End If
        End If

        Return sdt
    End Function


    ''' <summary>
    ''' Replaces Datos with a fresh DataSet and fills it in order: header and detail, both required;
    ''' services, an empty table if none; payment types only for FacturaContado; and Devolucion only
    ''' for TiquetsCancelados and NotaCredito. A loader exception propagates to
    ''' Inserta_Factura_Electronica and leaves Datos partly filled.
    ''' </summary>
    Private Sub Consulta_Factura(ByVal pEmp_id As Integer,
                                 ByVal pTipoDoc_Id As Integer,
                                 ByVal pSuc_id As Integer,
                                 ByVal pCaja_id As Integer,
                                 ByVal pFactura_id As Integer,
                                 ByVal pOrigen As String)

        Datos = New DataSet

        Datos.Tables.Add(Consulta_Factura_Encabezado(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_id, pOrigen))
        Datos.Tables.Add(Consulta_Factura_Detalle(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_id))

        Datos.Tables.Add(Consulta_Factura_Servicios(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_id))


        If pTipoDoc_Id = TTipoDoc.FacturaContado Then
            Datos.Tables.Add(Consulta_Factura_FormaPago(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_id))
        End If

        If pTipoDoc_Id = TTipoDoc.TiquetsCancelados Or pTipoDoc_Id = TTipoDoc.NotaCredito Then
            Datos.Tables.Add(Consulta_Factura_Devolucion(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_id))
        End If

    End Sub

    ''' <summary>
    ''' Looks up the header in the ticket table first and throws when neither table holds the
    ''' document.
    ''' </summary>
    Private Function Consulta_Factura_Encabezado(ByVal pEmp_id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pFactura_id As Integer, ByVal pOrigen As String) As DataTable

        Dim sdt As DataTable = Crea_Query_Encabezado(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_id, "Ticket_Encabezado", pOrigen)
        If sdt Is Nothing Then
            sdt = Crea_Query_Encabezado(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_id, "Factura_Encabezado", pOrigen)
            If sdt Is Nothing Then
                Throw New Exception("No existe la factura indicada")
            End If
        End If

        Return sdt

    End Function

    ''' <summary>
    ''' Looks up the detail lines in the ticket table first and throws when neither table has any
    ''' line for the document.
    ''' </summary>
    Private Function Consulta_Factura_Detalle(ByVal pEmp_id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pFactura_id As Integer) As DataTable

        Dim sdt As DataTable = Crea_Query_Detalle(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_id, "Ticket")

        If sdt Is Nothing Then
            sdt = Crea_Query_Detalle(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_id, "Factura")
            If sdt Is Nothing Then
                Throw New Exception("No existe el detalle de la factura indicada")
            End If
        End If

        Return sdt

    End Function

    ''' <summary>
    ''' Reads the document notes from the ticket table first. It returns an empty DataTable when
    ''' neither table has them. Because Crea_Query_Otros also returns Nothing on a query failure, an
    ''' error looks the same as a missing row here.
    ''' </summary>
    Private Function Consulta_Factura_Otros(ByVal pEmp_id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pFactura_id As Integer) As DataTable
        Dim sdt As DataTable = Crea_Query_Otros(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_id, "Ticket")

        If sdt Is Nothing Then
            sdt = Crea_Query_Otros(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_id, "Factura")
            If sdt Is Nothing Then
                sdt = New DataTable
            End If
        End If
        Return sdt
    End Function

    ''' <summary>
    ''' Distinct payment type ids for the document. The last argument names the key column prefix,
    ''' so the ticket table is filtered on Ticket_Id and the invoice table on Factura_Id. Throws
    ''' when neither table has rows.
    ''' </summary>
    Private Function Consulta_Factura_FormaPago(ByVal pEmp_id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pFactura_id As Integer) As DataTable

        Dim sdt As DataTable = Crea_Query_DetalleFormaPago(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_id,
                                                           "Ticket_Forma_Pago", "Ticket")

        If sdt Is Nothing Then
            sdt = Crea_Query_DetalleFormaPago(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_id, "Factura_Forma_Pago",
                                              "Factura")
            If sdt Is Nothing Then
                Throw New Exception("No existe las formas de pago de la factura indicada")
            End If
        End If

        Return sdt

    End Function

    Private Function Consulta_Factura_Devolucion(ByVal pEmp_id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pFactura_id As Integer) As DataTable

        '1. Consulta Facturas de ticket de PV.
        Dim sdt As DataTable = Crea_Query_Devolucion(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_id, "Ticket")

        '2. No hay datos. Consulta en facturas.
        If sdt Is Nothing OrElse sdt.Rows.Count = 0 Then
            ' Crea_Query_Devolucion returns a table even when it is empty, so this fallback also
            ' runs on zero rows. An empty invoice result is returned as it is.
            sdt = Crea_Query_Devolucion(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_id, "Factura")
            If sdt Is Nothing Then
                Throw New Exception("Problemas al consultar devoluciones")
            End If
        End If

        Return sdt
    End Function

    ''' <summary>
    ''' Copies the certified identifiers from the header row into the source document. It tries
    ''' Ticket_Encabezado first and Factura_Encabezado when no ticket row was updated. True means
    ''' one of the two updates changed a row; SQL errors are thrown from
    ''' Crea_Query_Actualiza_Factura.
    ''' </summary>
    Private Function Actualiza_Factura(ByVal pEmp_id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pFactura_id As Integer, ByVal pData As DataSet) As Boolean
        Dim _Resultado As Boolean = False

        If Crea_Query_Actualiza_Factura(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_id, "Ticket_Encabezado", pData) Then
            _Resultado = True
        Else
            If Crea_Query_Actualiza_Factura(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_id, "Factura_Encabezado", pData) Then
                _Resultado = True
            End If
        End If

        Return _Resultado

    End Function


    ''' <summary>
    ''' Copies the queue row into FE_Cola_Contingencia_Histo together with the serie, trimmed UID
    ''' and number from the last successful certification. It throws on failure so the caller's
    ''' transaction rolls back. CLng(_NumeroDTE) needs a number parsed for this row.
    ''' </summary>
    Public Sub Insertar_Cola_Histo(ByVal pRow As DataRow)

        Dim Ins_Bitacora As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)

        Ins_Bitacora.Into("Cola_id", New WELVAVEX.AccesoDatos.TValue(pRow.Item("Cola_id")))
        Ins_Bitacora.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(pRow.Item("Emp_Id")))
        Ins_Bitacora.Into("TipoDoc_id", New WELVAVEX.AccesoDatos.TValue(pRow.Item("TipoDoc_id")))
        Ins_Bitacora.Into("SubDoc_id", New WELVAVEX.AccesoDatos.TValue(pRow.Item("SubDoc_id")))
        Ins_Bitacora.Into("Suc_Id", New WELVAVEX.AccesoDatos.TValue(pRow.Item("Suc_Id")))
        Ins_Bitacora.Into("Caja_Id", New WELVAVEX.AccesoDatos.TValue(pRow.Item("Caja_Id")))
        Ins_Bitacora.Into("Factura_Id", New WELVAVEX.AccesoDatos.TValue(pRow.Item("Factura_Id")))
        Ins_Bitacora.Into("Cola_Origen", New WELVAVEX.AccesoDatos.TValue(pRow.Item("Cola_Origen")))
        Ins_Bitacora.Into("Cola_MSG_ERROR", New WELVAVEX.AccesoDatos.TValue(pRow.Item("Cola_MSG_ERROR")))
        Ins_Bitacora.Into("Cola_Intento", New WELVAVEX.AccesoDatos.TValue(pRow.Item("Cola_Intento")))
        Ins_Bitacora.Into("Cola_Fecha", New WELVAVEX.AccesoDatos.TValue(pRow.Item("Cola_Fecha")))
        Ins_Bitacora.Into("Cola_Ultima_Envio", New WELVAVEX.AccesoDatos.TValue(pRow.Item("Cola_Ultima_Envio")))
        Ins_Bitacora.Into("Factura_Identificador_FE", New WELVAVEX.AccesoDatos.TValue(pRow.Item("Factura_Identificador_FE")))
        Ins_Bitacora.Into("Factura_Numero_Acceso", New WELVAVEX.AccesoDatos.TValue(pRow.Item("Factura_Numero_Acceso")))
        Ins_Bitacora.Into("Serie_Id", New WELVAVEX.AccesoDatos.TValue(_SerieDTE))
        Ins_Bitacora.Into("Resolucion_Id", New WELVAVEX.AccesoDatos.TValue(LTrim(RTrim(_UIDDTE))))
        Ins_Bitacora.Into("Factura_Numero", New WELVAVEX.AccesoDatos.TValue(CLng(_NumeroDTE)))
        Ins_Bitacora.Table = "FE_Cola_Contingencia_Histo"


        If Not Ins_Bitacora.Execute Then
            Throw New Exception("Error al insertar. " & Ins_Bitacora.MSG_Error)
        End If

    End Sub

    ''' <summary>
    ''' Records a failed try on the queue row: Cola_Intento is raised by one on the server, the
    ''' current _MsgError is stored, and the database's current date-time becomes the last send. It
    ''' throws on failure so the row's transaction rolls back.
    ''' </summary>
    Public Sub Actualizo_Cola_Actual(ByVal pRow As DataRow)
        Dim Del_Bitacora As New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)
        Del_Bitacora.Table = "FE_Cola_Contingencia"
        Del_Bitacora.SetValue("Cola_Intento", New WELVAVEX.AccesoDatos.TExpOperation(New WELVAVEX.AccesoDatos.TField("Cola_Intento"), WELVAVEX.AccesoDatos.OperacionExp.Suma, New WELVAVEX.AccesoDatos.TValue(1)))
        Del_Bitacora.SetValue("Cola_MSG_ERROR", New WELVAVEX.AccesoDatos.TValue(_MsgError))
        Del_Bitacora.SetValue("Cola_Ultima_Envio", New WELVAVEX.AccesoDatos.TGetDate)
        Del_Bitacora.Where(New WELVAVEX.AccesoDatos.TField("Cola_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(pRow.Item("Cola_id")))

        If Not Del_Bitacora.Execute Then
            Throw New Exception("Error al actualizar. " & Del_Bitacora.MSG_Error)
        End If
    End Sub

    ''' <summary>
    ''' Removes the queue row by Cola_id after it has been copied to history, and throws on failure.
    ''' </summary>
    Public Sub Borra_Cola_Actual(ByVal pRow As DataRow)
        Dim Del_Bitacora As New WELVAVEX.AccesoDatos.TDelete(Me._Transaccion.Conexion)
        Del_Bitacora.Where(New WELVAVEX.AccesoDatos.TField("Cola_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(pRow.Item("Cola_id")))
        Del_Bitacora.Table = "FE_Cola_Contingencia"
        If Not Del_Bitacora.Execute Then
            Throw New Exception("Error al borrar. " & Del_Bitacora.MSG_Error)
        End If
    End Sub

    ''' <summary>
    ''' Reads one document header from pTabla joined to Cliente to get Cliente_Plazo, so rows
    ''' without a matching client are left out. pOrigen comes back as a constant Origen column.
    ''' Columns are renamed to the names the rest of the class uses, for example Factura_Numero_CAI
    ''' as Factura_Identificador_FE and Identificacion_Id as NIT. Returns the table named
    ''' 'Encabezado', Nothing when empty, and throws when the query fails.
    ''' </summary>
    Private Function Crea_Query_Encabezado(ByVal pEmp_id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pFactura_id As Integer, ByVal pTabla As String, ByVal pOrigen As String) As DataTable
        Dim sEnc_TQ_Temp As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

        sEnc_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"))
        sEnc_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "TipoDoc_Id"))
        sEnc_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "SubDoc_Id"))
        sEnc_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
        sEnc_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Caja_Id"))
        sEnc_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Id"))

        sEnc_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "SubDoc_Tipo_Consecutivo"))


        sEnc_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Fecha", "Fecha"))

        'Plazo del cliente para la factura.
        sEnc_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("B", "Cliente_Plazo"))

        sEnc_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TValue(pOrigen, "Origen"))

        sEnc_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Cliente"))
        sEnc_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Identificacion_Id", "NIT"))
        sEnc_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Identificacion_Nombre", "NIT_Nombre"))
        sEnc_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Identificacion_Correo", "NIT_Correo"))

        sEnc_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Identificacion_Direccion", "NIT_Direccion"))
        sEnc_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Nota_Encabezado", "Nota_Encabezado"))

        sEnc_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Numero_CAI", "Factura_Identificador_FE"))

        sEnc_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Total", "Total"))

        sEnc_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Numero"))
        sEnc_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Serie_id", "Serie_id"))
        sEnc_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Resolucion_id", "Resolucion_id"))
        sEnc_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Resolucion_Fecha", "Resolucion_Fecha"))
        sEnc_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Autorizacion_DTE", "Factura_Autorizacion_DTE"))
        sEnc_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Numero_Acceso", "Factura_Numero_Acceso"))

        sEnc_TQ_Temp.From(New WELVAVEX.AccesoDatos.TFrom(pTabla, "A", True))
        sEnc_TQ_Temp.From(New WELVAVEX.AccesoDatos.TFrom("Cliente", "B", True))

        sEnc_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("B", "Emp_id"))
        sEnc_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "Cliente_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("B", "Cliente_id"))

        sEnc_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField(pEmp_id))
        sEnc_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "TipoDoc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField(pTipoDoc_Id))
        sEnc_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField(pSuc_id))
        sEnc_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "Caja_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField(pCaja_id))
        sEnc_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "Factura_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField(pFactura_id))

        If sEnc_TQ_Temp.Open Then
            If sEnc_TQ_Temp.Data.Rows.Count > 0 Then
                sEnc_TQ_Temp.Data.TableName = "Encabezado"
                Return sEnc_TQ_Temp.Data
            Else
                Return Nothing
            End If
        Else
            Throw New Exception("Error al consultar el encabezado. " + sEnc_TQ_Temp.MSG_Error)
        End If

    End Function


    ''' <summary>
    ''' Reads the detail lines inner-joined to Articulo, so lines whose article is missing are
    ''' dropped. Es_Servicio and four totals are added as constant 0 columns, and the totals are
    ''' then filled in row by row.
    ''' </summary>
    Private Function Crea_Query_Detalle(ByVal pEmp_id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pFactura_id As Integer, ByVal pTabla As String) As DataTable

        Dim i_TQ_Temp As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
        Dim j_TJ_Temp As New WELVAVEX.AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Inner, "Articulo", "B", True)

        j_TJ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"))
        j_TJ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("B", "Articulo_Id"))

        i_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Cantidad", "Cantidad"))
        i_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))

        i_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Articulo_Nombre", "Articulo_Nombre"))


        i_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TValue(0, "Es_Servicio"))
        i_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Precio_Unitario", "Precio_Unitario"))
        i_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Descuento_Monto", "Descuento_Monto"))

        i_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Descuento_Porc", "Descuento_Porc"))
        i_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Impuesto_Monto ", "Impuesto_Monto"))
        i_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Impuesto_Porc", "Impuesto_Porc"))

        i_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TValue(0, "Total_Exento"))
        i_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TValue(0, "Total_Gravado"))
        i_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TValue(0, "Total_Grav_Iva"))
        i_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TValue(0, "Precio_Unit_Iva"))

        i_TQ_Temp.From(New WELVAVEX.AccesoDatos.TFrom(pTabla + "_Detalle", "A", True))
        i_TQ_Temp.From(j_TJ_Temp)

        i_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField(pEmp_id))
        i_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "TipoDoc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField(pTipoDoc_Id))
        i_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField(pSuc_id))
        i_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "Caja_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField(pCaja_id))
        i_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "Factura_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField(pFactura_id))

        If i_TQ_Temp.Open Then
            If i_TQ_Temp.Data.Rows.Count > 0 Then
                i_TQ_Temp.Data.TableName = "Detalle"

                For Each dr As DataRow In i_TQ_Temp.Data.Rows

                    ' For Precio_Unitario 100, Impuesto_Monto 12 and Cantidad 2 the row gets
                    ' Total_Exento 0, Total_Gravado 200, Total_Grav_Iva 224 and Precio_Unit_Iva
                    ' 112. With Impuesto_Monto 0 it gets 200, 0, 0 and 100.
                    dr("Total_Exento") = IIf(dr("Impuesto_Monto") <= 0, (dr("Precio_Unitario") * dr("Cantidad")), 0)
                    dr("Total_Gravado") = IIf(dr("Impuesto_Monto") > 0, (dr("Precio_Unitario") * dr("Cantidad")), 0)
                    dr("Total_Grav_Iva") = IIf(dr("Impuesto_Monto") > 0, ((dr("Precio_Unitario") + dr("Impuesto_Monto")) * dr("Cantidad")), 0)
                    dr("Precio_Unit_Iva") = IIf(dr("Impuesto_Monto") > 0, (dr("Precio_Unitario") + dr("Impuesto_Monto")), dr("Precio_Unitario"))

                Next

                Return i_TQ_Temp.Data
            Else
                Return Nothing
            End If
        Else
            Throw New Exception("Error al consultar el detalle. " + i_TQ_Temp.MSG_Error)
        End If

    End Function

    ''' <summary>
    ''' Reads the header and footer notes. It returns Nothing both when the query fails and when no
    ''' row matches.
    ''' </summary>
    Private Function Crea_Query_Otros(ByVal pEmp_id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pFactura_id As Integer, ByVal pTabla As String) As DataTable

        Dim sNT_TQ_Temp As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

        sNT_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Nota_Encabezado", "Nota_Encabezado"))
        sNT_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Nota_Pie", "Nota_Pie"))

        sNT_TQ_Temp.From(New WELVAVEX.AccesoDatos.TFrom(pTabla + "_Encabezado", "A", True))

        sNT_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField(pEmp_id))
        sNT_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "TipoDoc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField(pTipoDoc_Id))
        sNT_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField(pSuc_id))
        sNT_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "Caja_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField(pCaja_id))
        sNT_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "Factura_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField(pFactura_id))

        If sNT_TQ_Temp.Open Then
            If sNT_TQ_Temp.Data.Rows.Count > 0 Then
                sNT_TQ_Temp.Data.TableName = "Otros"
                Return sNT_TQ_Temp.Data
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns a DISTINCT list of payment Tipo_Id for one document. pCampoLlave plus '_Id' names
    ''' the document key column, so 'Ticket' gives Ticket_Id.
    ''' </summary>
    Private Function Crea_Query_DetalleFormaPago(ByVal pEmp_id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pFactura_id As Integer, ByVal pTabla As String, ByVal pCampoLlave As String) As DataTable

        Dim ifp_TQ_Temp As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

        ifp_TQ_Temp.Distinct = True
        ifp_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Tipo_Id"))

        ifp_TQ_Temp.From(New WELVAVEX.AccesoDatos.TFrom(pTabla, "A", True))

        ifp_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField(pEmp_id))
        ifp_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "TipoDoc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField(pTipoDoc_Id))
        ifp_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField(pSuc_id))
        ifp_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "Caja_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField(pCaja_id))
        ifp_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", pCampoLlave + "_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField(pFactura_id))

        If ifp_TQ_Temp.Open Then
            If ifp_TQ_Temp.Data.Rows.Count > 0 Then
                ifp_TQ_Temp.Data.TableName = "FormaPago"
                Return ifp_TQ_Temp.Data
            Else
                Return Nothing
            End If
        Else
            Throw New Exception("Error al consultar la forma de pago. " + ifp_TQ_Temp.MSG_Error)
        End If

    End Function

    ''' <summary>
    ''' Joins Factura_Devolucion, keyed by Devolucion_id equal to pFactura_id, to the original
    ''' document's header through TipoDoc_Factura, Suc_Factura, Caja_Factura and Factura_id. It
    ''' returns the original's identifier, serie, number, resolution, date and authorization. The
    ''' table is named 'Devolucion' and is returned even with zero rows; only a query failure
    ''' throws.
    ''' </summary>
    Private Function Crea_Query_Devolucion(ByVal pEmp_id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pFactura_id As Integer, ByVal pTabla As String) As DataTable

        Dim d_TQ_Temp As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

        d_TQ_Temp.Distinct = True
        d_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("B", "Factura_Numero_CAI", "Factura_Identificador_FE"))
        d_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("B", "Serie_Id", "Serie_id_Factura"))
        d_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("B", "Factura_Numero", "Factura_Numero"))
        d_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("B", "Resolucion_id", "Resolucion_id_Factura"))
        d_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("A", "Devolucion_Fecha", "Fecha"))
        d_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("B", "Factura_Fecha", "Fecha_Referencia"))
        d_TQ_Temp.Selected(New WELVAVEX.AccesoDatos.TField("B", "Factura_Autorizacion_DTE", "Factura_Autorizacion_DTE"))

        d_TQ_Temp.From(New WELVAVEX.AccesoDatos.TFrom("Factura_Devolucion", "A", True))
        d_TQ_Temp.From(New WELVAVEX.AccesoDatos.TFrom(pTabla + "_Encabezado", "B", True))

        d_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(pEmp_id))
        d_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "TipoDoc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(pTipoDoc_Id))
        d_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(pSuc_id))
        d_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "Caja_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(pCaja_id))
        d_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "Devolucion_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(pFactura_id))

        d_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("B", "Emp_id"))
        d_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "TipoDoc_Factura"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("B", "TipoDoc_Id"))
        d_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Factura"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("B", "Suc_Id"))
        d_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "Caja_Factura"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("B", "Caja_Id"))
        d_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("A", "Factura_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("B", "Factura_id"))

        If d_TQ_Temp.Open Then
            d_TQ_Temp.Data.TableName = "Devolucion"
            Return d_TQ_Temp.Data
        Else
            Throw New Exception("Error al consultar la devolución. " + d_TQ_Temp.MSG_Error)
        End If

    End Function

    ''' <summary>
    ''' Sets number, serie, resolution id and date, and authorization on one document in pTabla from
    ''' the header row. It returns True only when a row was affected, which tells Actualiza_Factura
    ''' which table held the document. A failed Execute throws.
    ''' </summary>
    Private Function Crea_Query_Actualiza_Factura(ByVal pEmp_id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pFactura_id As Integer, ByVal pTabla As String, ByVal pData As DataSet) As Boolean
        Dim _Resultado As Boolean = False

        Dim dr As DataRow = pData.Tables("Encabezado").Rows(0)

        Dim c_TQ_Temp = New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)

        c_TQ_Temp.Table = pTabla

        c_TQ_Temp.SetValue("Factura_Numero", New WELVAVEX.AccesoDatos.TValue(dr.Item("Factura_Numero")))

        c_TQ_Temp.SetValue("Serie_id", New WELVAVEX.AccesoDatos.TValue(dr.Item("Serie_id")))
        c_TQ_Temp.SetValue("Resolucion_id", New WELVAVEX.AccesoDatos.TValue(dr.Item("Resolucion_id")))
        c_TQ_Temp.SetValue("Resolucion_Fecha", New WELVAVEX.AccesoDatos.TValue(dr.Item("Resolucion_Fecha")))

        c_TQ_Temp.SetValue("Factura_Autorizacion_DTE", New WELVAVEX.AccesoDatos.TValue(dr.Item("Factura_Autorizacion_DTE")))


        c_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField(pEmp_id))
        c_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("TipoDoc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField(pTipoDoc_Id))
        c_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField(pSuc_id))
        c_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("Caja_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField(pCaja_id))
        c_TQ_Temp.Where(New WELVAVEX.AccesoDatos.TField("Factura_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField(pFactura_id))

        If c_TQ_Temp.Execute Then
            If c_TQ_Temp.RowAfected > 0 Then
                _Resultado = True
            End If
        Else
            Throw New Exception("Error al actualizar. " + c_TQ_Temp.MSG_Error)
        End If

        Return _Resultado
    End Function


    ''' <summary>
    ''' Looks up the level-1 name for the company. 'GUATEMALA' is returned when no row matches, when
    ''' the query fails to open, or on any exception. Exit Try skips the fallback assignment that
    ''' follows the If.
    ''' </summary>
    Public Function Devuelve_Nivel1_Nombre(ByVal pEmp_Id As Integer, ByVal pNivel1 As Integer) As String
        Dim _Resultado As String
        Try
            Dim _SQL_Select As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

            _SQL_Select.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel1_Nombre"))
            _SQL_Select.From(New WELVAVEX.AccesoDatos.TFrom("NIvel1", "A", True))
            _SQL_Select.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(pEmp_Id))
            _SQL_Select.Where(New WELVAVEX.AccesoDatos.TField("A", "NIvel1_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(pNivel1))

            If _SQL_Select.Open Then
                'Carga los datos de la consulta
                If _SQL_Select.RowCount > 0 Then
                    _Resultado = CType(_SQL_Select.Data.Rows(0).Item("Nivel1_Nombre"), String)
                    Exit Try
                Else
                    _Resultado = "GUATEMALA"
                    Exit Try
                End If
            End If
            _Resultado = "GUATEMALA"
        Catch ex As Exception
            _Resultado = "GUATEMALA"
        End Try
        Return _Resultado
    End Function

    ''' <summary>
    ''' The same lookup for level 2, keyed by company, level 1 and level 2, with the same
    ''' 'GUATEMALA' fallback in all three failure cases.
    ''' </summary>
    Public Function Devuelve_Nivel2_Nombre(ByVal pEmp_Id As Integer, ByVal pNivel1 As Integer, ByVal pNivel2 As Integer) As String
        Dim _Resultado As String
        Try
            Dim _SQL_Select As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

            _SQL_Select.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_Nombre"))
            _SQL_Select.From(New WELVAVEX.AccesoDatos.TFrom("NIvel2", "A", True))
            _SQL_Select.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(pEmp_Id))
            _SQL_Select.Where(New WELVAVEX.AccesoDatos.TField("A", "NIvel1_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(pNivel1))
            _SQL_Select.Where(New WELVAVEX.AccesoDatos.TField("A", "NIvel2_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(pNivel2))

            If _SQL_Select.Open Then
                'Carga los datos de la consulta
                If _SQL_Select.RowCount > 0 Then
                    _Resultado = CType(_SQL_Select.Data.Rows(0).Item("Nivel2_Nombre"), String)
                    Exit Try
                Else
                    _Resultado = "GUATEMALA"
                    Exit Try
                End If
            End If
            _Resultado = "GUATEMALA"
        Catch ex As Exception
            _Resultado = "GUATEMALA"
        End Try
        Return _Resultado
    End Function
End Class
