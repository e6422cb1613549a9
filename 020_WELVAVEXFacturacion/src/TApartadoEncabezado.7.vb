' Copies the child rows held in the DataSet _Data into the Apartado_Detalle family of tables, with
' one protected Boolean function per section: detail lines, discounts, series, observations,
' promotions and taxes. Each function walks its DataTable and reuses one TInsert bound to the
' connection of _Transaccion. It maps each row's columns onto the target table's columns and runs
' the insert. The functions share _Data, _Transaccion and _Cols with the rest of the partial
' class. They report failure only by returning False with a text in _MsgError, stopping at the
' first row that fails, and they do not remove rows already written before that failure.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos

Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Inventario
Imports WELVAVEX.Parametro
Imports WELVAVEX.Seguridad

Partial Public Class TApartadoEncabezado
    Inherits TManagerTable

#Region "Inserta"
    ''' <summary>
    ''' Writes each row of the Detalle table as one Apartado_Detalle line. An empty table writes
    ''' nothing and returns True. A missing table makes Tables("Detalle") return Nothing, so reading
    ''' Rows throws and the Catch turns that into False.
    ''' </summary>
    Protected Function Insertar_Detalle() As Boolean
        Try


            Dim Row As DataRow
            Dim Part As Integer = 0

            Dim Insert As New TInsert(_Transaccion.Conexion)
            Dim Kardex As New WELVAVEX.Inventario.TMovimiento(Me._Transaccion.Conexion, True)

            ' Part counts rows over the whole table, so three detail rows get Detalle_Id 1, 2 and
            ' 3 in row order, whatever articles they hold.
            For Each Row In Me._Data.Tables("Detalle").Rows

                ' The same TInsert is reused for every row, so Clear is needed to drop the
                ' previous row's columns before the new ones are added.
                Insert.Clear()

                Part = Part + 1
                Insert.Table = "Apartado_Detalle"
                Insert.Into("Emp_Id", New TValue(Row("Emp_Id")))
                Insert.Into("TipoDoc_id", New TValue(Row("TipoDoc_id")))
                Insert.Into("Suc_Id", New TValue(Row("Suc_Id")))
                Insert.Into("Caja_Id", New TValue(Row("Caja_Id")))
                Insert.Into("Factura_Id", New TValue(Row("Factura_Id")))
                Insert.Into("Detalle_Id", New TValue(Part))
                Insert.Into("Articulo_Id", New TValue(Row("Articulo_Id")))
                Insert.Into("Bodega_Id", New TValue(Row("Bodega_Id")))
                ' Every line gets the single date in _Cols.Fecha rather than a date taken from its
                ' own row.
                Insert.Into("Detalle_Fecha", New TValue(_Cols.Fecha))
                ' The DataTable's column names differ from the table's, for example Cantidad goes
                ' to Detalle_Cantidad, so renaming a DataTable column must be matched here.
                Insert.Into("Detalle_Cantidad", New TValue(Row("Cantidad")))
                Insert.Into("Detalle_Articulo_Nombre", New TValue(Row("Articulo_Nombre")))
                Insert.Into("Detalle_Costo_Unitario", New TValue(Row("Costo_Unitario")))
                Insert.Into("Detalle_Precio_Unitario", New TValue(Row("Precio_Unitario")))
                Insert.Into("Detalle_Descuento_Monto", New TValue(Row("Descuento_Monto")))
                Insert.Into("Detalle_Descuento_Porc", New TValue(Row("Descuento_Porc")))
                Insert.Into("Detalle_Impuesto_Monto", New TValue(Row("Impuesto_Monto")))
                Insert.Into("Detalle_Impuesto_Porc", New TValue(Row("Impuesto_Porc")))
                Insert.Into("Detalle_Gasto_Monto", New TValue(Row("Gasto_Monto")))
                Insert.Into("Detalle_Puntaje", New TValue(Row("Puntaje")))
                Insert.Into("Detalle_Total", New TValue(Row("Total")))
                Insert.Into("Detalle_AcumMonedero", New TValue(Row("AcumMonedero")))
                Insert.Into("Detalle_PorcMonedero", New TValue(Row("PorcMonedero")))
                Insert.Into("Detalle_Regalo", New TValue(Row("Regalo")))
                Insert.Into("Detalle_Costo_Unitario_Dolar", New TValue(Row("Costo_Unitario_Dolar")))
                Insert.Into("Detalle_Tipo_Cambio", New TValue(Row("Tipo_Cambio")))
                Insert.Into("Detalle_Tiene_Serie", New TValue(Row("Tiene_Serie")))
                Insert.Into("Detalle_Unidad_Simbolo", New TValue(Row("Unidad_Simbolo")))
                Insert.Into("Detalle_Peso_Total", New TValue(Row("Peso_Total")))
                Insert.Into("Detalle_Precio_Original", New TValue(Row("Precio_Original")))

                ' The first failing row ends the loop. The message joins the section name, the
                ' insert's error and its SQL text, so the failed statement can be seen. Rows
                ' inserted before it stay.
                If Insert.Execute = False Then
                    Me._MsgError = "Detalle " + Insert.MSG_Error + " " + Insert.SQL
                    Insertar_Detalle = False
                    Exit Function
                End If

            Next

            ' Assigning to the function name sets the return value, reached only when every row
            ' was inserted.
            Insertar_Detalle = True

        Catch ex As Exception
            ' Exceptions end up here with the exception text and no SQL, for example when a row
            ' lacks one of the named columns.
            Me._MsgError = "Detalle " + ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Applies the same pattern to the Descuento table, writing into Apartado_Detalle_Descuento.
    ''' This table is required just like Detalle. Detalle_Id here is the discount row's position in
    ''' its own table, and the article is carried by Articulo_Id.
    ''' </summary>
    Protected Function Insertar_Detalle_Descuento() As Boolean
        Try


            Dim Row As DataRow
            Dim Part As Integer = 0

            Dim Insert As New TInsert(_Transaccion.Conexion)

            For Each Row In Me._Data.Tables("Descuento").Rows

                Insert.Clear()

                Part = Part + 1
                Insert.Table = "Apartado_Detalle_Descuento"
                Insert.Into("Emp_Id", New TValue(Row("Emp_Id")))
                Insert.Into("TipoDoc_id", New TValue(Row("TipoDoc_id")))
                Insert.Into("Suc_Id", New TValue(Row("Suc_Id")))
                Insert.Into("Caja_Id", New TValue(Row("Caja_Id")))
                Insert.Into("Factura_Id", New TValue(Row("Factura_Id")))
                Insert.Into("Detalle_Id", New TValue(Part))
                Insert.Into("Articulo_Id", New TValue(Row("Articulo_Id")))
                Insert.Into("Descuento_Id", New TValue(Row("Descuento_Id")))
                ' The row's Nombre, Monto and Porcentaje columns become the Descuento_ prefixed
                ' columns of the table.
                Insert.Into("Descuento_Nombre", New TValue(Row("Nombre")))
                Insert.Into("Descuento_Monto", New TValue(Row("Monto")))
                Insert.Into("Descuento_Porcentaje", New TValue(Row("Porcentaje")))


                If Insert.Execute = False Then
                    Me._MsgError = "Descuentos " + Insert.MSG_Error + " " + Insert.SQL
                    Insertar_Detalle_Descuento = False
                    Exit Function
                End If

            Next

            Insertar_Detalle_Descuento = True

        Catch ex As Exception
            Me._MsgError = "Descuento " + ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Unlike the detail, discount, promotion and tax functions, this one treats an absent Serie
    ''' table as nothing to write and returns True.
    ''' </summary>
    Protected Function Insertar_Detalle_Serie() As Boolean
        Try

            If Me._Data.Tables.Contains("Serie") = True Then

                Dim Row As DataRow
                Dim Part As Integer = 0

                Dim Insert As New TInsert(_Transaccion.Conexion)

                For Each Row In Me._Data.Tables("Serie").Rows

                    Insert.Clear()

                    Part = Part + 1
                    Insert.Table = "Apartado_Detalle_Serie"
                    Insert.Into("Emp_id", New TValue(Row("Emp_Id")))
                    Insert.Into("TipoDoc_id", New TValue(Row("TipoDoc_id")))
                    Insert.Into("Suc_id", New TValue(Row("Suc_Id")))
                    Insert.Into("Caja_id", New TValue(Row("Caja_Id")))
                    Insert.Into("Factura_id", New TValue(Row("Factura_Id")))
                    Insert.Into("Articulo_id", New TValue(Row("Articulo_id")))
                    ' Detalle_ID counts serial rows only, so two serials of one article and one
                    ' serial of another get 1, 2 and 3.
                    Insert.Into("Detalle_ID", New TValue(Part))
                    Insert.Into("Detalle_Serie", New TValue(Row("Serie")))
                    ' Fecha, Devuelto and Fecha_Dev come from the serial row itself, unlike the
                    ' detail lines, which all take _Cols.Fecha.
                    Insert.Into("Detalle_Fecha", New TValue(Row("Fecha")))
                    Insert.Into("Detalle_Devuelto", New TValue(Row("Devuelto")))
                    Insert.Into("Detalle_Fecha_Dev", New TValue(Row("Fecha_Dev")))
                    Insert.Into("Detalle_DiasGarantia", New TValue(Row("DiasGarantia")))

                    If Insert.Execute = False Then
                        Me._MsgError = "Series " + Insert.MSG_Error + " " + Insert.SQL
                        Insertar_Detalle_Serie = False
                        Exit Function
                    End If

                Next

            End If

            Insertar_Detalle_Serie = True

        Catch ex As Exception
            Me._MsgError = "Series " + ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' An absent Observaciones table is optional here, just as the Serie table is, and returns
    ''' True. There is no running counter: Observ_Id is taken from the row, so the DataTable alone
    ''' decides the ids written.
    ''' </summary>
    Protected Function Insertar_Observaciones() As Boolean
        Try

            If Me._Data.Tables.Contains("Observaciones") = True Then
                Dim Row As DataRow
                Dim Insert As New TInsert(_Transaccion.Conexion)

                For Each Row In Me._Data.Tables("Observaciones").Rows

                    Insert.Clear()
                    Insert.Table = "Apartado_Detalle_Observacion"
                    Insert.Into("Emp_Id", New TValue(Row("Emp_Id")))
                    Insert.Into("TipoDoc_Id", New TValue(Row("TipoDoc_Id")))
                    Insert.Into("Suc_Id", New TValue(Row("Suc_Id")))
                    Insert.Into("Caja_Id", New TValue(Row("Caja_Id")))
                    Insert.Into("Factura_Id", New TValue(Row("Factura_Id")))
                    Insert.Into("Observ_Id", New TValue(Row("Observ_Id")))
                    Insert.Into("FacObs_Valor", New TValue(Row("FacObs_Valor")))
                    Insert.Into("FacObs_Fec_Actualizacion", New TValue(Row("FacObs_Fec_Actualizacion")))
                    Insert.Into("GrupoObs_Id", New TValue(Row("GrupoObs_Id")))
                    Insert.Into("Observ_Custom_Id", New TValue(Row("Observ_Custom_Id")))
                    Insert.Into("FacObs_Nombre", New TValue(Row("FacObs_Nombre")))

                    If Insert.Execute = False Then
                        Me._MsgError = "Observaciones " + Insert.MSG_Error + " " + Insert.SQL
                        Insertar_Observaciones = False
                        Exit Function
                    End If

                Next

            End If

            Insertar_Observaciones = True

        Catch ex As Exception
            Me._MsgError = "Observaciones " + ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes the Promocion table, which is required, into Apartado_Detalle_Promocion. Tipo, Nombre
    ''' and Precio map to the Promocion_ columns, and Detalle_Id is a running count over promotion
    ''' rows.
    ''' </summary>
    Protected Function Insertar_Detalle_Promocion() As Boolean
        Try


            Dim Row As DataRow
            Dim Part As Integer = 0

            Dim Insert As New TInsert(_Transaccion.Conexion)

            For Each Row In Me._Data.Tables("Promocion").Rows

                Insert.Clear()

                Part = Part + 1
                Insert.Table = "Apartado_Detalle_Promocion"
                Insert.Into("Emp_Id", New TValue(Row("Emp_Id")))
                Insert.Into("TipoDoc_id", New TValue(Row("TipoDoc_id")))
                Insert.Into("Suc_Id", New TValue(Row("Suc_Id")))
                Insert.Into("Caja_Id", New TValue(Row("Caja_Id")))
                Insert.Into("Factura_Id", New TValue(Row("Factura_Id")))
                Insert.Into("Detalle_Id", New TValue(Part))
                Insert.Into("Articulo_Id", New TValue(Row("Articulo_Id")))
                Insert.Into("Promocion_Tipo", New TValue(Row("Tipo")))
                Insert.Into("Promocion_Id", New TValue(Row("Promocion_Id")))
                Insert.Into("Promocion_Nombre", New TValue(Row("Nombre")))
                Insert.Into("Promocion_Precio", New TValue(Row("Precio")))


                If Insert.Execute = False Then
                    Me._MsgError = "Promociones " + Insert.MSG_Error + " " + Insert.SQL
                    Insertar_Detalle_Promocion = False
                    Exit Function
                End If

            Next

            Insertar_Detalle_Promocion = True

        Catch ex As Exception
            Me._MsgError = "Promocion " + ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes the Impuestos table, which is required, into Apartado_Detalle_Impuestos. Detalle_Id
    ''' is again a running count over tax rows, and the row's Porc goes to Impuesto_Porc.
    ''' </summary>
    Protected Function Insertar_Detalle_Impuestos() As Boolean
        Try


            Dim Row As DataRow
            Dim Part As Integer = 0

            Dim Insert As New TInsert(_Transaccion.Conexion)

            For Each Row In Me._Data.Tables("Impuestos").Rows

                Insert.Clear()

                Part = Part + 1
                Insert.Table = "Apartado_Detalle_Impuestos"
                Insert.Into("Emp_Id", New TValue(Row("Emp_Id")))
                Insert.Into("TipoDoc_id", New TValue(Row("TipoDoc_id")))
                Insert.Into("Suc_Id", New TValue(Row("Suc_Id")))
                Insert.Into("Caja_Id", New TValue(Row("Caja_Id")))
                Insert.Into("Factura_Id", New TValue(Row("Factura_Id")))
                Insert.Into("Detalle_Id", New TValue(Part))
                Insert.Into("Articulo_Id", New TValue(Row("Articulo_Id")))
                Insert.Into("Impuesto_Id", New TValue(Row("Impuesto_Id")))
                Insert.Into("Impuesto_Porc", New TValue(Row("Porc")))
                ' Cant and Precio are optional: if the row has no such column, the exception is
                ' swallowed and the row is inserted without them. Cant is added first, so a row
                ' that has Cant but no Precio still writes Impuesto_Cant.
                Try
                    Insert.Into("Impuesto_Cant", New TValue(Row("Cant")))
                    Insert.Into("Impuesto_Precio", New TValue(Row("Precio")))
                Catch ex As Exception

                End Try


                ' Only the two optional columns are tolerated. A failed execution still stops the
                ' loop and reports the SQL text in the same way as the other sections.
                If Insert.Execute = False Then
                    Me._MsgError = "Impuestos " + Insert.MSG_Error + " " + Insert.SQL
                    Insertar_Detalle_Impuestos = False
                    Exit Function
                End If

            Next

            Insertar_Detalle_Impuestos = True

        Catch ex As Exception
            ' This catch covers a missing Impuestos table or a missing required column; the
            ' lowercase prefix distinguishes it from the failed-execution message above.
            Me._MsgError = "impuestos " + ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
