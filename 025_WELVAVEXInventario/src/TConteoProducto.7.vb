' Turns the surplus lines of an inventory count into an inbound stock movement that is written as
' already applied, all on the connection of the current _Transaccion. A first query checks whether
' any count detail has counted stock above final stock. If none does, nothing is written and the
' call succeeds. Otherwise a new movement id is fetched, and a header is inserted from aggregated
' totals and then has its dollar amounts converted. Per-article detail rows, lot adjustments and
' inventory queue rows for that id follow, and any failure becomes a False result with the error
' text in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos

Partial Public Class TConteoProducto
    Inherits TManagerTable

#Region "Procesar traslado"

    ''' <summary>
    ''' Posts the inbound half of a count adjustment and returns True on success or when there is
    ''' nothing to post. pMov_Id_Entrada receives the new movement id only when surplus rows exist;
    ''' otherwise it keeps the value the caller passed in. pMovimiento_Entrada is written as the
    ''' header's Tipo_Id, and pTabla is handed unchanged to the lot bulk copy.
    ''' </summary>
    Private Function Aplicar_Insertar_Movimiento_Entrada(ByRef pMov_Id_Entrada As Integer,
                                                         ByVal pMovimiento_Entrada As Integer,
                                                         ByRef pTabla As String) As Boolean
        Try
            ' Existence probe with the same count key as the later queries; only RowCount is read,
            ' so selecting a single column is enough.
            Dim Ls_Existe_Conteo_Detalle As New TQuery(_Transaccion.Conexion)
            With Ls_Existe_Conteo_Detalle
                .Clear()
                .Selected(New TField("A", "Emp_id"))

                .From(New TFrom("INV_Conteo_Detalle", "A", True))

                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
                .Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
                .Where(New TField("A", "Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
                ' Only lines whose counted stock exceeds final stock produce inbound adjustment
                ' lines; the shortages go to the outbound movement. Every later query repeats this
                ' same filter so the header, details and lots cover the same rows.
                .Where(New TField("A", "Detalle_Existencia_Conteo"), OperadoresFiltros.Mayor, New TField("A", "Detalle_Existencia_Final"))
                ' An Open failure is turned into an exception so that the Catch below reports it
                ' the same way as every other step.
                If Not .Open Then
                    Throw New Exception(.MSG_Error)
                Else
                    If .RowCount = 0 Then
                        ' Early success: no movement id is requested and no header, detail, lot or
                        ' queue row is written for a count without surplus lines.
                        Return True
                    End If
                End If
            End With
            Ls_Existe_Conteo_Detalle = Nothing

            ' The id is requested only after the probe, and every later insert, update and queue
            ' call is keyed on it.
            pMov_Id_Entrada = CInt(GetNext_IdentityMov())

            ' Counted minus final stock, a surplus: counted 12 against final 10 gives 2.
            Dim Ls_Campo_Cantidades As New TExpOperation(New TField("A", "Detalle_Existencia_Conteo"), OperacionExp.Resta, New TField("A", "Detalle_Existencia_Final"),
                "Detalle_Cantidad")

            ' Each row's cost is first rounded to two decimals by formatting it as text and
            ' converting it back to Money, then multiplied by the quantity. For example, a cost of
            ' 3.456 becomes 3.46, and with a quantity of 2 that gives 6.92.
            Dim ls_Campo_Subtotal As New TExpOperation(New TField("Convert(Money,Format(Detalle_Costo_Actual,'#,#0.00'))"), OperacionExp.Mult, Ls_Campo_Cantidades)

            ' Sale-price value of the surplus, using the article's branch price AxS_Precio1 times
            ' the same quantity.
            Dim ls_Campo_Precio_Total As New TExpOperation(New TField("B", "AxS_Precio1"), OperacionExp.Mult, Ls_Campo_Cantidades)

            ' Inner join to the article-per-branch rows on company, branch and article. It feeds
            ' both the totals and the details, so a count line with no matching row there
            ' contributes to neither, although the existence probe does not join.
            Dim Ls_From_Conteo_Detalle As New TJoin(TTipoJoin.Inner, "Articulo_x_Sucursal", "B", True)
            Ls_From_Conteo_Detalle.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Ls_From_Conteo_Detalle.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            Ls_From_Conteo_Detalle.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            ' Aggregate source for the header. Mov_Subtotal, Mov_Total and both dollar columns
            ' receive the same local-currency sum of rounded cost times quantity; the dollar pair
            ' is divided by the exchange rate only in the update that follows the insert.
            Dim Ls_Totales As New TQuery(_Transaccion.Conexion)
            With Ls_Totales
                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Suc_id"))
                .Selected(New TField("A", "bodega_Id"))
                .Selected(New TSum(ls_Campo_Subtotal, "Mov_Subtotal"))
                .Selected(New TSum(ls_Campo_Subtotal, "Mov_Total"))
                .Selected(New TSum(ls_Campo_Precio_Total, "Mov_Precio_Total"))

                .Selected(New TSum(ls_Campo_Subtotal, "Mov_Subtotal_Dolar"))
                .Selected(New TSum(ls_Campo_Subtotal, "Mov_Subtotal_Ant_Dolar"))

                .From(New TFrom("INV_Conteo_Detalle", "A", True))
                .From(Ls_From_Conteo_Detalle)

                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
                .Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
                .Where(New TField("A", "Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
                .Where(New TField("A", "Detalle_Existencia_Conteo"), OperadoresFiltros.Mayor, New TField("A", "Detalle_Existencia_Final"))
            End With

            ' INSERT … SELECT over Ls_Totales aliased B. The unqualified field names here refer to
            ' the columns of that subquery, not to a table.
            Dim Ls_Insertar_Movimiento_Encabezado As New TInsert(_Transaccion.Conexion)
            With Ls_Insertar_Movimiento_Encabezado
                .Table = "Mov_Inventario_Encabezado"
                .Into("Emp_Id", New TField("Emp_id"))
                .Into("Suc_Id", New TField("Suc_Id"))
                .Into("Bodega_Id", New TField("Bodega_Id"))
                .Into("Mov_Id", New TValue(pMov_Id_Entrada))
                .Into("Tipo_Id", New TValue(pMovimiento_Entrada))
                .Into("Usuario_Id", New TValue(_Cols.Usuario_Aplica))

                ' Zero destination branch and warehouse, since the stock stays in the counted
                ' warehouse.
                .Into("Suc_Destino", New TValue(0))
                .Into("Bodega_Destino", New TValue(0))

                .Into("Mov_Tipo_Ajuste", New TValue(1))

                .Into("Mov_Fecha", New TValue(Now))
                .Into("Mov_Fecha_Aplicado", New TValue(Now))

                ' Fixed 1900-01-01 values fill the date columns for events this movement does not
                ' go through.
                .Into("Mov_Fecha_Anulado", New TValue("1900-01-01"))
                .Into("Mov_Fecha_Despachado", New TValue("1900-01-01"))
                .Into("Mov_Fecha_Impreso", New TValue("1900-01-01"))
                .Into("Mov_Fecha_Ingreso", New TValue("1900-01-01"))
                .Into("Mov_Fecha_Recibido", New TValue("1900-01-01"))

                .Into("Mov_Subtotal", New TField("Mov_Subtotal"))
                ' Mov_Total is fed from the subtotal column, which in Ls_Totales carries the same
                ' sum as Mov_Total.
                .Into("Mov_Total", New TField("Mov_Subtotal"))
                .Into("Mov_Precio_Total", New TField("Mov_Precio_Total"))

                .Into("Mov_Comentario", New TValue("Generado a partir de conteo de productos"))

                ' State "AP", together with the applied date and applying user above, records the
                ' movement as applied at creation.
                .Into("Mov_Estado", New TValue("AP"))
                .Into("Mov_Utilizado", New TValue(0))
                .Into("Mov_Interbodega", New TValue(0))

                .Into("Mov_Aplicar_Consignacion", New TValue(0))

                .Into("Mov_Usuario_Aplica", New TValue(_Cols.Usuario_Aplica))
                .Into("Mov_Usuario_Anula", New TValue(0))
                .Into("Mov_Usuario_Recibe", New TValue(0))

                .Into("Mov_Subtotal_Dolar", New TField("Mov_Subtotal_Dolar"))
                .Into("Mov_Subtotal_Ant_Dolar", New TField("Mov_Subtotal_Ant_Dolar"))

                .Into("Mov_Origen", New TValue("Conteo"))

                .From(New TFrom(Ls_Totales, "B"))

                If Not .Execute() Then
                    Throw New Exception(.MSG_Error)
                End If
            End With
            Ls_Insertar_Movimiento_Encabezado = Nothing

            ' Must run after the header insert, which copied local amounts into the dollar
            ' columns. Dividing by the current rate converts them; for example, 730 at a rate of
            ' 36.5 becomes 20.
            Dim Ls_Actualizar_Mov_Encabezado As New TUpdate(_Transaccion.Conexion)
            With Ls_Actualizar_Mov_Encabezado
                .Table = "Mov_Inventario_Encabezado"
                .SetValue("Mov_Subtotal_Dolar", New TExpOperation(New TField("Mov_Subtotal_Dolar"), OperacionExp.Div, New TValue(_Moneda_Tipo_Cambio.Col.Monto)))
                .SetValue("Mov_Subtotal_Ant_Dolar", New TExpOperation(New TField("Mov_Subtotal_Ant_Dolar"), OperacionExp.Div, New TValue(_Moneda_Tipo_Cambio.Col.Monto)))

                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
                ' Keyed on the new Mov_Id plus company, branch and warehouse, so only the header
                ' just inserted is touched.
                .Where(New TField("Mov_Id"), OperadoresFiltros.Igual, New TValue(pMov_Id_Entrada))

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With
            Ls_Actualizar_Mov_Encabezado = Nothing

            '---------------------------------------------------------
            Dim Ls_Campo_SubTotal_Detalle As New TExpOperation(New TField("Convert(Money,Format(Detalle_Costo_Actual,'#,#0.00'))"), OperacionExp.Mult, Ls_Campo_Cantidades, "Detalle_SubTotal")
            ' Per-unit dollar cost, computed as the rounded local cost divided by the same
            ' exchange rate used for the header.
            Dim Ls_Costo_Unitario_Dolar As New TExpOperation(New TField("Convert(Money,Format(Detalle_Costo_Actual,'#,#0.00'))"), OperacionExp.Div, New TValue(_Moneda_Tipo_Cambio.Col.Monto), "Detalle_Costo_Unitario_Dolar")

            Dim Ls_Detalle_Conteo As New TQuery(_Transaccion.Conexion)
            With Ls_Detalle_Conteo
                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Suc_id"))
                .Selected(New TField("A", "bodega_Id, ROW_NUMBER() OVER(ORDER BY a.Emp_Id ASC) Detalle_Id"))
                .Selected(New TField("A", "Articulo_Id"))

                ' Detalle_Costo is the two-decimal rounded cost, while the unrounded cost is kept
                ' separately as the gross unit cost.
                .Selected(New TField("Convert(Money,Format(Detalle_Costo_Actual,'#,#0.00')) Detalle_Costo"))
                .Selected(New TField("A", "Detalle_Costo_Actual", "Detalle_Costo_Bruto_Unitario"))

                .Selected(New TField("B", "AxS_Precio1"))
                .Selected(New TField("A", "Detalle_Desc_Porc_Venta"))

                .Selected(Ls_Campo_Cantidades)
                .Selected(Ls_Campo_SubTotal_Detalle)

                .Selected(Ls_Costo_Unitario_Dolar)

                .From(New TFrom("INV_Conteo_Detalle", "A", True))
                .From(Ls_From_Conteo_Detalle)

                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
                .Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
                .Where(New TField("A", "Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
                .Where(New TField("A", "Detalle_Existencia_Conteo"), OperadoresFiltros.Mayor, New TField("A", "Detalle_Existencia_Final"))
            End With

            ' One detail row per surplus count line. The surplus quantity goes into Cantidad,
            ' Cantidad_Firme and Cantidad_Recibida, while consignment quantity and previous-cost
            ' columns are zero.
            Dim Ls_Insertar_Movimiento_Detalle As New TInsert(_Transaccion.Conexion)
            With Ls_Insertar_Movimiento_Detalle
                .Table = "Mov_Inventario_Detalle"
                .Into("Emp_Id", New TField("B", "Emp_id"))
                .Into("Suc_Id", New TField("B", "Suc_id"))
                .Into("Bodega_Id", New TField("B", "bodega_Id"))
                .Into("Mov_Id", New TValue(pMov_Id_Entrada))
                .Into("Detalle_Id", New TField("B", "Detalle_Id"))
                .Into("Articulo_Id", New TField("B", "Articulo_Id"))

                .Into("Detalle_Fecha", New TValue(Now))

                .Into("Detalle_Bulto", New TValue(0))
                .Into("Detalle_Cantidad", New TField("B", "Detalle_Cantidad"))
                .Into("Detalle_Cantidad_Consignacion", New TValue(0))
                .Into("Detalle_Cantidad_Firme", New TField("B", "Detalle_Cantidad"))

                .Into("Detalle_Costo_Bruto_Unitario", New TField("B", "Detalle_Costo_Bruto_Unitario"))
                .Into("Detalle_Costo_Unitario", New TField("B", "Detalle_Costo"))
                .Into("Detalle_Precio_Unitario", New TField("B", "AxS_Precio1"))

                .Into("Detalle_SubTotal", New TField("B", "Detalle_SubTotal"))

                .Into("Detalle_Costo_Unitario_Ant", New TValue(0))
                .Into("Detalle_Costo_Bruto_Anterior", New TValue(0))
                .Into("Detalle_Estado", New TValue("AP"))

                .Into("Detalle_Costo_Unitario_Dolar", New TField("B", "Detalle_Costo_Unitario_Dolar"))
                .Into("Detalle_Costo_Unitario_Ant_Dolar", New TValue(0))
                ' The rate used for the dollar cost is stored on each line alongside it.
                .Into("Detalle_Tipo_Cambio", New TValue(_Moneda_Tipo_Cambio.Col.Monto))

                .Into("Detalle_Cantidad_Recibida", New TField("B", "Detalle_Cantidad"))
                .Into("Detalle_Desc_Porc_Venta", New TField("B", "Detalle_Desc_Porc_Venta"))

                .From(New TFrom(Ls_Detalle_Conteo, "B"))

                If Not .Execute() Then
                    Throw New Exception(.MSG_Error)
                End If
            End With
            Ls_Insertar_Movimiento_Detalle = Nothing

            Dim Ls_Ajuste_Existencia As DataSet = Nothing
            ' Lot-level adjustments are read through Consultar_Detalle_AjustesLotes; only its
            ' first table is used.
            Ls_Ajuste_Existencia = Consultar_Detalle_AjustesLotes(True, False, False)

            If Ls_Ajuste_Existencia.Tables(0).Rows.Count > 0 Then
                ' The filter runs on a copy, so the dataset that was read is left unchanged. Rows
                ' whose Ajuste is zero are dropped before the bulk copy.
                Dim Ls_Vista As DataView = New DataView(Ls_Ajuste_Existencia.Tables(0).Copy)
                Ls_Vista.RowFilter = "Ajuste <> 0"
                If Ls_Vista.ToTable().Rows.Count > 0 Then
                    Dim Ls_Ajuste_Existencia_Filtrado As New DataSet
                    Ls_Ajuste_Existencia_Filtrado.Tables.Add(Ls_Vista.ToTable())
                    'Ingresar valores
                    If Not Detalle_AjustesLotes_BulkCopy(pTabla, pMov_Id_Entrada, Ls_Ajuste_Existencia_Filtrado) Then
                        Throw New Exception(_MsgError)
                    End If
                End If
            End If

            '--------------------------------------------------------
            'Insertar colas de inventario
            If Not Aplicar_Insertar_Cola_Inventario(pMov_Id_Entrada) Then
                Throw New Exception(_MsgError)
            End If

            ' The lot queue is filled after the movement queue, both for the same movement id and
            ' after its header and details exist.
            If Not Aplicar_Insertar_Cola_Inventario_Lote(pMov_Id_Entrada) Then
                Throw New Exception(_MsgError)
            End If

            Return True
        Catch ex As Exception
            ' ToString keeps the exception type and stack trace in _MsgError. Nothing is rolled
            ' back here, so rows already written remain in _Transaccion for the caller to commit
            ' or roll back.
            _MsgError = ex.ToString()
            Return False
        End Try
    End Function

#End Region

End Class
