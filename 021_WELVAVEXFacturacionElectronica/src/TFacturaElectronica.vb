' Turns stored sales documents from the ticket or invoice tables into electronic documents. It
' reads each document into a DataSet, maps that data onto the WCF_FE service types and sends it
' through a FacturaElectronicaClient. Procesa_Cola_Contingencia walks the company's contingency
' queue and calls Inserta_Factura_Electronica for each row. Then, in one transaction per row, it
' either writes the returned folio and key back and moves the row to history, or counts a failed
' attempt. Inserta_Factura_Electronica loads parameters, opens the client, fills the public Datos
' DataSet through the Consulta_ and Crea_Query_ methods, and hands it to the Construir_ builders.
' Failures reach callers as text in _MsgError, a Nothing result or a False flag, not as
' exceptions.
Imports System.ServiceModel
Imports WELVAVEX.AccesoDatos
Imports Newtonsoft.Json
Imports WELVAVEX.FacturacionElectronica.WCF_FE
Imports LDSD

Public Class TFacturaElectronica
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Field initializers run after the MyBase.New call in the constructor, so these three objects
    ''' use the connection _Transaccion holds at that moment. They are reused for every document.
    ''' Inserta_Factura_Electronica reloads _ParamEmpresa and _ParamCadena on each call, while
    ''' Exoneracion_Verifica_Datos overwrites only the service URL inside _ParamEmpresa.
    ''' </summary>
    Private _ParamEmpresa As New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
    Private _ParamCadena As New Welvavex.Parametros.TParametrosCadena(_Transaccion.Conexion)
    Private _Sucursal As New WELVAVEX.Catalogos.TSucursal(_Transaccion.Conexion)

    ''' <summary>
    ''' Service client shared by the methods below. WCFConexion replaces it on each call, and
    ''' Construir_Factura_Encabezado also calls it, so it must be open before the builders run.
    ''' </summary>
    Private _WS_FE As WCF_FE.FacturaElectronicaClient
    ''' <summary>
    ''' Company whose contingency queue Procesa_Cola_Contingencia reads. Inserta_Factura_Electronica
    ''' ignores it and takes the company as a parameter.
    ''' </summary>
    Private _Emp_Id As Integer

    ''' <summary>
    ''' Dataset con la consulta de la factura, se guarda el resultado 
    ''' de la consulta para optimizar delete factura
    ''' </summary>
    ''' <remarks></remarks>
    Public Datos As DataSet


    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        ' Starts empty. The methods below write _MsgError only on failure paths and never reset
        ' it, so it describes the most recent failure, which need not belong to the last call.
        _MsgError = ""
    End Sub

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property

#Region "Metodos asociados a las tablas"

#Region "Facturas Electrónicas"

#Region "Procesar Cola"
    ''' <summary>
    ''' Builds a basicHttp binding and a new client aimed at Url_Servicio_FE from the company
    ''' parameters, then opens it. On any exception it returns False with the text in _MsgError. The
    ''' URL must already be in _ParamEmpresa: Inserta_Factura_Electronica loads it, and
    ''' Exoneracion_Verifica_Datos sets it directly.
    ''' </summary>
    Private Function WCFConexion() As Boolean
        Try

            Dim _Basic As New BasicHttpBinding
            With _Basic
                .Security.Mode = BasicHttpSecurityMode.None
                If _ParamEmpresa.Param.Url_Servicio_FE.ToLower.IndexOf("https") >= 0 Then .Security.Mode = BasicHttpSecurityMode.Transport
                ' Fifteen-minute send timeout and large size quotas. The quoted literals are
                ' converted to numbers implicitly. A document or reply larger than these quotas
                ' makes the service call fail.
                .SendTimeout = New TimeSpan(0, 15, 0)
                .MaxBufferSize = "204800000"
                .MaxReceivedMessageSize = "204800000"
                .ReaderQuotas.MaxDepth = "32"
                .ReaderQuotas.MaxStringContentLength = "204800000"
                .ReaderQuotas.MaxArrayLength = "204800000"
                .ReaderQuotas.MaxBytesPerRead = "204800000"
                .ReaderQuotas.MaxNameTableCharCount = "204800000"
            End With
            'Se crea la conexíon de CCF
            If Not IsNothing(_WS_FE) Then _WS_FE.Abort()
            ' The previous client, if any, was aborted rather than closed just above. A channel
            ' left faulted by an earlier call therefore does not block the new one.
            _WS_FE = New WCF_FE.FacturaElectronicaClient
            ' The address is rebuilt from the parameter URL but keeps the identity and headers of
            ' the endpoint the client was created with. One configured endpoint can thus serve
            ' whatever URL each company has.
            _WS_FE.Endpoint.Binding = _Basic
            'ESTO ES NECESARIO MOVER EN WCF, PARA QUE PUEDA PASAR CORRECTAMENTE.
            _WS_FE.Endpoint.Address = New ServiceModel.EndpointAddress(New System.Uri(_ParamEmpresa.Param.Url_Servicio_FE), _WS_FE.Endpoint.Address.Identity, _WS_FE.Endpoint.Address.Headers)
            ' Opening here makes a bad address or binding fail inside this Try, so it returns
            ' False instead of failing on the first service call.
            _WS_FE.Open()

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Procesa la cola de contingencia
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks> 
    Public Function Procesa_Cola_Contingencia() As Boolean
        ' True when the queue was read and every row was sent; per-row outcomes are also recorded
        ' in the queue and history tables.
        Dim _Resultado As Boolean = False

        ' Reads every queued row of Emp_Id, ordered by Cola_id, so the oldest entries are retried
        ' first.
        Dim _Cola As New TQuery(_Transaccion.Conexion)
        _Cola.Selected(New TField("Cola_id"))
        _Cola.Selected(New TField("Emp_Id"))
        _Cola.Selected(New TField("TipoDoc_id"))
        _Cola.Selected(New TField("Suc_Id"))
        _Cola.Selected(New TField("Caja_Id"))
        _Cola.Selected(New TField("Factura_Id"))
        _Cola.Selected(New TField("Cola_Origen"))
        _Cola.Selected(New TField("Cola_Intento"))
        _Cola.Selected(New TField("Cola_Fecha"))
        _Cola.Selected(New TField("Cola_Ultima_Envio"))
        _Cola.Selected(New TField("Cola_MSG_ERROR"))
        _Cola.From(New TFrom("FE_Cola_Contingencia", True))
        _Cola.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Emp_Id))
        _Cola.OrdenBy(New TField("Cola_id"), TipoOrden.Ascendente)
        ' If the queue query fails, the result stays False and the query error goes to _MsgError.
        ' An empty queue returns True.
        If _Cola.Open Then
            _Resultado = True
            If _Cola.Data.Rows.Count > 0 Then
                For Each Row As DataRow In _Cola.Data.Rows
                    'Se inserta la factura electrónica.
                    Datos = Nothing
                    ' Datos was cleared just above, so Inserta_Factura_Electronica reloads this
                    ' row's document instead of reusing the previous row's DataSet. The service
                    ' call runs before the transaction begins, so a rollback below does not undo
                    ' what the service received.
                    Dim _Resp As WCF_FE.FacturaElectronicaResultado = Inserta_Factura_Electronica(Row("Emp_id"), Row("TipoDoc_id"), Row("Suc_id"), Row("Caja_id"), Row("Factura_id"), Row("Cola_Origen"))
                    'Se controla las respuesta
                    '   Sí la respuesta no es Nothing, hay que actualizar los datos de la factura electrónica
                    '    y eliminar el ítem de la tabla de cola
                    '   Sí la respuesta es Nothing,
                    '    entonces, no se pudo generar la factura y hay que actualizar la cola (Se prsupone que el _MsgError tiene el mensaje del error)
                    Try
                        ' One transaction per queue row. On success the header update, history
                        ' insert and queue delete commit together; on failure the attempt update
                        ' commits. Any exception rolls everything back and leaves the queue row
                        ' exactly as read, without counting the attempt.
                        _Transaccion.BeginTransaction()
                        ' Nothing also comes back without touching _MsgError when the document
                        ' type is NA or the company has the component off. The attempt is then
                        ' counted with whatever message _MsgError already held.
                        If Not IsNothing(_Resp) Then
                            'Se actualizan los datos 
                            Actualiza_Factura(Row("Emp_id"), Row("TipoDoc_id"), Row("Suc_id"), Row("Caja_id"), Row("Factura_id"), _Resp)
                            'Se crea el registro en la tabla histórica.
                            Insertar_Cola_Histo(Row, _Resp)
                            'Se borra el ítem de la cola
                            Borra_Cola_Actual(Row)
                        Else
                            'Se actualiza la cola.
                            Actualizo_Cola_Actual(Row)
                            ' A single unsent row makes the whole run return False, but the loop
                            ' still goes on to the later rows.
                            _Resultado = False
                        End If
                        _Transaccion.Commit()
                    Catch ex As Exception
                        _Transaccion.RollBack()
                        _Resultado = False
                        'No se hace nada, se dejan los datos tal cual están en cola.
                    End Try
                Next
            End If
        Else
            ' Only a failed queue read reports through _MsgError here. Per-row failures are stored
            ' in the queue table's Cola_MSG_ERROR instead.
            _MsgError = _Cola.MSG_Error
        End If

        Return _Resultado
    End Function
#End Region

#Region "Inserta Factura"
    ''' <summary>
    ''' Función que retorna un objeto con la respuesta completa del proceso de facturación electrónica
    ''' desde que se genera la factura electrónica en el WS hasta que se envía.
    ''' No actualiza ninguna tabla, reaclizar desde fuera.
    ''' </summary>
    ''' <param name="pEmp_id">Código de la empresa</param>
    ''' <param name="pTipoDoc_Id">Código del tipo de documento</param>
    ''' <param name="pSuc_id">Código de la sucursal</param>
    ''' <param name="pCaja_id">Código de la caja</param>
    ''' <param name="pFactura_id">Código de la factura</param>
    ''' <returns>En caso de retornar un Nothing, quiere decir que hubo un problema, el mensaje de error está almacenado
    ''' en la propiedad _MsgError </returns>
    ''' <remarks></remarks>
    Public Function Inserta_Factura_Electronica(pEmp_id As Integer, pTipoDoc_Id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFactura_id As Integer, pOrigen As String) As WCF_FE.FacturaElectronicaResultado

        ' Stays Nothing on every path except a successful Insertar whose reply carries a non-empty
        ' Clave.
        Dim _Resultado As WCF_FE.FacturaElectronicaResultado = Nothing

        Try

            ' Parameters are reloaded per call because consecutive queue rows may belong to
            ' different companies. The chain parameters use the Cadena_Id of the branch just read,
            ' so branch and chain stay consistent.
            If Not _ParamEmpresa.Load(pEmp_id) Then Throw New Exception("No se pudieron cargar los parámetros de empresa")

            _Sucursal.Col.Emp_Id = pEmp_id
            _Sucursal.Col.Suc_Id = pSuc_id
            If Not _Sucursal.ListKey Then Throw New Exception("No se pudo cargar la sucursal")
            If Not _ParamCadena.Load(pEmp_id, _Sucursal.Col.Cadena_Id) Then Throw New Exception("No se pudieron cargar los parámetros de sucursal")

            ' The connection is opened before the document is read because
            ' Construir_Factura_Encabezado needs the open client. Datos is reused as is when a
            ' caller preset it; otherwise Consulta_Factura fills it.
            If Not WCFConexion() Then Throw New Exception("No se pudo conectar con Factura Electrónica. " & _MsgError)
            'Se obtienen los datos en un dataset
            If IsNothing(Datos) Then Consulta_Factura(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_id, pOrigen)

            'Hay que validar que se pueda o no generar la factura electrónica
            '   1.- Sí los datos de la factura electrónica son null, en la tabla de tipos_documentos es un NA, no se debe generar
            '   2.- Sí el componente está apagado en la tabla de parámetros, no se debe generar

            'Se valida si se genera o no la factura electrónica
            If Datos.Tables("Encabezado").Rows(0)("SubDoc_Tipo_Consecutivo") <> "NA" Then
                ' The switch is the company parameter Utiliza_Factura_Electronica (stored "SI"); when it
                ' is off the electronic document is skipped and Nothing returned.
                If _ParamEmpresa.Param.Utiliza_Factura_Electronica Then
                    ' Any failure inside this inner Try sets _MsgError and forces _Resultado back
                    ' to Nothing. The outer catch therefore sees only failures in loading
                    ' parameters, connecting or reading the document.
                    Try

                        'Primero hay que validar que el servicio de Factura Electrónica está funcionando, hacer el pin
                        Try
                            ' Beat checks that the service answers. Every exception here is
                            ' replaced, including the one thrown for a False reply. Text
                            ' containing the WCF "incorrect address or SOAP action" message
                            ' becomes the "Controlado:" URL message; anything else becomes the
                            ' generic beat error, and the original text is lost.
                            If Not _WS_FE.Beat Then Throw New Exception("No se ha podido tener validar la comunicación ")
                        Catch ex As Exception
                            If ex.Message.Contains("incorrect address or SOAP action") Then Throw New Exception("Controlado: La URL parametrizada para la interfaz de factura elctrónica es incorrecta.")
                            Throw New Exception("Error al hacer beat con WS F.E")
                        End Try

                        'Se valida si se puede crear la factura electrónica ya que puede ser que no se haya cargado 
                        'el certificado para la sucursal
                        Dim _Sucursal As Integer = _WS_FE.Validar_Emisor(pSuc_id)
                        ' This local _Sucursal shadows the TSucursal field for the rest of the
                        ' block. It holds the issuer id from Validar_Emisor, where 0 means no
                        ' issuer. It is later passed as text to Construir_Factura_Encabezado as
                        ' the emitter.
                        If _Sucursal = 0 Then Throw New Exception("Controlado: No se pudo obtener el emisor de la sucursal.")

                        'Se valida si se puede generar la factura electrónica al receptos, los clientes ya se sincronizan.

                        'Se valida el receptor, el parámetro al final, indica si se debe insertar o no el receptor en la base de datos del WS 
                        'en caso de no existir.  Por Normativa, no se envian las facturas a consumidores finales.
                        Dim _Receptor As Receptor = JsonConvert.DeserializeObject(Of Receptor)(_WS_FE.Validar_Receptor(_ParamEmpresa.Param.Usuario_Servicio_FE, _ParamEmpresa.Param.Password_Servicios_FE, Datos.Tables("Encabezado").Rows(0)("Identificacion_Id"), False))
                        'Esto lo hace por si el cliente es extranjero
                        If _Receptor.Id = 0 Then _
                             _Receptor = JsonConvert.DeserializeObject(Of Receptor)(_WS_FE.Validar_Receptor(_ParamEmpresa.Param.Usuario_Servicio_FE, _ParamEmpresa.Param.Password_Servicios_FE, Datos.Tables("Encabezado").Rows(0)("Identificacion_Id"), True))

                        'Sí el cliente no existe y es una factura todo se inserta y se actualiza la tabla cliente
                        'con la información que se logró obtenganer por identificación.
                        'Sí el cliente no éxiste debe de armarse el cliente con los datos de telfono, fax y demás para
                        'insertar el código jer
                        If _Receptor.Id = 0 And Datos.Tables("Encabezado").Rows(0)("SubDoc_Tipo_Consecutivo") = "FA" Then
                            ' The receptor is still unknown after both lookups. For an FA document
                            ' it is built from the header row and registered with the service. Any
                            ' other document type continues with Receptor_Id 0.
                            _Receptor.TipoIdentificacion = Datos.Tables("Encabezado").Rows(0)("Formato_id_Identificacion") ' TipoIdentificacion
                            _Receptor.NumIdentificacion = Datos.Tables("Encabezado").Rows(0)("Identificacion_Id") 'NumIdentificacion
                            _Receptor.Nombre = Datos.Tables("Encabezado").Rows(0)("Factura_Cliente")    'Nombre
                            _Receptor.CorreoElectronico = Datos.Tables("Encabezado").Rows(0)("Factura_Correo") 'CorreoElectronico
                            _Receptor.NumeroTel = ""   'NumeroTel
                            _Receptor.CodigoPaisTel = "506"   'CodigoPaisTel
                            _Receptor.CodigoPaisFax = ""   'CodigoPaisFax

                            'Se llama al web service de inserción de receptor.
                            Dim _Insert As New ReceptorInsert
                            ' The service credentials wrap the receptor, and the request is sent
                            ' as JSON. The reply is parsed back into a Receptor, and an Id of 0
                            ' aborts the document with a "Controlado:" message.
                            _Insert.Receptor = _Receptor
                            _Insert.Usuario = _ParamEmpresa.Param.Usuario_Servicio_FE
                            _Insert.Password = _ParamEmpresa.Param.Password_Servicios_FE

                            'Con el objeto creado, se envía la petición.
                            _Receptor = JsonConvert.DeserializeObject(Of Receptor)(_WS_FE.Inserta_Receptor(JsonConvert.SerializeObject(_Insert)))
                            If _Receptor.Id = 0 Then Throw New Exception("Controlado: No se pudo obtener el receptor")

                            'Se asigna el id del receptor insertado al data set.
                            Datos.Tables("Encabezado").Rows(0)("Receptor_Id") = _Receptor.Id
                        Else
                            ' The header query selects Receptor_Id as the constant 0. It is
                            ' overwritten here so that Construir_Factura_Encabezado sends the
                            ' service's receptor id.
                            Datos.Tables("Encabezado").Rows(0)("Receptor_Id") = _Receptor.Id
                        End If

                        ' The builders fill these collections. The detail list is shared between
                        ' products and services, so line numbers run on from one into the other.
                        Dim _Encabezado As WCF_FE.Factura = New WCF_FE.Factura
                        Dim _Detalle As List(Of FacturaDetalle) = New List(Of FacturaDetalle)
                        Dim _MediosPago As List(Of String) = New List(Of String)
                        Dim _DetalleIV As List(Of FacturaDetalleImpuestos) = New List(Of FacturaDetalleImpuestos)

                        'Se construye el encabezado de la factura electrónica.
                        If Not Construir_Factura_Encabezado(Datos, _Encabezado, _Sucursal.ToString) Then Throw New Exception(_MsgError)

                        'Se debe de crear el detalle de la factura electrónica.
                        Dim I As Integer = 0
                        If Not Construir_Factura_Detalle(Datos, _Detalle, I) Then Throw New Exception(_MsgError)

                        'El detalle para la distribución de servicios.
                        If Not Construir_Factura_Servicios(Datos, _Detalle, pEmp_id, I) Then Throw New Exception(_MsgError)

                        '*********************************************************************************
                        '*********************************************************************************
                        '                   IMPUESTOS DE LA FACTURA ELECTRÓNICA
                        '*********************************************************************************
                        '*********************************************************************************
                        'Se construye el detalle de impuestos de la factura electrónica
                        If Not Construir_Factura_Detalle_Impuestos(Datos, _DetalleIV, _Detalle) Then Throw New Exception(_MsgError)


                        '*********************************************************************************
                        '*********************************************************************************
                        '                   FORMAS DE PAGO EN LA FACTURA ELECTRÓNICA
                        '*********************************************************************************
                        '*********************************************************************************
                        'Se construyen las formas de pago en la factura electrónica
                        '       Efectivo	01
                        '       Tarjeta de débito/crédito	02
                        '       Cheque	03
                        '       Otros	99

                        'Sí la factura es a crédito, una nota de crédito o un tiquete cancelado
                        'se pone por defecto la 99
                        If Datos.Tables("Encabezado").Rows(0)("TipoDoc_id") = WELVAVEX.AccesoTablas.TTipoDoc.FacturaCredito Or
                            Datos.Tables("Encabezado").Rows(0)("TipoDoc_id") = WELVAVEX.AccesoTablas.TTipoDoc.NotaCredito Or
                            Datos.Tables("Encabezado").Rows(0)("TipoDoc_id") = WELVAVEX.AccesoTablas.TTipoDoc.TiquetsCancelados Then
                            ' Credit invoices, credit notes and cancelled tickets send the single
                            ' payment code 99 and never read FormaPago. Consulta_Factura loads
                            ' FormaPago only for FacturaContado.
                            Dim _Forma_Pago As String = "99"
                            _MediosPago.Add(_Forma_Pago)
                        Else
                            ' Each distinct Tipo_Id maps to a payment code, and each code is kept
                            ' once. For example, Tipo_Id 1, 3 and 5 give "01" and a single "99",
                            ' because 3 and 5 both fall into Case Else.
                            For Each Row As DataRow In Datos.Tables("FormaPago").Rows
                                Dim _Forma_Pago As String = "99"
                                Select Case Row("Tipo_Id")
                                    Case 1
                                        _Forma_Pago = "01"
                                    Case 2
                                        _Forma_Pago = "02"
                                    Case 4
                                        _Forma_Pago = "03"
                                    Case Else
                                        _Forma_Pago = "99"
                                End Select
                                If Not _MediosPago.Contains(_Forma_Pago) Then _MediosPago.Add(_Forma_Pago)
                            Next
                        End If

                        '*********************************************************************************
                        '*********************************************************************************
                        '                   AGREGAR DETALLE A ENCABEZADO FACTURA ELECTRÓNICA
                        '*********************************************************************************
                        '*********************************************************************************
                        _Encabezado.Detalle = _Detalle.ToArray
                        ' The lists become arrays for the service contract. An empty list yields
                        ' an empty array, not Nothing.
                        _Encabezado.MediosPago = _MediosPago.ToArray
                        _Encabezado.Detalle_Impuestos = _DetalleIV.ToArray

                        '*********************************************************************************
                        '*********************************************************************************
                        '                   GENERAR LA FACTURA ELECTRÓNICA
                        '*********************************************************************************
                        '*********************************************************************************
                        _Resultado = _WS_FE.Insertar(_Encabezado)
                        ' A reply with an empty Clave counts as a failure. The inner catch then
                        ' discards the reply, so the caller never receives a partial result.
                        If _Resultado.Clave = "" Then Throw New Exception("Controlado: No se pudo obtener el sello electrónico, verifique Servicio de Factura Electrónica")

                    Catch ex As Exception
                        _MsgError = ex.Message
                        _Resultado = Nothing
                    End Try
                End If
            End If


        Catch ex As Exception
            ' Failures before the NA and switch checks land here. _Resultado is still Nothing at
            ' this point, so the function returns Nothing with this message.
            _MsgError = ex.Message
        End Try

        Return _Resultado

    End Function
