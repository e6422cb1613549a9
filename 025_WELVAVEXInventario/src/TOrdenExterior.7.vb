' Writes one external order to the database inside the current transaction connection, reading
' from the DataSet held in _Data. It handles the header, per-item taxes, per-item discounts and
' detail lines, with one method for each. Insertar_Encabezado must run first, because it fills
' _Cols.Emp_Id, _Cols.Suc_Id and the new _Cols.Orden_Id, and the other three methods key every
' child row on those values. Each method returns False at the first failed insert or exception,
' after passing the message to Save_Msg and storing it in _MsgError. Rows already written are not
' undone here.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Seguridad

Partial Public Class TOrdenExterior
    Inherits TManagerTable

    ''' <summary>
    ''' Inserts the single header row, taken from the first row of the "Encabezado" table, and
    ''' assigns the order identity that the child inserts reuse.
    ''' </summary>
    Private Overloads Function Insertar_Encabezado() As Boolean
        Try
            Dim lcTabla_Moneda As New TMonedaCambio(_Transaccion.Conexion)
            Dim lComando As New TInsert(_Transaccion.Conexion)
            Dim lFila As DataRow = _Data.Tables("Encabezado").Rows(0)

            ' These company and branch ids are kept in _Cols so that the tax, discount and detail
            ' inserts can use them without reading the header row again.
            _Cols.Emp_Id = CType(lFila("Emp_Id"), Integer)
            _Cols.Suc_Id = CType(lFila("Suc_Id"), Integer)

            ' A fresh identity is taken for every call, so calling this twice would create two
            ' separate orders.
            _Cols.Orden_Id = CType(GetNext_Identity(), Integer)

            ' The exchange rate is loaded before the insert is built, because the dollar cost
            ' below reads _Moneda_Tipo_Cambio.Col.Monto. On failure nothing is inserted.
            If Not Cargar_Moneda() Then
                Return False
            End If

            With lComando
                .Table = "Orden_Exterior_Encabezado"
                .Into("Emp_Id", New TValue(lFila("Emp_Id")))
                .Into("Suc_Id", New TValue(lFila("Suc_Id")))
                .Into("Orden_Id", New TValue(_Cols.Orden_Id))
                .Into("Aduana_Id", New TValue(lFila("Aduana_Id")))
                .Into("Bodega_Id", New TValue(lFila("Bodega_Id")))
                .Into("Incoterm_Id", New TValue(lFila("Incoterm_Id")))
                .Into("Moneda_Id", New TValue(lFila("Moneda_Id")))
                .Into("Pais_Id", New TValue(lFila("Pais_Id")))
                .Into("Prov_Id", New TValue(lFila("Prov_Id")))
                .Into("Transporte_Id", New TValue(lFila("Transporte_Id")))
                .Into("Orden_Fecha_Entrega", New TValue(lFila("Fecha_Entrega")))
                .Into("Orden_Fecha_Confirmacion", New TValue(lFila("Fecha_Confirmacion")))
                .Into("Orden_Fecha_Embarque", New TValue(lFila("Fecha_Embarque")))
                .Into("Orden_Fecha_Arribo", New TValue(lFila("Fecha_Arribo")))
                .Into("Orden_Tipo_Transito", New TValue(lFila("Tipo_Transito")))
                .Into("Orden_Comentario", New TValue(lFila("Comentario")))
                .Into("Orden_Costo_Bruto", New TValue(lFila("Costo_Bruto")))
                .Into("Orden_Costo_Neto", New TValue(lFila("Costo_Neto")))
                .Into("Orden_Descuento", New TValue(lFila("Descuento")))
                .Into("Orden_ProntoPago", New TValue(lFila("ProntoPago")))
                .Into("Orden_Descuento_Global", New TValue(lFila("Descuento_Global")))
                .Into("Orden_Impuesto", New TValue(lFila("Impuesto")))
                .Into("Orden_Estado", New TValue(lFila("Estado")))
                .Into("Orden_Fecha_Crea", New TValue(lFila("Fecha_Crea")))
                .Into("Orden_Usuario_Crea", New TValue(lFila("Usuario_Crea")))
                .Into("Orden_Fecha_Aplica", New TValue(lFila("Fecha_Aplica")))
                .Into("Orden_Usuario_Aplica", New TValue(lFila("Usuario_Aplica")))
                .Into("Orden_Fecha_Anula", New TValue(lFila("Fecha_Anula")))
                .Into("Orden_Usuario_Anula", New TValue(lFila("Usuario_Anula")))
                .Into("Orden_Consignacion", New TValue(lFila("Consignacion")))
                .Into("Orden_Fecha_Fiscal", New TValue(lFila("Fecha_Fiscal")))
                .Into("Orden_Usuario_Fiscal", New TValue(lFila("Usuario_Fiscal")))
                ' Passes the company id, the local and dollar currency codes, the loaded rate and
                ' the header's Costo_Neto to Aplica_Cambio, and stores the result as the dollar
                ' net cost.
                .Into("Orden_Costo_Neto_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1, _Moneda_Tipo_Cambio.Col.Monto, lFila("Costo_Neto"))))
                .Into("Orden_Cubicaje_Total", New TValue(lFila("Orden_Cubicaje_Total")))
                .Into("Orden_Cubicaje_Unidad", New TValue(lFila("Orden_Cubicaje_Unidad")))
                ' On success the result is set by assigning to the function name. On failure the
                ' command's own error text is kept and the method returns.
                If .Execute() = True Then
                    Insertar_Encabezado = True
                Else
                    Save_Msg(Me, lComando.MSG_Error, "Insertar_Encabezado")
                    _MsgError = lComando.MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            ' Any exception, including a missing column in the header row, is turned into a False
            ' return with its message saved.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one tax row per row of the optional "Impuestos" table, all under the current order.
    ''' </summary>
    Private Overloads Function Insertar_Impuestos() As Boolean
        Dim lFila As DataRow

        Try

            Dim lId As Long

            Dim lComando As New TInsert(_Transaccion.Conexion)

            ' With no "Impuestos" table the method succeeds without writing anything.
            If _Data.Tables.Contains("Impuestos") = True Then
                ' Detalle_Id here is a local counter that starts at 1 on each call. Three tax rows
                ' get the ids 1, 2 and 3, whatever detail lines they belong to.
                lId = 1

                For Each lFila In _Data.Tables("Impuestos").Rows

                    With lComando

                        .Table = "orden_Exterior_detalle_Imp"
                        .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                        .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                        .Into("Orden_Id", New TValue(_Cols.Orden_Id))
                        .Into("Detalle_Id", New TValue(lId))
                        .Into("Articulo_Id", New TValue(lFila("Articulo_Id")))
                        .Into("Impuesto_Id", New TValue(lFila("Id")))
                        .Into("Detalle_CostoConDesc", New TValue(lFila("Detalle_CostoConDesc")))
                        .Into("Detalle_Impuesto_Porc", New TValue(lFila("Detalle_Impuesto_Porc")))
                        .Into("Detalle_Impuesto_Monto", New TValue(lFila("Detalle_Impuesto_Monto")))

                        If .Execute() = True Then
                            ' The same TInsert is reused for every row, so its columns are cleared
                            ' after each successful execute, before the next row adds its own.
                            .Clear()
                        Else
                            Save_Msg(Me, lComando.MSG_Error, "Insertar_Impuestos")
                            _MsgError = lComando.MSG_Error
                            Return False
                        End If

                    End With

                    ' The counter only advances after a successful insert. A failure has already
                    ' returned by this point.
                    lId += 1

                Next

            End If

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts discount rows from the optional "Descuentos" table, skipping any row whose
    ''' percentage is zero.
    ''' </summary>
    Private Overloads Function Insertar_Descuentos() As Boolean
        Dim lFila As DataRow

        Try

            Dim lComando As New TInsert(_Transaccion.Conexion)

            If _Data.Tables.Contains("Descuentos") = True Then

                For Each lFila In _Data.Tables("Descuentos").Rows

                    ' A row with Detalle_Porcentaje 0 writes nothing, even if Detalle_Monto is
                    ' non-zero. A row with 5 is inserted.
                    If lFila("Detalle_Porcentaje") <> 0 Then
                        With lComando

                            .Table = "orden_exterior_detalle_Desc"
                            .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                            .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                            .Into("Orden_Id", New TValue(_Cols.Orden_Id))
                            ' Unlike the tax rows, Detalle_Id comes from the input row, so the
                            ' caller decides which detail line each discount is tied to.
                            .Into("Detalle_Id", New TValue(lFila("Detalle_Id")))
                            .Into("Articulo_Id", New TValue(lFila("Articulo_Id")))
                            .Into("DefDesc_Id", New TValue(lFila("Id")))
                            .Into("Detalle_Porcentaje", New TValue(lFila("Detalle_Porcentaje")))
                            .Into("Detalle_Monto", New TValue(lFila("Detalle_Monto")))

                            If .Execute() = True Then
                                .Clear()
                            Else
                                Save_Msg(Me, lComando.MSG_Error, "Insertar_Detalle")
                                _MsgError = lComando.MSG_Error
                                Return False
                            End If

                        End With

                    End If

                Next

            End If

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts every row of the "Detalle" table as an order line and, when pCambiar_Transito is
    ''' True, may adjust transit quantities for each line after it is inserted.
    ''' </summary>
    Private Overloads Function Insertar_Detalle(ByVal pCambiar_Transito As Boolean) As Boolean
        Dim lFila As DataRow

        Try
            Dim lcTabla_Moneda As New TMonedaCambio(_Transaccion.Conexion)
            Dim lComando As New TInsert(_Transaccion.Conexion)
            Dim lId_Detalle As Long

            ' The "Detalle" table is required. If it is absent, the exception handler below makes
            ' the method return False.
            For Each lFila In _Data.Tables("Detalle").Rows

                ' Each line gets its id from SiguienteRegDetalle, not from the input row or a
                ' local counter.
                lId_Detalle = SiguienteRegDetalle()

                With lComando
                    .Table = "Orden_Exterior_Detalle"
                    .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                    .Into("Orden_Id", New TValue(_Cols.Orden_Id))
                    .Into("Detalle_Id", New TValue(lId_Detalle))
                    .Into("Articulo_Id", New TValue(lFila("Articulo_Id")))
                    .Into("Detalle_Transito", New TValue(lFila("Detalle_Transito")))
                    .Into("Detalle_Fecha", New TValue(lFila("Detalle_Fecha")))
                    .Into("Detalle_Bulto", New TValue(lFila("Detalle_Bulto")))
                    .Into("Detalle_Factor_Empaque", New TValue(lFila("Detalle_Factor_Empaque")))
                    .Into("Detalle_Cantidad", New TValue(lFila("Detalle_Cantidad")))
                    .Into("Detalle_Cancelado", New TValue(lFila("Detalle_Cancelado")))
                    .Into("Detalle_Recibido", New TValue(lFila("Detalle_Recibido")))
                    .Into("Detalle_Desalmacenado", New TValue(lFila("Detalle_Desalmacenado")))
                    .Into("Detalle_Sugerido", New TValue(lFila("Detalle_Sugerido")))
                    ' If the row has no Detalle_Demanda column, the exception is swallowed and the
                    ' line is inserted without that column.
                    Try
                        .Into("Detalle_Demanda", New TValue(lFila("Detalle_Demanda")))
                    Catch ex As Exception
                        'agregado porque habían algunas ordenes sin demanda
                    End Try


                    .Into("Detalle_Bonifica", New TValue(lFila("Detalle_Bonifica")))
                    .Into("Detalle_Factor_Unitario", New TValue(lFila("Detalle_Factor_Unitario")))
                    .Into("Detalle_Costo_Bruto", New TValue(lFila("Detalle_Costo_Bruto")))
                    .Into("Detalle_Porc_Descuento", New TValue(lFila("Detalle_Porc_Descuento")))
                    .Into("Detalle_Descuento", New TValue(lFila("Detalle_Descuento")))
                    .Into("Detalle_Costo_Neto", New TValue(lFila("Detalle_Costo_Neto")))
                    .Into("Detalle_Porc_Impuesto", New TValue(lFila("Detalle_Porc_Impuesto")))
                    .Into("Detalle_Impuesto", New TValue(lFila("Detalle_Impuesto")))
                    .Into("Detalle_SubTotal_Bruto", New TValue(lFila("Detalle_SubTotal_Bruto")))
                    .Into("Detalle_SubTotal_Neto", New TValue(lFila("Detalle_SubTotal_Neto")))
                    .Into("Detalle_Total", New TValue(lFila("Detalle_Total")))
                    .Into("Detalle_Estado", New TValue(lFila("Detalle_Estado")))
                    .Into("Detalle_Cantidad_Fiscal", New TValue(lFila("Detalle_Cantidad_Fiscal")))
                    ' Same conversion as the header, applied to the line's net cost with the rate
                    ' loaded for this order.
                    .Into("Detalle_Costo_Neto_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1, _Moneda_Tipo_Cambio.Col.Monto, lFila("Detalle_Costo_Neto"))))
                    ' The rate used for the conversion is stored on the line too, so the dollar
                    ' value can be traced back to it.
                    .Into("Detalle_Tipo_Cambio", New TValue(_Moneda_Tipo_Cambio.Col.Monto))
                    .Into("Detalle_Cubicaje", New TValue(lFila("Articulo_Cubicaje_Empaque")))
                    .Into("Detalle_Cubicaje_Unidad_id", New TValue(lFila("Unidad_Volumen_id")))
                    .Into("Detalle_Cubicaje_Total", New TValue(lFila("Detalle_Cubicaje_Total")))

                    ' Clearing comes before the transit check, so the command is already empty for
                    ' the next row even when Cambiar_Transitos runs.
                    If .Execute() = True Then
                        .Clear()

                        ' Cambiar_Transitos is called only when all four conditions hold. For
                        ' example, a transit line with Detalle_Cantidad 10 and
                        ' Detalle_Cantidad_Fiscal 4 calls it, because 10 - 4 = 6 > 0. With fiscal
                        ' 0, or with quantity equal to fiscal, it is skipped.
                        If pCambiar_Transito = True Then

                            If lFila("Detalle_Transito") <> False Then

                                If CInt(lFila("Detalle_Cantidad_Fiscal")) <> 0 Then
                                    If lFila("Detalle_Cantidad") - lFila("Detalle_Cantidad_Fiscal") > 0 Then
                                        ' A False result from Cambiar_Transitos stops the loop, so
                                        ' later lines are not inserted.
                                        If Cambiar_Transitos(lFila) = False Then
                                            Return False
                                        End If
                                    End If
                                End If
                            End If

                        End If

                    Else
                        ' The failing line's command error is recorded, and rows already inserted
                        ' in this loop remain.
                        Save_Msg(Me, lComando.MSG_Error, "Insertar_Detalle")
                        _MsgError = lComando.MSG_Error
                        Return False
                    End If

                End With

            Next

            ' True is reached only after every detail row and every transit change required for it
            ' has succeeded.
            Return True

        Catch ex As Exception
            ' Exceptions from missing columns, failed conversions or a missing "Detalle" table all
            ' end here as a False return.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
