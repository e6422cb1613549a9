' Part of TFactura: it copies the in-memory DataSet `_Data`, which holds the ticket's detail
' tables, into their database tables through the open transaction connection
' `_Transaccion.Conexion`. Each routine follows the same pattern. It checks whether its DataTable
' exists, builds one TInsert per row, and executes the inserts in row order. A missing table
' counts as success. On the first failed insert or thrown exception it stores a prefixed message
' in `_MsgError` and returns False. The last routine is different: it hands a copy of `_Data` to
' the accounts-receivable interface instead of inserting rows itself.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.CierresCaja
Imports WELVAVEX.Facturacion.Pagos
Imports WELVAVEX.Inventario
Imports WELVAVEX.Seguridad
Imports System.Data.OleDb
Imports NReco.PdfGenerator
Partial Public Class TFactura
    Inherits TManagerTable

#Region " Detalles "

#Region " Servicios "

    ''' <summary>
    ''' Writes each row of the "Impuestos" table to Ticket_Detalle_Impuestos. Key columns come from
    ''' the row itself. Detail_Id is not taken from the row but numbered here starting at 1.
    ''' </summary>
    Protected Function Insertar_Detalle_Impuestos() As Boolean
        Try
            Dim vRow As DataRow
            Dim vDetalleId As Integer = 0
            ' A single TInsert is reused for every row, so each iteration clears it and sets the
            ' target table again before adding columns.
            Dim vInsert As New TInsert(_Transaccion.Conexion)

            If _Data.Tables.Contains("Impuestos") Then
                For Each vRow In _Data.Tables("Impuestos").Rows
                    vInsert.Clear()
                    ' Detail numbering restarts at 1 on every call and follows the DataTable's row
                    ' order, so three tax rows get Detalle_Id 1, 2 and 3.
                    vDetalleId += 1
                    vInsert.Table = "Ticket_Detalle_Impuestos"
                    vInsert.Into("Emp_Id", New TValue(vRow("Emp_Id")))
                    vInsert.Into("TipoDoc_id", New TValue(vRow("TipoDoc_id")))
                    vInsert.Into("Suc_Id", New TValue(vRow("Suc_Id")))
                    vInsert.Into("Caja_Id", New TValue(vRow("Caja_Id")))
                    vInsert.Into("Factura_Id", New TValue(vRow("Factura_Id")))
                    vInsert.Into("Detalle_Id", New TValue(vDetalleId))
                    vInsert.Into("Articulo_Id", New TValue(vRow("Articulo_Id")))
                    vInsert.Into("Impuesto_Id", New TValue(vRow("Impuesto_Id")))
                    ' Source column names differ from the target ones here: Porc, Porc_Original
                    ' and Porc_Exoneracion feed the Impuesto_Porc* columns.
                    vInsert.Into("Impuesto_Porc", New TValue(vRow("Porc")))
                    vInsert.Into("Impuesto_Porc_Original", New TValue(vRow("Porc_Original")))
                    vInsert.Into("Impuesto_Porc_Exoneracion", New TValue(vRow("Porc_Exoneracion")))

                    ' Reading a column the row does not have throws, and the empty Catch swallows
                    ' it. A table without Cant still inserts, just without both fields. If Cant
                    ' exists but Precio does not, only Cant is sent.
                    Try
                        vInsert.Into("Impuesto_Cant", New TValue(vRow("Cant")))
                        vInsert.Into("Impuesto_Precio", New TValue(vRow("Precio")))
                    Catch ex As Exception

                    End Try


                    ' On a failed insert the message carries the TInsert error and its SQL text.
                    ' Rows already executed in this loop are not undone by this method.
                    If Not vInsert.Execute Then
                        _MsgError = "Impuestos " & vInsert.MSG_Error & " " & vInsert.SQL
                        Return False
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            ' Exceptions, such as a missing required column like Emp_Id or Porc, end here with
            ' False instead of propagating.
            _MsgError = "impuestos " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts the undelivered quantities from "Pendiente_Entrega". It reports failure through
    ''' `res` and Exit For instead of an early Return, but the outcome is the same: processing stops
    ''' at the first failed row.
    ''' </summary>
    Protected Function Insertar_Detalle_PendientesEntrega() As Boolean
        Dim res As Boolean = True
        Dim vRow As DataRow
        Dim vDetalleID As Integer
        Dim Insert As TInsert

        Try

            ' Both the TInsert and the detail counter are created only when the table exists. With
            ' no table, `res` stays True.
            If _Data.Tables.Contains("Pendiente_Entrega") Then
                vDetalleID = 0
                Insert = New TInsert(_Transaccion.Conexion)
                For Each vRow In _Data.Tables("Pendiente_Entrega").Rows
                    Insert.Clear()
                    vDetalleID += 1
                    Insert.Table = "Factura_Detalle_Pendiente_Entrega"

                    Insert.Into("Emp_id", New TValue(vRow!Emp_id))
                    Insert.Into("TipoDoc_id", New TValue(vRow!TipoDoc_id))
                    Insert.Into("Suc_id", New TValue(vRow!Suc_id))
                    Insert.Into("Caja_id", New TValue(vRow!Caja_id))
                    ' Unlike the other key columns, Factura_id is taken from `_Cols.Factura_Id`
                    ' rather than from the row, so every pending line gets the current invoice
                    ' number whatever the row holds.
                    Insert.Into("Factura_id", New TValue(_Cols.Factura_Id))
                    Insert.Into("Detalle_Id", New TValue(vDetalleID))
                    Insert.Into("Articulo_Id", New TValue(vRow!Articulo_Id))
                    Insert.Into("Detalle_Cantidad", New TValue(vRow!Detalle_Cantidad))
                    Insert.Into("Detalle_Entregado", New TValue(vRow!Detalle_Entregado))
                    Insert.Into("Detalle_Domicilio", New TValue(vRow!Detalle_Domicilio))
                    ' A failure stores the message, sets `res` to False and leaves the loop, so
                    ' later rows are not attempted.
                    If Not Insert.Execute Then
                        _MsgError = "Pendiente_Entrega " & Insert.MSG_Error & " " & Insert.SQL
                        res = False
                        Exit For
                    End If
                Next
            End If

        Catch ex As Exception
            _MsgError = "Pendiente_Entrega " & ex.Message
            res = False
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Writes each payment row of "FormaPago" to Ticket_Forma_Pago, giving each payment a
    ''' sequential Pago_Id and the invoice date. The remaining fields come from the row under mostly
    ''' different column names.
    ''' </summary>
    Protected Function Insertar_FormaPago() As Boolean
        Try
            Dim vRow As DataRow
            Dim vDetalleId As Integer = 0
            Dim monto As Double = 0
            Dim Cuenta_CXC As Double = 0
            Dim vInsert As New TInsert(_Transaccion.Conexion)
            Dim vUpdate As New TUpdate(_Transaccion.Conexion)

            ' With no "FormaPago" table nothing is written and the method still returns True.
            If _Data.Tables.Contains("FormaPago") Then
                For Each vRow In _Data.Tables("FormaPago").Rows
                    vDetalleId += 1
                    vInsert.Clear()
                    vInsert.Table = "Ticket_Forma_Pago"
                    vInsert.Into("Emp_Id", New TValue(vRow("Emp_Id")))
                    vInsert.Into("TipoDoc_id", New TValue(vRow("TipoDoc_id")))
                    vInsert.Into("Suc_Id", New TValue(vRow("Suc_Id")))
                    vInsert.Into("Caja_Id", New TValue(vRow("Caja_Id")))
                    vInsert.Into("Ticket_Id", New TValue(vRow("Ticket_Id")))
                    vInsert.Into("Tipo_Id", New TValue(vRow("Tipo_Id")))
                    ' Pago_Id is 1-based per call in row order, so two payments get 1 and 2.
                    vInsert.Into("Pago_Id", New TValue(vDetalleId))
                    ' Every payment gets the invoice date from `_Cols.Fecha`, not a date from the
                    ' row.
                    vInsert.Into("Pago_Fecha", New TValue(_Cols.Fecha))
                    vInsert.Into("Pago_Numero", New TValue(vRow("Numero")))
                    vInsert.Into("Pago_Descripcion", New TValue(vRow("Descripcion")))
                    vInsert.Into("Pago_Aprovacion", New TValue(vRow("Aprovacion")))
                    vInsert.Into("Moneda_Id", New TValue(vRow("Moneda_Id")))
                    vInsert.Into("Banco_Id", New TValue(vRow("Banco_Id")))
                    vInsert.Into("MonederoTarj_Id", New TValue(vRow("MonederoTarj_Id")))
                    vInsert.Into("Tarjeta_id", New TValue(vRow("Tarjeta_id")))
                    vInsert.Into("Pago_Total", New TValue(vRow("Total")))
                    vInsert.Into("Pago_Total_Moneda", New TValue(vRow("Total_Moneda")))
                    vInsert.Into("Pago_Total_Tipo_Cambio", New TValue(vRow("Total_Tipo_Cambio")))
                    vInsert.Into("Pago_Suc_Ref", New TValue(vRow("Suc_Ref")))
                    vInsert.Into("Pago_Caj_Ref", New TValue(vRow("Caj_Ref")))
                    vInsert.Into("Pago_Fac_Ref", New TValue(vRow("Fac_Ref")))
                    vInsert.Into("Pago_Cupon_Automatico", New TValue(vRow("Pago_Cupon_Automatico")))
                    vInsert.Into("Cierre_Id", New TValue(vRow("Cierre_Id")))
                    ' A DBNull due date is sent as an empty string instead of a database null. IIf
                    ' evaluates both branches, but reading the column is the same lookup either
                    ' way.
                    vInsert.Into("Pago_Fecha_Vencimiento", New TValue(IIf(IsDBNull(vRow("Pago_Fecha_Vencimiento")), "", vRow("Pago_Fecha_Vencimiento"))))
                    vInsert.Into("Autorizador_Id", New TValue(vRow("Autorizador_Id")))
                    vInsert.Into("Tarjeta_Impuesto", New TValue(vRow("Tarjeta_Impuesto")))
                    ' The first failing payment stops the loop and returns False. The message
                    ' includes the generated SQL to help diagnose the failure.
                    If Not vInsert.Execute Then
                        _MsgError = "Forma de pago " & vInsert.MSG_Error & " " & vInsert.SQL
                        Return False
                    End If

                Next
            End If
            Return True
        Catch ex As Exception
            _MsgError = "cheques " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stores the survey answers from "Encuesta" in Factura_Encuesta, one row per question.
    ''' </summary>
    Protected Function Insertar_Encuesta() As Boolean
        Try
            Dim vRow As DataRow
            Dim vDetalleId As Integer = 0
            Dim vInsert As New TInsert(_Transaccion.Conexion)

            If _Data.Tables.Contains("Encuesta") Then
                For Each vRow In _Data.Tables("Encuesta").Rows
                    vInsert.Clear()
                    vDetalleId += 1
                    vInsert.Table = "Factura_Encuesta"
                    ' All five key columns come from `_Cols`, the current invoice, so the
                    ' "Encuesta" rows only need Pregunta_id, Pregunta and Respuesta. Rows are
                    ' keyed by Pregunta_id; no detail number is written.
                    vInsert.Into("Emp_id", New TValue(_Cols.Emp_Id))
                    vInsert.Into("TipoDoc_id", New TValue(_Cols.TipoDoc_id))
                    vInsert.Into("Suc_id", New TValue(_Cols.Suc_Id))
                    vInsert.Into("Caja_id", New TValue(_Cols.Caja_Id))
                    vInsert.Into("Factura_id", New TValue(_Cols.Factura_Id))
                    vInsert.Into("Pregunta_id", New TValue(vRow("Pregunta_id")))
                    ' Detalle_Fecha is the moment of insertion, so rows of one invoice can differ
                    ' by the time each insert takes.
                    vInsert.Into("Detalle_Fecha", New TValue(Now))
                    vInsert.Into("Detalle_Pregunta", New TValue(vRow("Pregunta")))
                    vInsert.Into("Detalle_Respuesta", New TValue(vRow("Respuesta")))
                    If Not vInsert.Execute Then
                        _MsgError = "Encuesta " & vInsert.MSG_Error & " " & vInsert.SQL
                        Return False
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            _MsgError = "Encuesta " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies each service line from "Servicios" to Ticket_Detalle_Servicio. Keys, including
    ''' Factura_id, are read from the row, and the amount, tax and total are sent as they are,
    ''' without recalculation.
    ''' </summary>
    Protected Function Insertar_Servicios() As Boolean
        Try
            If _Data.Tables.Contains("Servicios") Then
                Dim vRow As DataRow
                Dim vDetalleId As Integer = 0
                Dim vInsert As New TInsert(_Transaccion.Conexion)

                For Each vRow In _Data.Tables("Servicios").Rows
                    vInsert.Clear()
                    vDetalleId += 1
                    vInsert.Table = "Ticket_Detalle_Servicio"
                    vInsert.Into("Emp_id", New TValue(vRow!Emp_id))
                    vInsert.Into("TipoDoc_id", New TValue(vRow!TipoDoc_id))
                    vInsert.Into("Suc_id", New TValue(vRow!Suc_id))
                    vInsert.Into("Caja_id", New TValue(vRow!Caja_id))
                    vInsert.Into("Factura_id", New TValue(vRow!Factura_id))
                    vInsert.Into("Servicio_id", New TValue(vRow!Servicio_id))
                    vInsert.Into("Detalle_Monto", New TValue(vRow!Monto))
                    vInsert.Into("Detalle_Impuesto", New TValue(vRow!Impuesto))
                    vInsert.Into("Detalle_Total", New TValue(vRow!Total))
                    If Not vInsert.Execute Then
                        _MsgError = "Servicios " & vInsert.MSG_Error & " " & vInsert.SQL
                        Return False
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            _MsgError = "Servicio " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies each tax of a service line from "Servicio_Impuesto" to
    ''' Ticket_Detalle_Servicio_Impuesto. Rows are tied to their service by Servicio_id plus the
    ''' invoice keys taken from the row.
    ''' </summary>
    Protected Function Insertar_Servicios_Impuesto() As Boolean
        Try
            If _Data.Tables.Contains("Servicio_Impuesto") Then
                Dim vRow As DataRow
                Dim vDetalleId As Integer = 0
                Dim vInsert As New TInsert(_Transaccion.Conexion)

                For Each vRow In _Data.Tables("Servicio_Impuesto").Rows
                    vInsert.Clear()
                    vDetalleId += 1
                    vInsert.Table = "Ticket_Detalle_Servicio_Impuesto"
                    vInsert.Into("Emp_id", New TValue(vRow!Emp_id))
                    vInsert.Into("TipoDoc_id", New TValue(vRow!TipoDoc_id))
                    vInsert.Into("Suc_id", New TValue(vRow!Suc_id))
                    vInsert.Into("Caja_id", New TValue(vRow!Caja_id))
                    vInsert.Into("Factura_id", New TValue(vRow!Factura_id))
                    vInsert.Into("Servicio_id", New TValue(vRow!Servicio_id))
                    vInsert.Into("Impuesto_Id", New TValue(vRow!Impuesto_Id))
                    vInsert.Into("Impuesto_Porc", New TValue(vRow!Impuesto_Porc))
                    vInsert.Into("Impuesto_Monto", New TValue(vRow!Impuesto_Monto))
                    If Not vInsert.Execute Then
                        _MsgError = "Servicio_Impuesto " & vInsert.MSG_Error & " " & vInsert.SQL
                        Return False
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            _MsgError = "Servicio_Impuesto " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lots of the detail lines (filled by the CEDI dispatch, part 012). A missing table counts as
    ''' success.
    ''' </summary>
    Protected Function Insertar_Detalle_Lote() As Boolean
        Try
            ' Only when the table exists is a TInsert built. Otherwise the method returns True
            ' without touching the database.
            If _Data.Tables.Contains("Detalle_Lote") Then
                Dim vInsert As New TInsert(_Transaccion.Conexion)
                For Each vRow As DataRow In _Data.Tables("Detalle_Lote").Rows
                    vInsert.Clear()
                    vInsert.Table = "Ticket_Detalle_Lote"
                    ' Every column of the DataTable is sent under its own name, so the DataTable's
                    ' column names must match columns of Ticket_Detalle_Lote. An extra or
                    ' misspelled column makes Execute fail and the method return False. No
                    ' Detalle_Id is generated here; whatever identifying columns the row carries
                    ' are written as they are.
                    For Each vCol As DataColumn In _Data.Tables("Detalle_Lote").Columns
                        vInsert.Into(vCol.ColumnName, New TValue(vRow(vCol)))
                    Next
                    If Not vInsert.Execute Then
                        _MsgError = "Detalle_Lote " & vInsert.MSG_Error & " " & vInsert.SQL
                        Return False
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            _MsgError = "Detalle_Lote " & ex.Message
            Return False
        End Try
    End Function

#End Region

#Region " Bonificaciones "

    ''' <summary>
    ''' Writes the bonus lines from "Bonificaciones" to Ticket_Detalle_Bono. Each row links the
    ''' billed article and quantity (Articulo_Id, Detalle_Cant_Facturado) to the bonus article and
    ''' quantity granted under Bonificacion_Id.
    ''' </summary>
    Protected Function Insertar_Detalle_Bonificacion() As Boolean
        Try

            If _Data.Tables.Contains("Bonificaciones") Then
                Dim vRow As DataRow
                Dim vDetalleId As Integer = 0
                Dim vInsert As New TInsert(_Transaccion.Conexion)

                For Each vRow In _Data.Tables("Bonificaciones").Rows
                    vInsert.Clear()
                    vDetalleId += 1
                    vInsert.Table = "Ticket_Detalle_Bono"
                    vInsert.Into("Emp_Id", New TValue(vRow("Emp_Id")))
                    vInsert.Into("TipoDoc_id", New TValue(vRow("TipoDoc_id")))
                    vInsert.Into("Suc_Id", New TValue(vRow("Suc_Id")))
                    vInsert.Into("Caja_Id", New TValue(vRow("Caja_Id")))
                    vInsert.Into("Factura_Id", New TValue(vRow("Factura_Id")))
                    ' Detalle_Id is numbered here from 1 per call, independently of any detail
                    ' numbers in the row; for example, the second bonus row always gets 2.
                    vInsert.Into("Detalle_Id", New TValue(vDetalleId))
                    vInsert.Into("Articulo_Id", New TValue(vRow("Articulo_Id")))
                    vInsert.Into("Detalle_Cant_Facturado", New TValue(vRow("Detalle_Cant_Facturado")))
                    vInsert.Into("Bonificacion_Id", New TValue(vRow("Bonificacion_Id")))
                    vInsert.Into("Articulo_Bono", New TValue(vRow("Articulo_Bono")))
                    vInsert.Into("Detalle_Cant_Bono", New TValue(vRow("Detalle_Cant_Bono")))
                    If Not vInsert.Execute Then
                        _MsgError = "Bonificaciones " & vInsert.MSG_Error & " " & vInsert.SQL
                        Return False
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            _MsgError = "Bonificaciones " & ex.Message
            Return False
        End Try
    End Function

#End Region


#End Region

#Region " Pagos "

    ''' <summary>
    ''' Passes the invoice to accounts receivable by delegating to TInterface_CXC instead of
    ''' inserting rows here. Only `_Data` is handed over; the transaction connection is not passed
    ''' to it.
    ''' </summary>
    Protected Function Insertar_Factura_CXC() As Boolean
        Try
            Dim Pagos As New TInterface_CXC

            ' Copy hands the interface a separate DataSet with the same schema and rows, so
            ' changes it makes do not alter this instance's `_Data`.
            Pagos.Data = _Data.Copy
            ' Any result of Paso_Facturas_A_CXC is not checked. Only an exception makes this
            ' method report failure.
            Pagos.Paso_Facturas_A_CXC()

            ' True here means only that no exception was thrown while copying the data or running
            ' the transfer.
            Return True
        Catch ex As Exception
            _MsgError = "Facturas en CXC " & ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