#End Region

    ''' <summary>
    ''' Función que permite validar que el rengo de datos Exonerados, tenga un estado llamado. DISPONIBLE
    ''' </summary>
    ''' <param name="pEmp_id">Código de la empresa</param>
    ''' <param name="pNumeroDocumento">Número de documento que se está utilizando</param>
    ''' <param name="pFecha">Fecha de consumo del documento</param>
    ''' <returns>Cadena vacia, sino el mensaje de error respectivo.</returns>
    ''' <remarks></remarks>
    Public Function Exoneracion_Verifica_Datos(pEmp_id As Integer, pNumeroDocumento As String, pFecha As Date) As String
        Dim _Resultado As String = ""
        Try
            ' Only the service URL is read, through parameter Servicio_FE_Url, instead of a full
            ' Load; that is all WCFConexion needs. The other fields of _ParamEmpresa keep whatever
            ' an earlier call loaded.
            _ParamEmpresa.Param.Url_Servicio_FE = _ParamEmpresa.ParametroValor(pEmp_id, "Servicio_FE_Url")

            If Not WCFConexion() Then Throw New Exception("No se pudo conectar con Factura Electrónica. " & _MsgError)

            'Primero hay que validar que el servicio de Factura Electrónica está funcionando, hacer el pin
            Try
                ' Same reachability check and message mapping as in Inserta_Factura_Electronica.
                If Not _WS_FE.Beat Then Throw New Exception("No se ha podido tener validar la comunicación ")
            Catch ex As Exception
                If ex.Message.Contains("incorrect address or SOAP action") Then Throw New Exception("Controlado: La URL parametrizada para la interfaz de factura elctrónica es incorrecta.")
                Throw New Exception("Error al hacer beat con WS F.E")
            End Try

            Dim _Exonera As New WELVAVEX.FacturacionElectronica.WCF_FE.Exoneracion
            _Exonera.NumDocumento = pNumeroDocumento
            _Exonera.FechaEmision = pFecha

            ' The service answer is returned unchanged; per the summary, an empty string means the
            ' exemption document is usable. Connection and beat failures come back the same way,
            ' as their message text.
            _Resultado = _WS_FE.ValidarDocumentoExoneracion(_Exonera)

        Catch ex As Exception
            _Resultado = ex.Message
        End Try
        Return _Resultado
    End Function

