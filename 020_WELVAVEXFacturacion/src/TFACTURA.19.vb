' Adds to TFactura the step that saves the header of an apartado sale. It reads the first row of
' the "Encabezado" table in _Data and writes it to Ticket_Encabezado. It then adds a matching
' entry to Ticket_Cola_Acumulados. Both inserts run on the connection of the current _Transaccion.
' Failures are reported through _MsgError and a False result rather than by throwing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.CXP
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Compras
Imports WELVAVEX.Parametros
Imports System.Math
Imports WELVAVEX.Facturacion.TImpresora
Imports WELVAVEX.Inventario
Imports System.Transactions
Imports Neodynamic.SDK.Web
Imports WELVAVEX.MENSAJES
Imports NReco.PdfGenerator
Imports WELVAVEX.CuentasXCobrar

Partial Public Class TFactura
    Inherits TManagerTable

#Region " APARTADO "
    ''' <summary>
    ''' Needs _Data to hold an "Encabezado" table with at least one row; otherwise Rows(0) throws
    ''' and the outer Catch returns False. The key columns and the timestamp are also stored in
    ''' _Cols, so the object holds them after the call.
    ''' </summary>
    Protected Function Insertar_Encabezado_Fact_Apartado() As Boolean
        Try

            ' The builder uses the transaction's connection, so both inserts below go through the
            ' same connection.
            Dim Inserts As New TInsert(_Transaccion.Conexion)
            Dim rowEncabezado As DataRow

            rowEncabezado = _Data.Tables("Encabezado").Rows(0)

            _Cols.Emp_Id = rowEncabezado("Emp_Id")
            _Cols.TipoDoc_id = rowEncabezado("TipoDoc_id")
            _Cols.Suc_Id = rowEncabezado("Suc_Id")
            _Cols.Caja_Id = rowEncabezado("Caja_Id")
            _Cols.Factura_Id = rowEncabezado("Factura_Id")
            ' Now is read once and reused for both tables, so the header row and the queue row get
            ' the same Factura_Fecha.
            _Cols.Fecha = Now

            Inserts.Table = "Ticket_Encabezado"

            Inserts.Into("Emp_Id", New TValue(rowEncabezado("Emp_Id")))
            Inserts.Into("TipoDoc_id", New TValue(rowEncabezado("TipoDoc_id")))
            Inserts.Into("Suc_Id", New TValue(rowEncabezado("Suc_Id")))
            Inserts.Into("Caja_Id", New TValue(rowEncabezado("Caja_Id")))
            Inserts.Into("Factura_Id", New TValue(rowEncabezado("Factura_Id")))
            Inserts.Into("Tipo_Id", New TValue(rowEncabezado("Tipo_Id")))
            Inserts.Into("SubDoc_id", New TValue(rowEncabezado("SubDoc_id")))
            Inserts.Into("Bodega_Id", New TValue(rowEncabezado("Bodega_Id")))
            Inserts.Into("Cliente_Id", New TValue(rowEncabezado("Cliente_Id")))
            ' Some source columns have different names from their target columns, such as
            ' "Cliente" going into Factura_Cliente and "Usuario" into Factura_Usuario.
            Inserts.Into("Factura_Cliente", New TValue(rowEncabezado("Cliente")))
            Inserts.Into("Operacion_id", New TValue(rowEncabezado("Operacion_id")))
            Inserts.Into("Cierre_id", New TValue(rowEncabezado("Cierre_id")))
            Inserts.Into("Usuario_Id", New TValue(rowEncabezado("Usuario_Id")))
            Inserts.Into("Factura_Usuario", New TValue(rowEncabezado("Usuario")))
            Inserts.Into("Vendedor_Id", New TValue(rowEncabezado("Vendedor_Id")))
            Inserts.Into("Factura_Vendedor", New TValue(rowEncabezado("Vendedor")))
            Inserts.Into("Factura_Fecha", New TValue(_Cols.Fecha))


            Inserts.Into("Factura_Articulos", New TValue(rowEncabezado("Articulos")))
            Inserts.Into("Factura_Puntos", New TValue(rowEncabezado("Puntos")))
            Inserts.Into("Factura_Costo", New TValue(rowEncabezado("Costo")))
            Inserts.Into("Factura_Costo_Dolar", New TValue(rowEncabezado("Costo_Dolar")))

            Inserts.Into("Factura_Exento", New TValue(rowEncabezado("Exento")))
            Inserts.Into("Factura_Exento_Bruto", New TValue(rowEncabezado("Exento_Bruto")))
            Inserts.Into("Factura_Gravado", New TValue(rowEncabezado("Gravado")))
            Inserts.Into("Factura_Gravado_Bruto", New TValue(rowEncabezado("Gravado_Bruto")))
            Inserts.Into("Factura_Subtotal", New TValue(rowEncabezado("Subtotal")))

            Inserts.Into("Factura_Apartado_Id", New TValue(rowEncabezado("Apartado_Id")))
            Inserts.Into("Factura_Servicios", New TValue(rowEncabezado("Servicios")))
            ' Optional column: if the DataRow has no Costo_Bonificacion column, the indexer
            ' throws, the empty Catch swallows it, and the insert goes ahead without that column.
            Try
                Inserts.Into("Factura_Costo_Bonificacion", New TValue(rowEncabezado("Costo_Bonificacion")))
            Catch ex As Exception

            End Try
            Inserts.Into("Factura_Descuento", New TValue(rowEncabezado("Descuento")))
            ' Both discount columns share one Try. If Descuento_Gravado is missing, neither is
            ' added. If only Descuento_Exento is missing, Descuento_Gravado is still added.
            Try
                Inserts.Into("Factura_Descuento_Gravado", New TValue(rowEncabezado("Descuento_Gravado")))
                Inserts.Into("Factura_Descuento_Exento", New TValue(rowEncabezado("Descuento_Exento")))
            Catch ex As Exception

            End Try

            Inserts.Into("Factura_Impuesto", New TValue(rowEncabezado("Impuesto")))
            Inserts.Into("Factura_Gasto", New TValue(rowEncabezado("Gasto")))
            Inserts.Into("Factura_Total_Sin_Redondeo", New TValue(rowEncabezado("Total_Sin_Redondeo")))
            Inserts.Into("Factura_Total", New TValue(rowEncabezado("Total")))

            Inserts.Into("Factura_Saldo", New TValue(rowEncabezado("Saldo")))
            Inserts.Into("Factura_Porc_Desc_Global", New TValue(rowEncabezado("Porcentaje_Descuento_Global")))

            Inserts.Into("MonederoTarj_id", New TValue(rowEncabezado("MonederoTarj_id")))

            Inserts.Into("Factura_OnLine", New TValue(rowEncabezado("OnLine")))
            Inserts.Into("Factura_FP_Efectivo", New TValue(rowEncabezado("FP_Efectivo")))
            Inserts.Into("Factura_FP_Tarjeta", New TValue(rowEncabezado("FP_Tarjeta")))
            Inserts.Into("Factura_FP_Cheque", New TValue(rowEncabezado("FP_Cheque")))
            Inserts.Into("Factura_FP_Monedero", New TValue(rowEncabezado("FP_Monedero")))
            Inserts.Into("Factura_FP_CoPago", New TValue(rowEncabezado("FP_CoPago")))
            Inserts.Into("Factura_FP_NotaCredito", New TValue(rowEncabezado("FP_NotaCredito")))
            Inserts.Into("Factura_FP_Cupon", New TValue(rowEncabezado("FP_Cupon")))
            Inserts.Into("Factura_FP_Puntos", New TValue(rowEncabezado("FP_Puntos")))
            Inserts.Into("Factura_FP_Apartado", New TValue(rowEncabezado("FP_Apartado")))

            Inserts.Into("Factura_Cedi", New TValue(rowEncabezado("Factura_Cedi")))
            Inserts.Into("PreFactura_id", New TValue(rowEncabezado("PreFactura_id")))

            Inserts.Into("CF_Tarjeta_Id", New TValue(rowEncabezado("CF_Tarjeta_Id")))

            ' With a MonederoTarj_id value the row's AcumMonedero is saved; otherwise
            ' Factura_AcumMonedero is forced to 0 whatever AcumMonedero holds.
            If rowEncabezado("MonederoTarj_id") <> "" Then
                Inserts.Into("Factura_AcumMonedero", New TValue(rowEncabezado("AcumMonedero")))
            Else
                Inserts.Into("Factura_AcumMonedero", New TValue(0))
            End If

            ' Same optional pattern as above: the note columns are skipped together if
            ' Nota_Encabezado is absent.
            Try
                Inserts.Into("Factura_Nota_Encabezado", New TValue(rowEncabezado("Nota_Encabezado")))
                Inserts.Into("Factura_Nota_Pie", New TValue(rowEncabezado("Nota_Pie")))
            Catch ex As Exception

            End Try

            Inserts.Into("Factura_Unidad_Simbolo", New TValue(rowEncabezado("Unidad_Simbolo")))


            ' The error text includes the generated SQL to help diagnose the failure. Returning
            ' here means no queue row is written for a header that failed.
            If Not Inserts.Execute Then
                _MsgError = "Encabezado " & Inserts.MSG_Error & Inserts.SQL
                Return False
            End If

            Inserts.Clear()

            ' The queue row repeats the header's key fields, stores Tipo_Id under Factura_Tipo,
            ' and starts with Factura_Aplicada = False.
            Inserts.Table = "Ticket_Cola_Acumulados"

            Inserts.Into("Emp_Id", New TValue(rowEncabezado("Emp_Id")))
            Inserts.Into("Suc_Id", New TValue(rowEncabezado("Suc_Id")))
            Inserts.Into("Caja_Id", New TValue(rowEncabezado("Caja_Id")))
            Inserts.Into("Factura_Id", New TValue(rowEncabezado("Factura_Id")))
            Inserts.Into("Factura_Tipo", New TValue(rowEncabezado("Tipo_Id")))
            Inserts.Into("Cierre_Id", New TValue(rowEncabezado("Cierre_Id")))
            Inserts.Into("Factura_Aplicada", New TValue(False))
            Inserts.Into("Factura_Fecha", New TValue(_Cols.Fecha))

            ' At this point the header row is already inserted. Whether it is undone after this
            ' failure depends on the enclosing transaction.
            If Not Inserts.Execute Then
                _MsgError = Inserts.MSG_Error
                Return False
            End If

            Return True
        Catch ex As Exception
            _MsgError = "Encabezado " & ex.Message
            Return False
        End Try

    End Function
#End Region

End Class
