' Records what a customer receipt pays and applies it to the affected balances and guides. It
' writes a payment detail row for each paid document and each prompt-payment credit line, then
' updates each paid document's balance and state. It also reduces the customer's creditor balance,
' marks delivery guides as liquidated and inserts the receipt header. The methods read shared
' state from _Cols and _ColsNota and write through the _Transaccion_FAS or _Transaccion
' connections. Each reports failure by returning False with _MsgError set, and most also log it
' through Save_Msg.
Imports System.Data
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros
Imports System.IO.StringReader
Imports WELVAVEX.MENSAJES

Partial Public Class TCXCRecibo
    Inherits TManagerTable

    ''' <summary>
    ''' Runs two passes. The first covers receipt detail rows that still carry a positive net
    ''' payment: it inserts a detail line, confirms the stored balance is unchanged, picks the new
    ''' document state and updates the document and any linked tramite. The second adds credit note
    ''' lines for prompt-payment discounts. It returns False at the first failure, and rows already
    ''' written by this call are not removed here.
    ''' </summary>
    Private Function Insertar_DetalleDocumentos() As Boolean
        Try
            Dim SaveDoc As New TInsert(_Transaccion_FAS.Conexion)
            Dim row_Detalle As DataRow
            Dim MontoAbonar As Double
            Dim setEstado As Integer
            For Each row_Detalle In _Cols.Detalle.Tables(0).Rows
                '//Tabla de detalles de pago
                If (row_Detalle!Abono - row_Detalle!Mora_nuevo) > 0 Then
                    ' The net payment is Abono minus Mora_nuevo. Example: Abono 100 and Mora_nuevo
                    ' 15 store an Abono of 85. A row whose late charge absorbs the whole payment
                    ' is skipped entirely, so its document balance is not touched either.
                    SaveDoc.Table = "cxc_DetalleDocumentos"
                    ' The parent type is fixed at 2 for receipt lines, while the credit note lines
                    ' below take their parent type from _ColsNota.Tipo.
                    SaveDoc.Into("TipoDocPadre", New TValue(2))
                    SaveDoc.Into("NumDocPadre", New TValue(_Cols.Numero))
                    SaveDoc.Into("TipoDocDetalle", New TValue(row_Detalle!TipoDoc))
                    SaveDoc.Into("NumDocDetalle", New TValue(row_Detalle!Numero))
                    SaveDoc.Into("Abono", New TValue(Math.Round(row_Detalle!Abono - row_Detalle!Mora_nuevo, 2)))
                    SaveDoc.Into("Fecha", New TValue(Now()))
                    SaveDoc.Into("Saldo_DocDetalle", New TValue(Math.Round(row_Detalle!Saldo_nuevo, 2)))
                    SaveDoc.Into("id_Empresa", New TValue(_Cols.Empresa))
                    SaveDoc.Into("Moneda_DocDetalle", New TValue(row_Detalle!Moneda))

                    If SaveDoc.Execute Then
                        ' The builder is cleared only after a successful insert, so the next row
                        ' starts with no leftover columns. SaldoEsCorrecto then compares the row's
                        ' previous Saldo, rounded to 2 decimals, against the stored balance before
                        ' anything is updated.
                        SaveDoc.Clear()
                        '//Actualizamos el saldo de la factura
                        If SaldoEsCorrecto(row_Detalle!TipoDoc, row_Detalle!Numero, Math.Round(CDbl(row_Detalle!Saldo), 2), row_Detalle!Tipo) Then
                            ' The applied amount defaults to the gross Abono, late charge
                            ' included. For partial payments it stays gross only for TipoDoc 4;
                            ' other types switch to the net amount below.
                            MontoAbonar = row_Detalle!Abono
                            '//Validar los estados de los documentos que se recibiran 
                            If Math.Floor(CDbl(row_Detalle!Saldo_nuevo)) = 0 Then
                                ' Math.Floor treats any remaining balance from 0 up to just under
                                ' 1 as fully paid. Example: a Saldo_nuevo of 0.75 floors to 0 and
                                ' counts as paid, while -0.2 floors to -1 and takes the partial
                                ' branch. TipoDoc 4 uses states 2 and 1, and every other type uses
                                ' 4 and 3.
                                If CInt(row_Detalle!TipoDoc) = 4 Then '//facturas de credito
                                    setEstado = 2 '//paga
                                Else
                                    setEstado = 4 '//paga
                                End If
                                ' When the document counts as paid, the whole previous Saldo is
                                ' applied, so a sub-unit remainder such as 0.60 is cleared along
                                ' with the rest.
                                MontoAbonar = CDbl(row_Detalle!Saldo)
                            Else
                                If CInt(row_Detalle!TipoDoc) = 4 Then
                                    setEstado = 1 '//abonada
                                Else
                                    setEstado = 3 '//abonada
                                    MontoAbonar = CDbl(row_Detalle!Abono - row_Detalle!Mora_nuevo)
                                End If
                            End If

                            ' A Tipo of 1 routes to actualizaFactura and any other value to
                            ' actualizaNota. Both receive the amount rounded to 2 decimals.
                            If CInt(row_Detalle!Tipo) = 1 Then '//Documentos
                                If Not actualizaFactura(Math.Round(MontoAbonar, 2), row_Detalle!TipoDoc, setEstado, row_Detalle!Numero) Then
                                    Return False
                                End If
                            Else '//Notas
                                If Not actualizaNota(Math.Round(MontoAbonar, 2), row_Detalle!TipoDoc, setEstado, row_Detalle!Numero) Then
                                    Return False
                                End If
                            End If
                            ' A linked tramite is updated only when its id is positive, and it
                            ' receives the unrounded MontoAbonar.
                            If row_Detalle!Tramite > 0 Then
                                If Not actualizaTramite(row_Detalle!Tramite, MontoAbonar) Then
                                    Return False
                                End If
                            End If
                        Else
                            ' This is returned when the stored balance no longer matches the
                            ' balance the row was built from, and nothing is updated for that row.
                            _MsgError = "El saldo ha sido modificado por otro usuario"
                            Return False
                        End If
                    Else
                        Save_Msg(Me, SaveDoc.MSG_Error, "insertarDocumentos")
                        _MsgError = SaveDoc.MSG_Error
                        Return False
                    End If
                End If
            Next

            '//Tabla de detalles de pago para insertar las notas de credito
            For Each row_Detalle In _ColsNota.Detalle.Tables(0).Rows
                ' Only rows with a positive prompt-payment amount get a line, filed under the
                ' credit note's own type and number. This pass updates no document balances.
                If row_Detalle!Monto_Pronto_Pago > 0 Then
                    SaveDoc.Table = "cxc_DetalleDocumentos"
                    SaveDoc.Into("TipoDocPadre", New TValue(_ColsNota.Tipo))
                    SaveDoc.Into("NumDocPadre", New TValue(_ColsNota.Numero))
                    SaveDoc.Into("TipoDocDetalle", New TValue(row_Detalle!TipoDoc))
                    SaveDoc.Into("NumDocDetalle", New TValue(row_Detalle!Numero))
                    SaveDoc.Into("Abono", New TValue(Math.Round(row_Detalle!Monto_Pronto_Pago, 2)))
                    SaveDoc.Into("Fecha", New TValue(Now()))
                    SaveDoc.Into("Saldo_DocDetalle", New TValue(Math.Round(row_Detalle!Saldo_nuevo, 2)))
                    SaveDoc.Into("id_Empresa", New TValue(_ColsNota.Empresa))
                    SaveDoc.Into("Moneda_DocDetalle", New TValue(row_Detalle!Moneda))

                    If SaveDoc.Execute Then
                        SaveDoc.Clear()
                    Else
                        Save_Msg(Me, SaveDoc.MSG_Error, "insertarDocumentos")
                        _MsgError = SaveDoc.MSG_Error
                        Return False
                    End If
                End If
            Next
            ' Reached only when every insert and update in both passes succeeded.
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "insertarDocumentos")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    '//Actulizando el saldo del cliente
    Private Function Actualizar_Saldo_Cliente(ByVal pMonto_Reducir As Double) As Boolean
        Dim sQuery As TUpdate
        Dim sCase As TCase
        Try
            Dim UpdateSaldo_Cliente As TExpOperation

            '//Creamos la expresion utilizada para actualizar el saldo del cliente, 
            '//esta valida que el saldo_acreedor minuye el monto, si no lo reduce a cero(0)
            UpdateSaldo_Cliente = New TExpOperation(New TField("Saldo_Acreedor"), OperacionExp.Resta, New TValue(pMonto_Reducir))

            sCase = New TCase(Nothing, UpdateSaldo_Cliente)
            ' Produces CASE WHEN Saldo_Acreedor - monto < 0.5 THEN 0 ELSE Saldo_Acreedor - monto.
            ' Example: 100 - 99.7 = 0.3 is stored as 0, while 100 - 60 stores 40. Small leftovers
            ' and overdrafts therefore never remain as a creditor balance.
            sCase.AddWhen(UpdateSaldo_Cliente, OperadoresFiltros.Menor, New TValue(0.5), New TValue(0))

            sQuery = New TUpdate(_Transaccion_FAS.Conexion)
            sQuery.Table = "cxc_Clientes"
            sQuery.SetValue("Saldo_Acreedor", sCase)
            sQuery.SetValue("Fecha_UltPago", New TValue(Now()))
            sQuery.SetValue("Fecha_UltMovi", New TValue(Now()))

            ' The customer and company come from _ColsNota while the amount is passed in by the
            ' caller, so both must describe the same customer.
            sQuery.Where(New TField("ID"), OperadoresFiltros.Igual, New TValue(_ColsNota.Cliente))
            sQuery.Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(_ColsNota.Empresa))

            ' Success depends only on the statement executing; the number of matched customer rows
            ' is not checked.
            If sQuery.Execute Then
                Return True
            Else
                _MsgError = sQuery.MSG_Error
                Save_Msg(Me, sQuery.MSG_Error, "Actualizar_Saldo_Cliente")
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Actualizar_Saldo_Cliente")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' _Cols.Guias holds "|"-separated entries whose "¤"-separated fields give the transport guide
    ''' id at index 2 and the client guide id at index 3. Each client guide is set to "LI", and its
    ''' transport guide follows once no linked client guide remains in another state. Errors are
    ''' thrown inside the loop and turned into a False return with _MsgError set, without Save_Msg.
    ''' </summary>
    Private Function LiquidarGuias() As Boolean
        Try
            ' A missing or blank guide list means there is nothing to liquidate, which counts as
            ' success.
            If _Cols.Guias Is Nothing Then
                Return True
            ElseIf _Cols.Guias.Trim() = "" Then
                Return True
            End If
            Dim spGuiasLiquidadas() As String = _Cols.Guias.Split("|")
            For Each Guia As String In spGuiasLiquidadas
                ' Each entry needs at least four "¤" fields. Example: "a¤b¤15¤42" gives GuiaRelId
                ' 15 and GuiaId 42, while shorter or non-numeric entries throw and the method
                ' returns False.
                Dim GuiaRelId As Long = CLng(Guia.Split("¤")(2))
                Dim GuiaId As Long = CLng(Guia.Split("¤")(3))

                '##################################################################################################
                '// Actualizamos el estado de la guia de cliente
                Dim UpdateGuiaRem As New TUpdate(_Transaccion.Conexion)
                ' The client guide is updated before the check below, which runs on the same
                ' connection, so the guide just liquidated no longer counts as pending.
                With UpdateGuiaRem
                    .Table = "Inv_Guia_Cliente_Encabezado"
                    .SetValue("Guia_Estado", New TValue("LI"))
                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sucursal))
                    .Where(New TField("Guia_Id"), OperadoresFiltros.Igual, New TValue(GuiaId))
                    If Not .Execute Then
                        Throw New Exception(.MSG_Error)
                    End If
                End With

                ' Joins the transport header (A), its detail (B) and the client guides (C) for one
                ' transport guide, keeping client guides not yet "LI". TOP 1 is enough because
                ' only their existence matters.
                Dim QGuia As New TQuery(_Transaccion.Conexion)
                With QGuia
                    .Selected(New TField("", "TOP 1 C.Guia_Id", "Guia_Cliente"))
                    .From(New TFrom("Inv_Guia_Transportista_Encabezado", "A", True))
                    .From(New TFrom("Inv_Guia_Transportista_Detalle", "B", True))
                    .From(New TFrom("Inv_Guia_Cliente_Encabezado", "C", True))
                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                    .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
                    .Where(New TField("A", "Guia_Id"), OperadoresFiltros.Igual, New TField("B", "Guia_Id"))
                    .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                    .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
                    .Where(New TField("B", "Detalle_Guia_Cliente"), OperadoresFiltros.Igual, New TField("C", "Guia_Id"))
                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sucursal))
                    .Where(New TField("A", "Guia_Id"), OperadoresFiltros.Igual, New TValue(GuiaRelId))
                    .Where(New TField("C", "Guia_Estado"), OperadoresFiltros.Diferente, New TValue("LI"))
                End With

                '######################################################################################################
                '// Validamos si estados diferentes si tiene valores
                If QGuia.Open Then
                    ' No rows means every client guide on this transport guide is already
                    ' liquidated, so the transport guide itself can be closed.
                    If QGuia.Data.Rows.Count <= 0 Then
                        '// Si no encontramos ningun estado diferente
                        '// Liquidamos la guia del flete
                        Dim UpdateGuiaTrans As New TUpdate(_Transaccion.Conexion)
                        With UpdateGuiaTrans
                            .Table = "Inv_Guia_Transportista_Encabezado"
                            .SetValue("Guia_Estado", New TValue("LI"))
                            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sucursal))
                            .Where(New TField("Guia_Id"), OperadoresFiltros.Igual, New TValue(GuiaRelId))
                            If Not .Execute Then
                                Throw New Exception(.MSG_Error)
                            End If
                        End With
                    End If
                Else
                    ' A failed query aborts the whole guide list, including guides not yet
                    ' reached.
                    Throw New Exception(QGuia.MSG_Error)
                End If
                '######################################################################################################
            Next

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts the CXC_Recibo header from _Cols in state "AP", then calls Insertar_ReciboLDCOMPago
    ''' only if the header insert succeeded. Header failures are logged and stored in _MsgError.
    ''' </summary>
    Private Function Insertar_ReciboLDCOM() As Boolean
        Try
            Dim saveDoc As New TInsert(_Transaccion.Conexion)
            With saveDoc
                .Table = "CXC_Recibo"
                .Into("Emp_id", New TValue(_Cols.Empresa))
                .Into("Suc_id", New TValue(_Cols.Sucursal))
                .Into("Caja_id", New TValue(_Cols.Caja_ID))
                .Into("Recibo_id", New TValue(_Cols.Numero))
                .Into("Tipo_id", New TValue(_Cols.Tipo))
                .Into("Cliente_id", New TValue(_Cols.Cliente))
                .Into("Cobrador_id", New TValue(_Cols.Cobrador))
                .Into("Moneda_id", New TValue(_Cols.Moneda))
                .Into("Recibo_Fecha", New TValue(_Cols.Fecha))
                .Into("Recibo_Monto", New TValue(_Cols.Monto))
                .Into("Recibo_Saldo", New TValue(_Cols.Saldo))
                .Into("Recibo_Concepto", New TValue(_Cols.Concepto))
                .Into("Cierre_Id", New TValue(_Cols.Cierre_Id))
                .Into("Operacion_id", New TValue(_Cols.Operacion_Id))
                .Into("Recibo_Clase", New TValue(_Cols.ReciboClase))
                .Into("Recibo_Estado", New TValue("AP"))
                .Into("Usuario_Id", New TValue(_Cols.Usuario))

                ' These columns hold the amount received through each payment method: cash, card,
                ' cheque, wallet, credit note and coupon.
                .Into("Recibo_FP_Efectivo", New TValue(_Cols.FP_Efectivo))
                .Into("Recibo_FP_Tarjeta", New TValue(_Cols.FP_Tarjeta))
                .Into("Recibo_FP_Cheque", New TValue(_Cols.FP_Cheque))
                .Into("Recibo_FP_Monedero", New TValue(_Cols.FP_Monedero))
                .Into("Recibo_FP_NotaCredito", New TValue(_Cols.FP_NotaCredito))
                .Into("Recibo_FP_Cupon", New TValue(_Cols.FP_Cupon))

                .Into("Recibo_Redondeo", New TValue(_Cols.Redondeo))
                .Into("Asiento_Id", New TValue(_Cols.Asiento_Id))

                .Into("Recibo_Cambio_Efectivo", New TValue(_Cols.CambioEfectivo))
                .Into("Recibo_Servicio_Externo", New TValue(_Cols.ServicioExterno))

                .Into("Suc_Id_Anula", New TValue(_Cols.SucursalAnula))
                .Into("Caja_Id_Anula", New TValue(_Cols.CajaAnula))
                .Into("Cierre_Id_Anula", New TValue(_Cols.CierreAnula))

                .Into("Recibo_Tipo_Cambio", New TValue(_Cols.TipoCambio))

                ' If reading _Cols.Autorizador throws, the insert still proceeds with an
                ' authoriser id of 0.
                Try
                    .Into("Autorizador_Id", New TValue(_Cols.Autorizador))
                Catch ex As Exception
                    .Into("Autorizador_Id", New TValue(0))
                End Try

                If .Execute() Then
                    ' The result of the payment insert becomes the method's result. A False here
                    ' leaves the header already inserted on the connection, because this method
                    ' does not remove it.
                    If Insertar_ReciboLDCOMPago() Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "Insertar_ReciboLDCOM")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insertar_ReciboLDCOM")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
