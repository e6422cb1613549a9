' Saves the insurer details of an invoice from the shared _Data dataset. It writes the first
' "Aseguradora" row to Ticket_Detalle_Aseguradora. When the customer owes part of the amount, it
' also stores each "Aseguradora_FP" payment row and posts a receivable receipt through TCXCRecibo.
' Every insert uses the connection held by _Transaccion, and the invoice header comes from the
' first "Encabezado" row. Errors are reported to the caller as a False return with _MsgError set,
' never as an exception.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Parametros
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.CuentasXCobrar
Imports System.Deployment
Imports Neodynamic.SDK.Barcode
Imports Neodynamic.SDK.Barcode.Symbologies
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports WELVAVEX.Mensajes
Imports NReco.PdfGenerator

Partial Public Class TFactura
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Returns True without writing anything when the "Aseguradora" table is absent or empty. Only
    ''' the first insurer row is used, even if the table holds more.
    ''' </summary>
    Protected Function Insertar_Detalle_Aseguradora() As Boolean
        Try

            'Tabla Ticket_Detalle_Aseguradora
            Dim mInsert As New TInsert(_Transaccion.Conexion)
            If _Data.Tables.Contains("Aseguradora") Then
                If _Data.Tables("Aseguradora").Rows.Count > 0 Then
                    ' The header row supplies the customer, seller, closing, operation, invoice
                    ' class and user for the receipt built further down. An empty "Encabezado"
                    ' table makes Rows(0) throw, and the Catch turns that into a False return.
                    Dim mRowTicket As DataRow = _Data.Tables("Encabezado").Rows(0)
                    Dim mRowAseguradora As DataRow = _Data.Tables("Aseguradora").Rows(0)
                    ' The same TInsert builder is reused for every table, so Clear must run before
                    ' each new set of Into calls to drop the previous table and columns.
                    mInsert.Clear()
                    mInsert.Table = "Ticket_Detalle_Aseguradora"
                    mInsert.Into("Emp_Id", New TValue(mRowAseguradora("Emp_Id")))
                    mInsert.Into("TipoDoc_id", New TValue(mRowAseguradora("TipoDoc_id")))
                    mInsert.Into("Suc_Id", New TValue(mRowAseguradora("Suc_Id")))
                    mInsert.Into("Caja_Id", New TValue(mRowAseguradora("Caja_Id")))
                    mInsert.Into("Factura_Id", New TValue(mRowAseguradora("Factura_Id")))
                    mInsert.Into("Aseguradora_Id", New TValue(mRowAseguradora("Aseguradora_Id")))
                    mInsert.Into("Aseguradora_Nombre", New TValue(mRowAseguradora("Aseguradora_Nombre")))
                    mInsert.Into("Aseguradora_Imprime_Ticket", New TValue(mRowAseguradora("Aseguradora_Imprime_Ticket")))
                    ' Several source columns are stored under different target names, for example
                    ' Poliza_Id to Aseguradora_Poliza_Id and Afiliado_Numero to
                    ' Afiliado_Numero_Certificado. A rename on either side must be mirrored here.
                    mInsert.Into("Aseguradora_Poliza_Id", New TValue(mRowAseguradora("Poliza_Id")))
                    mInsert.Into("Poliza_Nombre", New TValue(mRowAseguradora("Poliza_Nombre")))
                    mInsert.Into("Poliza_Numero", New TValue(mRowAseguradora("Poliza_Numero")))
                    mInsert.Into("Poliza_Porc_Copago", New TValue(mRowAseguradora("Poliza_Porc_Copago")))
                    mInsert.Into("Aseguradora_Poliza_Afiliado_Id", New TValue(mRowAseguradora("Afiliado_Id")))
                    mInsert.Into("Afiliado_Nombre", New TValue(mRowAseguradora("Afiliado_Nombre")))
                    mInsert.Into("Afiliado_Numero_Certificado", New TValue(mRowAseguradora("Afiliado_Numero")))
                    mInsert.Into("Parentesco_Id", New TValue(mRowAseguradora("Parentesco_Id")))
                    mInsert.Into("Parentesco_Nombre", New TValue(mRowAseguradora("Parentesco_Nombre")))
                    mInsert.Into("Poliza_Monto_Copago", New TValue(mRowAseguradora("Poliza_Monto_Copago")))
                    mInsert.Into("Poliza_Monto_Cliente", New TValue(mRowAseguradora("Poliza_Monto_Cliente")))
                    mInsert.Into("FP_Efectivo", New TValue(mRowAseguradora("FP_Efectivo")))
                    mInsert.Into("FP_Tarjeta", New TValue(mRowAseguradora("FP_Tarjeta")))
                    mInsert.Into("FP_Cheque", New TValue(mRowAseguradora("FP_Cheque")))
                    mInsert.Into("FP_Monedero", New TValue(mRowAseguradora("FP_Monedero")))
                    mInsert.Into("FP_NotaCredito", New TValue(mRowAseguradora("FP_NotaCredito")))
                    mInsert.Into("FP_Cupon", New TValue(mRowAseguradora("FP_Cupon")))
                    mInsert.Into("Aseguradora_Monto_Descuento", New TValue(mRowAseguradora("Aseguradora_Monto_Descuento")))
                    mInsert.Into("Deducible", New TValue(mRowAseguradora("Deducible")))
                    mInsert.Into("Copago_Cliente", New TValue(mRowAseguradora("Copago_Cliente")))
                    mInsert.Into("Monto_Cliente", New TValue(mRowAseguradora("Monto_Cliente")))
                    mInsert.Into("Numero_Reclamo_Interfaz", New TValue(mRowAseguradora("Numero_Reclamo_Interfaz")))
                    mInsert.Into("Codigo_Solicitud", New TValue(mRowAseguradora("Codigo_Solicitud")))
                    mInsert.Into("Aseguradora_Imprime_Copago", New TValue(mRowAseguradora("Aseguradora_Imprime_Copago")))
                    mInsert.Into("Aseguradora_Descuento_Nota", New TValue(mRowAseguradora("Aseguradora_Descuento_Nota")))
                    mInsert.Into("Poliza_Tipo_Copago", New TValue(mRowAseguradora("Poliza_Tipo_Copago")))
                    ' A failed insert returns False immediately, with the builder's error and SQL
                    ' text in _MsgError, so no payment lines or receipt are attempted.
                    If Not mInsert.Execute Then
                        _MsgError = "Aseguradora " & mInsert.MSG_Error & " " & mInsert.SQL
                        Return False
                    End If

                    'Primero aplica el CXC del cliente
                    If mRowAseguradora("Poliza_Monto_Cliente") > 0 Or mRowAseguradora("Monto_Cliente") > 0 Then
                        ' This block runs only when Poliza_Monto_Cliente or Monto_Cliente is above
                        ' zero. For example, 0 and 0 skips both the payment lines and the receipt.
                        ' VB's Or evaluates both comparisons.
                        If _Data.Tables.Contains("Aseguradora_FP") Then
                            Dim mConsPg As Integer = 0
                            For Each mRowPg As DataRow In _Data.Tables("Aseguradora_FP").Rows
                                mInsert.Clear()
                                mInsert.Table = "Ticket_Detalle_Aseguradora_FP"
                                mInsert.Into("Emp_Id", New TValue(mRowPg("Emp_Id")))
                                mInsert.Into("TipoDoc_id", New TValue(mRowPg("TipoDoc_id")))
                                mInsert.Into("Suc_Id", New TValue(mRowPg("Suc_Id")))
                                mInsert.Into("Caja_Id", New TValue(mRowPg("Caja_Id")))
                                mInsert.Into("Factura_Id", New TValue(mRowPg("Factura_Id")))
                                mInsert.Into("Tipo_Id", New TValue(mRowPg("Tipo_Id")))
                                mInsert.Into("Pago_Id", New TValue(mRowPg("Pago_Id")))
                                ' Every payment line takes the invoice date from _Cols.Fecha
                                ' instead of a date from the payment row.
                                mInsert.Into("Pago_Fecha", New TValue(_Cols.Fecha))
                                mInsert.Into("Pago_Numero", New TValue(mRowPg("Numero")))
                                mInsert.Into("Pago_Descripcion", New TValue(mRowPg("Descripcion")))
                                mInsert.Into("Pago_Aprobacion", New TValue(mRowPg("Aprobacion")))
                                mInsert.Into("Moneda_Id", New TValue(mRowPg("Moneda_Id")))
                                mInsert.Into("Banco_Id", New TValue(mRowPg("Banco_Id")))
                                mInsert.Into("MonederoTarj_Id", New TValue(mRowPg("MonederoTarj_Id")))
                                mInsert.Into("Tarjeta_id", New TValue(mRowPg("Tarjeta_id")))
                                mInsert.Into("Pago_Total", New TValue(mRowPg("Total")))
                                mInsert.Into("Pago_Total_Moneda", New TValue(mRowPg("Total_Moneda")))
                                mInsert.Into("Pago_Total_Tipo_Cambio", New TValue(mRowPg("Total_Tipo_Cambio")))
                                mInsert.Into("Pago_Suc_Ref", New TValue(mRowPg("Suc_Ref")))
                                mInsert.Into("Pago_Caj_Ref", New TValue(mRowPg("Caj_Ref")))
                                mInsert.Into("Pago_Fac_Ref", New TValue(mRowPg("Fac_Ref")))
                                mInsert.Into("Pago_Cupon_Automatico", New TValue(mRowPg("Pago_Cupon_Automatico")))
                                mInsert.Into("Cierre_Id", New TValue(mRowPg("Cierre_Id")))
                                ' A null due date is written as an empty string rather than
                                ' DBNull.
                                mInsert.Into("Pago_Fecha_Vencimiento", New TValue(IIf(IsDBNull(mRowPg("Pago_Fecha_Vencimiento")), "", mRowPg("Pago_Fecha_Vencimiento"))))
                                mInsert.Into("Autorizador_Id", New TValue(mRowPg("Autorizador_Id")))
                                mInsert.Into("Tarjeta_Impuesto", New TValue(mRowPg("Tarjeta_Impuesto")))
                                ' Here a failure throws instead of returning False. The Catch then
                                ' adds a second "Aseguradora " prefix to the message. Lines
                                ' inserted before the failing row are not removed by this method.
                                If Not mInsert.Execute Then
                                    _MsgError = "FP Aseguradora " & mInsert.MSG_Error & " " & mInsert.SQL
                                    Throw New Exception(_MsgError)
                                End If

                            Next
                        End If


                        ' The local currency id is read from the company parameters and becomes
                        ' the receipt currency, together with TipoCambio = 1 set below.
                        Dim mTPE As New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
                        Dim mMonedaLocal As Integer = mTPE.ParametroValor(mRowAseguradora("Emp_Id"), "Moneda_Local")
                        ' The table is copied because the original belongs to _Data. A DataTable
                        ' can be in only one DataSet, so adding the original to md would throw.
                        ' The copy also keeps the rename and the new column out of the shared
                        ' data.
                        Dim mDataTable As DataTable = _Data.Tables("Aseguradora_FP").Copy
                        ' On the copy, the approval column is exposed as "Aprovacion", the name it
                        ' carries into the receipt's Pago dataset.
                        mDataTable.Columns("Aprobacion").ColumnName = "Aprovacion"
                        ' Pago_Retirado is added as a Boolean whose default of 0 makes it False
                        ' for every copied row.
                        Dim mCampo As DataColumn = New DataColumn("Pago_Retirado", Type.GetType("System.Boolean"))
                        mCampo.DefaultValue = 0
                        mDataTable.Columns.Add(mCampo)
                        Dim md As New DataSet()
                        md.Tables.Add(mDataTable)
                        'Aplica CxC a cliente
                        Dim _CXCRecibo As New TCXCRecibo(_Transaccion.Conexion)
                        ' Receipt fields that this flow does not use are set to zero below, and
                        ' Saldo starts at zero.
                        With _CXCRecibo.Col
                            .Empresa = mRowAseguradora("Emp_Id")
                            .Sucursal = mRowAseguradora("Suc_Id")
                            .Caja_ID = mRowAseguradora("Caja_Id")
                            .Numero = 0
                            .Tipo = 4
                            .Cliente = mRowTicket("Cliente_Id")
                            .Cobrador = mRowTicket("Vendedor_Id")
                            .Moneda = mMonedaLocal
                            .Fecha = _Cols.Fecha
                            ' Poliza_Monto_Cliente takes priority when it is positive. For
                            ' example, values of 80 and 150 give 80, while 0 and 150 give 150.
                            .Monto = If(mRowAseguradora("Poliza_Monto_Cliente") > 0, mRowAseguradora("Poliza_Monto_Cliente"), mRowAseguradora("Monto_Cliente"))
                            .Saldo = 0
                            ' The concept joins branch, register and invoice number from the
                            ' header. For example, Suc_Id 3, Caja_Id 1 and Factura_Id 1045 give
                            ' "Factura 3-1-1045".
                            .Concepto = "Factura " & mRowTicket("Suc_Id").ToString & "-" & mRowTicket("Caja_Id").ToString & "-" & mRowTicket("Factura_Id").ToString
                            .Cierre_Id = mRowTicket("Cierre_id")
                            .Operacion_Id = mRowTicket("Operacion_id")
                            .Pago = md
                            ' The receipt class and user are copied from the invoice header, so
                            ' the receipt is attributed to the same user and class as the invoice.
                            .ReciboClase = mRowTicket("Factura_Clase")
                            .Usuario = mRowTicket("Usuario_Id")
                            .FP_Efectivo = mRowAseguradora("FP_Efectivo")
                            .FP_Tarjeta = mRowAseguradora("FP_Tarjeta")
                            .FP_Cupon = mRowAseguradora("FP_Cupon")
                            .FP_Cheque = mRowAseguradora("FP_Cheque")
                            .FP_NotaCredito = mRowAseguradora("FP_NotaCredito")
                            .FP_Monedero = mRowAseguradora("FP_Monedero")
                            .Redondeo = 0
                            .Asiento_Id = 0
                            .CambioEfectivo = 0
                            .ServicioExterno = 0
                            .SucursalAnula = 0
                            .CajaAnula = 0
                            .CierreAnula = 0
                            .TipoCambio = 1
                            .Autorizador = 0
                        End With
                        ' A failed receipt throws with TCXCRecibo's own message. The Catch below
                        ' prefixes it and returns False, after the insurer and payment rows have
                        ' already been written.
                        If Not _CXCRecibo.Insertar_ReciboCreditoLDCOM Then
                            Throw New Exception(_CXCRecibo.MSG_Error)
                        End If
                    End If

                End If
            End If
            ' Reaching this line means every step that applied succeeded, including the case where
            ' nothing needed to be written.
            Return True
        Catch mEx As Exception
            ' Every exception, including those thrown on purpose above, ends here. Callers
            ' therefore only see a False return and must read _MsgError for the cause.
            _MsgError = "Aseguradora " & mEx.Message
            Return False
        End Try

    End Function


End Class
