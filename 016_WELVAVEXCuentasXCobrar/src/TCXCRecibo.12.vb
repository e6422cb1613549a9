' Writes the database rows that posting a receipt produces. Payment lines, a queue entry and the
' next credit-receipt number go through the `_Transaccion` connection. The late-charge note, its
' account line, its link to the receipt and the per-document `CXC_Mora_Pago` calls go through
' `_Transaccion_FAS`. All methods read the shared `_Cols` and `_ColsNotaMora` fields, and all but
' the number lookup report failure by returning False after storing the message in `_MsgError` and
' logging it with `MENSAJES.Save_Msg`. `Obtener_ParametrosCxC` must run before `Insertar_NotaMora`
' so the note carries the configured `tipodoc`.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Partial Public Class TCXCRecibo
    Inherits TManagerTable

#Region "Transacciones LDCOM"

    Private Enum Tipo_Cuenta_Tarjeta
        Tarjeta
        Gasto
        Retencion
    End Enum

    ''' <summary>
    ''' Inserts one `CXC_Recibo_Pago` row per row of the first table in `_Cols.Pago`, all keyed by
    ''' the receipt's company, branch, register and number. It stops at the first failed insert and
    ''' returns False; rows already inserted are not undone here. An empty payment table inserts
    ''' nothing and returns True.
    ''' </summary>
    Private Function Insertar_ReciboLDCOMPago() As Boolean
        Try
            Dim _Insert As New TInsert(_Transaccion.Conexion)
            Dim _RowPago As DataRow
            ' `Pago_Id` numbers the lines in table order: the first row gets 1, the second 2, the
            ' third 3.
            Dim _Consecutivo_Detalle_Pago As Integer = 1
            For Each _RowPago In _Cols.Pago.Tables(0).Rows
                With _Insert
                    ' The same `TInsert` is reused for every row, so it is reset each time to keep
                    ' the previous row's columns out of the next insert.
                    .Clear()
                    .Table = "CXC_Recibo_Pago"
                    .Into("Emp_id", New TValue(_Cols.Empresa))
                    .Into("Suc_id", New TValue(_Cols.Sucursal))
                    .Into("Caja_id", New TValue(_Cols.Caja_ID))
                    .Into("Recibo_id", New TValue(_Cols.Numero))
                    ' Only `Tipo_Id` is converted; a DBNull or non-numeric value makes `CInt`
                    ' throw, which the Catch turns into a False result. The other payment columns
                    ' are passed through as raw row values.
                    .Into("Tipo_id", New TValue(CInt(_RowPago("Tipo_Id"))))
                    .Into("Pago_Id", New TValue(_Consecutivo_Detalle_Pago))
                    .Into("Pago_Fecha", New TValue(_Cols.Fecha))
                    .Into("Pago_Numero", New TValue(_RowPago("Numero")))
                    .Into("Pago_Descripcion", New TValue(_RowPago("Descripcion")))
                    .Into("Pago_Aprovacion", New TValue(_RowPago("Aprovacion")))
                    .Into("Moneda_Id", New TValue(_RowPago("Moneda_Id")))
                    .Into("Banco_Id", New TValue(_RowPago("Banco_Id")))
                    .Into("MonederoTarj_Id", New TValue(_RowPago("MonederoTarj_Id")))
                    .Into("Tarjeta_id", New TValue(_RowPago("Tarjeta_id")))
                    .Into("Pago_Total", New TValue(_RowPago("Total")))
                    .Into("Pago_Total_Moneda", New TValue(_RowPago("Total_Moneda")))
                    .Into("Pago_Total_Tipo_Cambio", New TValue(_RowPago("Total_Tipo_Cambio")))
                    .Into("Pago_Suc_Ref", New TValue(_RowPago("Suc_Ref")))
                    .Into("Pago_Caj_Ref", New TValue(_RowPago("Caj_Ref")))
                    .Into("Pago_Fac_Ref", New TValue(_RowPago("Fac_Ref")))
                    .Into("Autorizador_Id", New TValue(_RowPago("Autorizador_Id")))
                    ' The receipt type comes from the receipt header, so every payment line of one
                    ' receipt carries the same value.
                    .Into("Recibo_Tipo_Id", New TValue(_Cols.Tipo))
                    .Into("Pago_Retirado", New TValue(_RowPago("Pago_Retirado")))
                    .Into("Cierre_Id", New TValue(_RowPago("Cierre_Id")))
                    If Not .Execute Then
                        _MsgError = _Insert.MSG_Error
                        MENSAJES.Save_Msg(Me, _MsgError, "Insertar_ReciboLDCOMPago")
                        Return False
                    End If
                    _Consecutivo_Detalle_Pago += 1
                End With
            Next

            Return True
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Insertar_ReciboLDCOMPago")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds one `Ticket_Cola_Acumulados` row for this receipt, stamped with the current time and
    ''' `Factura_Aplicada` False. With "AP" it uses the `ReciboCAJ` type and `_Cols.Cierre_Id`; with
    ''' "AN" it uses `ReciboANCAJ` and `_Cols.CierreAnula`. Any other value inserts the row without
    ''' `Factura_Tipo` or `Cierre_Id`.
    ''' </summary>
    Private Function TicketColaAcumulado_ReciboCxC(ByVal pEstado As String) As Boolean
        Try
            Dim _Insert As New TInsert(_Transaccion.Conexion)
            With _Insert
                .Clear()
                .Table = "Ticket_Cola_Acumulados"
                .Into("Emp_Id", New TValue(_Cols.Empresa))
                .Into("Suc_Id", New TValue(_Cols.Sucursal))
                .Into("Caja_Id", New TValue(_Cols.Caja_ID))
                .Into("Factura_Id", New TValue(_Cols.Numero))
                If pEstado = "AP" Then
                    .Into("Factura_Tipo", New TValue(TTipoDoc.ReciboCAJ))
                    .Into("Cierre_Id", New TValue(_Cols.Cierre_Id))
                ElseIf pEstado = "AN" Then
                    .Into("Factura_Tipo", New TValue(TTipoDoc.ReciboANCAJ))
                    .Into("Cierre_Id", New TValue(_Cols.CierreAnula))
                End If
                .Into("Factura_Aplicada", New TValue(False))
                .Into("Factura_Fecha", New TValue(Now()))
                If Not .Execute Then
                    MENSAJES.Save_Msg(Me, _Insert.MSG_Error, "TicketColaAcumulado_ReciboCxC")
                    _MsgError = _Insert.MSG_Error
                    Return False
                End If
            End With
            Return True
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "TicketColaAcumulado_ReciboCxC")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the next receipt number for credit-type receipts of this company, branch and
    ''' register. It takes the highest `Recibo_id`, cast to float so ids compare numerically, and
    ''' adds 1. Unlike the other methods it has no Catch: a failed query raises an exception and the
    ''' caller must handle it.
    ''' </summary>
    Private Function GetNext_Identity_TipoCredito() As Long

        Dim _Query As New TQuery(_Transaccion.Conexion)

        With _Query
            .Selected(New TMax(New TCast(New TField("A", "Recibo_id"), TypeField.Float), "Maximo"))
            .From(New TFrom("CxC_Recibo", "A", True))
            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sucursal))
            .Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_ID))
            .Where(New TField("Tipo_Id"), OperadoresFiltros.Igual, New TValue(TTipoRecibo.TipoCredito))

            If .Open Then
                ' A NULL maximum means no matching receipts exist yet, so numbering starts at 1; a
                ' maximum of 41 returns 42.
                If IsDBNull(_Query.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return _Query.Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                ' A failed query throws with its error.
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function

    ''' <summary>
    ''' Inserts the late-charge note into `cxc_Notas` from `_ColsNotaMora`, flagged with `EsMora` =
    ''' 1. After a successful insert it advances the note counter. The result is the counter
    ''' update's outcome, so a stored note whose counter update fails still returns False.
    ''' </summary>
    Private Function Insertar_NotaMora() As Boolean
        Try
            Dim _Insert As New TInsert(_Transaccion_FAS.Conexion)

            _Insert.Table = "cxc_Notas"
            _Insert.Into("Empresa", New TValue(_ColsNotaMora.Empresa))
            _Insert.Into("Tipo", New TValue(_ColsNotaMora.Tipo))
            _Insert.Into("Numero", New TValue(_ColsNotaMora.Numero))
            _Insert.Into("Cliente", New TValue(_ColsNotaMora.Cliente))
            ' Formatting `Now` as a short date and converting it back drops the time, so both
            ' `Fecha` and `Vencimiento` are today at midnight.
            _Insert.Into("Fecha", New TValue(CDate(Now.ToShortDateString)))
            _Insert.Into("Vencimiento", New TValue(CDate(Now.ToShortDateString)))
            _Insert.Into("Usuario", New TValue(_ColsNotaMora.Usuario))
            _Insert.Into("Monto", New TValue(_ColsNotaMora.Monto))
            _Insert.Into("Saldo", New TValue(_ColsNotaMora.Saldo))
            ' A concept longer than 240 characters is cut to its first 240 and given the " y
            ' otros" suffix, so a 300-character concept is stored as 248 characters. A Nothing
            ' concept throws here and is caught.
            If _ColsNotaMora.Concepto.Length > 240 Then
                _Insert.Into("Concepto", New TValue(_ColsNotaMora.Concepto.Substring(0, 240) & " y otros"))
            Else
                _Insert.Into("Concepto", New TValue(_ColsNotaMora.Concepto))
            End If
            _Insert.Into("Estado", New TValue(_ColsNotaMora.Estado))
            _Insert.Into("Moneda", New TValue(_ColsNotaMora.Moneda))
            _Insert.Into("Sucursal", New TValue(_ColsNotaMora.Sucursal))
            _Insert.Into("CreacionLocal", New TValue(_ColsNotaMora.CreacionLocal))
            _Insert.Into("CopiasPrint", New TValue(_ColsNotaMora.CopiasPrint))
            _Insert.Into("State", New TValue(_ColsNotaMora.State))
            _Insert.Into("tramite", New TValue(_ColsNotaMora.tramite))
            _Insert.Into("Pendiente", New TValue(_ColsNotaMora.Pendiente))
            _Insert.Into("ImpVentas", New TValue(_ColsNotaMora.ImpVentas))
            _Insert.Into("Subtotal", New TValue(_ColsNotaMora.Subtotal))
            _Insert.Into("Descuento", New TValue(_ColsNotaMora.Descuento))
            ' `tipodoc` holds whatever `Obtener_ParametrosCxC` last loaded, or its earlier value
            ' if no parameter row was found.
            _Insert.Into("id_tipodoc", New TValue(_ColsNotaMora.tipodoc))
            _Insert.Into("FechaTransaccion", New TValue(_ColsNotaMora.FechaTransaccion))
            _Insert.Into("TramiteCad", New TValue(_ColsNotaMora.TramiteCad))
            _Insert.Into("TipoReversion", New TValue(_ColsNotaMora.TipoReversion))
            _Insert.Into("Fecha_Actualizacion", New TValue(_ColsNotaMora.Actualizacion))
            _Insert.Into("EsMora", New TValue(1))

            If _Insert.Execute Then
                ' The counter is set one past this note, so note 1500 sets it to 1501. `Numero`
                ' must convert to Integer or `CInt` throws.
                If Not actualizarContadorNotaDebito(CInt(_ColsNotaMora.Numero) + 1) Then
                    Return False
                Else
                    Return True
                End If
            Else
                MENSAJES.Save_Msg(Me, _Insert.MSG_Error, "Insertar_NotaMora")
                _MsgError = _Insert.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Insertar_NotaMora")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads `TipoDocMora` from `CxC_Parametros` for the note's company into
    ''' `_ColsNotaMora.tipodoc`, using only the first row. With no matching row it leaves `tipodoc`
    ''' unchanged and still returns True. A NULL value makes `CLng` throw, which is caught and
    ''' returns False.
    ''' </summary>
    Private Function Obtener_ParametrosCxC() As Boolean
        Try
            Dim _Query As New TQuery(_Transaccion_FAS.Conexion)

            With _Query
                .Selected(New TField("TipoDocMora"))
                .From(New TFrom("CxC_Parametros", True))
                .Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(_ColsNotaMora.Empresa))

                If .Open Then
                    If .RowCount > 0 Then
                        _ColsNotaMora.tipodoc = CLng(_Query.Data.Rows(0).Item("TipoDocMora"))
                    End If
                Else
                    MENSAJES.Save_Msg(Me, _Query.MSG_Error, "Obtener_ParametrosCxC")
                    _MsgError = _Query.MSG_Error
                    Return False
                End If
            End With

            Return True

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Obtener_ParametrosCxC")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the note's single account line (`NumLinea` 1), posting the whole note amount as a
    ''' credit to the given account. It uses the same 240-character truncation, so the description
    ''' matches the note's stored concept.
    ''' </summary>
    Private Function Insertar_DetalleNotasCuentas_Mora(ByVal pCuenta_NotaMora As Integer) As Boolean
        Try
            Dim _Insert As New TInsert(_Transaccion_FAS.Conexion)
            _Insert.Table = "cxc_DetalleNotasCuentas"
            _Insert.Into("Empresa", New TValue(_ColsNotaMora.Empresa))
            _Insert.Into("TipoDocumento", New TValue(_ColsNotaMora.Tipo))
            _Insert.Into("NumDocumento", New TValue(_ColsNotaMora.Numero))
            _Insert.Into("NumLinea", New TValue(1))
            _Insert.Into("CuentaConta", New TValue(pCuenta_NotaMora))
            _Insert.Into("Monto", New TValue(_ColsNotaMora.Monto))
            _Insert.Into("Credito", New TValue(True))
            If _ColsNotaMora.Concepto.Length > 240 Then
                _Insert.Into("Descripcion", New TValue(_ColsNotaMora.Concepto.Substring(0, 240) & " y otros"))
            Else
                _Insert.Into("Descripcion", New TValue(_ColsNotaMora.Concepto))
            End If
            _Insert.Into("Fecha_Actualizacion", New TValue(Now()))
            _Insert.Into("Tipo", New TValue("Subtotal"))

            If _Insert.Execute Then
                Return True
            Else
                MENSAJES.Save_Msg(Me, _Insert.MSG_Error, "Insertar_DetalleNotasCuentas_Mora")
                _MsgError = _Insert.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Insertar_DetalleNotasCuentas_Mora")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Links the receipt (`_Cols.Numero`, parent type 2) to the late-charge note as its child
    ''' document. The row records the whole note amount as the payment and leaves the child's
    ''' balance at 0. Errors caught here are logged under the source name insertarDocumentos.
    ''' </summary>
    Private Function Insertar_DetalleDocumentos_Mora() As Boolean
        Try
            Dim _Insert As New TInsert(_Transaccion_FAS.Conexion)
            _Insert.Table = "cxc_DetalleDocumentos"
            _Insert.Into("TipoDocPadre", New TValue(2))
            _Insert.Into("NumDocPadre", New TValue(_Cols.Numero))
            _Insert.Into("TipoDocDetalle", New TValue(_ColsNotaMora.Tipo))
            _Insert.Into("NumDocDetalle", New TValue(_ColsNotaMora.Numero))
            _Insert.Into("Abono", New TValue(_ColsNotaMora.Monto))
            _Insert.Into("Fecha", New TValue(Now()))
            _Insert.Into("Saldo_DocDetalle", New TValue(0))
            _Insert.Into("id_Empresa", New TValue(_ColsNotaMora.Empresa))
            _Insert.Into("Moneda_DocDetalle", New TValue(_ColsNotaMora.Moneda))
            If _Insert.Execute Then
                _Insert.Clear()
            Else
                MENSAJES.Save_Msg(Me, _Insert.MSG_Error, "Insertar_DetalleDocumentos_Mora")
                _MsgError = _Insert.MSG_Error
                Return False
            End If

            Return True
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "insertarDocumentos")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Calls `CXC_Mora_Pago` once for each receipt detail row whose `Mora` and `Abono` are both
    ''' above zero. Rows with zero or negative values are skipped. It stops at the first failing
    ''' call, and rows already processed stay applied.
    ''' </summary>
    Private Function Ejecutar_MoraPago() As Boolean
        Try
            Dim _Insert As New TInsert(_Transaccion_FAS.Conexion)
            Dim _rowPago As DataRow
            For Each _rowPago In _Cols.Detalle.Tables(0).Rows
                ' `And` evaluates both comparisons, and the row values are compared as Object, so
                ' the comparison is resolved at run time.
                If (_rowPago("Mora") > 0 And _rowPago("Abono") > 0) Then
                    Dim pAbonoCapital As Double = 0.0
                    Dim pAbonoMora As Double = 0.0

                    ' `pAbonoCapital` is the smaller of `Abono` and `Mora_nuevo`, and `pAbonoMora`
                    ' is `Mora` minus `Mora_nuevo`. For example, with `Mora` 100 and `Mora_nuevo`
                    ' 30, an `Abono` of 50 gives 30 and 70, and an `Abono` of 20 gives 20 and 70.
                    If (_rowPago("Abono") < _rowPago("Mora_nuevo")) Then
                        pAbonoCapital = _rowPago("Abono")
                    Else
                        pAbonoCapital = _rowPago("Mora_nuevo")
                    End If
                    pAbonoMora = _rowPago("Mora") - _rowPago("Mora_nuevo")
                    Dim SP As New TStoreProcedure(_Transaccion_FAS.Conexion)
                    With SP
                        .SpName = "CXC_Mora_Pago"
                        ' Parameters are passed by position with no names, so their order must
                        ' match the stored procedure's parameter list.
                        .Param(New TValue(_Cols.Empresa), TTipoParamSP.Input)
                        .Param(New TValue(_rowPago("TipoDoc")), TTipoParamSP.Input)
                        .Param(New TValue(_rowPago("Numero")), TTipoParamSP.Input)
                        ' The 2 and the receipt number below match the parent type and number that
                        ' `Insertar_DetalleDocumentos_Mora` writes for this receipt.
                        .Param(New TValue(2), TTipoParamSP.Input)
                        .Param(New TValue(_Cols.Numero), TTipoParamSP.Input)
                        .Param(New TValue("C"), TTipoParamSP.Input)
                        .Param(New TValue(_rowPago("Mora")), TTipoParamSP.Input)
                        .Param(New TValue(pAbonoCapital), TTipoParamSP.Input)
                        .Param(New TValue(pAbonoMora), TTipoParamSP.Input)
                        If Not .Execute Then
                            MENSAJES.Save_Msg(Me, .MSG_Error, "Ejecutar_MoraPago")
                            _MsgError = .MSG_Error
                            Return False
                        End If
                    End With
                End If
            Next
            Return True
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "insertarDocumentos")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

End Class