#Region "Consulta de Factura"
    ''' <summary>
    ''' Rebuilds Datos from scratch with the tables Encabezado, Detalle, Servicios (or an unnamed
    ''' empty table) and Impuestos. FormaPago is added for FacturaContado, and Devolucion for
    ''' TiquetsCancelados or NotaCredito. Each part tries the Ticket tables first, then the Factura
    ''' tables. Query exceptions propagate to Inserta_Factura_Electronica's outer catch.
    ''' </summary>
    Private Sub Consulta_Factura(pEmp_id As Integer, pTipoDoc_Id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFactura_Id As Integer, pOrigen As String)
        Datos = New DataSet
        Datos.Tables.Add(Consulta_Factura_Encabezado(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_Id, pOrigen))
        Datos.Tables.Add(Consulta_Factura_Detalle(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_Id))
        Datos.Tables.Add(Consulta_Factura_Servicios(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_Id))
        Datos.Tables.Add(Consulta_Factura_Impuestos(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_Id))
        If pTipoDoc_Id = WELVAVEX.AccesoTablas.TTipoDoc.FacturaContado Then Datos.Tables.Add(Consulta_Factura_FormaPago(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_Id))
        If pTipoDoc_Id = WELVAVEX.AccesoTablas.TTipoDoc.TiquetsCancelados Or pTipoDoc_Id = WELVAVEX.AccesoTablas.TTipoDoc.NotaCredito Then Datos.Tables.Add(Consulta_Factura_Devolucion(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_Id))
    End Sub

    ''' <summary>
    ''' Looks in Ticket_Encabezado first, then Factura_Encabezado, and throws when neither has the
    ''' document. The header query joins Cliente, so a header whose client row is missing also
    ''' counts as not found.
    ''' </summary>
    Private Function Consulta_Factura_Encabezado(pEmp_id As Integer, pTipoDoc_Id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFactura_Id As Integer, pOrigen As String) As DataTable
        Dim _Resultado As DataTable = Me.Crea_Query_Encabezado(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_Id, "Ticket_Encabezado", pOrigen)
        If _Resultado Is Nothing Then
            _Resultado = Me.Crea_Query_Encabezado(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_Id, "Factura_Encabezado", pOrigen)
            If _Resultado Is Nothing Then
                Throw New Exception("No existe la factura indicada")
            End If
        End If
        Return _Resultado
    End Function

    ''' <summary>
    ''' Same Ticket-then-Factura fallback for the lines. A document with no detail rows in either
    ''' table throws.
    ''' </summary>
    Private Function Consulta_Factura_Detalle(pEmp_id As Integer, pTipoDoc_Id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFactura_Id As Integer) As DataTable
        Dim _Resultado As DataTable = Me.Crea_Query_Detalle(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_Id, "Ticket")
        If _Resultado Is Nothing Then
            _Resultado = Me.Crea_Query_Detalle(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_Id, "Factura")
            If _Resultado Is Nothing Then
                Throw New Exception("No existe el detalle de la factura indicada")
            End If
        End If
        Return _Resultado
    End Function

    ''' <summary>
    ''' Services are optional. When neither table has any, an empty DataTable without the
    ''' "Servicios" name is returned, and Construir_Factura_Servicios skips services through its
    ''' Tables.Contains check.
    ''' </summary>
    Private Function Consulta_Factura_Servicios(pEmp_id As Integer, pTipoDoc_Id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFactura_Id As Integer) As DataTable
        Dim _Resultado As DataTable = Me.Crea_Query_Servicios(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_Id, "Ticket")
        If _Resultado Is Nothing Then
            _Resultado = Me.Crea_Query_Servicios(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_Id, "Factura")
            If _Resultado Is Nothing Then
                _Resultado = New DataTable
            End If
        End If
        Return _Resultado
    End Function

    ''' <summary>
    ''' The line taxes that Construir_Factura_Detalle_Impuestos reads as "Impuestos"; a document
    ''' with no tax rows gets an empty table.
    ''' </summary>
    Private Function Consulta_Factura_Impuestos(pEmp_id As Integer, pTipoDoc_Id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFactura_Id As Integer) As DataTable
        Dim _Resultado As DataTable = Me.Crea_Query_Impuestos(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_Id, "Ticket")
        ' Crea_Query_Impuestos returns an empty table rather than Nothing, so the fallback tests
        ' the row count. If the Factura table is empty too, that empty table is kept.
        If _Resultado.Rows.Count = 0 Then _Resultado = Me.Crea_Query_Impuestos(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_Id, "Factura")
        Return _Resultado
    End Function

    ''' <summary>
    ''' Payment types come from Ticket_Forma_Pago keyed by Ticket_Id, otherwise from
    ''' Factura_Forma_Pago keyed by Factura_Id. When neither has rows, it throws.
    ''' </summary>
    Private Function Consulta_Factura_FormaPago(pEmp_id As Integer, pTipoDoc_Id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFactura_Id As Integer) As DataTable
        Dim _Resultado As DataTable = Me.Crea_Query_DetalleFormaPago(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_Id, "Ticket_Forma_Pago", "Ticket")
        If _Resultado Is Nothing Then
            _Resultado = Me.Crea_Query_DetalleFormaPago(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_Id, "Factura_Forma_Pago", "Factura")
            If _Resultado Is Nothing Then
                Throw New Exception("No existe las formas de pago de la factura indicada")
            End If
        End If
        Return _Resultado
    End Function

    ''' <summary>
    ''' Falls back to Factura when the Ticket query returns no rows. An empty Factura result is
    ''' returned as is, and a return with no linked original then fails when
    ''' Construir_Factura_Encabezado reads its first row.
    ''' </summary>
    Private Function Consulta_Factura_Devolucion(pEmp_id As Integer, pTipoDoc_Id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFactura_Id As Integer) As DataTable
        Dim _Resultado As DataTable = Me.Crea_Query_Devolucion(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_Id, "Ticket")
        If _Resultado Is Nothing OrElse _Resultado.Rows.Count = 0 Then
            _Resultado = Me.Crea_Query_Devolucion(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_Id, "Factura")
            If _Resultado Is Nothing Then
                Throw New Exception("Problemas al consultar devoluciones")
            End If
        End If
        Return _Resultado
    End Function
#End Region

#Region "Actualiza Factura"
    ''' <summary>
    ''' Writes folio, key and pending id to Ticket_Encabezado. When no row there matches, it tries
    ''' Factura_Encabezado. It returns False only when neither table held the document; a failed
    ''' statement throws instead and rolls back the caller's transaction.
    ''' </summary>
    Private Function Actualiza_Factura(pEmp_id As Integer, pTipoDoc_Id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFactura_Id As Integer, pRespuesta As FacturaElectronicaResultado) As Boolean
        Dim _Resultado As Boolean = False
        If Crea_Query_Actualiza_Factura(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_Id, pRespuesta, "Ticket_Encabezado") Then _Resultado = True _
        Else If Crea_Query_Actualiza_Factura(pEmp_id, pTipoDoc_Id, pSuc_id, pCaja_id, pFactura_Id, pRespuesta, "Factura_Encabezado") Then _Resultado = True
        Return _Resultado
    End Function
#End Region

    ''' <summary>
    ''' Copies the queue row as read at the start of the run, so Cola_Intento and Cola_MSG_ERROR
    ''' describe earlier attempts, not this successful one. It adds the ids returned by the service.
    ''' It throws on failure so Procesa_Cola_Contingencia rolls back the whole row.
    ''' </summary>
    Public Sub Insertar_Cola_Histo(pRow As DataRow, pRespuesta As FacturaElectronicaResultado)
        Dim _Insert As New TInsert(_Transaccion.Conexion)
        _Insert.Into("Cola_id", New TValue(pRow("Cola_id")))
        _Insert.Into("Emp_Id", New TValue(pRow("Emp_Id")))
        _Insert.Into("TipoDoc_id", New TValue(pRow("TipoDoc_id")))
        _Insert.Into("Suc_Id", New TValue(pRow("Suc_Id")))
        _Insert.Into("Caja_Id", New TValue(pRow("Caja_Id")))
        _Insert.Into("Factura_Id", New TValue(pRow("Factura_Id")))
        _Insert.Into("Cola_Origen", New TValue(pRow("Cola_Origen")))
        _Insert.Into("Cola_MSG_ERROR", New TValue(pRow("Cola_MSG_ERROR")))
        _Insert.Into("Cola_Intento", New TValue(pRow("Cola_Intento")))
        _Insert.Into("Cola_Fecha", New TValue(pRow("Cola_Fecha")))
        _Insert.Into("Cola_Ultima_Envio", New TValue(pRow("Cola_Ultima_Envio")))
        _Insert.Into("Factura_FE_IdOrigen", New TValue(pRespuesta.IdPendiente))
        _Insert.Into("Factura_Folio_Electronico", New TValue(pRespuesta.NumeroConsecutivo))
        _Insert.Into("Factura_Clave_Numerica", New TValue(pRespuesta.Clave))
        _Insert.Table = "FE_Cola_Contingencia_Histo"
        If Not _Insert.Execute Then
            Throw New Exception("Error al insertar. " & _Insert.MSG_Error)
        End If


    End Sub

    Public Sub Actualizo_Cola_Actual(pRow As DataRow)
        Dim _Update As New TUpdate(_Transaccion.Conexion)
        _Update.Table = "FE_Cola_Contingencia"
        ' The counter is incremented in SQL as Cola_Intento + 1, so it does not depend on the
        ' value read into pRow. The last-send time comes from the TGetDate expression, not from a
        ' .NET date.
        _Update.SetValue("Cola_Intento", New TExpOperation(New TField("Cola_Intento"), OperacionExp.Suma, New TValue(1)))
        _Update.SetValue("Cola_MSG_ERROR", New TValue(_MsgError))
        _Update.SetValue("Cola_Ultima_Envio", New TGetDate)
        _Update.Where(New TField("Cola_id"), OperadoresFiltros.Igual, New TValue(pRow("Cola_id")))
        If Not _Update.Execute Then
            Throw New Exception("Error al actualizar. " & _Update.MSG_Error)
        End If
    End Sub

    ''' <summary>
    ''' Keyed on Cola_id alone, like Actualizo_Cola_Actual. Throwing on failure makes the caller
    ''' roll back the header update and history insert of the same row.
    ''' </summary>
    Public Sub Borra_Cola_Actual(pRow As DataRow)
        Dim _Delete As New TDelete(_Transaccion.Conexion)
        _Delete.Where(New TField("Cola_id"), OperadoresFiltros.Igual, New TValue(pRow("Cola_id")))
        _Delete.Table = "FE_Cola_Contingencia"
        If Not _Delete.Execute Then
            Throw New Exception("Error al borrar. " & _Delete.MSG_Error)
        End If
    End Sub

    ''' <summary>
    ''' Esta función consulta el encabezado, pueden existir dos modos el fiscal y el de back office
    ''' se debe de tener previamente el modo de operación para poder realizar la consulta, las facturas
    ''' electrónicas siempre se construyen en modo fiscal.
    ''' </summary>
    ''' <param name="pEmp_id">Código de la empresa</param>
    ''' <param name="pTipoDoc_Id">Código del tipo de documento</param>
    ''' <param name="pSuc_id">Código de la sucursal</param>
    ''' <param name="pCaja_id">Código de la caja</param>
    ''' <param name="pFactura_Id">Código de la factura</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Crea_Query_Encabezado(pEmp_id As Integer, pTipoDoc_Id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFactura_Id As Integer, pTabla As String, pOrigen As String) As DataTable
        Dim _Query As New TQuery(_Transaccion.Conexion)

        _Query.Selected(New TField("A", "Emp_id"))
        _Query.Selected(New TField("A", "TipoDoc_Id"))
        _Query.Selected(New TField("A", "Suc_Id"))
        _Query.Selected(New TField("A", "Caja_Id"))
        _Query.Selected(New TField("A", "Factura_Id"))
        _Query.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
        _Query.Selected(New TField("A", "Factura_Fecha", "Fecha"))
        ' Receptor_Id and Origen are constant columns. Receptor_Id starts at 0 and is filled in by
        ' Inserta_Factura_Electronica; Origen carries the queue's Cola_Origen through to
        ' Construir_Factura_Encabezado.
        _Query.Selected(New TValue(0, "Receptor_Id"))
        _Query.Selected(New TField("B", "Cliente_Plazo"))
        _Query.Selected(New TValue(pOrigen, "Origen"))
        _Query.Selected(New TField("A", "Factura_Cliente"))
        _Query.Selected(New TField("A", "Identificacion_Id"))
        _Query.Selected(New TField("A", "Factura_Num_Contingencia"))
        _Query.Selected(New TField("A", "Formato_id_Identificacion"))
        _Query.Selected(New TField("A", "Factura_Correo"))
        _Query.Selected(New TField("A", "Factura_Exonera_Tipo"))
        _Query.Selected(New TField("A", "Factura_Exonera_NumDoc"))
        _Query.Selected(New TField("A", "Factura_Exonera_Nombre"))
        _Query.Selected(New TField("A", "Factura_Exonera_Fecha"))

        _Query.From(New TFrom(pTabla, "A", True))
        _Query.From(New TFrom("Cliente", "B", True))



        ' Inner join with Cliente expressed in the WHERE clause. Cliente_Plazo becomes the credit
        ' term when the document is a FacturaCredito.
        _Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
        _Query.Where(New TField("A", "Cliente_id"), OperadoresFiltros.Igual, New TField("B", "Cliente_id"))

        _Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField(pEmp_id))
        _Query.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField(pTipoDoc_Id))
        _Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField(pSuc_id))
        _Query.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField(pCaja_id))
        _Query.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField(pFactura_Id))
        ' Returns Nothing when no rows match, so the caller can try the next table. It throws on a
        ' query error, so an error is never mistaken for a missing document.
        If _Query.Open Then
            If _Query.Data.Rows.Count > 0 Then
                _Query.Data.TableName = "Encabezado"
                Return _Query.Data
            Else
                Return Nothing
            End If
        Else
            Throw New Exception("Error al consultar el encabezado. " & _Query.MSG_Error)
        End If

    End Function

    Private Function Crea_Query_Detalle(pEmp_id As Integer, pTipoDoc_Id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFactura_Id As Integer, pTabla As String) As DataTable
        Dim _Query As New TQuery(_Transaccion.Conexion)

        ' The aliases are the column names the builders read: Cantidad, Precio_Unitario,
        ' Descuento_Monto, Impuesto_Monto and Impuesto_Porc. Renaming any of them breaks
        ' Construir_Factura_Detalle and Construir_Factura_Detalle_Impuestos.
        _Query.Selected(New TField("A", "Detalle_Cantidad", "Cantidad"))
        _Query.Selected(New TField("A", "Articulo_Id"))
        _Query.Selected(New TField("B", "Articulo_Nombre"))
        _Query.Selected(New TField("A", "Detalle_Precio_Unitario", "Precio_Unitario"))
        _Query.Selected(New TField("A", "Detalle_Descuento_Monto", "Descuento_Monto"))
        _Query.Selected(New TField("A", "Detalle_Impuesto_Monto ", "Impuesto_Monto"))
        _Query.Selected(New TField("A", "Detalle_Impuesto_Porc", "Impuesto_Porc"))

        ' pTabla is a prefix: "Ticket" reads Ticket_Detalle and "Factura" reads Factura_Detalle.
        ' The join to Articulo_Info leaves out lines whose article has no info row.
        _Query.From(New TFrom(pTabla & "_Detalle", "A", True))
        _Query.From(New TFrom("Articulo_Info", "B", True))

        _Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
        _Query.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

        _Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField(pEmp_id))
        _Query.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField(pTipoDoc_Id))
        _Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField(pSuc_id))
        _Query.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField(pCaja_id))
        _Query.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField(pFactura_Id))
        If _Query.Open Then
            If _Query.Data.Rows.Count > 0 Then
                _Query.Data.TableName = "Detalle"
                Return _Query.Data
            Else
                Return Nothing
            End If
        Else
            Throw New Exception("Error al consultar el detalle. " & _Query.MSG_Error)
        End If

    End Function

    ''' <summary>
    ''' Unlike the other detail queries, it returns the table even when empty, which
    ''' Consulta_Factura_Impuestos depends on. Porc_Original and Porc_Exoneracion are percentages
    ''' per article and tax code.
    ''' </summary>
    Private Function Crea_Query_Impuestos(pEmp_id As Integer, pTipoDoc_Id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFactura_Id As Integer, pTabla As String) As DataTable
        Dim _Query As New TQuery(_Transaccion.Conexion)

        _Query.Selected(New TField("A", "Articulo_Id"))
        _Query.Selected(New TField("A", "Impuesto_Id"))
        _Query.Selected(New TField("A", "Impuesto_Porc_Original", "Porc_Original"))
        _Query.Selected(New TField("A", "Impuesto_Porc_Exoneracion", "Porc_Exoneracion"))

        _Query.From(New TFrom(pTabla & "_Detalle_Impuestos", "A", True))

        _Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
        _Query.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(pTipoDoc_Id))
        _Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
        _Query.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pCaja_id))
        _Query.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(pFactura_Id))
        If _Query.Open Then
            _Query.Data.TableName = "Impuestos"
            Return _Query.Data
        Else
            Throw New Exception("Error al consultar los impuestos. " & _Query.MSG_Error)
        End If

    End Function

    Private Function Crea_Query_Servicios(pEmp_id As Integer, pTipoDoc_Id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFactura_Id As Integer, pTabla As String) As DataTable
        Dim _Query As New TQuery(_Transaccion.Conexion)

        ' Servicio_Id is cast to Int under the alias Servicio_id, the name
        ' Construir_Factura_Servicios reads. Monto is the amount before tax and Total the amount
        ' after tax; the service tax rate is derived from these two.
        _Query.Selected(New TCast(New TField("A", "Servicio_Id"), TypeField.Int, "Servicio_id"))
        _Query.Selected(New TField("B", "Servicio_Nombre"))
        _Query.Selected(New TField("A", "Detalle_Monto", "Monto"))
        _Query.Selected(New TField("A", "Detalle_Total", "Total"))
        _Query.Selected(New TField("A", "Detalle_Impuesto", "Impuesto"))

        _Query.From(New TFrom(pTabla & "_Detalle_Servicio", "A", True))
        _Query.From(New TFrom("PV_Servicio", "B", True))

        _Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
        _Query.Where(New TField("A", "Servicio_Id"), OperadoresFiltros.Igual, New TField("B", "Servicio_Id"))

        _Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField(pEmp_id))
        _Query.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField(pTipoDoc_Id))
        _Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField(pSuc_id))
        _Query.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField(pCaja_id))
        _Query.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField(pFactura_Id))
        If _Query.Open Then
            If _Query.Data.Rows.Count > 0 Then
                _Query.Data.TableName = "Servicios"
                Return _Query.Data
            Else
                Return Nothing
            End If
        Else
            Throw New Exception("Error al consultar los servicios. " & _Query.MSG_Error)
        End If

    End Function

    ''' <summary>
    ''' Loads every service of the company into a list that Construir_Factura_Servicios uses to look
    ''' up line names. A failed query throws.
    ''' </summary>
    Private Function Consulta_Servicios(pEmp_id As Integer) As List(Of ServicioNombre)
        Dim _Resultado As New List(Of ServicioNombre)

        Dim _Query As New TQuery(_Transaccion.Conexion)
        _Query.Selected(New TField("B", "Servicio_Id"))
        _Query.Selected(New TField("B", "Servicio_Nombre"))
        _Query.From(New TFrom("PV_Servicio", "B", True))
        _Query.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField(pEmp_id))
        If _Query.Open Then
            For Each Row As DataRow In _Query.Data.Rows
                Dim _Temp As New ServicioNombre
                _Temp.Servicio_id = Row("Servicio_Id")
                _Temp.Nombre = Row("Servicio_Nombre")
                _Resultado.Add(_Temp)
            Next
        Else
            Throw New Exception("Error al consultar los servicios. " & _Query.MSG_Error)
        End If

        Return _Resultado
    End Function

    Private Function Crea_Query_DetalleFormaPago(pEmp_id As Integer, pTipoDoc_Id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFactura_Id As Integer, pTabla As String, pCampoLlave As String) As DataTable
        Dim _Query As New TQuery(_Transaccion.Conexion)

        _Query.Distinct = True
        _Query.Selected(New TField("A", "Tipo_Id"))

        _Query.From(New TFrom(pTabla, "A", True))

        _Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField(pEmp_id))
        _Query.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField(pTipoDoc_Id))
        _Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField(pSuc_id))
        _Query.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField(pCaja_id))
        ' pCampoLlave names the key column: "Ticket" filters on Ticket_Id and "Factura" on
        ' Factura_Id. Distinct selection means each payment type appears once, however many
        ' payments used it.
        _Query.Where(New TField("A", pCampoLlave & "_Id"), OperadoresFiltros.Igual, New TField(pFactura_Id))

        If _Query.Open Then
            If _Query.Data.Rows.Count > 0 Then
                _Query.Data.TableName = "FormaPago"
                Return _Query.Data
            Else
                Return Nothing
            End If
        Else
            Throw New Exception("Error al consultar la forma de pago. " & _Query.MSG_Error)
        End If

    End Function

    ''' <summary>
    ''' Follows Factura_Devolucion from the return (Devolucion_id = pFactura_Id) to the original
    ''' document's header through TipoDoc_Factura, Suc_Factura, Caja_Factura and Factura_id. It
    ''' returns the original's id, folio and numeric key. pTabla picks Ticket_Encabezado or
    ''' Factura_Encabezado as the table of the original.
    ''' </summary>
    Private Function Crea_Query_Devolucion(pEmp_id As Integer, pTipoDoc_Id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFactura_Id As Integer, pTabla As String) As DataTable
        Dim _Query As New TQuery(_Transaccion.Conexion)

        _Query.Distinct = True
        _Query.Selected(New TField("B", "Factura_Id"))
        _Query.Selected(New TField("B", "Factura_Folio_Electronico"))
        _Query.Selected(New TField("B", "Factura_Clave_Numerica"))

        _Query.From(New TFrom("Factura_Devolucion", "A", True))
        _Query.From(New TFrom(pTabla & "_Encabezado", "B", True))

        _Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
        _Query.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(pTipoDoc_Id))
        _Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
        _Query.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pCaja_id))
        _Query.Where(New TField("A", "Devolucion_id"), OperadoresFiltros.Igual, New TValue(pFactura_Id))

        _Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
        _Query.Where(New TField("A", "TipoDoc_Factura"), OperadoresFiltros.Igual, New TField("B", "TipoDoc_Id"))
        _Query.Where(New TField("A", "Suc_Factura"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
        _Query.Where(New TField("A", "Caja_Factura"), OperadoresFiltros.Igual, New TField("B", "Caja_Id"))
        _Query.Where(New TField("A", "Factura_id"), OperadoresFiltros.Igual, New TField("B", "Factura_id"))

        If _Query.Open Then
            _Query.Data.TableName = "Devolucion"
            Return _Query.Data
        Else
            Throw New Exception("Error al consultar la forma de pago. " & _Query.MSG_Error)
        End If

    End Function

    ''' <summary>
    ''' Returns the currency row as a TRegMoneda. It returns Nothing when the row is missing, the
    ''' query fails, or any assignment throws. DBNull in Nombre, Simbolo, Local or Activa becomes an
    ''' empty string.
    ''' </summary>
    Public Function ListKey_Moneda(pEmp_Id As Integer, pMoneda_Id As Integer) As WELVAVEX.AccesoTablas.TRegMoneda
        Dim _Return As WELVAVEX.AccesoTablas.TRegMoneda
        Dim _RegMoneda As New WELVAVEX.AccesoTablas.TRegMoneda()

        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)
            _Query.Selected(New TField("A", "Emp_Id"))
            _Query.Selected(New TField("A", "Moneda_Id"))
            _Query.Selected(New TField("A", "Moneda_Nombre"))
            _Query.Selected(New TField("A", "Moneda_Simbolo"))
            _Query.Selected(New TField("A", "Moneda_Local"))
            _Query.Selected(New TField("A", "Moneda_Activa"))
            _Query.Selected(New TField("A", "Codigo_Interfaz"))
            _Query.From(New TFrom("Moneda", "A", True))

            _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _Query.Where(New TField("Moneda_Id"), OperadoresFiltros.Igual, New TValue(pMoneda_Id))
            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    With _Query.Data.Rows(0)
                        _RegMoneda.Emp_Id = .Item("Emp_Id")
                        _RegMoneda.Moneda_Id = .Item("Moneda_Id")
                        _RegMoneda.Nombre = IIf(Not IsDBNull(.Item("Moneda_Nombre")), .Item("Moneda_Nombre"), "")
                        _RegMoneda.Simbolo = IIf(Not IsDBNull(.Item("Moneda_Simbolo")), .Item("Moneda_Simbolo"), "")
                        _RegMoneda.Local = IIf(Not IsDBNull(.Item("Moneda_Local")), .Item("Moneda_Local"), "")
                        _RegMoneda.Activa = IIf(Not IsDBNull(.Item("Moneda_Activa")), .Item("Moneda_Activa"), "")
                        _RegMoneda.Codigo_Interfaz = .Item("Codigo_Interfaz")
                    End With
                    _Return = _RegMoneda
                Else
                    _Return = Nothing
                End If
            Else
                _Return = Nothing
            End If
        Catch ex As Exception
            _Return = Nothing
        End Try

        Return _Return
    End Function

    ''' <summary>
    ''' Sets the three electronic-invoice columns on pTabla and reports whether any row matched.
    ''' Actualiza_Factura uses that result to choose between the ticket and invoice headers. A
    ''' failed statement throws.
    ''' </summary>
    Private Function Crea_Query_Actualiza_Factura(pEmp_id As Integer, pTipoDoc_Id As Integer, pSuc_id As Integer, pCaja_id As Integer, pFactura_Id As Integer, pRespuesta As FacturaElectronicaResultado, pTabla As String) As Boolean
        Dim _Resultado As Boolean = False
        Dim _Update As New TUpdate(_Transaccion.Conexion)

        _Update.Table = pTabla
        _Update.SetValue("Factura_Folio_Electronico", New TValue(pRespuesta.NumeroConsecutivo))
        _Update.SetValue("Factura_Clave_Numerica", New TValue(pRespuesta.Clave))
        _Update.SetValue("Factura_FE_IdOrigen", New TValue(pRespuesta.IdPendiente))

        _Update.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TField(pEmp_id))
        _Update.Where(New TField("TipoDoc_Id"), OperadoresFiltros.Igual, New TField(pTipoDoc_Id))
        _Update.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TField(pSuc_id))
        _Update.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TField(pCaja_id))
        _Update.Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TField(pFactura_Id))

        If _Update.Execute Then
            _Resultado = _Update.RowAfected > 0
        Else
            Throw New Exception("Error al actualizar. " & _Update.MSG_Error)
        End If

        Return _Resultado
    End Function


