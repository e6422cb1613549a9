' Writes the child rows of an invoice held in the _Data DataSet into their detail tables, with one
' method per DataTable: discounts, serial numbers, observations, promotions, taxes, payment
' methods and survey answers. Each method builds one TInsert on the connection of _Transaccion and
' reuses it for every row, clearing it first. It then copies the row's key columns and values into
' the target table's columns. A method stops at the first insert that fails or throws, leaves a
' message in the shared _MsgError field and returns False; True means every row of its table was
' inserted. None of these methods calls another, so the caller decides their order.
Imports System.Data.SqlClient
Imports WELVAVEX.SQLTools
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.ToolsF
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Parametros
Imports WELVAVEX.Inventario
Imports NReco.PdfGenerator
Imports System.Drawing
Imports System.Drawing.Imaging
Imports Neodynamic.WinControls.BarcodeProfessional
Imports QRCoder
Imports WELVAVEX.Contabilidad

Partial Public Class TFactura
    Inherits TManagerTable

#Region " Insert's "

    ''' <summary>
    ''' Inserts every row of the Descuento table into Factura_Detalle_Descuento. There is no
    ''' Contains check here, so a missing Descuento table makes the name lookup return Nothing, and
    ''' the resulting exception is reported through the Catch below.
    ''' </summary>
    Protected Function Insertar_Detalle_Descuento_Factura() As Boolean
        Try
            Dim dr As DataRow
            Dim Idx As Integer = 0
            ' One TInsert is reused for all rows; Clear at the top of each pass drops the previous
            ' row's columns so they do not carry over into the next insert.
            Dim Query As New TInsert(_Transaccion.Conexion)

            For Each dr In _Data.Tables("Descuento").Rows
                Query.Clear()
                ' Detalle_Id comes from this counter, not from the row. With three discount rows
                ' the inserted ids are 1, 2 and 3, and the next call starts again at 1.
                Idx += 1
                Query.Table = "Factura_Detalle_Descuento"
                'Llaves primarias
                Query.Into("Emp_Id", New TValue(dr("Emp_Id")))
                Query.Into("TipoDoc_id", New TValue(dr("TipoDoc_id")))
                Query.Into("Suc_Id", New TValue(dr("Suc_Id")))
                Query.Into("Caja_Id", New TValue(dr("Caja_Id")))
                Query.Into("Factura_Id", New TValue(dr("Factura_Id")))
                Query.Into("Detalle_Id", New TValue(Idx))

                Query.Into("Articulo_Id", New TValue(dr("Articulo_Id")))
                Query.Into("Descuento_Id", New TValue(dr("Descuento_Id")))
                Query.Into("Descuento_Nombre", New TValue(dr("Nombre")))
                Query.Into("Descuento_Monto", New TValue(dr("Monto")))
                Query.Into("Descuento_Porcentaje", New TValue(dr("Porcentaje")))

                'Ejecutar el update, solo si hay campos por actualizar
                If Not Query.Execute Then
                    ' Execute failures use the plural prefix "Descuentos" and append the generated
                    ' SQL, while exceptions use "Descuento", which tells the two failure paths
                    ' apart. This method does not remove rows already inserted for earlier
                    ' discounts.
                    _MsgError = "Descuentos " & Query.MSG_Error & " " & Query.SQL
                    Return False
                End If
            Next

            Return True

        Catch err As Exception
            _MsgError = "Descuento " & err.Message
            Return False
        End Try
    End Function

    'Metodo para insertar las series
    Protected Function Insertar_Detalle_Serie_Factura() As Boolean
        Try
            If _Data.Tables.Contains("Serie") Then
                Dim Query As New TInsert(_Transaccion.Conexion)

                Dim dr As DataRow
                Dim Idx As Integer = 0
                For Each dr In _Data.Tables("Serie").Rows
                    Query.Clear()
                    ' Numbering runs across the whole Serie table, not per article, so two serials
                    ' for different articles still get Detalle_ID 1 and 2.
                    Idx += 1
                    Query.Table = "Factura_Detalle_Serie"
                    'Llaves primarias
                    Query.Into("Emp_id", New TValue(dr("Emp_Id")))
                    Query.Into("TipoDoc_id", New TValue(dr("TipoDoc_id")))
                    Query.Into("Suc_id", New TValue(dr("Suc_Id")))
                    Query.Into("Caja_id", New TValue(dr("Caja_Id")))
                    Query.Into("Factura_id", New TValue(dr("Factura_Id")))
                    Query.Into("Articulo_id", New TValue(dr("Articulo_id")))
                    Query.Into("Detalle_ID", New TValue(Idx))

                    Query.Into("Detalle_Serie", New TValue(dr("Serie")))
                    Query.Into("Detalle_Fecha", New TValue(dr("Fecha")))
                    Query.Into("Detalle_Devuelto", New TValue(dr("Devuelto")))
                    Query.Into("Detalle_Fecha_Dev", New TValue(dr("Fecha_Dev")))
                    ' Return flag, return date and warranty days are handed to TValue exactly as
                    ' stored in the row.
                    Query.Into("Detalle_DiasGarantia", New TValue(dr("DiasGarantia")))

                    'Ejecutar el update, solo si hay campos por actualizar
                    If Not Query.Execute Then
                        _MsgError = "Series " & Query.MSG_Error & " " & Query.SQL
                        Return False
                    End If
                Next
            End If
            Return True

        Catch err As Exception
            _MsgError = "Series " & err.Message
            Return False
        End Try
    End Function

    'Metodo para insertar las Observaciones
    Protected Function Insertar_Observaciones_Factura() As Boolean
        Try
            ' A missing Observaciones table counts as success, as in the Serie case.
            If _Data.Tables.Contains("Observaciones") Then
                Dim Query As New TInsert(_Transaccion.Conexion)
                For Each dr As DataRow In _Data.Tables("Observaciones").Rows
                    Query.Clear()
                    Query.Table = "Factura_Detalle_Observacion"
                    'Llaves primarias
                    Query.Into("Emp_Id", New TValue(dr("Emp_Id")))
                    Query.Into("TipoDoc_Id", New TValue(dr("TipoDoc_Id")))
                    Query.Into("Suc_Id", New TValue(dr("Suc_Id")))
                    Query.Into("Caja_Id", New TValue(dr("Caja_Id")))
                    Query.Into("Factura_Id", New TValue(dr("Factura_Id")))
                    Query.Into("Observ_Id", New TValue(dr("Observ_Id")))
                    Query.Into("FacObs_Valor", New TValue(dr("FacObs_Valor")))
                    Query.Into("FacObs_Fec_Actualizacion", New TValue(dr("FacObs_Fec_Actualizacion")))
                    If Not Query.Execute Then
                        _MsgError = "Observaciones " & Query.MSG_Error & " " & Query.SQL
                        Return False
                    End If
                Next
            End If
            Return True

        Catch err As Exception
            _MsgError = "Observaciones " & err.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts promotions using the same counter-based Detalle_Id scheme as discounts. The
    ''' Promocion table must exist; otherwise the exception path returns False.
    ''' </summary>
    Protected Function Insertar_Detalle_Promocion_Factura() As Boolean
        Try
            Dim dr As DataRow
            Dim Idx As Integer = 0
            Dim Query As New TInsert(_Transaccion.Conexion)

            For Each dr In _Data.Tables("Promocion").Rows
                Query.Clear()
                Idx += 1
                Query.Table = "Factura_Detalle_Promocion"
                'Llaves primarias
                Query.Into("Emp_Id", New TValue(dr("Emp_Id")))
                Query.Into("TipoDoc_id", New TValue(dr("TipoDoc_id")))
                Query.Into("Suc_Id", New TValue(dr("Suc_Id")))
                Query.Into("Caja_Id", New TValue(dr("Caja_Id")))
                Query.Into("Factura_Id", New TValue(dr("Factura_Id")))
                Query.Into("Detalle_Id", New TValue(Idx))

                Query.Into("Articulo_Id", New TValue(dr("Articulo_Id")))
                Query.Into("Promocion_Tipo", New TValue(dr("Tipo")))
                Query.Into("Promocion_Id", New TValue(dr("Promocion_Id")))
                Query.Into("Promocion_Nombre", New TValue(dr("Nombre")))
                Query.Into("Promocion_Precio", New TValue(dr("Precio")))
                ' Promocion_Cantidad is read from a column with the same full name, while the
                ' other promotion fields come from short column names such as Tipo and Precio.
                Query.Into("Promocion_Cantidad", New TValue(dr("Promocion_Cantidad")))


                'Ejecutar el update, solo si hay campos por actualizar
                If Not Query.Execute Then
                    _MsgError = "Promociones " & Query.MSG_Error & " " & Query.SQL
                    Return False
                End If
            Next

            Return True

        Catch err As Exception
            _MsgError = "Promocion " & err.Message
            Return False
        End Try
    End Function

    'Metodo para insertar los impuestos
    Protected Function Insertar_Detalle_Impuestos_Factura() As Boolean
        Try
            Dim dr As DataRow
            Dim Idx As Integer = 0
            Dim Query As New TInsert(_Transaccion.Conexion)

            For Each dr In _Data.Tables("Impuestos").Rows
                Query.Clear()
                Idx += 1
                Query.Table = "Factura_Detalle_Impuestos"
                'Llaves primarias
                Query.Into("Emp_Id", New TValue(dr("Emp_Id")))
                Query.Into("TipoDoc_id", New TValue(dr("TipoDoc_id")))
                Query.Into("Suc_Id", New TValue(dr("Suc_Id")))
                Query.Into("Caja_Id", New TValue(dr("Caja_Id")))
                Query.Into("Factura_Id", New TValue(dr("Factura_Id")))
                Query.Into("Detalle_Id", New TValue(Idx))

                Query.Into("Articulo_Id", New TValue(dr("Articulo_Id")))
                Query.Into("Impuesto_Id", New TValue(dr("Impuesto_Id")))
                Query.Into("Impuesto_Porc", New TValue(dr("Porc")))
                ' Cant and Precio are optional in the source table. If either column is missing,
                ' indexing the row throws, the error is swallowed and the tax row is still
                ' inserted without it. If Cant exists but Precio does not, Cant stays in the
                ' insert because it was added before the failure.
                Try
                    Query.Into("Impuesto_Cant", New TValue(dr("Cant")))
                    Query.Into("Impuesto_Precio", New TValue(dr("Precio")))
                Catch err As Exception
                    'ignorar
                End Try

                'Ejecutar el update, solo si hay campos por actualizar
                If Not Query.Execute Then
                    _MsgError = "Impuestos " & Query.MSG_Error & " " & Query.SQL
                    Return False
                End If
            Next

            Return True

        Catch err As Exception
            _MsgError = "impuestos " & err.Message
            Return False
        End Try
    End Function

    'Metodo para insertar los Formas de Pago
    Protected Function Insertar_FormaPago_Factura() As Boolean
        Try
            Dim dr As DataRow
            Dim Idx As Integer = 0
            Dim SaldoVuelto As Double = 0
            Dim Total_Factura As Double = 0
            Dim Query As New TInsert(_Transaccion.Conexion)
            Dim QueryFacturasTemp As New TUpdate(_Transaccion.Conexion)


            For Each dr In _Data.Tables("FormaPago").Rows
                Idx += 1
                Query.Clear()
                Query.Table = "Factura_Forma_Pago"
                'Llaves primarias
                Query.Into("Emp_Id", New TValue(dr("Emp_Id")))
                Query.Into("TipoDoc_id", New TValue(dr("TipoDoc_id")))
                Query.Into("Suc_Id", New TValue(dr("Suc_Id")))
                Query.Into("Caja_Id", New TValue(dr("Caja_Id")))
                ' For payments, the invoice key is read from the row's Ticket_Id column rather
                ' than a Factura_Id column.
                Query.Into("Factura_Id", New TValue(dr("Ticket_Id")))
                Query.Into("Tipo_Id", New TValue(dr("Tipo_Id")))
                Query.Into("Pago_Id", New TValue(Idx))
                Query.Into("Pago_Fecha", New TValue(dr("Fecha")))
                Query.Into("Pago_Numero", New TValue(dr("Numero")))
                Query.Into("Pago_Descripcion", New TValue(dr("Descripcion")))
                Query.Into("Pago_Aprovacion", New TValue(dr("Aprovacion")))
                Query.Into("Moneda_Id", New TValue(dr("Moneda_Id")))
                Query.Into("Banco_Id", New TValue(dr("Banco_Id")))
                Query.Into("MonederoTarj_Id", New TValue(dr("MonederoTarj_Id")))
                Query.Into("Tarjeta_id", New TValue(dr("Tarjeta_id")))
                Query.Into("Pago_Total", New TValue(dr("Total")))
                Query.Into("Pago_Total_Moneda", New TValue(dr("Total_Moneda")))
                ' The amount, the amount in the payment currency and the exchange rate are stored
                ' side by side; no conversion between them is computed here.
                Query.Into("Pago_Total_Tipo_Cambio", New TValue(dr("Total_Tipo_Cambio")))
                Query.Into("Pago_Suc_Ref", New TValue(dr("Suc_Ref")))
                Query.Into("Pago_Caj_Ref", New TValue(dr("Caj_Ref")))
                Query.Into("Pago_Fac_Ref", New TValue(dr("Fac_Ref")))

                'Ejecutar el update, solo si hay campos por actualizar
                If Not Query.Execute Then
                    _MsgError = "Forma de pago " & Query.MSG_Error & " " & Query.SQL
                    Return False
                End If

            Next

            Return True

        Catch err As Exception
            _MsgError = "Formas de Pago " & err.Message
            Return False
        End Try
    End Function

    'Metodo para insertar las ENcuestas
    Protected Function Insertar_Encuesta_Factura() As Boolean
        Try
            Dim dr As DataRow
            Dim Idx As Integer = 0
            Dim Query As New TInsert(_Transaccion.Conexion)

            For Each dr In _Data.Tables("Encuesta").Rows
                Query.Clear()
                Idx += 1
                Query.Table = "Factura_Encuesta"
                'Llaves primarias
                Query.Into("Emp_id", New TValue(dr("Emp_id")))
                Query.Into("TipoDoc_id", New TValue(dr("TipoDoc_id")))
                Query.Into("Suc_id", New TValue(dr("Suc_id")))
                Query.Into("Caja_id", New TValue(dr("Caja_id")))
                Query.Into("Factura_id", New TValue(dr("Factura_id")))
                Query.Into("Pregunta_id", New TValue(dr("Pregunta_id")))

                Query.Into("Detalle_Fecha", New TValue(dr("Fecha")))
                Query.Into("Detalle_Pregunta", New TValue(dr("Pregunta")))
                Query.Into("Detalle_Respuesta", New TValue(dr("Respuesta")))

                'Ejecutar el update, solo si hay campos por actualizar
                If Not Query.Execute Then
                    ' As in the other methods, the first failed insert ends the loop, so later
                    ' answers are not written.
                    _MsgError = "Encuesta " & Query.MSG_Error & " " & Query.SQL
                    Return False
                End If
            Next

            Return True

        Catch err As Exception
            ' Exceptions, including the one raised when the Encuesta table is missing, are
            ' reported with the same prefix as insert failures.
            _MsgError = "Encuesta " & err.Message
            Return False
        End Try
    End Function

#End Region
End Class
