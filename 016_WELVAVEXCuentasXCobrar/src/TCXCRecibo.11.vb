' Private helpers of the receipt class that save a receipt's payments and the documents it pays,
' and that record a note with its accounting line. InsertReciboLDCOMPago walks the payment rows in
' _Cols.Pago. For each one it inserts a CXC_Recibo_Pago row, then adds the amount to the register
' closing in Caja_Cierre and to the receipt header in CXC_Recibo. InsertReciboLDCOMDocumentos does
' the same for the detail rows: it stores each applied document and overwrites that document's
' balance. Receipt writes use _Transaccion's connection, while the overdue-client procedure and
' the note inserts use _Transaccion_FAS. On failure each method sets _MsgError, logs through
' Save_Msg and returns False, but nothing here commits or rolls back, so rows already written
' before a failure stay on the connection.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TCXCRecibo
    Inherits TManagerTable

#Region "Declaraciones"
#End Region

#Region "Metodos Privados"

    ''' <summary>
    ''' Needs the receipt header and the matching Caja_Cierre row to exist already, because both are
    ''' only incremented here. An empty payment table writes nothing and returns True.
    ''' </summary>
    Private Function InsertReciboLDCOMPago() As Boolean
        Try
            ' Both builders are reused for every row and every table; the Clear calls reset table,
            ' columns and filters so nothing carries over from the previous statement.
            Dim secuencia As New TInsert(_Transaccion.Conexion)
            Dim secuenciaModificar As New TUpdate(_Transaccion.Conexion)
            ' Payments are numbered in the order of the dataset rows, not by any column of their
            ' own. For example, three rows get Pago_Id values 1, 2 and 3.
            Dim NumPago As Integer = 1

            For Each rowP As DataRow In _Cols.Pago.Tables(0).Rows
                secuencia.Clear()
                secuencia.Table = "CXC_Recibo_Pago"
                secuencia.Into("Emp_id", New TValue(_Cols.Emp_Id))
                secuencia.Into("Suc_id", New TValue(_Cols.Sucursal))
                secuencia.Into("Caja_id", New TValue(_Cols.Caja_ID))
                secuencia.Into("Recibo_id", New TValue(_Cols.Numero))
                ' The CInt conversion throws on a DBNull or non-numeric value; the Catch below
                ' turns that into a False result.
                secuencia.Into("Tipo_id", New TValue(CInt(rowP("Tipo_Id"))))
                secuencia.Into("Pago_Id", New TValue(NumPago))
                secuencia.Into("Pago_Fecha", New TValue(_Cols.Fecha))
                secuencia.Into("Pago_Numero", New TValue(rowP("Numero")))
                secuencia.Into("Pago_Descripcion", New TValue(rowP("Descripcion")))
                secuencia.Into("Pago_Aprovacion", New TValue(rowP("Aprovacion")))
                secuencia.Into("Moneda_Id", New TValue(rowP("Moneda_Id")))
                secuencia.Into("Banco_Id", New TValue(rowP("Banco_Id")))
                secuencia.Into("MonederoTarj_Id", New TValue(rowP("MonederoTarj_Id")))
                secuencia.Into("Tarjeta_id", New TValue(rowP("Tarjeta_id")))
                secuencia.Into("Pago_Total", New TValue(rowP("Total")))
                secuencia.Into("Pago_Total_Moneda", New TValue(rowP("Total_Moneda")))
                secuencia.Into("Pago_Total_Tipo_Cambio", New TValue(rowP("Total_Tipo_Cambio")))
                secuencia.Into("Pago_Suc_Ref", New TValue(rowP("Suc_Ref")))
                secuencia.Into("Pago_Caj_Ref", New TValue(rowP("Caj_Ref")))
                secuencia.Into("Pago_Fac_Ref", New TValue(rowP("Fac_Ref")))
                secuencia.Into("Autorizador_Id", New TValue(rowP("Autorizador_Id")))
                ' Tipo_id above holds the payment method of the row, while Recibo_Tipo_Id holds
                ' the receipt's own type from _Cols.Tipo.
                secuencia.Into("Recibo_Tipo_Id", New TValue(_Cols.Tipo))
                If Not secuencia.Execute Then
                    _MsgError = secuencia.MSG_Error

                    Save_Msg(Me, _MsgError, "insertPagoLDCOM")

                    Return False
                End If

                secuenciaModificar.Clear()
                secuenciaModificar.Table = "Caja_Cierre"

                ' Only method codes 1, 2 and 4 have a per-method closing column. Any other code
                ' adds nothing here but still reaches Cierre_Recibo_CxC below.
                Select Case CInt(rowP("Tipo_Id"))
                    Case 1 'Efectivo
                        ' The expression makes the update read "column = column + amount", so the
                        ' closing accumulates. For example, a stored 100 plus a payment of 25
                        ' becomes 125.
                        Dim expCierre As New TExpOperation(New TField("Cierre_FP_Efectivo"), OperacionExp.Suma, New TValue(rowP("Total")))
                        secuenciaModificar.SetValue("Cierre_FP_Efectivo", expCierre)
                    Case 2 'Tarjeta
                        Dim expCierre As New TExpOperation(New TField("Cierre_FP_Tarjeta"), OperacionExp.Suma, New TValue(rowP("Total")))
                        secuenciaModificar.SetValue("Cierre_FP_Tarjeta", expCierre)
                    Case 4 'Cheque
                        Dim expCierre As New TExpOperation(New TField("Cierre_FP_Cheque"), OperacionExp.Suma, New TValue(rowP("Total")))
                        secuenciaModificar.SetValue("Cierre_FP_Cheque", expCierre)
                End Select


                ' Every payment adds to the receivables total of the closing, whatever its method.
                Dim expCierreRecibo As New TExpOperation(New TField("Cierre_Recibo_CxC"), OperacionExp.Suma, New TValue(rowP("Total")))
                secuenciaModificar.SetValue("Cierre_Recibo_CxC", expCierreRecibo)

                ' The open closing is identified by company, branch, register, closing id and
                ' operation id, all taken from _Cols.
                secuenciaModificar.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                secuenciaModificar.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Sucursal))
                secuenciaModificar.Where(New TField("Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_ID))
                secuenciaModificar.Where(New TField("Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_Id))
                secuenciaModificar.Where(New TField("Operacion_id"), OperadoresFiltros.Igual, New TValue(_Cols.Operacion_Id))
                If Not secuenciaModificar.Execute Then
                    _MsgError = secuenciaModificar.MSG_Error
                    Save_Msg(Me, _MsgError, "insertPagoLDCOM")
                    Return False
                End If

                'actualizando reciboCXC
                secuenciaModificar.Clear()
                ' Second update, on the receipt header. It is keyed by receipt number and receipt
                ' type, and uses the same per-method split as the closing.
                secuenciaModificar.Table = "CXC_Recibo"

                Select Case CInt(rowP("Tipo_Id"))
                    Case 1 'Efectivo
                        secuenciaModificar.SetValue("Recibo_FP_Efectivo", New TExpOperation(New TField("Recibo_FP_Efectivo"), OperacionExp.Suma, New TValue(rowP("Total"))))
                    Case 2 'Tarjeta
                        secuenciaModificar.SetValue("Recibo_FP_Tarjeta", New TExpOperation(New TField("Recibo_FP_Tarjeta"), OperacionExp.Suma, New TValue(rowP("Total"))))
                    Case 4 'Cheque
                        secuenciaModificar.SetValue("Recibo_FP_Cheque", New TExpOperation(New TField("Recibo_FP_Cheque"), OperacionExp.Suma, New TValue(rowP("Total"))))
                End Select

                secuenciaModificar.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                secuenciaModificar.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Sucursal))
                secuenciaModificar.Where(New TField("Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_ID))
                secuenciaModificar.Where(New TField("Recibo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Numero))
                secuenciaModificar.Where(New TField("Tipo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
                ' Unlike the two earlier failures, this one throws. The Catch logs ex.Message
                ' under the same tag and returns False, so the caller sees the same outcome.
                If Not secuenciaModificar.Execute Then
                    Throw New Exception(secuenciaModificar.MSG_Error)
                End If

                ' The number only advances after all three statements for the row have succeeded.
                NumPago += 1
            Next

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "insertPagoLDCOM")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' pParamGen only chooses which column identifies each document. A detail table with no
    ''' qualifying rows returns True with nothing written.
    ''' </summary>
    Private Function InsertReciboLDCOMDocumentos(ByVal pParamGen As WELVAVEX.Parametros.TParametrosGeneral) As Boolean
        Try
            Dim secuencia As New TInsert(_Transaccion.Conexion)
            Dim secuenciaModificar As New TUpdate(_Transaccion.Conexion)

            For Each rowP As DataRow In _Cols.Detalle.Tables(0).Rows
                ' Rows where the payment does not exceed the new late charge are skipped entirely,
                ' with no insert and no balance update. For example, Abono 50 with Mora_nuevo 50
                ' gives 0 and is skipped, while Abono 80 with Mora_nuevo 50 gives 30 and is
                ' processed.
                If rowP("Abono") - rowP("Mora_nuevo") > 0 Then
                    secuencia.Clear()
                    secuencia.Table = "CXC_Recibo_Documentos"
                    secuencia.Into("Emp_id", New TValue(_Cols.Emp_Id))
                    secuencia.Into("Suc_id", New TValue(_Cols.Sucursal))
                    secuencia.Into("Caja_id", New TValue(_Cols.Caja_ID))
                    secuencia.Into("Recibo_id", New TValue(_Cols.Numero))
                    ' Tipo_id is always stored as 2 for these rows, regardless of _Cols.Tipo.
                    secuencia.Into("Tipo_id", New TValue(2))

                    secuencia.Into("TipoDocDetalle", New TValue(rowP("TipoDoc")))
                    secuencia.Into("NumDocDetalle", New TValue(rowP("Numero")))


                    ' With no financial interface configured, the identifying number is the
                    ' document number; otherwise it is the ID column. Documento_SAP receives ID in
                    ' both cases.
                    If pParamGen.Param.Interfaz_Financiera = TTipoInterfaz.Ninguna Then
                        secuencia.Into("NumDocDetalleIdent", New TValue(rowP("Numero")))
                    Else
                        secuencia.Into("NumDocDetalleIdent", New TValue(rowP("ID")))
                    End If

                    secuencia.Into("Abono", New TValue(rowP("Abono")))
                    secuencia.Into("Fecha", New TValue(rowP("Fecha")))
                    ' The same Saldo_nuevo is written to the document below, so the receipt line
                    ' and the document end with the same balance.
                    secuencia.Into("Saldo_DocDetalle", New TValue(rowP("Saldo_nuevo")))
                    secuencia.Into("Moneda_DocDetalle", New TValue(rowP("Moneda")))
                    secuencia.Into("Documento_SAP", New TValue(rowP("ID")))
                    If Not secuencia.Execute Then
                        _MsgError = secuencia.MSG_Error

                        Save_Msg(Me, _MsgError, "insertDocumentoLDCOM")

                        Return False
                    End If

                    'Actualizando Saldo de documento
                    secuenciaModificar.Clear()
                    ' The balance is replaced, not added to as the payment totals are.
                    ' DxC_Modificada set to 1 marks the document as changed, matched by company,
                    ' document type and ID.
                    secuenciaModificar.Table = "SAP_Documento_x_Cliente"
                    secuenciaModificar.SetValue("DxC_Saldo", New TValue(rowP("Saldo_nuevo")))
                    secuenciaModificar.SetValue("DxC_Modificada", New TValue(1))
                    secuenciaModificar.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    secuenciaModificar.Where(New TField("Tipo_id"), OperadoresFiltros.Igual, New TValue(rowP("TipoDoc")))
                    secuenciaModificar.Where(New TField("Documento_id"), OperadoresFiltros.Igual, New TValue(rowP("ID")))
                    If Not secuenciaModificar.Execute Then
                        _MsgError = secuenciaModificar.MSG_Error
                        Save_Msg(Me, _MsgError, "InsertReciboLDCOMDocumentos")
                        Return False
                    End If
                End If
            Next

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "InsertReciboLDCOMDocumentos")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the procedure for one company and client on the _Transaccion_FAS connection. The two
    ''' input parameters are passed in the order they are added: company first, then client.
    ''' </summary>
    Private Function Cliente_FacturasVencidas() As Boolean
        Try
            Dim Solicutisp As New TStoreProcedure(_Transaccion_FAS.Conexion)
            Solicutisp.SpName = "CXC_CierreCtesVencidosXCliente"
            Solicutisp.Param(New TValue(_Cols.Empresa), TTipoParamSP.Input)
            Solicutisp.Param(New TValue(_Cols.Cliente), TTipoParamSP.Input)

            If Not Solicutisp.Execute() Then
                Save_Msg(Me, Solicutisp.MSG_Error, "Cliente_FacturasVencidas")
                _MsgError = Solicutisp.MSG_Error
                Return False
            End If

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Cliente_FacturasVencidas")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one note header from _ColsNota and then advances the note counter. The counter only
    ''' moves when the insert succeeds.
    ''' </summary>
    Private Function Insertar_Nota() As Boolean
        Try
            Dim Notas As New TInsert(_Transaccion_FAS.Conexion)
            With Notas
                .Table = "cxc_Notas"
                .Into("Empresa", New TValue(_ColsNota.Empresa))
                .Into("Tipo", New TValue(_ColsNota.Tipo))
                .Into("Numero", New TValue(_ColsNota.Numero))
                .Into("Cliente", New TValue(_ColsNota.Cliente))
                .Into("Fecha", New TValue(_ColsNota.Fecha))
                .Into("Vencimiento", New TValue(_ColsNota.Vencimiento))
                .Into("Usuario", New TValue(_ColsNota.Usuario))
                .Into("Monto", New TValue(_ColsNota.Monto))
                .Into("Saldo", New TValue(_ColsNota.Saldo))
                ' Long concepts are cut to the first 240 characters with " y otros" appended,
                ' giving 248 characters. For example, a 300-character concept is stored as 240
                ' characters plus the suffix. A Nothing concept throws and ends in the Catch.
                If _ColsNota.Concepto.Length > 240 Then
                    .Into("Concepto", New TValue(_ColsNota.Concepto.Substring(0, 240) & " y otros"))
                Else
                    .Into("Concepto", New TValue(_ColsNota.Concepto))
                End If
                .Into("Estado", New TValue(_ColsNota.Estado))
                .Into("Moneda", New TValue(_ColsNota.Moneda))
                .Into("Sucursal", New TValue(_ColsNota.Sucursal))
                .Into("CreacionLocal", New TValue(_ColsNota.CreacionLocal))
                .Into("CopiasPrint", New TValue(_ColsNota.CopiasPrint))
                .Into("State", New TValue(_ColsNota.State))
                .Into("tramite", New TValue(_ColsNota.tramite))

                .Into("Pendiente", New TValue(_ColsNota.Pendiente))
                .Into("ImpVentas", New TValue(_ColsNota.ImpVentas))
                .Into("Subtotal", New TValue(_ColsNota.Subtotal))
                .Into("Descuento", New TValue(_ColsNota.Descuento))
                .Into("id_tipodoc", New TValue(_ColsNota.tipodoc))
                .Into("FechaTransaccion", New TValue(_ColsNota.FechaTransaccion))
                .Into("TramiteCad", New TValue(_ColsNota.TramiteCad))
                .Into("TipoReversion", New TValue(_ColsNota.TipoReversion))
                .Into("Fecha_Actualizacion", New TValue(_ColsNota.Actualizacion))

                'actualizando el numero de Nota
                If .Execute Then
                    ' The counter is set to one past this note's number; for example, note 57 sets
                    ' it to 58. If this update fails, False is returned while the note row is
                    ' already inserted.
                    If Not actualizarContadorNota(CInt(_ColsNota.Numero) + 1) Then
                        Return False
                    End If
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Insert")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Private Function Insertar_DetalleNotasCuentas(ByVal pCuenta_Nota As Integer) As Boolean
        Try
            Dim DetalleNota As New TInsert(_Transaccion_FAS.Conexion)
            With DetalleNota
                .Table = "cxc_DetalleNotasCuentas"
                .Into("Empresa", New TValue(_ColsNota.Empresa))
                .Into("TipoDocumento", New TValue(_ColsNota.Tipo))
                .Into("NumDocumento", New TValue(_ColsNota.Numero))
                .Into("NumLinea", New TValue(1))
                .Into("CuentaConta", New TValue(pCuenta_Nota))
                .Into("Monto", New TValue(_ColsNota.Monto))
                .Into("Credito", New TValue(False))
                .Into("Descripcion", New TValue(_ColsNota.Concepto))
                ' Uses the current clock time here, whereas the note header takes its update date
                ' from _ColsNota.Actualizacion.
                .Into("Fecha_Actualizacion", New TValue(Now))

                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Insertar_DetalleNotasCuentas")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insertar_DetalleNotasCuentas")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
