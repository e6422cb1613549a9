' Writes the secondary records of a sale ticket into their tables, using the connection of the
' transaction held in _Transaccion. The records are the agreement (Convenio) data, laboratory
' discounts and sponsor promotion coupons. Each method reads its source rows from the shared
' DataSet _Data and reuses one TInsert, calling Clear before each row. On any failure a method
' stores a prefixed message in _MsgError and returns False; exceptions are caught inside and never
' reach the caller. Insertar_Detalle_Convenio does more: when the client pays a share, it also
' stores the agreement payment forms and creates a receipt through TCXCRecibo. It then adds the
' copay to the holder's balance. None of the methods reads what another one wrote; they share only
' _Data, _Transaccion, _Cols and _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports InterfazAPI
Imports WELVAVEX.Servicios
Imports INTERFAZLDCOM
Imports WELVAVEX.CuentasXCobrar
Imports Welvavex.Parametros
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports System.Data
Imports NReco.PdfGenerator
Imports WELVAVEX.ASIENTOSLDCOM
Imports System.Drawing
Imports WELVAVEX.MENSAJES

Partial Public Class TFactura
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Inserta el ticket"

    ''' <summary>
    ''' Stores only the first row of the Convenio table, and any further rows are ignored. It also
    ''' reads row 0 of Encabezado, so that table must have a row whenever Convenio does; otherwise
    ''' the exception is caught and the method returns False.
    ''' </summary>
    Protected Function Insertar_Detalle_Convenio() As Boolean

        Try

            ' One TInsert object serves the agreement row and every payment-form row; Clear resets
            ' it before each use.
            Dim Insert_Detalle_Convenio As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

            ' When Convenio is missing or has no rows, nothing is written and the method returns
            ' True.
            If _Data.Tables.Contains("Convenio") = True Then
                If _Data.Tables("Convenio").Rows.Count > 0 Then

                    Dim rowEnc As DataRow
                    Dim row As DataRow

                    rowEnc = _Data.Tables("Encabezado").Rows(0)
                    row = _Data.Tables("Convenio").Rows(0)

                    Insert_Detalle_Convenio.Clear()
                    Insert_Detalle_Convenio.Table = "Ticket_Detalle_Convenio"

                    Insert_Detalle_Convenio.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(row("Emp_Id")))
                    Insert_Detalle_Convenio.Into("TipoDoc_id", New WELVAVEX.AccesoDatos.TValue(row("TipoDoc_id")))
                    Insert_Detalle_Convenio.Into("Suc_Id", New WELVAVEX.AccesoDatos.TValue(row("Suc_Id")))
                    Insert_Detalle_Convenio.Into("Caja_Id", New WELVAVEX.AccesoDatos.TValue(row("Caja_Id")))
                    Insert_Detalle_Convenio.Into("Factura_Id", New WELVAVEX.AccesoDatos.TValue(row("Factura_Id")))
                    Insert_Detalle_Convenio.Into("Convenio_Id", New WELVAVEX.AccesoDatos.TValue(row("Convenio_Id")))
                    Insert_Detalle_Convenio.Into("Convenio_Nombre", New WELVAVEX.AccesoDatos.TValue(row("Convenio_Nombre")))
                    Insert_Detalle_Convenio.Into("Convenio_Imprime_Ticket", New WELVAVEX.AccesoDatos.TValue(row("Convenio_Imprime_Ticket")))
                    Insert_Detalle_Convenio.Into("Convenio_Porc_Copago", New WELVAVEX.AccesoDatos.TValue(row("Convenio_Porc_Copago")))
                    ' Source and target column names differ here and in a few later lines
                    ' (Afiliado_Id, Afiliado_Numero, Cantidad_Cuotas, Afiliado_Id_Titular), so a
                    ' schema change must update both sides.
                    Insert_Detalle_Convenio.Into("Convenio_Afiliado_Id", New WELVAVEX.AccesoDatos.TValue(row("Afiliado_Id")))
                    Insert_Detalle_Convenio.Into("Afiliado_Nombre", New WELVAVEX.AccesoDatos.TValue(row("Afiliado_Nombre")))
                    Insert_Detalle_Convenio.Into("Afiliado_Numero_Carne", New WELVAVEX.AccesoDatos.TValue(row("Afiliado_Numero")))
                    Insert_Detalle_Convenio.Into("Parentesco_Id", New WELVAVEX.AccesoDatos.TValue(row("Parentesco_Id")))
                    Insert_Detalle_Convenio.Into("Parentesco_Nombre", New WELVAVEX.AccesoDatos.TValue(row("Parentesco_Nombre")))
                    Insert_Detalle_Convenio.Into("Convenio_OC_Numero", New WELVAVEX.AccesoDatos.TValue(row("Convenio_OC_Numero")))
                    Insert_Detalle_Convenio.Into("Convenio_OC_Monto", New WELVAVEX.AccesoDatos.TValue(row("Convenio_OC_Monto")))
                    Insert_Detalle_Convenio.Into("Convenio_Monto_Copago", New WELVAVEX.AccesoDatos.TValue(row("Convenio_Monto_Copago")))
                    Insert_Detalle_Convenio.Into("Convenio_Monto_Cliente", New WELVAVEX.AccesoDatos.TValue(row("Convenio_Monto_Cliente")))
                    Insert_Detalle_Convenio.Into("FP_Efectivo", New WELVAVEX.AccesoDatos.TValue(row("FP_Efectivo")))
                    Insert_Detalle_Convenio.Into("FP_Tarjeta", New WELVAVEX.AccesoDatos.TValue(row("FP_Tarjeta")))
                    Insert_Detalle_Convenio.Into("FP_Cheque", New WELVAVEX.AccesoDatos.TValue(row("FP_Cheque")))
                    Insert_Detalle_Convenio.Into("FP_Monedero", New WELVAVEX.AccesoDatos.TValue(row("FP_Monedero")))
                    Insert_Detalle_Convenio.Into("FP_NotaCredito", New WELVAVEX.AccesoDatos.TValue(row("FP_NotaCredito")))
                    Insert_Detalle_Convenio.Into("FP_Cupon", New WELVAVEX.AccesoDatos.TValue(row("FP_Cupon")))
                    Insert_Detalle_Convenio.Into("Convenio_Cantidad_Cuotas", New WELVAVEX.AccesoDatos.TValue(row("Cantidad_Cuotas")))
                    Insert_Detalle_Convenio.Into("Convenio_Afiliado_Id_Titular", New WELVAVEX.AccesoDatos.TValue(row("Afiliado_Id_Titular")))
                    Insert_Detalle_Convenio.Into("Afiliado_Identificacion", New WELVAVEX.AccesoDatos.TValue(row("Afiliado_Identificacion")))


                    ' A failed agreement insert returns at once with the SQL text appended, so
                    ' neither the payment forms, the receipt nor the balance update is attempted.
                    If Insert_Detalle_Convenio.Execute() = False Then
                        _MsgError = "Convenio " + Insert_Detalle_Convenio.MSG_Error + " " + Insert_Detalle_Convenio.SQL

                        Return False

                    ElseIf row("Convenio_Monto_Cliente") > 0 Then

                        ' Reached only when the insert succeeded and Convenio_Monto_Cliente is
                        ' above zero. If Convenio_FP is absent, the payment rows are skipped, but
                        ' the receipt step below also reads that table, so the method then ends in
                        ' the catch and returns False.
                        If _Data.Tables.Contains("Convenio_FP") = True Then
                            Dim c As Integer = 0
                            For Each rw As DataRow In _Data.Tables("Convenio_FP").Rows

                                Insert_Detalle_Convenio.Clear()
                                Insert_Detalle_Convenio.Table = "Ticket_Detalle_Convenio_FP"

                                Insert_Detalle_Convenio.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(rw("Emp_Id")))
                                Insert_Detalle_Convenio.Into("TipoDoc_id", New WELVAVEX.AccesoDatos.TValue(rw("TipoDoc_id")))
                                Insert_Detalle_Convenio.Into("Suc_Id", New WELVAVEX.AccesoDatos.TValue(rw("Suc_Id")))
                                Insert_Detalle_Convenio.Into("Caja_Id", New WELVAVEX.AccesoDatos.TValue(rw("Caja_Id")))
                                Insert_Detalle_Convenio.Into("Factura_Id", New WELVAVEX.AccesoDatos.TValue(rw("Factura_Id")))
                                Insert_Detalle_Convenio.Into("Tipo_Id", New WELVAVEX.AccesoDatos.TValue(rw("Tipo_Id")))
                                Insert_Detalle_Convenio.Into("Pago_Id", New WELVAVEX.AccesoDatos.TValue(rw("Pago_Id")))
                                ' Pago_Fecha comes from _Cols.Fecha rather than from the payment
                                ' row, so every payment line carries the ticket's date.
                                Insert_Detalle_Convenio.Into("Pago_Fecha", New WELVAVEX.AccesoDatos.TValue(_Cols.Fecha))
                                Insert_Detalle_Convenio.Into("Pago_Numero", New WELVAVEX.AccesoDatos.TValue(rw("Numero")))
                                Insert_Detalle_Convenio.Into("Pago_Descripcion", New WELVAVEX.AccesoDatos.TValue(rw("Descripcion")))
                                Insert_Detalle_Convenio.Into("Pago_Aprobacion", New WELVAVEX.AccesoDatos.TValue(rw("Aprobacion")))
                                Insert_Detalle_Convenio.Into("Moneda_Id", New WELVAVEX.AccesoDatos.TValue(rw("Moneda_Id")))
                                Insert_Detalle_Convenio.Into("Banco_Id", New WELVAVEX.AccesoDatos.TValue(rw("Banco_Id")))
                                Insert_Detalle_Convenio.Into("MonederoTarj_Id", New WELVAVEX.AccesoDatos.TValue(rw("MonederoTarj_Id")))
                                Insert_Detalle_Convenio.Into("Tarjeta_id", New WELVAVEX.AccesoDatos.TValue(rw("Tarjeta_id")))
                                Insert_Detalle_Convenio.Into("Pago_Total", New WELVAVEX.AccesoDatos.TValue(rw("Total")))
                                Insert_Detalle_Convenio.Into("Pago_Total_Moneda", New WELVAVEX.AccesoDatos.TValue(rw("Total_Moneda")))
                                Insert_Detalle_Convenio.Into("Pago_Total_Tipo_Cambio", New WELVAVEX.AccesoDatos.TValue(rw("Total_Tipo_Cambio")))
                                Insert_Detalle_Convenio.Into("Pago_Suc_Ref", New WELVAVEX.AccesoDatos.TValue(rw("Suc_Ref")))
                                Insert_Detalle_Convenio.Into("Pago_Caj_Ref", New WELVAVEX.AccesoDatos.TValue(rw("Caj_Ref")))
                                Insert_Detalle_Convenio.Into("Pago_Fac_Ref", New WELVAVEX.AccesoDatos.TValue(rw("Fac_Ref")))
                                Insert_Detalle_Convenio.Into("Pago_Cupon_Automatico", New WELVAVEX.AccesoDatos.TValue(rw("Pago_Cupon_Automatico")))
                                Insert_Detalle_Convenio.Into("Cierre_Id", New WELVAVEX.AccesoDatos.TValue(rw("Cierre_Id")))
                                ' A null due date is stored as an empty string instead of DBNull.
                                Insert_Detalle_Convenio.Into("Pago_Fecha_Vencimiento", New WELVAVEX.AccesoDatos.TValue(IIf(IsDBNull(rw("Pago_Fecha_Vencimiento")), "", rw("Pago_Fecha_Vencimiento"))))
                                Insert_Detalle_Convenio.Into("Autorizador_Id", New WELVAVEX.AccesoDatos.TValue(rw("Autorizador_Id")))
                                Insert_Detalle_Convenio.Into("Tarjeta_Impuesto", New WELVAVEX.AccesoDatos.TValue(rw("Tarjeta_Impuesto")))
                                ' This branch throws instead of returning, so the catch adds its
                                ' own prefix. For example, a failure yields the message "Convenio
                                ' FP Convenio <error> <sql>".
                                If Insert_Detalle_Convenio.Execute() = False Then
                                    _MsgError = "FP Convenio " + Insert_Detalle_Convenio.MSG_Error + " " + Insert_Detalle_Convenio.SQL

                                    Throw New Exception(_MsgError)
                                End If
                            Next

                        End If

                        '********************************
                        ' inserta el recibo de pago en la caja, para que genere
                        ' el pago de la factura con WELVAVEX.CONVENIO
                        Dim RPE As New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
                        ' The receipt is issued in the company's local currency, which is read
                        ' from the company parameters for this row's Emp_Id.
                        Dim _MonedaLocal As Integer = RPE.ParametroValor(row("Emp_Id"), "Moneda_Local")

                        ' The receipt's payment table is a copy, so renaming and adding columns
                        ' leaves _Data's Convenio_FP table unchanged.
                        Dim x As DataTable = _Data.Tables("Convenio_FP").Copy()

                        ' The receipt receives the approval column under the name Aprovacion, plus
                        ' an extra Pago_Retirado column whose default is 0.
                        x.Columns("Aprobacion").ColumnName = "Aprovacion"
                        Dim newcolumn As New DataColumn("Pago_Retirado", Type.GetType("System.Boolean"))
                        newcolumn.DefaultValue = 0
                        x.Columns.Add(newcolumn)

                        ' The copied table is wrapped in a new DataSet because the receipt's Pago
                        ' field takes a DataSet.
                        Dim data As New DataSet
                        data.Tables.Add(x)

                        Dim r As New WELVAVEX.CuentasXCobrar.TCXCRecibo(_Transaccion.Conexion)

                        With r.Col

                            ' Company, branch, register, amount and per-payment-form totals come
                            ' from the agreement row. Client, seller (used as collector), closing,
                            ' operation, receipt class and user come from the ticket header.
                            .Empresa = row("Emp_Id")
                            .Sucursal = row("Suc_Id")
                            .Caja_ID = row("Caja_Id")
                            .Numero = 0
                            .Tipo = 4 'tipo de doc convenio
                            .Cliente = rowEnc("Cliente_Id")
                            .Cobrador = rowEnc("Vendedor_Id")
                            .Moneda = _MonedaLocal
                            .Fecha = _Cols.Fecha
                            ' The receipt amount is only the client's share of the agreement, not
                            ' the whole ticket, and Saldo is 0 because it is paid in full.
                            .Monto = row("Convenio_Monto_Cliente")
                            .Saldo = 0
                            ' For example, branch 2, register 5 and invoice 1001 give the concept
                            ' "Factura 2-5-1001".
                            .Concepto = "Factura " + rowEnc("Suc_Id").ToString() + "-" + rowEnc("Caja_Id").ToString() + "-" + rowEnc("Factura_Id").ToString()
                            .Cierre_Id = rowEnc("Cierre_id")
                            .Operacion_Id = rowEnc("Operacion_id")
                            .Pago = data
                            .ReciboClase = rowEnc("Factura_Clase") ' tipo de rec, MUESTRARIO, CREDITO, CREDITO ADD.
                            .Usuario = rowEnc("Usuario_Id")
                            .FP_Efectivo = row("FP_Efectivo")
                            .FP_Tarjeta = row("FP_Tarjeta")
                            .FP_Cupon = row("FP_Cupon")
                            .FP_Cheque = row("FP_Cheque")
                            .FP_NotaCredito = row("FP_NotaCredito")
                            .FP_Monedero = row("FP_Monedero")

                            .Redondeo = 0
                            .Asiento_Id = 0
                            .CambioEfectivo = 0
                            .ServicioExterno = 0
                            .SucursalAnula = 0
                            .CajaAnula = 0
                            .CierreAnula = 0
                            ' The exchange rate is 1 because Moneda was set to the local currency
                            ' above.
                            .TipoCambio = 1
                            .Autorizador = 0

                        End With

                        ' A failed receipt throws, so the catch returns False with "Convenio "
                        ' prepended to the receipt's MSG_Error.
                        If r.Insertar_ReciboCreditoLDCOM() = False Then
                            Throw New Exception(r.MSG_Error)
                        End If

                    End If


                    ' Runs whether or not the client paid a share, but only when the agreement row
                    ' names a holder id above zero.
                    If row("Afiliado_Id_Titular") > 0 Then
                        Dim Update_Convenio_Afiliado As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

                        Update_Convenio_Afiliado.Table = "Convenio_Afiliado"

                        ' The increment is sent as the expression Afiliado_Saldo + copay, so the
                        ' database adds to the stored value. For example, a balance of 100 and a
                        ' copay of 25 becomes 125.
                        Update_Convenio_Afiliado.SetValue("Afiliado_Saldo", New WELVAVEX.AccesoDatos.TExpOperation(New WELVAVEX.AccesoDatos.TField("Afiliado_Saldo"), WELVAVEX.AccesoDatos.OperacionExp.Suma, New WELVAVEX.AccesoDatos.TValue(row("Convenio_Monto_Copago"))))

                        ' The update is keyed by Afiliado_Id_Titular, not Afiliado_Id, so the
                        ' copay is charged to the holder's record.
                        Update_Convenio_Afiliado.Where(New TField("Convenio_Afiliado_Id"), OperadoresFiltros.Igual, New TValue(row("Afiliado_Id_Titular")))

                        If Update_Convenio_Afiliado.Execute() = False Then
                            Throw New Exception(Update_Convenio_Afiliado.MSG_Error)
                        End If

                    End If


                End If
            End If


            ' True is also returned when there was nothing to write.
            Return True

        Catch ex As Exception

            ' Every caught failure in this method, including failures from the receipt and the
            ' balance update, is reported with the "Convenio " prefix.
            _MsgError = "Convenio " + ex.Message

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Writes one discount record per row of the Laboratorio table. It stops at the first failed
    ''' insert and returns False; rows inserted before that are not undone here. A missing or empty
    ''' table returns True.
    ''' </summary>
    Protected Function Insertar_Detalle_Laboratorio() As Boolean

        Try

            Dim Insert_Detalle_Laboratorio As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

            If _Data.Tables.Contains("Laboratorio") = True Then
                If _Data.Tables("Laboratorio").Rows.Count > 0 Then
                    For Each row As DataRow In _Data.Tables("Laboratorio").Rows

                        Insert_Detalle_Laboratorio.Clear()

                        Insert_Detalle_Laboratorio.Table = "Ticket_Detalle_Laboratorio_Descuento"
                        Insert_Detalle_Laboratorio.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(row("Emp_Id")))
                        Insert_Detalle_Laboratorio.Into("TipoDoc_id", New WELVAVEX.AccesoDatos.TValue(row("TipoDoc_id")))
                        Insert_Detalle_Laboratorio.Into("Suc_Id", New WELVAVEX.AccesoDatos.TValue(row("Suc_Id")))
                        Insert_Detalle_Laboratorio.Into("Caja_Id", New WELVAVEX.AccesoDatos.TValue(row("Caja_Id")))
                        Insert_Detalle_Laboratorio.Into("Factura_Id", New WELVAVEX.AccesoDatos.TValue(row("Factura_Id")))
                        ' The source Laboratorio_Id is stored in the column
                        ' Laboratorio_Descuento_Venta_Id.
                        Insert_Detalle_Laboratorio.Into("Laboratorio_Descuento_Venta_Id", New WELVAVEX.AccesoDatos.TValue(row("Laboratorio_Id")))
                        Insert_Detalle_Laboratorio.Into("Laboratorio_Monto", New WELVAVEX.AccesoDatos.TValue(row("Monto")))
                        Insert_Detalle_Laboratorio.Into("Cliente_Id", New WELVAVEX.AccesoDatos.TValue(row("Cliente_Id")))

                        If Insert_Detalle_Laboratorio.Execute() = False Then
                            _MsgError = "Laboratorio " + Insert_Detalle_Laboratorio.MSG_Error + " " + Insert_Detalle_Laboratorio.SQL
                            Return False
                        End If

                    Next

                End If
            End If

            Return True

        Catch ex As Exception

            _MsgError = "Laboratorio " + ex.Message

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Writes one coupon record per row of Promocion_Patrocinador_Cupon, numbering them in
    ''' Detalle_Id by their order in the table. An empty or missing table writes nothing and returns
    ''' True.
    ''' </summary>
    Protected Function Insertar_Detalle_Promocion_Patrocinador_Cupon() As Boolean

        Try
            Dim row As DataRow
            Dim c As Integer = 0

            Dim _Insert_Detalle_Promocion_Patrocinador_Cupon As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

            If _Data.Tables.Contains("Promocion_Patrocinador_Cupon") = True Then
                For Each row In _Data.Tables("Promocion_Patrocinador_Cupon").Rows

                    _Insert_Detalle_Promocion_Patrocinador_Cupon.Clear()

                    ' The counter is incremented before the insert, so three rows get Detalle_Id
                    ' values 1, 2 and 3; the numbering depends only on row order, not on any
                    ' column of the row.
                    c = c + 1
                    _Insert_Detalle_Promocion_Patrocinador_Cupon.Table = "Factura_Detalle_Promocion_Patrocinador_Cupon"
                    _Insert_Detalle_Promocion_Patrocinador_Cupon.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(row("Emp_Id")))
                    _Insert_Detalle_Promocion_Patrocinador_Cupon.Into("TipoDoc_Id", New WELVAVEX.AccesoDatos.TValue(row("TipoDoc_Id")))
                    _Insert_Detalle_Promocion_Patrocinador_Cupon.Into("Suc_Id", New WELVAVEX.AccesoDatos.TValue(row("Suc_Id")))
                    _Insert_Detalle_Promocion_Patrocinador_Cupon.Into("Caja_Id", New WELVAVEX.AccesoDatos.TValue(row("Caja_Id")))
                    _Insert_Detalle_Promocion_Patrocinador_Cupon.Into("Factura_Id", New WELVAVEX.AccesoDatos.TValue(row("Factura_Id")))
                    _Insert_Detalle_Promocion_Patrocinador_Cupon.Into("Detalle_Id", New WELVAVEX.AccesoDatos.TValue(c))
                    _Insert_Detalle_Promocion_Patrocinador_Cupon.Into("Promocion_Patrocinador_Cupon_Id", New WELVAVEX.AccesoDatos.TValue(row("Id")))
                    _Insert_Detalle_Promocion_Patrocinador_Cupon.Into("Promocion_Patrocinador_Cupon_Numero", New WELVAVEX.AccesoDatos.TValue(row("Numero")))
                    _Insert_Detalle_Promocion_Patrocinador_Cupon.Into("Promocion_Patrocinador_Cupon_Tipo", New WELVAVEX.AccesoDatos.TValue(row("Tipo")))
                    _Insert_Detalle_Promocion_Patrocinador_Cupon.Into("Promocion_Patrocinador_Cupon_Monto", New WELVAVEX.AccesoDatos.TValue(row("Monto")))
                    _Insert_Detalle_Promocion_Patrocinador_Cupon.Into("Usuario_Id_Creacion", New WELVAVEX.AccesoDatos.TValue(row("Usuario_Id")))
                    _Insert_Detalle_Promocion_Patrocinador_Cupon.Into("Promocion_Patrocinador_Cupon_Fecha_Creacion", New WELVAVEX.AccesoDatos.TValue(row("Fecha")))
                    _Insert_Detalle_Promocion_Patrocinador_Cupon.Into("Promocion_Patrocinador_Cupon_Estado", New WELVAVEX.AccesoDatos.TValue(row("Estado")))

                    ' The first failed insert ends the loop with False, and coupons already
                    ' inserted stay as written by this method.
                    If _Insert_Detalle_Promocion_Patrocinador_Cupon.Execute() = False Then
                        _MsgError = "Promociones Patrocinador Cupon" + _Insert_Detalle_Promocion_Patrocinador_Cupon.MSG_Error + " " + _Insert_Detalle_Promocion_Patrocinador_Cupon.SQL
                        Return False
                    End If

                Next
            End If

            Return True

        Catch ex As Exception

            ' Exceptions, such as a missing source column, are reported with the "Promocion
            ' Patrocinador Cupon " prefix.
            _MsgError = "Promocion Patrocinador Cupon " + ex.Message

            Return False

        End Try

    End Function

#End Region

End Class
