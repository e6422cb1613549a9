' Posts inventory adjustments that come out of a product count by building SQL through the
' TQuery/TInsert/TUpdate helpers on the shared transaction connection. The outgoing path first
' checks whether any count line of the current count (keyed by _Cols) has a counted quantity under
' final stock. If so, it takes a new movement id, inserts a header from summed costs, then negates
' and converts that header and inserts negated detail lines. It then bulk-copies non-zero lot
' adjustments and queues the movement for inventory and lot processing. Both functions turn any
' thrown exception into a False return with _MsgError holding the full exception text.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Seguridad
Partial Public Class TConteoProducto
    Inherits TManagerTable

    ''' <summary>
    ''' Posts one outgoing adjustment movement for every count line whose counted quantity is under
    ''' final stock. It returns True without writing anything when no line differs, leaving
    ''' pMov_Id_Salida unchanged. On any failure it returns False with _MsgError set.
    ''' </summary>
    Private Function Aplicar_Insertar_Movimiento_Salida(ByRef pMov_Id_Salida As Integer, pMovimiento_Salida As Integer,
                                                        ByRef pTabla As String) As Boolean
        Try
            ' Probe query that only tests whether any line qualifies; its filters must stay
            ' identical to those of xEnc and xUpdate, or the early exit and the rows actually
            ' posted would disagree.
            Dim xCan As New TQuery(_Transaccion.Conexion)
            With xCan
                .Selected(New TField("A", "Emp_id"))
                .From(New TFrom("INV_Conteo_Detalle", "A", True))
                .Where(New TField("A", "Emp_id"), Nothing, New TValue(_Cols.Emp_id))
                .Where(New TField("A", "Suc_id"), Nothing, New TValue(_Cols.Suc_id))
                .Where(New TField("A", "Bodega_id"), Nothing, New TValue(_Cols.bodega_Id))
                .Where(New TField("A", "Conteo_Tipo"), Nothing, New TValue(_Cols.Tipo))
                .Where(New TField("A", "Conteo_id"), Nothing, New TValue(_Cols.Conteo_id))
                ' Field-to-field comparison: only shortages (counted below final stock) feed this
                ' outgoing movement.
                .Where(New TField("A", "Detalle_Existencia_Conteo"), OperadoresFiltros.Menor, New TField("A", "Detalle_Existencia_Final"))
            End With
            ' A failed Open throws so the catch block records the error; zero rows returns True
            ' before a movement id is requested, so nothing is written.
            If xCan.Open Then
                If xCan.RowCount = 0 Then
                    Return True
                End If
            Else
                Throw New Exception(xCan.MSG_Error)
            End If
            xCan = Nothing
            ' The id is requested only after the probe finds rows, and the header, the detail
            ' lines, the lot bulk copy and both queue calls all reuse it.
            pMov_Id_Salida = GetNext_IdentityMov()

            ' Shortage quantity, always positive under the Menor filter; for example final 10 and
            ' counted 7 give 3.
            Dim xCant As New TExpOperation(New TField("A", "Detalle_Existencia_Final"), OperacionExp.Resta, New TField("A", "Detalle_Existencia_Conteo"), "Detalle_Cantidad")
            ' Unit cost is formatted to two decimals and converted back to Money before
            ' multiplying, so totals use the rounded cost; for example a cost of 12.50 with
            ' quantity 3 gives 37.50.
            Dim xPrecio As New TExpOperation(New TField("Convert(Money,Format(Detalle_Costo_Actual,'#,#0.00'))"), OperacionExp.Mult, xCant)
            ' Sale-price total using the branch price from the joined Articulo_x_Sucursal row, not
            ' the count's cost.
            Dim xTotal As New TExpOperation(New TField("B", "AxS_Precio1"), OperacionExp.Mult, xCant)
            ' Inner join on company, branch and article: a count line with no Articulo_x_Sucursal
            ' row passes the probe but adds nothing to the header sums or the detail lines.
            Dim xJoin As New TJoin(TTipoJoin.Inner, "Articulo_x_Sucursal", "B", True)
            xJoin.Where(New TField("A", "Emp_Id"), Nothing, New TField("B", "Emp_Id"))
            xJoin.Where(New TField("A", "Suc_Id"), Nothing, New TField("B", "Suc_Id"))
            xJoin.Where(New TField("A", "Articulo_Id"), Nothing, New TField("B", "Articulo_Id"))

            ' Header source: every cost column (subtotal, total and both dollar columns) gets the
            ' same local-currency sum here; the sign change and dollar conversion happen in the
            ' update that follows the insert.
            Dim xEnc As New TQuery(_Transaccion.Conexion)
            With xEnc
                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Suc_id"))
                .Selected(New TField("A", "bodega_Id"))
                .Selected(New TSum(xPrecio, "Mov_Subtotal"))
                .Selected(New TSum(xPrecio, "Mov_Total"))
                .Selected(New TSum(xTotal, "Mov_Precio_Total"))
                .Selected(New TSum(xPrecio, "Mov_Subtotal_Dolar"))
                .Selected(New TSum(xPrecio, "Mov_Subtotal_Ant_Dolar"))
                .From(New TFrom("INV_Conteo_Detalle", "A", True))
                .From(xJoin)
                .Where(New TField("A", "Emp_id"), Nothing, New TValue(_Cols.Emp_id))
                .Where(New TField("A", "Suc_id"), Nothing, New TValue(_Cols.Suc_id))
                .Where(New TField("A", "Bodega_id"), Nothing, New TValue(_Cols.bodega_Id))
                .Where(New TField("A", "Conteo_Tipo"), Nothing, New TValue(_Cols.Tipo))
                .Where(New TField("A", "Conteo_id"), Nothing, New TValue(_Cols.Conteo_id))
                .Where(New TField("A", "Detalle_Existencia_Conteo"), OperadoresFiltros.Menor, New TField("A", "Detalle_Existencia_Final"))
            End With

            ' Insert-select from xEnc aliased B; company, branch and warehouse come from that
            ' query, while the id, type, user and timestamps come from parameters and Now.
            Dim xInsertE As New TInsert(_Transaccion.Conexion)
            With xInsertE
                .Table = "Mov_Inventario_Encabezado"
                .Into("Emp_Id", New TField("Emp_id"))
                .Into("Suc_Id", New TField("Suc_Id"))
                .Into("Bodega_Id", New TField("Bodega_Id"))
                .Into("Mov_Id", New TValue(pMov_Id_Salida))
                .Into("Tipo_Id", New TValue(pMovimiento_Salida))
                .Into("Usuario_Id", New TValue(_Cols.Usuario_Aplica))
                .Into("Suc_Destino", New TValue(0))
                .Into("Bodega_Destino", New TValue(0))
                .Into("Mov_Tipo_Ajuste", New TValue(1))
                .Into("Mov_Fecha", New TValue(Now))
                .Into("Mov_Fecha_Aplicado", New TValue(Now))
                .Into("Mov_Fecha_Anulado", New TValue("1900-01-01"))
                .Into("Mov_Fecha_Despachado", New TValue("1900-01-01"))
                .Into("Mov_Fecha_Impreso", New TValue("1900-01-01"))
                .Into("Mov_Fecha_Ingreso", New TValue("1900-01-01"))
                .Into("Mov_Fecha_Recibido", New TValue("1900-01-01"))
                .Into("Mov_Subtotal", New TField("Mov_Subtotal"))
                ' Mov_Total is filled from the Mov_Subtotal column, which carries the same sum as
                ' Mov_Total in xEnc.
                .Into("Mov_Total", New TField("Mov_Subtotal"))
                .Into("Mov_Precio_Total", New TField("Mov_Precio_Total"))
                .Into("Mov_Comentario", New TValue("Generado a partir de conteo de productos"))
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
                .From(New TFrom(xEnc, "B"))

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With
            xInsertE = Nothing

            ' Must run exactly once, after the header insert: it negates the three local totals
            ' and divides the two dollar columns by the exchange rate; a second run would flip the
            ' signs back. For example a subtotal of 37.50 becomes -37.50, and at a rate of 25 each
            ' dollar column becomes 1.50.
            Dim xUpdateMovEncabezado As New TUpdate(_Transaccion.Conexion)
            With xUpdateMovEncabezado
                .Table = "Mov_Inventario_Encabezado"
                .SetValue("Mov_Subtotal", New TExpOperation(New TField("Mov_Subtotal"), OperacionExp.Mult, New TValue(-1)))
                .SetValue("Mov_Total", New TExpOperation(New TField("Mov_Total"), OperacionExp.Mult, New TValue(-1)))
                .SetValue("Mov_Precio_Total", New TExpOperation(New TField("Mov_Precio_Total"), OperacionExp.Mult, New TValue(-1)))
                ' The dollar columns are divided but not negated; a zero rate would make this
                ' division fail in SQL and the method would return False.
                .SetValue("Mov_Subtotal_Dolar", New TExpOperation(New TField("Mov_Subtotal_Dolar"), OperacionExp.Div, New TValue(_Moneda_Tipo_Cambio.Col.Monto)))
                .SetValue("Mov_Subtotal_Ant_Dolar", New TExpOperation(New TField("Mov_Subtotal_Ant_Dolar"), OperacionExp.Div, New TValue(_Moneda_Tipo_Cambio.Col.Monto)))
                .Where(New TField("Emp_id"), Nothing, New TValue(_Cols.Emp_id))
                .Where(New TField("Suc_id"), Nothing, New TValue(_Cols.Suc_id))
                .Where(New TField("Bodega_id"), Nothing, New TValue(_Cols.bodega_Id))
                .Where(New TField("Mov_Id"), Nothing, New TValue(pMov_Id_Salida))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With
            xUpdateMovEncabezado = Nothing

            ' Same rounded cost-times-quantity expression as xPrecio, kept separate so it can be
            ' negated for the detail subtotal.
            Dim xCantidadCosto As New TExpOperation(New TField("Convert(Money,Format(Detalle_Costo_Actual,'#,#0.00'))"), OperacionExp.Mult, xCant)
            ' Dollar unit cost: the rounded local cost divided by the current rate, aliased to the
            ' detail column it fills.
            Dim xCosto As New TExpOperation(New TField("Convert(Money,Format(Detalle_Costo_Actual,'#,#0.00'))"), OperacionExp.Div, New TValue(_Moneda_Tipo_Cambio.Col.Monto), "Detalle_Costo_Unitario_Dolar")

            Dim xUpdate As New TQuery(_Transaccion.Conexion)
            With xUpdate
                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Suc_id"))
                .Selected(New TField("A", "bodega_Id, ROW_NUMBER() OVER(ORDER BY a.Emp_Id ASC) Detalle_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("Convert(Money,Format(Detalle_Costo_Actual,'#,#0.00')) Detalle_Costo"))
                ' The unrounded cost goes to the gross unit cost, while Detalle_Costo above
                ' carries the two-decimal value.
                .Selected(New TField("A", "Detalle_Costo_Actual", "Detalle_Costo_Bruto_Unitario"))
                .Selected(New TField("B", "AxS_Precio1"))
                .Selected(New TField("A", "Detalle_Desc_Porc_Venta"))
                ' Quantity and subtotal are negated for the outgoing movement; quantity 3 at 12.50
                ' becomes -3 and -37.50.
                .Selected(New TExpOperation(xCant, OperacionExp.Mult, New TValue(-1), "Detalle_Cantidad"))
                .Selected(New TExpOperation(xCantidadCosto, OperacionExp.Mult, New TValue(-1), "Detalle_SubTotal"))
                .Selected(xCosto)
                .From(New TFrom("INV_Conteo_Detalle", "A", True))
                .From(xJoin)
                .Where(New TField("A", "Emp_id"), Nothing, New TValue(_Cols.Emp_id))
                .Where(New TField("A", "Suc_id"), Nothing, New TValue(_Cols.Suc_id))
                .Where(New TField("A", "Bodega_id"), Nothing, New TValue(_Cols.bodega_Id))
                .Where(New TField("A", "Conteo_Tipo"), Nothing, New TValue(_Cols.Tipo))
                .Where(New TField("A", "Conteo_id"), Nothing, New TValue(_Cols.Conteo_id))
                .Where(New TField("A", "Detalle_Existencia_Conteo"), OperadoresFiltros.Menor, New TField("A", "Detalle_Existencia_Final"))
            End With

            ' Detail insert-select from xUpdate aliased B; the negated quantity fills the
            ' quantity, firm quantity and received quantity columns alike.
            Dim xInsertDet As New TInsert(_Transaccion.Conexion)
            With xInsertDet
                .Table = "Mov_Inventario_Detalle"
                .Into("Emp_Id", New TField("B", "Emp_id"))
                .Into("Suc_Id", New TField("B", "Suc_id"))
                .Into("Bodega_Id", New TField("B", "bodega_Id"))
                .Into("Mov_Id", New TValue(pMov_Id_Salida))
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
                ' Stores the exchange rate used for the dollar unit cost so that figure can be
                ' traced back to its rate.
                .Into("Detalle_Tipo_Cambio", New TValue(_Moneda_Tipo_Cambio.Col.Monto))
                .Into("Detalle_Cantidad_Recibida", New TField("B", "Detalle_Cantidad"))
                .Into("Detalle_Desc_Porc_Venta", New TField("B", "Detalle_Desc_Porc_Venta"))
                .From(New TFrom(xUpdate, "B"))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With
            xInsertDet = Nothing
            Dim xTmpAjusteLotes As DataSet = Nothing

            ' Lot adjustments are read after the movement rows exist; only the first table of the
            ' returned DataSet is used.
            xTmpAjusteLotes = Consultar_Detalle_AjustesLotes(False, True, False)
            If xTmpAjusteLotes.Tables(0).Rows.Count > 0 Then
                Dim xTV As DataView
                ' The view works on a copy, so the filter does not change the queried table.
                xTV = New DataView(xTmpAjusteLotes.Tables(0).Copy)
                xTV.RowFilter = "Ajuste <> 0"
                If xTV.ToTable().Rows.Count > 0 Then
                    Dim xTds As New DataSet
                    ' A new DataSet holding only the non-zero adjustment rows is passed to the
                    ' bulk copy, together with this movement id.
                    xTds.Tables.Add(xTV.ToTable())
                    If Not Detalle_AjustesLotes_BulkCopy(pTabla, pMov_Id_Salida, xTds) Then
                        Throw New Exception(_MsgError)
                    End If
                End If
            End If

            ' The movement is queued for inventory and then for lots; each helper sets _MsgError
            ' on failure, and that text becomes the message of the exception thrown here.
            If Not Aplicar_Insertar_Cola_Inventario(pMov_Id_Salida) Then
                Throw New Exception(_MsgError)
            End If
            If Not Aplicar_Insertar_Cola_Inventario_Lote(pMov_Id_Salida) Then
                Throw New Exception(_MsgError)
            End If

            Return True

        Catch ex As Exception
            ' ex.ToString stores the exception type and stack trace as well as the message,
            ' replacing whatever the helper wrote; nothing is undone here, so the writes already
            ' made remain on _Transaccion.
            _MsgError = ex.ToString()
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Writes lot redistribution adjustments without creating a movement: it reads the lot
    ''' adjustment detail, keeps rows with a non-zero Ajuste and bulk-copies them. It returns True
    ''' when there is nothing to copy and False with _MsgError set on any failure.
    ''' </summary>
    Private Function Aplicar_Insertar_Movimiento_Lote_Redistribucion(pMovimiento_Entrada As Integer, pMovimiento_Salida As Integer,
                                                                     ByRef pTabla As String) As Boolean
        Try

            Dim xTmpAjusteLotes As DataSet = Nothing

            ' The third query flag is False only when both movement arguments are zero; if either
            ' one is non-zero it is True.
            If pMovimiento_Entrada = 0 And pMovimiento_Salida = 0 Then
                xTmpAjusteLotes = Consultar_Detalle_AjustesLotes(False, False, False)
            Else
                xTmpAjusteLotes = Consultar_Detalle_AjustesLotes(False, False, True)
            End If
            If xTmpAjusteLotes.Tables(0).Rows.Count > 0 Then
                Dim xTV As DataView
                ' As in the outgoing path, filtering is done on a copy of the first table, and an
                ' empty result skips the bulk copy.
                xTV = New DataView(xTmpAjusteLotes.Tables(0).Copy)
                xTV.RowFilter = "Ajuste <> 0"
                If xTV.ToTable().Rows.Count > 0 Then
                    Dim xTds As New DataSet
                    xTds.Tables.Add(xTV.ToTable())
                    ' Unlike the outgoing path, this bulk copy takes no movement id, only pTabla
                    ' and the filtered rows.
                    If Not Detalle_AjustesLotes_Redistribucion_BulkCopy(pTabla, xTds) Then
                        Throw New Exception(_MsgError)
                    End If
                End If
            End If

            Return True

        Catch ex As Exception
            _MsgError = ex.ToString()
            Return False
        End Try
    End Function


End Class
