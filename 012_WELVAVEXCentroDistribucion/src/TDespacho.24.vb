' These TDespacho members handle the electronic-invoicing steps of a dispatch. WCFConexion builds
' an HTTP binding from the company parameters and opens the shared _feClient. Existe_Receptor
' relies on that client to check the customer's tax data, so WCFConexion must succeed first.
' Crea_Query_Actualiza_Factura writes the service result onto one invoice row, and
' Insertar_Cola_FE adds an invoice to FE_Cola_Contingencia; all database work goes through
' _Transaccion.Conexion. The update reports failure by throwing, while the other methods catch
' errors, store the text in _MsgError and return False.
Imports System.ServiceModel
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Facturacion
Imports WELVAVEX.FacturacionElectronica
Imports Newtonsoft.Json

Partial Public Class TDespacho
    Inherits TManagerTable


    ''' <summary>
    ''' Updates the invoice row identified by company, document type, branch, register and invoice
    ''' id in the table named by pTabla, so one routine serves more than one invoice table. It
    ''' stores the consecutive number, key and pending id from the service result.
    ''' </summary>
    Private Function Crea_Query_Actualiza_Factura(pEmp_id As Integer, pTipoDoc_Id As Integer,
                                                  pSuc_id As Integer, pCaja_id As Integer,
                                                  pFactura_id As Integer,
                                                  pRespuesta As WCF_FE.FacturaElectronicaResultado,
                                                  pTabla As String) As Boolean
        Dim respuesta_valida As Boolean = False
        Dim q As TUpdate
        q = New TUpdate(_Transaccion.Conexion)
        With q
            .Table = pTabla
            .SetValue("Factura_Folio_Electronico", New TValue(pRespuesta.NumeroConsecutivo))
            .SetValue("Factura_Clave_Numerica", New TValue(pRespuesta.Clave))
            .SetValue("Factura_FE_IdOrigen", New TValue(pRespuesta.IdPendiente))
            ' The contingency number is reset to 0 every time a service result is recorded.
            .SetValue("Factura_Num_Contingencia", New TValue(0))

            .Where(New TField("Emp_id"), OperadoresFiltros.igual, New TField(pEmp_id))
            .Where(New TField("TipoDoc_Id"), OperadoresFiltros.igual, New TField(pTipoDoc_Id))
            .Where(New TField("Suc_Id"), OperadoresFiltros.igual, New TField(pSuc_id))
            .Where(New TField("Caja_Id"), OperadoresFiltros.igual, New TField(pCaja_id))
            .Where(New TField("Factura_Id"), OperadoresFiltros.igual, New TField(pFactura_id))

            If .Execute Then
                ' A successful statement that matches no row returns False instead of throwing, so
                ' callers must check the result as well as catch exceptions.
                respuesta_valida = (.RowAfected > 0)
            Else
                Throw New Exception("Error al actualizar. " & .MSG_Error)
            End If
        End With


        Return respuesta_valida
    End Function


    ''' <summary>
    ''' Returns True without calling the service unless the order has Pedido_Tipo 1 or 2 and
    ''' Pedido_Factura_Directo 0. For example, Pedido_Tipo 2 with Factura_Directo 0 is validated,
    ''' while Pedido_Tipo 0 or 3 skips the check. A missing order, customer or tax record, or a
    ''' query failure, ends with False and a message in _MsgError.
    ''' </summary>
    Private Function Existe_Receptor() As Boolean
        Dim existe_valido As Boolean = False
        Try
            Dim sql As TQuery

            '-------------Valida que el pedido exista 

            sql = New TQuery(_Transaccion.Conexion)
            sql = New TQuery(_Transaccion.Conexion)


            sql.Selected(New TField("A", "Pedido_Tipo"))
            sql.Selected(New TField("A", "Pedido_PreFactura"))
            sql.Selected(New TField("A", "Pedido_Factura_Directo"))

            sql.From(New TFrom("Pedido_Encabezado", "A", True))
            sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.igual, New TValue(Me.Col.Emp_Id))
            sql.Where(New TField("A", "Suc_id"), OperadoresFiltros.igual, New TValue(Me.Col.Suc_Id))
            sql.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.igual, New TValue(Me.Col.Pedido_Id))

            If sql.Open Then
                If sql.RowCount > 0 Then

                    ' Both comparisons are always evaluated because And does not short-circuit.
                    If sql.Data.Rows(0)("Pedido_Tipo") > 0 And sql.Data.Rows(0)("Pedido_Factura_Directo") = 0 Then
                        'ha sido resuelto
                        If sql.Data.Rows(0)("Pedido_Tipo") = 1 Or sql.Data.Rows(0)("Pedido_Tipo") = 2 Then

                            ' Clear resets the same TQuery so it can be reused for the next
                            ' lookup. The customer comes from the branch-to-CEDI mapping, not from
                            ' the order row.
                            sql.Clear()
                            sql.Selected(New TField("A", "Cliente_Id"))

                            sql.From(New TFrom("Sucursal_x_Cedi", "A", True))
                            sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.igual, New TValue(Me.Col.Emp_Id))
                            sql.Where(New TField("A", "Suc_id"), OperadoresFiltros.igual, New TValue(Me.Col.Suc_Id))
                            sql.Where(New TField("A", "Cedi_id"), OperadoresFiltros.igual, New TValue(Me.Col.CEDI_Id))

                            If sql.Open Then
                                If sql.RowCount > 0 Then
                                    ' The customer id is kept because the next Clear discards this
                                    ' result set and the id is still needed in error messages.
                                    Dim pCliente_Id As Integer = sql.Data.Rows(0)("Cliente_Id")

                                    sql.Clear()
                                    sql.Selected(New TField("A", "Cliente_Cedula"))
                                    sql.From(New TFrom("Cliente", "A", True))
                                    sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.igual, New TValue(Me.Col.Emp_Id))
                                    sql.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.igual, New TValue(pCliente_Id))

                                    If sql.Open Then
                                        If sql.RowCount > 0 Then
                                            ' The service returns JSON that is deserialized into
                                            ' Receptor, and Id greater than 0 means tax data was
                                            ' found. The first call passes False. If it yields Id
                                            ' 0, the same cedula is retried with True.
                                            Dim RESPUESTA As Receptor = JsonConvert.DeserializeObject(Of Receptor)(_feClient.Validar_Receptor(_ParamEmpresa.Param.Usuario_Servicio_FE, _ParamEmpresa.Param.Password_Servicios_FE, sql.Data.Rows(0)("Cliente_Cedula"), False))
                                            '-- Segundo intento: verifica que el cliente este en el padron
                                            If RESPUESTA.Id = 0 Then RESPUESTA = JsonConvert.DeserializeObject(Of Receptor)(_feClient.Validar_Receptor(_ParamEmpresa.Param.Usuario_Servicio_FE, _ParamEmpresa.Param.Password_Servicios_FE, sql.Data.Rows(0)("Cliente_Cedula"), True))
                                            If RESPUESTA.Id > 0 Then
                                                existe_valido = True


                                            Else
                                                Throw New Exception("No existen datos tributarios para el cliente: " & CStr(pCliente_Id))
                                            End If

                                        Else
                                            Throw New Exception("No existen datos para el cliente: " & CStr(pCliente_Id))
                                        End If
                                    Else
                                        Throw New Exception(sql.MSG_Error)
                                    End If

                                Else
                                    Throw New Exception("No existen datos para el cliente en Sucursal_x_Cedi")
                                End If

                            Else
                                Throw New Exception(sql.MSG_Error)
                            End If

                        End If
                    End If

                Else
                    Throw New Exception("No existen datos para el pedido: " & CStr(Me.Col.Pedido_Id))
                End If
            Else
                Throw New Exception(sql.MSG_Error)
            End If


            ' The branches that skip validation also reach this line, which is why unvalidated
            ' order types report True.
            existe_valido = True

        Catch ex As Exception
            ' Every failure, including exceptions from the FE service, is turned into a False
            ' result here, so no exception leaves this method.
            _MsgError = ex.Message
            existe_valido = False
        End Try
        Return existe_valido
    End Function

    ''' <summary>
    ''' Queues one invoice for later sending, using the five key columns from pRow, which therefore
    ''' must contain them. The entry is tagged with origin FACTCEDI, an attempt count of 0, an empty
    ''' error and the current time for both dates. Errors are prefixed with the method name in
    ''' _MsgError.
    ''' </summary>
    Private Function Insertar_Cola_FE(pRow As DataRow) As Boolean
        Dim respuesta As Boolean = False
        Try
            Dim stm As TInsert

            stm = New TInsert(_Transaccion.Conexion)
            stm.Clear()
            stm.Table = "FE_Cola_Contingencia"

            stm.Into("Emp_Id", New TValue(pRow("Emp_Id")))
            stm.Into("Suc_Id", New TValue(pRow("Suc_Id")))
            stm.Into("Caja_Id", New TValue(pRow("Caja_Id")))
            stm.Into("TipoDoc_id", New TValue(pRow("TipoDoc_id")))
            stm.Into("Factura_Id", New TValue(pRow("Factura_Id")))

            stm.Into("Cola_Origen", New TValue("FACTCEDI"))
            stm.Into("Cola_Fecha", New TValue(Now))
            stm.Into("Cola_MSG_ERROR", New TValue(""))
            stm.Into("Cola_Intento", New TValue(0))
            stm.Into("Cola_Ultima_Envio", New TValue(Now))

            If stm.Execute() Then
                respuesta = True
            Else
                Throw New Exception(stm.MSG_Error)
            End If

        Catch ex As Exception
            _MsgError = "Insertar_Cola_FE " & ex.Message
            respuesta = False
        End Try
        Return respuesta
    End Function

    Private Function WCFConexion() As Boolean
        Dim result As Boolean = False
        Try
            Dim rules As BasicHttpBinding
            Try
                ' The Tls12 flag is added only
                ' when it is absent, so protocols already enabled stay on. A failure here is
                ' ignored, and the connection then proceeds with whatever protocols are already
                ' set.
                If (Not System.Net.ServicePointManager.SecurityProtocol.ToString().Contains(System.Net.SecurityProtocolType.Tls12.ToString())) Then
                    ' The flag is known to be absent here, so adding its value has the same effect
                    ' as a bitwise OR of the flag.
                    System.Net.ServicePointManager.SecurityProtocol += System.Net.SecurityProtocolType.Tls12
                End If
            Catch exProtocolo As Exception
            End Try

            rules = New BasicHttpBinding

            With rules
                .Security.Mode = BasicHttpSecurityMode.None
                If _ParamEmpresa.Param.Url_Servicio_FE.ToLower().IndexOf("https") >= 0 Then
                    .Security.Mode = BasicHttpSecurityMode.Transport
                End If
                ' A 15-minute send timeout allows for slow responses from the invoicing service.
                .SendTimeout = New TimeSpan(0, 15, 0)
                ' Every size quota is raised to 204,800,000 so large messages are not rejected by
                ' the default limits. MaxBufferSize and MaxReceivedMessageSize are kept equal
                ' because WCF requires this in buffered transfer mode.
                .MaxBufferSize = CInt("204800000")
                .MaxReceivedMessageSize = CLng("204800000")
                .ReaderQuotas.MaxDepth = CInt("32")
                .ReaderQuotas.MaxStringContentLength = CInt("204800000")
                .ReaderQuotas.MaxArrayLength = CInt("204800000")
                .ReaderQuotas.MaxBytesPerRead = CInt("204800000")
                .ReaderQuotas.MaxNameTableCharCount = CInt("204800000")
            End With

            _feClient = New WCF_FE.FacturaElectronicaClient
            _feClient.Endpoint.Binding = rules
            ' Only the URI is replaced with the configured company URL. The identity and headers
            ' from the endpoint's existing address are carried over.
            _feClient.Endpoint.Address = New EndpointAddress(New Uri(_ParamEmpresa.Param.Url_Servicio_FE), _feClient.Endpoint.Address.Identity, _feClient.Endpoint.Address.Headers)
            ' The channel is opened here so later calls such as Validar_Receptor use an already
            ' opened client.
            _feClient.Open()

            result = True
        Catch ex As Exception
            _MsgError = ex.Message

            ' On failure the caller gets False and the exception text in _MsgError.
            Return False
        End Try
        Return result
    End Function


End Class
