' Applies a cash receipt's side effects to the receivables tables, all through the connection of
' _Transaccion_FAS. insertarDocumentos walks the receipt's detail rows, and for each one that pays
' something it records the payment link, checks that the stored balance still matches the one the
' row was built from, then lowers the invoice or note balance and any linked tramite. The agent
' quota and the debit-note counter are maintained by separate helpers. Every helper returns a
' Boolean, logs through Metodos.Save_Msg and leaves the reason in _MsgError, so callers stop at
' the first False and handle the transaction themselves.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.PARAMETROS

Partial Public Class TCXCRecibo
    Inherits TManagerTable

#Region "Declaraciones Privadas"

#End Region

#Region "Funciones"
#Region "Funciones Privadas"

    ''' <summary>
    ''' Overwrites the company's counter row with the given value rather than incrementing it, so
    ''' the caller must pass the already computed next number.
    ''' </summary>
    Private Function actualizarContadorNotaDebito(valor As Integer) As Boolean
        Try

            Dim upd As New TUpdate(_Transaccion_FAS.Conexion)
            upd.Table = "cxc_Contadores"
            upd.SetValue("value", New TValue(valor))

            ' The counter row is found by this fixed name together with the receipt's company.
            upd.Where(New TField("nombre"), OperadoresFiltros.Igual, New TValue("TIPODOCU0004"))
            upd.Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))

            If upd.Execute = True Then
                Return True
            Else
                _MsgError = upd.MSG_Error
                Metodos.Save_Msg(Me, upd.MSG_Error, "actualizarContadorNotaDebito")
                Return False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "actualizarContadorNotaDebito")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates the agent's quota row for the month and year of the receipt date, keyed on the same
    ''' columns that modificarCuota filters on.
    ''' </summary>
    Private Function insertarCuota() As Boolean
        Try
            Dim insCuota As New TInsert(_Transaccion_FAS.Conexion)

            insCuota.Table = "cxc_Cuotas"

            insCuota.Into("Empresa", New TValue(_Cols.Empresa))
            insCuota.Into("Agente", New TValue(_Cols.Cobrador))
            ' Tipo 2 is the quota kind used by both quota helpers, and Pronostico and Comision
            ' start at zero.
            insCuota.Into("Tipo", New TValue(2))
            insCuota.Into("Mes", New TValue(_Cols.Fecha.Month))
            insCuota.Into("Ano", New TValue(_Cols.Fecha.Year))
            insCuota.Into("Pronostico", New TValue(0))
            ' Monto is the receipt amount as held in _Cols, with no currency conversion applied
            ' here.
            insCuota.Into("Monto", New TValue(_Cols.Monto))
            insCuota.Into("Comision", New TValue(0))

            If insCuota.Execute = True Then
                Return True
            Else
                Metodos.Save_Msg(Me, insCuota.MSG_Error, "InsertarCuota")
                _MsgError = insCuota.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "InsertarCuota")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds this receipt to the collector's existing quota for the receipt's month, after
    ''' converting the amount into the agent's own currency.
    ''' </summary>
    Private Function modificarCuota() As Boolean
        Try
            Dim upd As TUpdate
            Dim agente As New TCXCAgente(_Transaccion_FAS.Conexion)
            Dim moneda As New TCXCMoneda(_Transaccion_FAS.Conexion)

            agente.Col.Empresa = _Cols.Empresa
            agente.Col.ID = _Cols.Cobrador
            ' Loads the agent by company and collector id, which is needed because the target
            ' currency comes from agent.Col.Moneda.
            agente.ListKey()

            ' Both exchange rates are taken at the receipt date, one for the payment's currency
            ' and one for the agent's currency, and both are passed to cambiar together with the
            ' base currency id.
            Dim cambioPagoHist As Double = moneda.obtenerTipoCambio(_Cols.Moneda, _Cols.Fecha)
            Dim cambioMonedaAdmin As Double = moneda.obtenerTipoCambio(agente.Col.Moneda, _Cols.Fecha)

            Dim monto As Double = cambiar(moneda.obtenerMonedaBaseID(), _Cols.Moneda, agente.Col.Moneda, cambioPagoHist, cambioMonedaAdmin, _Cols.Monto)

            upd = New TUpdate(_Transaccion_FAS.Conexion)
            upd.Table = "cxc_Cuotas"
            ' This receipt's converted amount is added to the existing quota.
            upd.SetValue("Monto", New TExpOperation(New TField("Monto"), OperacionExp.Suma, New TValue(monto)))
            ' The filter matches the key columns that insertarCuota fills: company, agent, Tipo 2,
            ' and the receipt's month and year.
            upd.Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            upd.Where(New TField("Agente"), OperadoresFiltros.Igual, New TValue(agente.Col.ID))
            upd.Where(New TField("Tipo"), OperadoresFiltros.Igual, New TValue(2))
            upd.Where(New TField("Mes"), OperadoresFiltros.Igual, New TValue(_Cols.Fecha.Month))
            upd.Where(New TField("Ano"), OperadoresFiltros.Igual, New TValue(_Cols.Fecha.Year))

            If upd.Execute Then
                Return True
            Else
                _MsgError = upd.MSG_Error
                Metodos.Save_Msg(Me, upd.MSG_Error, "modificarCuota")
                Return False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "modificarCuota")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Converts pMonto between currencies, where a rate turns one unit of that currency into base
    ''' units. For example, 100 with an origin rate of 7.5 becomes 750 when the destination is the
    ''' base currency.
    ''' </summary>
    Private Function cambiar(pMonBase As Integer, pMonOrigen As Integer, pMonDestino As Integer, pCambOrigen As Double, pCambDestino As Double, pMonto As Double) As Double
        Try
            If pMonto <> 0 Then
                If Not (pMonOrigen = pMonDestino) Then
                    ' Converting into the base currency multiplies by the origin rate.
                    If pMonDestino = pMonBase Then
                        Return pMonto * pCambOrigen
                    ElseIf pMonOrigen = pMonBase Then
                        ' Converting from the base currency divides by the destination rate, so
                        ' 750 at a destination rate of 8 gives 93.75.
                        Return pMonto / pCambDestino
                    Else
                        ' When neither currency is the base, the amount is converted to base and
                        ' then from base, so 100 at rates 7.5 and 8 gives 93.75. Each recursive
                        ' call has the base on one side, so recursion stops after one level.
                        Dim monto = cambiar(pMonBase, pMonOrigen, pMonBase, pCambOrigen, pCambDestino, pMonto)
                        Return cambiar(pMonBase, pMonBase, pMonDestino, pCambOrigen, pCambDestino, monto)
                    End If
                Else
                    Return pMonto
                End If
            Else
                ' A zero amount returns 0 without looking at the currencies, and an exception also
                ' yields 0.0 instead of an error.
                Return 0.0
            End If
        Catch ex As Exception
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' For each detail row of the receipt, inserts the link row, verifies the balance, then updates
    ''' the invoice or note and any tramite, in that order. A False from any step ends the loop, and
    ''' rows already processed are not undone here.
    ''' </summary>
    Private Function insertarDocumentos()
        Try
            Dim ins As New TInsert(_Transaccion_FAS.Conexion)

            ' Only the first table of _Cols.Detalle is read, and each row must provide Abono,
            ' Mora_nuevo, Saldo, Saldo_nuevo, TipoDoc, Numero, Tipo, Moneda and Tramite.
            For Each row As DataRow In _Cols.Detalle.Tables.Item(0).Rows
                ' Rows whose payment does not exceed their late charge (Abono minus Mora_nuevo of
                ' zero or less) are skipped entirely.
                If (row.Item("Abono") - row.Item("Mora_nuevo")) > 0 Then
                    ins.Table = "cxc_DetalleDocumentos"

                    ins.Into("TipoDocPadre", New TValue(2))
                    ins.Into("NumDocPadre", New TValue(_Cols.Numero))
                    ins.Into("TipoDocDetalle", New TValue(row("TipoDoc")))
                    ins.Into("NumDocDetalle", New TValue(row("Numero")))
                    ' The amount applied to the document excludes the late charge, so Abono 120
                    ' with Mora_nuevo 20 records 100.
                    ins.Into("Abono", New TValue(row("Abono") - row("Mora_nuevo")))
                    ins.Into("Fecha", New TValue(Now))
                    ins.Into("Saldo_DocDetalle", New TValue(row("Saldo_nuevo")))
                    ins.Into("id_Empresa", New TValue(_Cols.Empresa))
                    ins.Into("Moneda_DocDetalle", New TValue(row("Moneda")))

                    If ins.Execute = True Then

                        ' The same TInsert is reused for every row, so it is cleared after each
                        ' successful execute before the next row fills it.
                        ins.Clear()

                        Dim montoAbono As Double
                        Dim estadoNotaFactura As Integer

                        ' Optimistic check: the stored balance, rounded to 2 decimals, must still
                        ' equal the row's Saldo. A failed query also ends in the concurrency
                        ' message below, which replaces the query's own error text.
                        If SaldoEsCorrecto(row.Item("TipoDoc"), row.Item("Numero"), row.Item("Saldo"), row.Item("Tipo")) Then

                            montoAbono = row.Item("Abono")
                            ' A new balance below 1 (for example 0.40, whose floor is 0) counts as
                            ' fully paid. The whole old Saldo is then subtracted so the stored
                            ' balance becomes exactly zero.
                            If Math.Floor(row.Item("Saldo_nuevo")) = 0 Then
                                If CType(row.Item("TipoDoc"), Integer) = 4 Then
                                    estadoNotaFactura = 2
                                Else
                                    estadoNotaFactura = 4
                                End If
                                ' Paid-off documents get state 2 when TipoDoc is 4 and state 4
                                ' otherwise, and partially paid ones get 1 or 3 in the same way.
                                montoAbono = row.Item("Saldo")
                            Else
                                If CType(row.Item("TipoDoc"), Integer) = 4 Then
                                    estadoNotaFactura = 1
                                Else
                                    estadoNotaFactura = 3
                                    ' For partial payments only non-4 types subtract the amount
                                    ' net of the late charge, while TipoDoc 4 keeps the full
                                    ' Abono. For example, Saldo 500, Abono 120 and Mora_nuevo 20
                                    ' give state 3 and a subtraction of 100.
                                    montoAbono = row.Item("Abono") - row.Item("Mora_nuevo")
                                End If
                            End If

                            ' The table updated is chosen by the row's Tipo (1 means
                            ' cxc_Facturas), as SaldoEsCorrecto's.
                            If CType(row.Item("Tipo"), Integer) = 1 Then

                                If actualizaFactura(montoAbono, row.Item("TipoDoc"), estadoNotaFactura, row.Item("Numero")) = False Then
                                    Return False
                                End If
                            Else

                                If actualizaNota(montoAbono, row.Item("TipoDoc"), estadoNotaFactura, row.Item("Numero")) = False Then
                                    Return False
                                End If
                            End If

                            ' A Tramite id above zero means the row is tied to a tramite, whose
                            ' balance is reduced by the same montoAbono.
                            If row.Item("Tramite") > 0 Then

                                If actualizaTramite(row.Item("Tramite"), montoAbono) = False Then
                                    Return False
                                End If
                            End If
                        Else
                            _MsgError = "El saldo ha sido modificado por otro usuario"
                            Return False
                        End If

                    Else
                        Metodos.Save_Msg(Me, ins.MSG_Error, "insertarDocumentos")
                        _MsgError = ins.MSG_Error
                        Return False
                    End If
                End If
            Next

            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "insertarDocumentos")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Subtracts pMonto from the invoice's stored Saldo and sets its Estado in a single UPDATE,
    ''' matched by type, number and company.
    ''' </summary>
    Private Function actualizaFactura(pMonto As Double, pTipo As Integer, pEstado As Integer, pNumero As String) As Boolean
        Try
            ' The subtraction is an SQL expression on the column, so it works from the value
            ' stored at update time rather than one read earlier.
            Dim setSaldo As TExpOperation = New TExpOperation(New TField("Saldo"), OperacionExp.Resta, New TValue(pMonto))

            Dim updFactura As New TUpdate(_Transaccion_FAS.Conexion)

            updFactura.Table = "cxc_Facturas"

            updFactura.SetValue("Saldo", setSaldo)
            updFactura.SetValue("Estado", New TValue(pEstado))

            updFactura.Where(New TField("Tipo"), OperadoresFiltros.Igual, New TValue(pTipo))
            updFactura.Where(New TField("Numero"), OperadoresFiltros.Igual, New TValue(pNumero))
            updFactura.Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))

            If updFactura.Execute Then
                Return True
            Else
                _MsgError = updFactura.MSG_Error
                Metodos.Save_Msg(Me, updFactura.MSG_Error, "actualizaFactura")
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "actualizaFactura")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same update as actualizaFactura but against cxc_Notas; pSaldo here is the amount to
    ''' subtract, not a new balance.
    ''' </summary>
    Private Function actualizaNota(pSaldo As Double, pTipo As Integer, pEstado As Integer, pNumero As String) As Boolean
        Try
            Dim setSaldo As TExpOperation = New TExpOperation(New TField("Saldo"), OperacionExp.Resta, New TValue(pSaldo))
            Dim updNota As New TUpdate(_Transaccion_FAS.Conexion)
            updNota.Table = "cxc_Notas"

            updNota.SetValue("Saldo", setSaldo)
            updNota.SetValue("Estado", New TValue(pEstado))

            updNota.Where(New TField("Tipo"), OperadoresFiltros.Igual, New TValue(pTipo))
            updNota.Where(New TField("Numero"), OperadoresFiltros.Igual, New TValue(pNumero))
            updNota.Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))

            If updNota.Execute Then
                Return True
            Else
                _MsgError = updNota.MSG_Error
                Metodos.Save_Msg(Me, updNota.MSG_Error, "actualizaNota")
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "actualizaNota")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reduces a tramite's balance by pMonto and recomputes its Estado in the same statement.
    ''' </summary>
    Private Function actualizaTramite(pTramite As Integer, pMonto As Double) As Boolean

        Try
            Dim setSaldo As TExpOperation = New TExpOperation(New TField("Saldo"), OperacionExp.Resta, New TValue(pMonto))
            Dim caseEstado As New TCase(Nothing, New TValue(0))
            ' Estado becomes 1 when Saldo minus pMonto is under 0.5, otherwise 0. For example,
            ' Saldo 100 with pMonto 99.7 leaves 0.3 and gives Estado 1.
            caseEstado.AddWhen(setSaldo, OperadoresFiltros.Menor, New TValue(0.5), New TValue(1))

            Dim updTramite As New TUpdate(_Transaccion_FAS.Conexion)
            updTramite.Table = "cxc_tramites"

            updTramite.SetValue("Saldo", setSaldo)
            updTramite.SetValue("Estado", caseEstado)

            updTramite.Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            updTramite.Where(New TField("Tramite"), OperadoresFiltros.Igual, New TValue(pTramite))

            If updTramite.Execute Then
                Return True
            Else
                _MsgError = updTramite.MSG_Error
                Metodos.Save_Msg(Me, updTramite.MSG_Error, "actualizaTramite")
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "actualizaTramite")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the document exists and its stored Saldo, rounded to 2 decimals,
    ''' equals pSaldo exactly. A missing row, a query failure or an exception all return False.
    ''' </summary>
    Private Function SaldoEsCorrecto(pTipo As Integer, pNumero As String, pSaldo As Double, pOrigen As Integer) As Boolean
        Try
            Dim qry As New TQuery(_Transaccion_FAS.Conexion)

            ' pOrigen is the detail row's Tipo: 1 reads cxc_Facturas and any other value reads
            ' cxc_Notas, the same choice insertarDocumentos uses for its update.
            If pOrigen <> 1 Then
                qry.Selected(New TField("A", "Saldo"))
                qry.Selected(New TField("A", "Tipo"))
                qry.Selected(New TField("A", "Numero"))
                qry.Selected(New TField("A", "Empresa"))

                qry.From(New TFrom("cxc_Notas", "A", True))
                qry.Where(New TField("A", "Tipo"), OperadoresFiltros.Igual, New TValue(pTipo))
                qry.Where(New TField("A", "Numero"), OperadoresFiltros.Igual, New TValue(pNumero))
                qry.Where(New TField("A", "Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            Else
                qry.Selected(New TField("A", "Saldo"))
                qry.Selected(New TField("A", "Tipo"))
                qry.Selected(New TField("A", "Numero"))
                qry.Selected(New TField("A", "Empresa"))

                qry.From(New TFrom("cxc_Facturas", "A", True))
                qry.Where(New TField("A", "Tipo"), OperadoresFiltros.Igual, New TValue(pTipo))
                qry.Where(New TField("A", "Numero"), OperadoresFiltros.Igual, New TValue(pNumero))
                qry.Where(New TField("A", "Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            End If

            If qry.Open Then
                If qry.RowCount > 0 Then
                    ' Only the first returned row is compared, using Math.Round with its default
                    ' midpoint rounding.
                    If Math.Round(qry.Data.Rows(0)!Saldo, 2) = pSaldo Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                ' Errors are logged under the name verificarSaldo, not the method's own name.
                Metodos.Save_Msg(Me, qry.MSG_Error, "verificarSaldo")
                _MsgError = qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "verificarSaldo")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region
#End Region
End Class