#End Region

#End Region

#Region "Funciones auxiliares"
    ''' <summary>
    ''' Maps the header row onto a Factura for the service. IdOrigen comes from the open client, so
    ''' WCFConexion must have run first. Subtotal, discount, tax, total and TipoCambio are sent as
    ''' 0; this method computes none of them. Any exception, such as a missing Devolucion table for
    ''' a type that reads it, returns False with the message in _MsgError.
    ''' </summary>
    Protected Function Construir_Factura_Encabezado(pDatos As DataSet, ByRef pEncabezado As WCF_FE.Factura, pEmisor As String) As Boolean
        Try

            Dim _TotalImpuesto As Integer = 0
            Dim _Factura As New Factura
            Dim _Encabezado As DataRow
            _Encabezado = pDatos.Tables("Encabezado").Rows(0)
            _Factura.IdEmisor = pEmisor
            _Factura.IdOrigen = _WS_FE.Devuelve_Origen
            ' A code other than FA, NC, ND or TQ leaves TipoDoc at its default value.
            Select Case _Encabezado("SubDoc_Tipo_Consecutivo")
                Case "FA" : _Factura.TipoDoc = TipoDocumento.FA
                Case "NC" : _Factura.TipoDoc = TipoDocumento.NC
                Case "ND" : _Factura.TipoDoc = TipoDocumento.ND
                Case "TQ" : _Factura.TipoDoc = TipoDocumento.TQ
            End Select
            _Factura.ClaveReferencia = ""
            _Factura.Nocia = ""
            _Factura.Sucursal = _Encabezado("Suc_Id")
            _Factura.Caja = _Encabezado("Caja_Id")
            _Factura.NumDocumento = _Encabezado("Factura_Id")
            _Factura.SubDocTipoConsec = _Encabezado("SubDoc_Tipo_Consecutivo")
            _Factura.Subtotal = 0.0
            _Factura.MontoDescuento = 0.0
            _Factura.MontoImpuesto = 0.0
            _Factura.MontoTotal = 0.0

            _Factura.FechaImpresion = _Encabezado("Fecha")

            ' Moneda_Local = 1 selects CRC; any other value selects USD.
            If _ParamEmpresa.Param.Moneda_Local = 1 Then
                _Factura.Moneda = Moneda.CRC
            Else
                _Factura.Moneda = Moneda.USD
            End If
            _Factura.TipoCambio = 0.0

            _Factura.Modulo = 1

            ' DBNull becomes 0. FacturaContado and FacturaCredito need no reference below; every
            ' other document type refers to its original through the Devolucion table.
            _Factura.IdReceptor = IIf(IsDBNull(_Encabezado("Receptor_Id")), 0, _Encabezado("Receptor_Id"))

            'Se deben de colocar los siguientes datos:
            Select Case _Encabezado("TipoDoc_Id")
                Case WELVAVEX.AccesoTablas.TTipoDoc.FacturaContado
                    _Factura.RazonReferencia = ""
                    _Factura.CondicionVenta = CondicionVenta.CONTADO
                    _Factura.PlazoCredito = ""
                Case WELVAVEX.AccesoTablas.TTipoDoc.FacturaCredito
                    _Factura.CondicionVenta = CondicionVenta.CREDITO
                    _Factura.PlazoCredito = _Encabezado("Cliente_Plazo")
                    _Factura.RazonReferencia = ""
                Case Else
                    _Factura.CondicionVenta = CondicionVenta.OTROS
                    _Factura.PlazoCredito = ""

                    ' Each reference falls back to the original's Factura_Id when its own value is
                    ' empty. For example, an original with no key, folio F1 and id 120 sends
                    ' ClaveReferencia "120" and RazonReferencia "F1".
                    If pDatos.Tables("Devolucion").Rows(0)("Factura_Clave_Numerica") = "" Then
                        _Factura.ClaveReferencia = pDatos.Tables("Devolucion").Rows(0)("Factura_Id")
                    Else
                        _Factura.ClaveReferencia = pDatos.Tables("Devolucion").Rows(0)("Factura_Clave_Numerica")
                    End If
                    If pDatos.Tables("Devolucion").Rows(0)("Factura_Folio_Electronico") = "" Then
                        _Factura.RazonReferencia = pDatos.Tables("Devolucion").Rows(0)("Factura_Id")
                    Else
                        _Factura.RazonReferencia = pDatos.Tables("Devolucion").Rows(0)("Factura_Folio_Electronico")
                    End If
            End Select

            _Factura.Origen = _Encabezado("Origen")

            ' Factura_Num_Contingencia above 0 marks the document as issued in contingency; 0
            ' marks it as normal.
            _Factura.SituacionComprobante = IIf(_Encabezado("Factura_Num_Contingencia") > 0, SituacionComprobante.Contigencia, SituacionComprobante.Normal)

            pEncabezado = _Factura
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Protected Function Construir_Factura_Detalle(pDatos As DataSet, ByRef pDetalle As List(Of FacturaDetalle), ByRef I As Integer) As Boolean
        Try
            Dim _DetalleFact As DataRow

            Dim _Insert As New TInsert(_Transaccion.Conexion)
            For Each _DetalleFact In pDatos.Tables("Detalle").Rows
                I += 1
                pDetalle.Add(New FacturaDetalle With {.IdDetalle = I,
                             .Cantidad = (Math.Abs(_DetalleFact("Cantidad"))),
                             .CodArticulo = _DetalleFact("Articulo_Id"),
                             .NombreArticulo = _DetalleFact("Articulo_Nombre"),
                             .Precio = _DetalleFact("Precio_Unitario"),
                             .MontoDescuento = ((Math.Abs(_DetalleFact("Cantidad"))) * Math.Abs(_DetalleFact("Descuento_Monto"))),
                             .MontoImpuesto = ((Math.Abs(_DetalleFact("Cantidad"))) * Math.Abs(_DetalleFact("Impuesto_Monto"))),
                             .PorcImpuesto = _DetalleFact("Impuesto_Porc"),
                             .PrecioGravado = 0,
                             .PrecioSinGravar = 0,
                             .Subtotal = 0,
                             .Detalle_Es_Servicio = False})
            Next


            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Appends one line per service after the product lines, continuing the numbering in I. Without
    ''' a "Servicios" table it adds nothing and returns True.
    ''' </summary>
    Protected Function Construir_Factura_Servicios(pDatos As DataSet, ByRef pDetalle As List(Of FacturaDetalle), pEmp_id As Integer, ByRef I As Integer) As Boolean
        Try
            Dim _DetalleFact As DataRow

            Dim _ImpuestoServicio As Double = 0
            Dim _PorcServicio As Double = 0

            If pDatos.Tables.Contains("Servicios") Then
                Dim _Query As List(Of ServicioNombre) = Consulta_Servicios(pEmp_id)
                For Each _DetalleFact In pDatos.Tables("Servicios").Rows
                    I += 1
                    ' The rate comes from Total / Monto. For example, Total 1130 and Monto 1000
                    ' give 1.13; (1.13 - 1) * 100 is about 12.99999, which Format rounds to
                    ' "13.00", so PorcServicio is 13. MontoImpuesto is 1130 - 1000 = 130. A ratio
                    ' of exactly 1 means no tax and gives 0.
                    _ImpuestoServicio = _DetalleFact("Total") / _DetalleFact("Monto")

                    If _ImpuestoServicio = 1 Then
                        _PorcServicio = 0
                    Else
                        _ImpuestoServicio = (_ImpuestoServicio - 1) * 100
                        _PorcServicio = Format(_ImpuestoServicio, "#,##0.00")
                    End If

                    ' The line name comes from the company service list. An id missing from that
                    ' list gives Nothing as the name.
                    pDetalle.Add(New FacturaDetalle With {
                        .IdDetalle = I,
                        .Cantidad = 1,
                        .CodArticulo = _DetalleFact("Servicio_id"),
                        .NombreArticulo = (From A As ServicioNombre In _Query Where A.Servicio_id = _DetalleFact("Servicio_id")).Select(Function(A) A.Nombre).FirstOrDefault,
                        .Precio = _DetalleFact("Monto"),
                        .MontoDescuento = 0,
                        .MontoImpuesto = _DetalleFact("Total") - _DetalleFact("Monto"),
                        .PorcImpuesto = _PorcServicio,
                        .PrecioGravado = 0,
                        .PrecioSinGravar = 0,
                        .Subtotal = 0,
                        .Detalle_Es_Servicio = True
                    })
                Next
            End If
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the tax lines. Product lines are counted by _I from 1 in Detalle row order, matching
    ''' the IdDetalle that Construir_Factura_Detalle assigned when it started from 0. _X numbers the
    ''' tax lines across products and services alike.
    ''' </summary>
    Protected Function Construir_Factura_Detalle_Impuestos(pDatos As DataSet, ByRef pDetalleIV As List(Of FacturaDetalleImpuestos), pDetalle As List(Of FacturaDetalle)) As Boolean
        Try
            Dim _Impuestos As DataRow
            Dim _Detalle As DataRow
            Dim _Encabezado As DataRow = Nothing
            Dim _Insert As New TInsert(_Transaccion.Conexion)

            Dim _Subtotal As Double = 0
            Dim _I As Integer = 0
            Dim _X As Integer = 1

            If pDatos.Tables("Encabezado").Rows.Count > 0 Then
                _Encabezado = pDatos.Tables("Encabezado").Rows(0)
            End If

            'Hay que crear los impuestos por detalle para que se agrega a la construcción del query.
            If pDatos.Tables("Detalle").Rows.Count > 0 Then

                'Se recorre el detalle de la factura, y se debe de buscar su respectivo impuesto
                For Each _Detalle In pDatos.Tables("Detalle").Rows
                    ' Per-unit taxable base after discount. For example, Precio_Unitario 1000 and
                    ' Descuento_Monto 100 give 900.
                    _Subtotal = (_Detalle("Precio_Unitario") - _Detalle("Descuento_Monto"))
                    _I += 1

                    For Each _Impuestos In pDatos.Tables("Impuestos").Rows
                        ' Every tax row of the same article is attached, so an article appearing
                        ' on two detail lines gets its taxes on both. For example, quantity 2,
                        ' base 900, Porc_Original 13 and Porc_Exoneracion 4 give MontoImpuesto 2 *
                        ' 900 * 0.13 = 234 and MontoExoneracion 2 * 900 * 0.04 = 72.
                        If _Detalle("Articulo_Id") = _Impuestos("Articulo_Id") Then

                            ' Exemption type, document, institution and date are copied from the
                            ' header only when Porc_Exoneracion is above 0. DBNull becomes "" or
                            ' the current time. PuntoPorcentualExonera carries the exempted
                            ' points, while PorcentajeExonera is sent as 0.
                            pDetalleIV.Add(New FacturaDetalleImpuestos With {
                                .IdDetalle = _I,
                                .IdDetalleImpuesto = _X,
                                .CodigoImpuesto = _Impuestos("Impuesto_Id").ToString,
                                .MontoImpuesto = Math.Abs(_Detalle("Cantidad")) * (_Subtotal * (_Impuestos("Porc_Original") / 100)),
                                .PorcImpuesto = _Impuestos("Porc_Original"),
                                .MontoExoneracion = Math.Abs(_Detalle("Cantidad")) * (_Subtotal * (_Impuestos("Porc_Exoneracion") / 100)),
                                .TipoExonera = If(_Impuestos("Porc_Exoneracion") > 0, IIf(Not IsDBNull(_Encabezado("Factura_Exonera_Tipo")), _Encabezado("Factura_Exonera_Tipo"), ""), ""),
                                .NumeroDocumento = If(_Impuestos("Porc_Exoneracion") > 0, IIf(Not IsDBNull(_Encabezado("Factura_Exonera_NumDoc")), _Encabezado("Factura_Exonera_NumDoc"), ""), ""),
                                .NombreInstitucion = If(_Impuestos("Porc_Exoneracion") > 0, IIf(Not IsDBNull(_Encabezado("Factura_Exonera_Nombre")), _Encabezado("Factura_Exonera_Nombre"), ""), ""),
                                .FechaEmision = If(_Impuestos("Porc_Exoneracion") > 0, IIf(Not IsDBNull(_Encabezado("Factura_Exonera_Fecha")), _Encabezado("Factura_Exonera_Fecha"), Now), Now),
                                .PorcentajeExonera = 0,
                                .PuntoPorcentualExonera = _Impuestos("Porc_Exoneracion")
                            })
                            ' _X keeps counting into the service loop, so every tax line gets a
                            ' distinct IdDetalleImpuesto.
                            _X += 1
                        End If
                    Next
                Next
            End If

            ' This part runs only when Datos holds a "Servicio_Impuesto" table with rows. Its tax
            ' rows attach to detail lines whose CodArticulo equals Servicio_Id and take that
            ' line's IdDetalle, using the stored amount and rate without an exemption.
            If Not IsNothing(pDetalle) Then
                If pDatos.Tables.Contains("Servicio_Impuesto") Then
                    If pDatos.Tables("Servicio_Impuesto").Rows.Count > 0 Then
                        For Each _DetalleServicio As FacturaDetalle In pDetalle
                            For Each _Impuestos In pDatos.Tables("Servicio_Impuesto").Rows
                                If _DetalleServicio.CodArticulo = _Impuestos("Servicio_Id") Then
                                    pDetalleIV.Add(New FacturaDetalleImpuestos With {
                                        .IdDetalle = _DetalleServicio.IdDetalle,
                                        .IdDetalleImpuesto = _X,
                                        .CodigoImpuesto = _Impuestos("Impuesto_Id").ToString,
                                        .MontoImpuesto = _Impuestos("Impuesto_Monto"),
                                        .PorcImpuesto = _Impuestos("Impuesto_Porc"),
                                        .MontoExoneracion = 0,
                                        .TipoExonera = "",
                                        .NumeroDocumento = "",
                                        .NombreInstitucion = "",
                                        .FechaEmision = Now,
                                        .PorcentajeExonera = 0,
                                        .PuntoPorcentualExonera = 0
                                    })
                                    _X += 1
                                End If
                            Next

                        Next
                    End If
                End If
            End If


            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function
#End Region

End Class
