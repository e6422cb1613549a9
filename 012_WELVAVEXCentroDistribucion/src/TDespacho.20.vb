' Turns prefactura data into invoice rows for a dispatch and saves that invoice together with its
' links to subpedidos and articles. Service amounts and their taxes are divided evenly across the
' number of invoices being issued. Payment methods are drawn down against each invoice total in
' turn. The class shares state across these methods: _Factura, _Caja, _Subdocumento, _Cols,
' _Transaccion, and two buffer tables, _FacturaSub and _ArticuloFact. ActualizaBoletaFacturaCedi
' and Inserta_Fact_Act_Subpedido fill those buffers first. CreaFactura then writes them inside one
' transaction, and it clears them whether the transaction commits or rolls back.
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Facturacion
Imports WELVAVEX.FacturacionElectronica
Imports Welvavex.Parametros
Imports WELVAVEX.Comunicacion
Imports Newtonsoft.Json
Imports WELVAVEX.MENSAJES
Imports Newtonsoft.Json.Linq
Partial Public Class TDespacho
    Inherits TManagerTable

    ''' <summary>
    ''' Adds one service row and one service-tax row to _Factura for each input row, each carrying
    ''' 1/pNumFacturas of the source amounts, and then folds the totals into the header row.
    ''' Example: with Detalle_Monto 300 and pNumFacturas 3, the row gets Monto 100. A pNumFacturas
    ''' of zero would make every division fail or turn infinite.
    ''' </summary>
    Private Function Distribuir_Servicios_Prefactura(ByVal pDtServicio As DataTable, _
                                  ByVal pDtServicioImp As DataTable, _
                                  ByVal pNumFacturas As Integer, _
                                  ByVal pCountFacturas As Integer, _
                                  ByVal Encabezado As DataRow) As Boolean
        Dim mFilaNueva As DataRow
        Dim mFila As DataRow
        ' The _Monto/_Impuesto/_Total variables hold the per-row share. _Servicio, _Impuesto and
        ' _Total accumulate those shares over every row for the header update at the end.
        Dim _MontoServicio As Double = 0
        Dim _ImpuestoServicio As Double = 0
        Dim _ServicioMontoTotal As Double = 0
        Dim _TotalServicio As Double = 0
        Dim _Servicio As Double = 0
        Dim _Impuesto As Double = 0
        Dim _Total As Double = 0

        ' A null service table is skipped, but the header is still updated, with zero service
        ' amounts.
        If Not IsNothing(pDtServicio) Then
            ' Servicios
            For Each mFila In pDtServicio.Rows
                ' Servicio Monto
                _MontoServicio = (mFila.Item("Detalle_Monto") / pNumFacturas)
                _ImpuestoServicio = (mFila.Item("Detalle_Impuesto") / pNumFacturas)
                ' The tax stored on the service row and summed into the header comes from
                ' Detalle_Impuesto, not from the separate service-tax table.
                _ServicioMontoTotal = _ImpuestoServicio
                _TotalServicio = (mFila.Item("Detalle_Total") / pNumFacturas)
                ' Servicio
                mFilaNueva = _Factura.Servicios.NewRow
                ' Every generated row is keyed by the current cash register, its next invoice
                ' number (_Caja.Col.Factura) and the subdocument type. The same keys are reused in
                ' the payment rows and in the buffer tables below.
                mFilaNueva("Emp_Id") = _Caja.Col.Emp_Id
                mFilaNueva("TipoDoc_id") = _Subdocumento.Col.Doc_Id
                mFilaNueva("Suc_Id") = _Caja.Col.Suc_Id
                mFilaNueva("Caja_Id") = _Caja.Col.Caja_Id
                mFilaNueva("Factura_Id") = _Caja.Col.Factura
                mFilaNueva("Servicio_Id") = mFila.Item("Servicio_Id")
                mFilaNueva("Monto") = _MontoServicio
                mFilaNueva("Impuesto") = _ServicioMontoTotal
                mFilaNueva("Total") = _TotalServicio
                ' Returned-tax amounts start at zero on a new invoice.
                mFilaNueva("Impuesto_Monto_Devuelto") = 0
                _Factura.Servicios.Rows.Add(mFilaNueva)
                ' Sumarizar Valores Servicios
                _Servicio += _MontoServicio
                _Impuesto += _ServicioMontoTotal
                _Total += _TotalServicio
            Next
        End If

        ' Servicios Impuesto
        If Not IsNothing(pDtServicioImp) Then
            ' Each row here is one tax line of a service, keyed by Servicio_Id and Impuesto_ID.
            ' Only Impuesto_Monto is split by pNumFacturas. The percentages are copied unchanged,
            ' so every invoice shows the same rates.
            For Each mFila In pDtServicioImp.Rows
                _ImpuestoServicio = (mFila.Item("Impuesto_Monto") / pNumFacturas)
                ' Servicio
                mFilaNueva = _Factura.Servicio_Impuesto.NewRow
                mFilaNueva("Emp_Id") = _Caja.Col.Emp_Id
                mFilaNueva("TipoDoc_id") = _Subdocumento.Col.Doc_Id
                mFilaNueva("Suc_Id") = _Caja.Col.Suc_Id
                mFilaNueva("Caja_Id") = _Caja.Col.Caja_Id
                mFilaNueva("Factura_Id") = _Caja.Col.Factura
                mFilaNueva("Servicio_Id") = mFila.Item("Servicio_Id")
                mFilaNueva("Impuesto_Id") = mFila.Item("Impuesto_ID")
                mFilaNueva("Impuesto_Porc") = mFila.Item("Impuesto_Porc")
                ' Se ajusta el catalogo
                mFilaNueva("Impuesto_Porc_Original") = mFila.Item("Impuesto_Porc_Original")
                mFilaNueva("Impuesto_Porc_Exoneracion") = mFila.Item("Impuesto_Porc_Exoneracion")
                mFilaNueva("Impuesto_Monto") = _ImpuestoServicio
                mFilaNueva("Impuesto_Monto_Devuelto") = 0
                _Factura.Servicio_Impuesto.Rows.Add(mFilaNueva)
            Next
        End If

        ' Impuesto and Total are added on top of whatever the header already holds, for example
        ' article amounts. Servicios and Servicio are overwritten with this call's service sum.
        Encabezado.Item("Impuesto") = Encabezado.Item("Impuesto") + _Impuesto
        Encabezado.Item("Servicios") = _Servicio
        Encabezado.Item("Servicio") = _Servicio
        Encabezado.Item("Total") = Encabezado.Item("Total") + _Total
        ' Saldo is reset to the full new total, so the invoice starts with nothing paid against
        ' it.
        Encabezado.Item("Saldo") = Encabezado.Item("Total")
    End Function

    ''' <summary>
    ''' Fills _Factura.FormaPago by consuming the caller's payment rows, in order, until the header
    ''' Total is covered. It also subtracts each applied amount from the source row, so the leftover
    ''' can pay a later invoice in the same batch.
    ''' </summary>
    Private Function Distribuir_Forma_Pago(ByVal pFormaPago As DataSet) As Boolean
        Dim fTotalPendiente As Double
        Dim fEncabezado As DataRow = _Factura.Encabezado.Rows(0)
        Dim fImpTotal As Double = 0
        Dim mTotalFP As Double = 0
        Dim lFormaPago As DataRow
        Dim rFormaPago As DataRow
        ' Only rows with a positive remaining Total take part. Rows that are exhausted or negative
        ' are passed over.
        For Each lFormaPago In pFormaPago.Tables(0).Rows
            If lFormaPago.Item("Total") > 0 Then
                ' Stops as soon as the applied sum reaches the invoice total. Any remaining
                ' payment rows stay untouched.
                If fImpTotal >= fEncabezado.Item("Total") Then Exit For
                ' Each payment covers either its full remaining amount or just what is still
                ' pending, whichever is smaller. Example: with an invoice total of 100 and
                ' payments of cash 60 and card 80, cash applies 60 and card applies 40, and the
                ' card row keeps 40 for the next invoice.
                fTotalPendiente = fEncabezado.Item("Total") - fImpTotal
                If fTotalPendiente >= lFormaPago.Item("Total") Then
                    mTotalFP = lFormaPago.Item("Total")
                Else
                    mTotalFP = fTotalPendiente
                End If

                rFormaPago = _Factura.FormaPago.NewRow
                rFormaPago("Emp_Id") = _Caja.Col.Emp_Id
                rFormaPago("TipoDoc_id") = _Subdocumento.Col.Doc_Id
                rFormaPago("Suc_Id") = _Caja.Col.Suc_Id
                rFormaPago("Caja_Id") = _Caja.Col.Caja_Id
                rFormaPago("Ticket_Id") = _Caja.Col.Factura
                rFormaPago("Tipo_Id") = lFormaPago.Item("Tipo_Id")
                rFormaPago("Pago_Id") = lFormaPago.Item("Pago_Id")
                ' The payment date is the moment of distribution, not a date taken from the source
                ' row.
                rFormaPago("Fecha") = Now
                rFormaPago("Numero") = lFormaPago.Item("Numero")
                rFormaPago("Descripcion") = lFormaPago.Item("Descripcion")
                rFormaPago("Aprovacion") = lFormaPago.Item("Aprovacion")
                rFormaPago("Moneda_Id") = lFormaPago.Item("Moneda_Id")
                rFormaPago("Banco_Id") = lFormaPago.Item("Banco_Id")
                rFormaPago("MonederoTarj_Id") = lFormaPago.Item("MonederoTarj_Id")
                rFormaPago("Tarjeta_id") = lFormaPago.Item("Tarjeta_id")
                rFormaPago("Total") = mTotalFP
                ' Total_Moneda defaults to the local amount. It differs only for dollar payments
                ' that have a positive exchange rate.
                rFormaPago("Total_Moneda") = mTotalFP
                'si = moneda dolar  se calcula el total_moneda en dolares
                If rFormaPago.Item("Moneda_Id") = _ParamEmpresa.Param.Moneda_Dolar Then
                    ' A zero or negative rate leaves Total_Moneda equal to the local amount, which
                    ' avoids dividing by zero. Example: an applied amount of 5000 at a rate of 500
                    ' gives Total_Moneda 10.
                    If lFormaPago.Item("Total_Tipo_Cambio") > 0 Then
                        rFormaPago("Total_Moneda") = mTotalFP / lFormaPago.Item("Total_Tipo_Cambio")
                    End If
                End If
                rFormaPago("Total_Tipo_Cambio") = lFormaPago.Item("Total_Tipo_Cambio")
                rFormaPago("Suc_Ref") = lFormaPago.Item("Suc_Ref")
                rFormaPago("Caj_Ref") = lFormaPago.Item("Caj_Ref")
                rFormaPago("Fac_Ref") = lFormaPago.Item("Fac_Ref")
                rFormaPago("Pago_Cupon_Automatico") = False
                rFormaPago("Cierre_Id") = lFormaPago.Item("Cierre_Id")
                rFormaPago("Pago_Fecha_Vencimiento") = lFormaPago.Item("Pago_Fecha_Vencimiento")
                rFormaPago("Autorizador_Id") = lFormaPago.Item("Autorizador_Id")
                rFormaPago("Operacion_Id") = 0
                '000648 se setea el valor de transferencia en False
                rFormaPago("Transferencia") = False
                rFormaPago("Cuenta_Id") = 0

                _Factura.FormaPago.Rows.Add(rFormaPago)
                ' Efectivo Cheque Tarjeta Cupon
                Select Case lFormaPago.Item("Tipo_Id")
                    Case FormasPago.Cheque
                        fEncabezado.Item("FP_Cheque") += mTotalFP
                    Case FormasPago.Cupones
                        fEncabezado.Item("FP_Cupon") += mTotalFP
                    Case FormasPago.Efectivo
                        fEncabezado.Item("FP_Efectivo") += mTotalFP
                    Case FormasPago.Monedero
                        fEncabezado.Item("FP_Monedero") += mTotalFP
                    Case FormasPago.NotaCredito
                        fEncabezado.Item("FP_NotaCredito") += mTotalFP
                    Case FormasPago.Puntos
                        fEncabezado.Item("FP_Puntos") += mTotalFP
                    Case FormasPago.Tarjeta
                        fEncabezado.Item("FP_Tarjeta") += mTotalFP
                End Select

                ' Writing back into the caller's DataSet is what carries leftover payment amounts
                ' over to the next call.
                lFormaPago.Item("Total") -= mTotalFP
                fImpTotal = fImpTotal + mTotalFP
            End If
        Next
    End Function

    ''' <summary>
    ''' Saves one invoice. The order is: distribute payments (for Doc_Id 1 only), insert the
    ''' invoice, then run all dependent writes in one transaction. After that it prints and records
    ''' the invoice in _FacturasGeneradas. Any step that fails inside the transaction rolls
    ''' everything back and returns False, with _MsgError set.
    ''' </summary>
    Private Function CreaFactura(ByVal pFormaPago As DataSet, ByVal pPreFactura_id As Long, _
                                 ByVal pNombreCliente As String, ByVal pFacturacionFinalizada As Boolean) As Boolean
        ' Payment methods are distributed only when the subdocument's Doc_Id is 1. Other document
        ' types are saved without FormaPago rows from this call.
        If _Subdocumento.Col.Doc_Id = 1 Then
            Distribuir_Forma_Pago(pFormaPago)
        End If

        ' cambio despacho directo
        _Factura.AplicaComprometidoCEDI = _Factura_Directo
        ' The invoice insert runs before BeginTransaction. A failure there returns early, before
        ' the buffers are written or cleared.
        If Not _Factura.Insert_FACTCEDI Then
            _MsgError = _Factura.MSG_Error
            Return False
        End If
        Try
            _Transaccion.Conexion.BeginTransaction()
            ' Boleta/invoice link rows are written only for the two CEDI order types. For other
            ' order types the _FacturaSub buffer is left unsaved, though it is still cleared
            ' below.
            If _Cols.Tipo = Tipo_Pedido.BoletaCEDI Or _Cols.Tipo = Tipo_Pedido.FacturaCEDI Then
                If Not InsertaBoletaFacturaCedi() Then
                    Throw New Exception(_MsgError)
                End If
            End If
            ' Marca el subpedido
            If Not Marcar_Subpedidos() Then
                Throw New Exception(_MsgError)
            End If
            ' Inserta facturas generadas
            If Not Inserta_Facturas_Generadas(pPreFactura_id) Then
                Throw New Exception(_MsgError)
            End If
            ' Valida prefacturas de tipo reparacion
            If Not Actualizar_Factura_Reparacion(pPreFactura_id) Then
                Throw New Exception(_MsgError)
            End If
            ' Actualiza Consecutivo
            If Not Actualiza_Cons_Factura() Then
                Throw New Exception(_MsgError)
            End If

            ' The consecutive counter for the subdocument type is advanced only for the three
            ' country formats listed. Resolution rollover is checked only for those formats as
            ' well.
            If _ParamEmpresa.Param.Formato_Pais = TFormatoPais.CostaRica_Formato Or _
               _ParamEmpresa.Param.Formato_Pais = TFormatoPais.Panama_Formato Or _
               _ParamEmpresa.Param.Formato_Pais = TFormatoPais.Colombia_Formato Then
                If Not _Caja.Actualiza_NumeroTipoConsecutivo(_Subdocumento.Col.TipoConsecutivo) Then
                    Throw New Exception(_Caja.MSG_Error)
                End If
                ' A resolution change is considered only when all of these hold: the box does not
                ' use a single active resolution, invoicing is not marked finished, both
                ' resolution states are in use, and the subdocument controls resolutions.
                If Not _Usa_Solo_Resolucion_Activa And Not pFacturacionFinalizada Then
                    If _Usa_Ambas_Resoluciones_AC_PE Then
                        If _Subdocumento.Col.Control_Resolucion Then
                            If _Caja.Obtener_Factura_Numero(_Subdocumento.Col.TipoConsecutivo) Then
                                Dim aplica As Boolean = False
                                ' obtener el consecutivo de la factura recien actualizado que se acaba de generar
                                Dim numFact As Double = 0
                                ' Reads the consecutive just updated and checks it against the
                                ' active resolution's range. Example: with a range of 1 to 500,
                                ' the value 501 triggers the switch and the value 500 does not.
                                numFact = _Caja.Data.Tables(0).Rows(0).Item("Id")
                                If Not (numFact >= _CajaResolucion.Col.Resolucion_Doc_Inicio And numFact <= _CajaResolucion.Col.Resolucion_Doc_Final) Then
                                    aplica = True
                                End If

                                If aplica Then
                                    ' inica el proceso de cambio de resoluciones
                                    ' obtener nueva resolucion_detalle id
                                    _CajaResolucion.Col.Emp_Id = _Cols.Emp_Id
                                    _CajaResolucion.Col.Suc_Id = _Cols.CEDI_Id
                                    _CajaResolucion.Col.Caja_Id = _Caja.Col.Caja_Id
                                    _CajaResolucion.Col.SubDoc_Tipo_Consecutivo = _Subdocumento.Col.TipoConsecutivo
                                    If Not _CajaResolucion.ObtenerCajaResolucion_Pendiente(False) Then
                                        Throw New Exception("No se pudo obtener la siguiente resolución pendiente o no existe, verifique las resoluciones para esta Caja")
                                    Else
                                        If Not _CajaResolucion.Col Is Nothing Then
                                            ' realiza cambio de resoluciones
                                            _CajaResolucion.Col.Emp_Id = _Cols.Emp_Id
                                            _CajaResolucion.Col.Suc_Id = _Cols.CEDI_Id
                                            _CajaResolucion.Col.Caja_Id = _Caja.Col.Caja_Id
                                            _CajaResolucion.Col.SubDoc_Tipo_Consecutivo = _Subdocumento.Col.TipoConsecutivo
                                            ' Promotes the pending resolution found above by its
                                            ' Detail_Id. The failure message describes this step
                                            ' as moving the states AC to IN and PE to AC.
                                            If Not _CajaResolucion.SetNumeroResolucion(_CajaResolucion.Col.Detalle_Id) Then
                                                Throw New Exception("No se pudieron actualizar las resoluciones de AC a IN y PE a AC")
                                            Else
                                                ' actualiza el numerador de tasa usd  para que la siguiente factura salga con la numeracion de la siguiente resolucion
                                                If Not _Caja.SetInicializaNumero_TipoConsecutivo(_Subdocumento.Col.TipoConsecutivo, _CajaResolucion.Col.Resolucion_Doc_Inicio) Then
                                                    Throw New Exception("Error en SetInicializaNumero_TipoConsecutivo al inicializar la caja con la nueva resolución")
                                                End If
                                                _CajaResolucion.Col.Emp_Id = _Cols.Emp_Id
                                                _CajaResolucion.Col.Suc_Id = _Cols.CEDI_Id
                                                _CajaResolucion.Col.Caja_Id = _Caja.Col.Caja_Id
                                                _CajaResolucion.Col.SubDoc_Tipo_Consecutivo = _Subdocumento.Col.TipoConsecutivo
                                                ' valida que la caja tenga resolucion activa
                                                If Not _CajaResolucion.ObtenerCajaResolucion_Activa Then
                                                    Throw New Exception("Caja Resolucion no identificado, en el proceso CreaFacturas ")
                                                End If

                                            End If
                                        End If
                                    End If

                                End If
                            Else
                                Throw New Exception("Error al obtener el numero de factura actual, proceso CreaFacturas, Despacho")
                            End If
                        End If
                    End If
                End If
            End If
            _Transaccion.Conexion.Commit()
        Catch ex As Exception
            _MsgError = ex.Message
            _Transaccion.Conexion.RollBack()
            ' The buffers are cleared on failure too, so a retry starts with empty link tables.
            _FacturaSub.Rows.Clear()
            _ArticuloFact.Rows.Clear()
            Return False
        End Try

        _FacturaSub.Rows.Clear()
        _ArticuloFact.Rows.Clear()

        ' Printing uses a separate TFactura on the same connection. It is keyed to the number the
        ' box just used and is built after the commit, so it reads the saved invoice.
        Dim mFactura As New TFactura(_Transaccion.Conexion, False)
        mFactura.Col.Emp_Id = _Caja.Col.Emp_Id
        mFactura.Col.TipoDoc_id = _Subdocumento.Col.Doc_Id
        mFactura.Col.Suc_Id = _Caja.Col.Suc_Id
        mFactura.Col.Caja_Id = _Caja.Col.Caja_Id
        mFactura.Col.Factura_Id = _Caja.Col.Factura
        If Not mFactura.Imprimir(pNombreCliente) Then
            Throw New Exception(mFactura.MSG_Error)
        End If
        ' The coupon total is copied from the in-memory header, because the printed invoice record
        ' is what gets added to _FacturasGeneradas.
        mFactura.Col.Factura_Cupones = _Factura.Data.Tables("Encabezado").Rows(0).Item("Cupones")
        _FacturasGeneradas.Add(mFactura.Col)
        mFactura = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Keeps one buffered amount row per subpedido in _FacturaSub. If the subpedido is already
    ''' there its amounts are overwritten, otherwise a new row is appended. Repeated calls for the
    ''' same subpedido keep only the last amounts.
    ''' </summary>
    Private Sub ActualizaBoletaFacturaCedi(ByVal pSubPedido_id As Integer, _
                                           ByVal pSubtotal As Double, _
                                           ByVal pDescuento As Double, _
                                           ByVal pImpuesto As Double, _
                                           ByVal pTotal As Double)
        Dim mFilaBoletaFact As DataRow
        Dim mExiste As Boolean = False

        For Each mFilaBoletaFact In _FacturaSub.Rows
            If mFilaBoletaFact.Item("Subpedido_Id") = pSubPedido_id Then
                mFilaBoletaFact.Item("Subtotal") = pSubtotal
                mFilaBoletaFact.Item("Descuento") = pDescuento
                mFilaBoletaFact.Item("Impuesto") = pImpuesto
                ' Prompt-payment discount is always written as 0 in both the update branch and the
                ' new-row branch.
                mFilaBoletaFact.Item("ProntoPago") = 0
                mFilaBoletaFact.Item("Total") = pTotal
                Exit Sub
            End If
        Next

        If Not mExiste Then
            ' A new row takes its company, branch and pedido from _Cols, the current invoice
            ' number from the box, Orden_Id 0 and state "PE".
            mFilaBoletaFact = _FacturaSub.NewRow
            mFilaBoletaFact.Item("Emp_Id") = _Cols.Emp_Id
            mFilaBoletaFact.Item("Suc_Id") = _Cols.Suc_Id
            mFilaBoletaFact.Item("Pedido_Id") = _Cols.Pedido_Id
            mFilaBoletaFact.Item("Subpedido_Id") = pSubPedido_id
            mFilaBoletaFact.Item("Factura_Id") = _Caja.Col.Factura
            mFilaBoletaFact.Item("Orden_Id") = 0
            mFilaBoletaFact.Item("Estado") = "PE"
            mFilaBoletaFact.Item("Subtotal") = pSubtotal
            mFilaBoletaFact.Item("Descuento") = pDescuento
            mFilaBoletaFact.Item("Impuesto") = pImpuesto
            mFilaBoletaFact.Item("ProntoPago") = 0
            mFilaBoletaFact.Item("Total") = pTotal
            _FacturaSub.Rows.Add(mFilaBoletaFact)
        End If
    End Sub

    ''' <summary>
    ''' Buffers one article–subpedido pair for the current invoice number. Marcar_Subpedidos later
    ''' uses each pair to stamp the dispatch detail. Nothing here checks for duplicates.
    ''' </summary>
    Private Sub Inserta_Fact_Act_Subpedido(ByVal pArticulo_id As String, ByVal pSubPedido_id As Integer)
        Dim mFilaFactAct As DataRow

        mFilaFactAct = _ArticuloFact.NewRow
        mFilaFactAct.Item("Articulo_id") = pArticulo_id
        mFilaFactAct.Item("Subpedido_Id") = pSubPedido_id
        mFilaFactAct.Item("Factura_Id") = _Caja.Col.Factura
        _ArticuloFact.Rows.Add(mFilaFactAct)
    End Sub

    ''' <summary>
    ''' Writes each buffered _FacturaSub row into Boleta_Local_Factura_CEDI on the open transaction.
    ''' It stops at the first failed insert and returns False.
    ''' </summary>
    Private Function InsertaBoletaFacturaCedi() As Boolean
        Try
            Dim mFilaSub As DataRow
            Dim mInsert As New TInsert(_Transaccion.Conexion)

            For Each mFilaSub In _FacturaSub.Rows
                ' Clear resets the reused insert builder, so fields from the previous row do not
                ' carry over.
                mInsert.Clear()
                mInsert.Table = "Boleta_Local_Factura_CEDI"
                mInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                mInsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                mInsert.Into("Pedido_Id", New TValue(_Cols.Pedido_Id))
                mInsert.Into("Subpedido_Id", New TValue(mFilaSub.Item("Subpedido_Id")))
                ' The invoice number is taken from the box again, not from the buffered row, and
                ' CEDI_Id is added from _Cols.
                mInsert.Into("Factura_Id", New TValue(_Caja.Col.Factura))
                mInsert.Into("Orden_Id", New TValue(0))
                mInsert.Into("Factura_Estado", New TValue("PE"))
                mInsert.Into("Factura_Subtotal", New TValue(mFilaSub.Item("Subtotal")))
                mInsert.Into("Factura_Descuento", New TValue(mFilaSub.Item("Descuento")))
                mInsert.Into("Factura_Impuesto", New TValue(mFilaSub.Item("Impuesto")))
                mInsert.Into("Factura_ProntoPago", New TValue(mFilaSub.Item("ProntoPago")))
                mInsert.Into("Factura_Total", New TValue(mFilaSub.Item("Total")))
                mInsert.Into("Cedi_id", New TValue(_Cols.CEDI_Id))
                If Not mInsert.Execute Then
                    _MsgError = mInsert.MSG_Error
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stamps dispatch detail rows with the invoice number and the box for each buffered article,
    ''' matching on company, CEDI, branch, pedido and article.
    ''' </summary>
    Private Function Marcar_Subpedidos() As Boolean
        Try
            Dim mFilaFactAct As DataRow
            Dim mUpdate As New TUpdate(_Transaccion.Conexion)

            For Each mFilaFactAct In _ArticuloFact.Rows
                mUpdate.Clear()
                mUpdate.Table = "Inv_Despacho_Detalle"
                mUpdate.SetValue("Factura_Id", New TValue(_Caja.Col.Factura))
                mUpdate.SetValue("Caja_Id", New TValue(_Caja.Col.Caja_Id))
                mUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                mUpdate.Where(New TField("CEDI_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
                mUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                mUpdate.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
                ' In direct dispatch the subpedido filter is left out. The update then marks the
                ' article in every subpedido of the pedido, not only in the buffered one.
                If Not _Factura_Directo Then
                    mUpdate.Where(New TField("SubPedido_Id"), OperadoresFiltros.Igual, New TValue(mFilaFactAct.Item("Subpedido_id")))
                End If
                mUpdate.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(mFilaFactAct.Item("Articulo_id")))
                If Not mUpdate.Execute Then
                    _MsgError = mUpdate.MSG_Error
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks a dispatch-invoicing queue entry as Facturada by its Consecutivo. It uses the shared
    ''' connection, so the change joins any transaction open on it.
    ''' </summary>
    Private Function CambiarEstadoCola(ByVal pConsecutivo As Double) As Boolean
        Try
            Dim mUpdate As New TUpdate(_Transaccion.Conexion)
            mUpdate.Table = "INV_Cola_Despacho_Fact"
            mUpdate.SetValue("Cola_Estado", New TValue(EstadoColaDesp_Fact.Facturada))
            mUpdate.Where(New TField("Consecutivo"), OperadoresFiltros.Igual, New TValue(pConsecutivo))
            If Not mUpdate.Execute Then
                _MsgError = mUpdate.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
