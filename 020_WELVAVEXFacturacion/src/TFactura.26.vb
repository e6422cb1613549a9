' Writes a sale into the database over the shared transaction connection: one `Factura_Encabezado`
' row from the first `Encabezado` row, one `Factura_Detalle` row per `Detalle` row, and a coupon
' status update for each numbered `FormaPago` row. Each method reads input rows from `_Data` and
' shared values from `_Cols`, builds `TInsert` or `TUpdate` queries on `_Transaccion.Conexion`,
' and stops at the first failed statement. Failures are not raised to the caller: the method
' returns False and leaves the reason in `_MsgError`, and statements already executed in the loop
' are not undone here.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.MENSAJES

Partial Public Class TFactura
    Inherits TManagerTable


#Region " Metodos Insercion de Datos "

    ''' <summary>
    ''' Sets each coupon named in `FormaPago` to state "AP" and records the redeeming branch and
    ''' user from `_Cols`. If `FormaPago` is absent the method changes nothing and still returns
    ''' True.
    ''' </summary>
    Private Function Actualizar_Estado_Cupones_Patrocinador() As Boolean
        Try
            ' A single update object is cleared and refilled for each coupon row, so no table,
            ' value or filter carries over from the previous coupon.
            Dim updQuery As New TUpdate(_Transaccion.Conexion)

            If _Data.Tables.Contains("FormaPago") Then
                Dim row As DataRow = Nothing


                For Each row In _Data.Tables("FormaPago").Rows
                    ' A DBNull `Numero` turns into an empty string through ToString, so rows with
                    ' no coupon number are skipped just like blank ones.
                    If Not String.IsNullOrEmpty(row("Numero").ToString()) Then
                        With updQuery
                            .Clear()
                            .Table = "Factura_Detalle_Promocion_Patrocinador_Cupon"

                            .SetValue("Promocion_Patrocinador_Cupon_Estado", New TValue("AP"))
                            .SetValue("Suc_Id_Redencion", New TValue(_Cols.Suc_Id))
                            .SetValue("Usuario_Id_Actualizacion", New TValue(_Cols.Usuario_Id))
                            ' The update time is given as a field expression instead of a
                            ' `TValue`, so the database evaluates `GetDate()` itself and does not
                            ' receive a client-side time.
                            .SetValue("Promocion_Patrocinador_Cupon_Fecha_Actualizacion", New TField("", "GetDate()"))

                            ' The filter is on the coupon number alone, so every row carrying that
                            ' number in `Factura_Detalle_Promocion_Patrocinador_Cupon` is updated,
                            ' whichever invoice it belongs to.
                            .Where(New TField("Promocion_Patrocinador_Cupon_Numero"), OperadoresFiltros.igual, New TValue(row("Numero").ToString()))
                            ' Throwing sends every failure through the single Catch, and the loop
                            ' stops at the first coupon that fails.
                            If (Not updQuery.Execute()) Then
                                Throw New Exception(updQuery.MSG_Error)
                            End If
                        End With
                    End If

                Next

            End If

            Return True
        Catch ex As Exception
            ' The method name is added to the front of the message so the caller can see which
            ' step failed.
            _MsgError = "Actualizar_Estado_Cupones_Patrocinador: " + ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the header insert column by column from `Encabezado`, but takes the invoice date from
    ''' `_Cols.Fecha` and not from the row. A missing table, an empty table or a missing required
    ''' column raises an exception, which ends up as False with an "Encabezado " message.
    ''' </summary>
    Protected Function Insertar_Encabezado_Factura() As Boolean
        Try
            Dim InsQuery As New TInsert(_Transaccion.Conexion)
            ' Only the first row is read, and any later rows in `Encabezado` are ignored.
            Dim row As DataRow = _Data.Tables("Encabezado").Rows(0)
            ' `_Cols.Factura_Id` is set before the insert runs, so it keeps this value even when
            ' the insert later fails.
            _Cols.Factura_Id = row.Item("Factura_Id")
            With InsQuery
                .Table = "Factura_Encabezado"
                .Into("Emp_Id", New TValue(row.Item("Emp_Id")))
                .Into("TipoDoc_id", New TValue(row.Item("TipoDoc_id")))
                .Into("Suc_Id", New TValue(row.Item("Suc_Id")))
                .Into("Caja_Id", New TValue(row.Item("Caja_Id")))
                .Into("Factura_Id", New TValue(row.Item("Factura_Id")))
                .Into("Tipo_Id", New TValue(row.Item("Tipo_Id")))
                .Into("SubDoc_id", New TValue(row.Item("SubDoc_id")))
                .Into("Bodega_Id", New TValue(row.Item("Bodega_Id")))
                .Into("Cliente_Id", New TValue(row.Item("Cliente_Id")))
                .Into("Afiliado_Id", New TValue(row.Item("Afiliado_Id")))
                .Into("Operacion_id", New TValue(row.Item("Operacion_id")))
                .Into("Cierre_id", New TValue(row.Item("Cierre_id")))
                .Into("Usuario_Id", New TValue(row.Item("Usuario_Id")))
                .Into("Vendedor_Id", New TValue(row.Item("Vendedor_Id")))
                .Into("Factura_Fecha", New TValue(_Cols.Fecha))
                .Into("Factura_Articulos", New TValue(row.Item("Articulos")))
                .Into("Factura_Cliente", New TValue(row.Item("Cliente")))
                .Into("Factura_Puntos", New TValue(row.Item("Puntos")))
                .Into("Factura_Costo", New TValue(row.Item("Costo")))
                .Into("Factura_Costo_Dolar", New TValue(row.Item("Costo_Dolar")))
                .Into("Factura_Exento", New TValue(row.Item("Exento")))
                .Into("Factura_Exento_Bruto", New TValue(row.Item("Exento_Bruto")))
                .Into("Factura_Gravado", New TValue(row.Item("Gravado")))
                .Into("Factura_Gravado_Bruto", New TValue(row.Item("Gravado_Bruto")))
                .Into("Factura_Subtotal", New TValue(row.Item("Subtotal")))
                .Into("Factura_Servicios", New TValue(row.Item("Servicios")))

                ' These columns are optional in the input table. If the column is missing,
                ' `row.Item` throws, the empty Catch swallows the error, and the database column
                ' is left out of the insert.
                Try
                    .Into("Factura_Costo_Bonificacion", New TValue(row.Item("Costo_Bonificacion")))
                Catch ex As Exception

                End Try

                .Into("Factura_Descuento", New TValue(row.Item("Descuento")))

                ' The two columns share one Try. If `Descuento_Gravado` exists but
                ' `Descuento_Exento` does not, the first is kept and only the second is skipped.
                Try
                    .Into("Factura_Descuento_Gravado", New TValue(row.Item("Descuento_Gravado")))
                    .Into("Factura_Descuento_Exento", New TValue(row.Item("Descuento_Exento")))
                Catch ex As Exception

                End Try

                .Into("Factura_Impuesto", New TValue(row.Item("Impuesto")))
                .Into("Factura_Total_Sin_Redondeo", New TValue(row.Item("Total_Sin_Redondeo")))
                .Into("Factura_Total", New TValue(row.Item("Total")))
                .Into("Factura_Saldo", New TValue(row.Item("Saldo")))
                .Into("Factura_Porc_Desc_Global", New TValue(row.Item("Porcentaje_Descuento_Global")))
                .Into("MonederoTarj_id", New TValue(row.Item("MonederoTarj_id")))
                .Into("Factura_OnLine", New TValue(row.Item("OnLine")))
                .Into("Factura_FP_Efectivo", New TValue(row.Item("FP_Efectivo")))
                .Into("Factura_FP_Tarjeta", New TValue(row.Item("FP_Tarjeta")))
                .Into("Factura_FP_Cheque", New TValue(row.Item("FP_Cheque")))
                .Into("Factura_FP_Monedero", New TValue(row.Item("FP_Monedero")))
                .Into("Factura_FP_CoPago", New TValue(row.Item("FP_CoPago")))
                .Into("Factura_FP_NotaCredito", New TValue(row.Item("FP_NotaCredito")))
                .Into("Factura_FP_Cupon", New TValue(row.Item("FP_Cupon")))
                .Into("Factura_FP_Puntos", New TValue(row.Item("FP_Puntos")))
                .Into("Factura_FP_Apartado", New TValue(row.Item("FP_Apartado")))
                .Into("Factura_Cedi", New TValue(row.Item("Factura_Cedi")))
                .Into("PreFactura_id", New TValue(row.Item("PreFactura_id")))
                ' When the header has no wallet id, 0 is stored whatever `AcumMonedero` holds. For
                ' example, id "" with `AcumMonedero` 12.5 stores 0.
                If row.Item("MonederoTarj_id") <> "" Then
                    .Into("Factura_AcumMonedero", New TValue(row.Item("AcumMonedero")))
                Else
                    .Into("Factura_AcumMonedero", New TValue(0))
                End If
                ' The notes are optional in the same way, and a missing `Nota_Pie` drops only that
                ' column.
                Try
                    .Into("Factura_Nota_Encabezado", New TValue(row.Item("Nota_Encabezado")))
                    .Into("Factura_Nota_Pie", New TValue(row.Item("Nota_Pie")))
                Catch ex As Exception
                End Try

                ' On failure the generated SQL text is added to the message so the statement that
                ' was rejected can be seen.
                If (Not .Execute()) Then
                    _MsgError = "Encabezado " & .MSG_Error & .SQL
                    Return False
                End If
                Return True
            End With
        Catch ex As Exception
            _MsgError = "Encabezado " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For each `Detalle` row, inserts the invoice line, queues an inventory movement through
    ''' `TColaInventario` and, when `_AplicaComprometidoCEDI` is set, also queues a committed-stock
    ''' row. The first failure ends the loop, and lines already written stay written on the
    ''' connection.
    ''' </summary>
    Protected Function Insertar_Detalle_Factura() As Boolean
        Try
            Dim row As DataRow
            Dim Detalle_Id As Integer = 0
            Dim InsQuery As New TInsert(_Transaccion.Conexion)

            Dim updQuery As New TUpdate(_Transaccion.Conexion)
            Dim Historial As New TColaInventario(_Transaccion.Conexion)
            ' The loop follows DataTable order, and that order decides the line numbers.
            For Each row In _Data.Tables("Detalle").Rows
                With InsQuery
                    .Clear()
                End With

                ' Line ids are made here and not read from the row. Three detail rows are numbered
                ' 1, 2 and 3 in table order, whatever ids they carried before.
                Detalle_Id = Detalle_Id + 1
                With InsQuery
                    .Table = "Factura_Detalle"
                    .Into("Emp_Id", New TValue(row.Item("Emp_Id")))
                    .Into("TipoDoc_id", New TValue(row.Item("TipoDoc_id")))
                    .Into("Suc_Id", New TValue(row.Item("Suc_Id")))
                    .Into("Caja_Id", New TValue(row.Item("Caja_Id")))
                    .Into("Factura_Id", New TValue(row.Item("Factura_Id")))

                    .Into("Detalle_Id", New TValue(Detalle_Id))
                    .Into("Articulo_Id", New TValue(row.Item("Articulo_Id")))
                    .Into("Bodega_Id", New TValue(row.Item("Bodega_Id")))
                    .Into("Detalle_Fecha", New TValue(row.Item("Fecha")))
                    .Into("Detalle_Cantidad", New TValue(row.Item("Cantidad")))
                    .Into("Detalle_Saldo", New TValue(row.Item("Saldo")))
                    .Into("Detalle_Costo_Unitario", New TValue(row.Item("Costo_Unitario")))
                    .Into("Detalle_Precio_Unitario", New TValue(row.Item("Precio_Unitario")))
                    .Into("Detalle_Descuento_Monto", New TValue(row.Item("Descuento_Monto")))
                    .Into("Detalle_Descuento_Porc", New TValue(row.Item("Descuento_Porc")))
                    .Into("Detalle_Impuesto_Monto", New TValue(row.Item("Impuesto_Monto")))
                    .Into("Detalle_Impuesto_Porc", New TValue(row.Item("Impuesto_Porc")))
                    .Into("Detalle_Gasto_Monto", New TValue(row.Item("Gasto_Monto")))
                    .Into("Detalle_Puntaje", New TValue(row.Item("Puntaje")))
                    .Into("Detalle_Total", New TValue(row.Item("Total")))
                    .Into("Detalle_Regalo", New TValue(row.Item("Regalo")))
                    .Into("Detalle_Costo_Unitario_Dolar", New TValue(row.Item("Costo_Unitario_Dolar")))
                    .Into("Detalle_Tipo_Cambio", New TValue(row.Item("Tipo_Cambio")))
                    Try
                        ' Optional like the header extras: if the column is missing, the field is
                        ' simply not inserted.
                        .Into("Detalle_Porc_Precio_Sug", New TValue(row.Item("Porc_Precio_Sug")))
                    Catch ex As Exception

                    End Try

                    Try
                        .Into("Detalle_Factor_Unidades", New TValue(row.Item("Factor_Unidades")))
                    Catch ex As Exception

                    End Try

                    .Into("Detalle_Tiene_Serie", New TValue(row.Item("Tiene_Serie")))
                    ' The wallet test reads the shared `_Cols.MonederoTarj_id` and not a column of
                    ' the detail row, so every line of one invoice takes the same branch.
                    If _Cols.MonederoTarj_id <> "" Then
                        .Into("Detalle_AcumMonedero", New TValue(row.Item("AcumMonedero")))
                        .Into("Detalle_PorcMonedero", New TValue(row.Item("PorcMonedero")))
                    Else
                        .Into("Detalle_AcumMonedero", New TValue(0))
                        .Into("Detalle_PorcMonedero", New TValue(0))
                    End If
                    If (Not .Execute()) Then
                        _MsgError = "Detalle " & .MSG_Error & " " & .SQL
                        Return False
                    End If
                    ' The same queue object serves every line, so its columns are reset before
                    ' they are filled.
                    Historial.Col.Initialize()
                    Historial.Col.Emp_id = row.Item("Emp_Id")
                    Historial.Col.Suc_id = row.Item("Suc_Id")
                    Historial.Col.Bodega_id = row.Item("Bodega_Id")
                    Historial.Col.Articulo_id = row.Item("Articulo_Id")
                    Historial.Col.Operacion = TTipo_Operacion.kEntrada
                    ' The sale is queued as an entry with a negated quantity. Selling 5 units
                    ' records an entry of -5.
                    Historial.Col.Cantidad = row.Item("Cantidad") * -1
                    Historial.Col.Documento_Tipo = TipoFactura
                    Historial.Col.Documento_id = row.Item("Factura_Id")
                    Historial.Insert()

                    If _AplicaComprometidoCEDI Then
                        .Clear()
                        .Table = "Inv_Cola_Comprometido"
                        .Into("Emp_id", New TValue(row.Item("Emp_Id")))
                        .Into("Suc_id", New TValue(row.Item("Suc_Id")))
                        .Into("bodega_id", New TValue(row.Item("Bodega_Id")))
                        .Into("Articulo_id", New TValue(row.Item("Articulo_id")))
                        ' Here the queue time comes from the client clock through `Now`, unlike
                        ' the server `GetDate()` used for coupons.
                        .Into("Cola_Fecha", New TValue(Now))
                        .Into("Cola_Cantidad", New TValue(row.Item("Cantidad") * -1))
                        .Into("Documento_tipo", New TValue(TipoFactura))
                        .Into("Documento_id", New TValue(row.Item("Factura_Id")))
                        If (Not .Execute()) Then
                            ' The message is wrapped again by the outer Catch, so the caller sees,
                            ' for example, "Detalle Comprometido <error> <sql>".
                            Throw New Exception("Comprometido " + .MSG_Error + " " + .SQL)
                        End If
                    End If

                End With
            Next
            Return True
        Catch ex As Exception
            ' Any exception from the loop, including a missing column in a detail row, becomes
            ' False with the "Detalle " prefix.
            _MsgError = "Detalle " & ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
