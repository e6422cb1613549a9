' Builds a local order's "Detalle" table for the receiving load by comparing its lines with summed
' quantities from INV_Conteo_Entrada_Detalle. The function first collects the Conteo_Id values
' held in _Data's "Conteos" table. When there are any, it builds a layered query: grouped count
' sums, then a union of counted order lines with counted articles absent from the order, then an
' outer select that adds article, supplier-agency, warehouse and Casa data. When there are none,
' it reads the order lines alone with the same lookups. Either way it takes keys from _Cols and
' agency and supplier from row 0 of "Encabezado", adds the result to _Data, and then calls the
' discount and tax fillers.
Partial Public Class TOrdenLocal
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "LlenarDetalleOrdendLocal"

    ''' <summary>
    ''' Returns True once "Detalle" is in _Data and the discount and tax fillers have run. Any
    ''' exception makes it return False, with the message saved through MENSAJES and kept in
    ''' _MsgError. Such exceptions include a failed query, a missing or empty "Encabezado" table,
    ''' and a "Detalle" table already present in _Data, which DataTableCollection.Add rejects with a
    ''' DuplicateNameException.
    ''' </summary>
    Private Function LlenarDetalleOrdenLocal_Carga_Entrada() As Boolean
        Try
            ' Runs before the "Conteos" table is inspected, so the state of that table after this
            ' call decides which branch below is taken. It receives the same _Cols.Tipo that
            ' filters Conteo_Tipo in the count queries.
            LlenarConteosEntrada(_Cols.Tipo)
            Dim str_Conteos As String = Nothing
            Dim str_ConteosWhere As String = Nothing
            Dim si_Conteos As Boolean
            ' A missing "Conteos" table and an empty one both leave si_Conteos False, which sends
            ' control to the plain order-line query in the Else branch.
            If _Data.Tables.Contains("Conteos") Then
                If _Data.Tables("Conteos").Rows.Count >= 1 Then
                    si_Conteos = True
                    Dim dr As DataRow = Nothing
                    For Each dr In _Data.Tables("Conteos").Rows
                        ' Both arms append the same text. VB treats the initial Nothing as an
                        ' empty string in concatenation, so the first pass needs no special case.
                        If str_Conteos = Nothing Then
                            str_Conteos += dr("Conteo_Id").ToString + ","
                        Else
                            str_Conteos += dr("Conteo_Id").ToString + ","
                        End If
                    Next
                    ' Drops only the trailing comma. Example: Conteo_Id values 5 and 8 build
                    ' "5,8," and become "5,8", the list later given to both NOT IN filters.
                    str_ConteosWhere = str_Conteos.TrimEnd(","c)
                End If
            End If
            If si_Conteos Then
                ' Tb_Temp sums Detalle_Cantidad_Conteo per company, branch, article and count
                ' document. It keeps only count rows of this order's type that are not in state BO
                ' and whose Conteo_Id is not in the Conteos list. It becomes derived table B in
                ' the first half of the union.
                Dim Tb_Temp As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                Tb_Temp.Selected(New WELVAVEX.AccesoDatos.TField("Emp_id"))
                Tb_Temp.Selected(New WELVAVEX.AccesoDatos.TField("Suc_id"))
                Tb_Temp.Selected(New WELVAVEX.AccesoDatos.TField("Articulo_Id"))
                Tb_Temp.Selected(New WELVAVEX.AccesoDatos.TField("Conteo_Documento"))
                ' TSum names the summed column Detalle_Cantidad_Conteo, so the first union half
                ' can read it as B.Detalle_Cantidad_Conteo.
                Tb_Temp.Selected(New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("Detalle_Cantidad_Conteo"), "Detalle_Cantidad_Conteo"))
                Tb_Temp.From(New WELVAVEX.AccesoDatos.TFrom("INV_Conteo_Entrada_Detalle", True))
                Tb_Temp.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
                Tb_Temp.Where(New AccesoDatos.TField("Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
                Tb_Temp.Where(New AccesoDatos.TField("Conteo_Tipo"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Tipo))
                Tb_Temp.Where(New AccesoDatos.TField("Detalle_Estado"), AccesoDatos.OperadoresFiltros.Diferente, New AccesoDatos.TValue("BO"))
                ' The count document matched is Pedido_Id when positive, otherwise Orden_Id.
                ' Example: Pedido_Id 0 and Orden_Id 120 filter on conteo_documento = 120. The same
                ' choice is repeated in the second count query and in the article-name fallback.
                If _Cols.Pedido_Id > 0 Then
                    Tb_Temp.Where(New AccesoDatos.TField("conteo_documento"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Pedido_Id))
                Else
                    Tb_Temp.Where(New AccesoDatos.TField("conteo_documento"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Orden_Id))
                End If
                ' Leaves out the counts already listed in "Conteos", so only the quantities of
                ' other counts are summed.
                Tb_Temp.Where(New AccesoDatos.TField("conteo_id"), AccesoDatos.OperadoresFiltros.No_En, New AccesoDatos.TConjunto(str_ConteosWhere))
                ' Company, branch and document are fixed by the filters, so grouping yields one
                ' summed row per article. The join on Articulo_Id therefore cannot repeat an order
                ' line once per count row.
                Tb_Temp.GroupBy("", "Emp_Id")
                Tb_Temp.GroupBy("", "Suc_id")
                Tb_Temp.GroupBy("", "Articulo_Id")
                Tb_Temp.GroupBy("", "Conteo_Documento")
                ' Inner join on Articulo_Id alone, because B is already limited to this company
                ' and branch and A is limited to the order by the WHERE below. Only order lines
                ' whose article has a summed count survive.
                Dim join_Temp As New WELVAVEX.AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Inner, Tb_Temp, "B")
                join_Temp.Where(New AccesoDatos.TField("A", "Articulo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Articulo_id"))
                ' The Articulo table as B is joined to temp, the union, in the outer query. Its
                ' Casa_Id and name columns feed the Casa join and the name fallback.
                Dim Join_Detalle_fisico As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Inner, "Articulo", "B", True)
                Join_Detalle_fisico.Where(New AccesoDatos.TField("temp", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Emp_Id"))
                Join_Detalle_fisico.Where(New AccesoDatos.TField("temp", "Articulo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Articulo_id"))

                ' Reads B, the Articulo join, so it is added to the outer FROM after
                ' Join_Detalle_fisico; the last FROM call keeps that order.
                Dim Join_Casa As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Inner, "Casa", "F", True)
                Join_Casa.Where(New AccesoDatos.TField("B", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("F", "Emp_Id"))
                Join_Casa.Where(New AccesoDatos.TField("B", "Casa_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("F", "Casa_Id"))

                Dim Det_Proveedor As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Inner, "Articulo_X_Proveedor_Agencia", "C", True)
                Det_Proveedor.Where(New AccesoDatos.TField("temp", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Emp_Id"))
                Det_Proveedor.Where(New AccesoDatos.TField("temp", "Articulo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Articulo_id"))
                ' Agency and supplier come from the first row of "Encabezado". A missing or empty
                ' header table raises an exception here, which the Catch turns into a False
                ' result.
                Det_Proveedor.Where(New AccesoDatos.TField("C", "Agencia_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField(CStr(_Data.Tables("Encabezado").Rows(0).Item("Agencia_Id"))))
                Det_Proveedor.Where(New AccesoDatos.TField("C", "Prov_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField(CStr(_Data.Tables("Encabezado").Rows(0).Item("Prov_Id"))))


                ' Restricts warehouse data to _Cols.Bodega_Id. Because this is an inner join, an
                ' article with no Articulo_X_Bodega row for that warehouse drops out of the
                ' result.
                Dim Bodega_Art As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Inner, "Articulo_X_Bodega", "E", True)
                Bodega_Art.Where(New AccesoDatos.TField("temp", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("E", "Emp_Id"))
                Bodega_Art.Where(New AccesoDatos.TField("temp", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("E", "Suc_Id"))
                Bodega_Art.Where(New AccesoDatos.TField("temp", "Articulo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("E", "Articulo_Id"))
                Bodega_Art.Where(New AccesoDatos.TField("E", "Bodega_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Bodega_Id))

                ' First half of the union: the order's own lines with their summed count. Its 39
                ' columns, in this order, define the shape that Tb_Conte_No must match position by
                ' position.
                Dim Tb_Detalle_OL As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Id"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Id"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Transito"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Fecha"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Bulto"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Factor_Empaque"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Cantidad"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Cancelado"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Recibido"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Sugerido"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Demanda"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Bonifica"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Factor_Unitario"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Costo_Bruto"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Porc_Descuento"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Descuento"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Porc_ProntoPago"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_ProntoPago"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Costo_Neto"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Porc_Impuesto"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Impuesto"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_SubTotal_Bruto"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_SubTotal_Neto"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Gasto"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Bonificacion_Monto"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Total"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Estado"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Pedido_Esp"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Existencia"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Num_Factura"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Temporada_Cantidad"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Bonifica_CalcIV"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Recibido_Bonifica"))
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Cantidad_Transito"))
                ' A raw expression that yields the summed count, or 0 when B has no value, under
                ' the name Detalle_Cantidad_Conteo that the outer query reads.
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TField("", "ISNULL( B.Detalle_Cantidad_Conteo ,0) Detalle_Cantidad_Conteo"))
                ' An empty-string placeholder that fills the 39th union column.
                Tb_Detalle_OL.Selected(New WELVAVEX.AccesoDatos.TValue("''", "Articulo_Nombre"))
                Tb_Detalle_OL.From(New WELVAVEX.AccesoDatos.TFrom("Orden_Local_Detalle", "A", True))
                Tb_Detalle_OL.From(join_Temp)
                Tb_Detalle_OL.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
                Tb_Detalle_OL.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
                Tb_Detalle_OL.Where(New AccesoDatos.TField("A", "Orden_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Orden_Id))
                ' Repeats Tb_Temp's columns and filters for the second half of the union. Any
                ' change to the filters in Tb_Temp must also be made here, or the two halves would
                ' sum different counts.
                Dim Tb_Detalle_Conteo As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                Tb_Detalle_Conteo.Selected(New WELVAVEX.AccesoDatos.TField("Emp_id"))
                Tb_Detalle_Conteo.Selected(New WELVAVEX.AccesoDatos.TField("Suc_id"))
                Tb_Detalle_Conteo.Selected(New WELVAVEX.AccesoDatos.TField("Articulo_Id"))
                Tb_Detalle_Conteo.Selected(New WELVAVEX.AccesoDatos.TField("Conteo_Documento"))
                Tb_Detalle_Conteo.Selected(New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("Detalle_Cantidad_Conteo"), "Detalle_Cantidad_Conteo"))
                ' Counted-only rows carry this literal into the union's Articulo_Nombre column.
                ' The outer select never reads that column; it takes names from B.
                Tb_Detalle_Conteo.Selected(New WELVAVEX.AccesoDatos.TValue("'no definido'", "Articulo_Nombre"))
                Tb_Detalle_Conteo.From(New WELVAVEX.AccesoDatos.TFrom("INV_Conteo_Entrada_Detalle", True))
                Tb_Detalle_Conteo.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
                Tb_Detalle_Conteo.Where(New AccesoDatos.TField("Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
                Tb_Detalle_Conteo.Where(New AccesoDatos.TField("Conteo_Tipo"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Tipo))
                Tb_Detalle_Conteo.Where(New AccesoDatos.TField("Detalle_Estado"), AccesoDatos.OperadoresFiltros.Diferente, New AccesoDatos.TValue("BO"))
                If _Cols.Pedido_Id > 0 Then
                    Tb_Detalle_Conteo.Where(New AccesoDatos.TField("conteo_documento"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Pedido_Id))
                Else
                    Tb_Detalle_Conteo.Where(New AccesoDatos.TField("conteo_documento"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Orden_Id))
                End If
                Tb_Detalle_Conteo.Where(New AccesoDatos.TField("conteo_id"), AccesoDatos.OperadoresFiltros.No_En, New AccesoDatos.TConjunto(str_ConteosWhere))
                Tb_Detalle_Conteo.GroupBy("", "Emp_Id")
                Tb_Detalle_Conteo.GroupBy("", "Suc_id")
                Tb_Detalle_Conteo.GroupBy("", "Articulo_Id")
                Tb_Detalle_Conteo.GroupBy("", "Conteo_Documento")
                ' The right join keeps every summed count row. The order filters sit in the ON
                ' clause rather than in WHERE, so a counted article with no line on this order
                ' still appears, with A's columns null.
                Dim join_Detalle_Conteo As New WELVAVEX.AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Right, Tb_Detalle_Conteo, "B")
                join_Detalle_Conteo.Where(New AccesoDatos.TField("A", "Articulo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Articulo_id"))
                join_Detalle_Conteo.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
                join_Detalle_Conteo.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
                join_Detalle_Conteo.Where(New AccesoDatos.TField("A", "Orden_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Orden_Id))
                ' Second half of the union: counted articles missing from the order. Columns map
                ' by position onto Tb_Detalle_OL's list. Document goes to Orden_Id, 1 to
                ' Detalle_Id and Detalle_Transito, getdate() to Detalle_Fecha, and the count to
                ' Detalle_Bulto and Detalle_Factor_Empaque. 1 also goes to Detalle_Factor_Unitario
                ' and Detalle_Bonifica_CalcIV, the count again to Detalle_Cantidad_Conteo, and the
                ' name literal to Articulo_Nombre. The other money and quantity positions are 0.
                Dim Tb_Conte_No As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TField("B", "Suc_Id"))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TField("B", "Conteo_Documento"))
                ' Adding or removing any Selected call here shifts every later column against the
                ' first half. Count the positions against the Tb_Detalle_OL list before editing.
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(1))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Id"))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(1))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TField("", "getdate()"))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TField("B", "Detalle_Cantidad_Conteo"))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TField("B", "Detalle_Cantidad_Conteo"))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(0))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(0))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(0))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(0))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(0))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(0))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(1))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(0))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(0))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(0))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(0))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(0))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(0))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(0))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(0))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(0))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(0))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(0))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(0))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(0))
                ' Falls in the Detalle_Estado position, so counted-only rows carry state AP while
                ' order lines keep their stored state.
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue("AP"))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(0))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(0))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(0))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(0))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(1))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(0))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TValue(0))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TField("B", "Detalle_Cantidad_Conteo"))
                Tb_Conte_No.Selected(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Nombre"))
                Tb_Conte_No.From(New WELVAVEX.AccesoDatos.TFrom("Orden_Local_Detalle", "A", True))
                Tb_Conte_No.From(join_Detalle_Conteo)
                ' Keeps only the rows the right join could not pair with an order line, so an
                ' article both ordered and counted comes only through the first half. Example:
                ' order lines for articles 10 and 11, counts for 11 and 12. The first half yields
                ' 11, this half yields 12, and article 10, never counted, appears in neither.
                Tb_Conte_No.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Es_Nulo, Nothing)
                ' TUnion combines the two queries into one row source, which the outer query reads
                ' as derived table temp.
                Dim un As New WELVAVEX.AccesoDatos.TUnion(_Transaccion.Conexion)
                un.AddSql(Tb_Detalle_OL)
                un.AddSql(Tb_Conte_No)
                ' Outer select over the union. It adds code, names, Casa, supplier-agency and
                ' warehouse columns and derives the three comparison quantities.
                Dim Tb_Detalle As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Emp_Id"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Suc_Id"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Orden_Id"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Id"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Articulo_Id"))
                ' TIsNull replaces a null article code with an empty string.
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TIsNull(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Codigo_Principal"), New WELVAVEX.AccesoDatos.TValue(""), "Articulo_Codigo_Principal"))
                ' When B.Articulo_Nombre is null, the name falls back to the first non-blank
                ' Detalle_Art_Nombre in the count details for the same company, branch, type,
                ' document and article. The ids are concatenated into the SQL text: with Emp 1,
                ' Suc 2, Tipo 3 and Pedido_Id 45, the subquery filters A1.Conteo_Documento= 45.
                If _Cols.Pedido_Id > 0 Then
                    Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("", " CASE WHEN B.Articulo_Nombre IS NULL THEN (select top(1) Detalle_Art_Nombre from INV_Conteo_Entrada_Detalle A1 where   A1.Emp_Id = " & _Cols.Emp_Id & "  AND   A1.Suc_Id = " & _Cols.Suc_Id & "  AND   A1.Conteo_Tipo = " & _Cols.Tipo & " and A1.Conteo_Documento= " & _Cols.Pedido_Id & " and A1.Detalle_Art_Nombre<>'' and temp.Articulo_Id=A1.Articulo_id ) ELSE  ISNULL( B.Articulo_Nombre,'') END Articulo_Nombre"))
                Else
                    Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("", " CASE WHEN B.Articulo_Nombre IS NULL THEN (select top(1) Detalle_Art_Nombre from INV_Conteo_Entrada_Detalle A1 where   A1.Emp_Id = " & _Cols.Emp_Id & "  AND   A1.Suc_Id = " & _Cols.Suc_Id & "  AND   A1.Conteo_Tipo = " & _Cols.Tipo & " and A1.Conteo_Documento= " & _Cols.Orden_Id & " and A1.Detalle_Art_Nombre<>'' and temp.Articulo_Id=A1.Articulo_id ) ELSE  ISNULL( B.Articulo_Nombre,'') END Articulo_Nombre"))
                End If

                ' A second column named Articulo_Nombre, the plain ISNULL of B's name, follows the
                ' CASE column of the same name.
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TIsNull(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Nombre"), New WELVAVEX.AccesoDatos.TValue(""), "Articulo_Nombre"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TIsNull(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Nombre_Corto"), New WELVAVEX.AccesoDatos.TValue(""), "Articulo_Nombre_Corto"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TIsNull(New WELVAVEX.AccesoDatos.TField("F", "Casa_Nombre"), New WELVAVEX.AccesoDatos.TValue(""), "Casa_Nombre"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Transito"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Fecha"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Bulto"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Factor_Empaque"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Cantidad"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Cancelado"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Recibido"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Sugerido"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Demanda"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Bonifica"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Factor_Unitario"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Costo_Bruto"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Porc_Descuento"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Descuento"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Porc_ProntoPago"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_ProntoPago"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Costo_Neto"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Porc_Impuesto"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Impuesto"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_SubTotal_Bruto"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_SubTotal_Neto"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Gasto"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Bonificacion_Monto"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Total"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Estado"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Pedido_Esp"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Existencia"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Num_Factura"))
                ' Null supplier-agency amounts become 0 through raw ISNULL expressions.
                ' Codigo_Parte below is derived the same way from AxPA_Parte.
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("", "ISNULL(C.AxPA_Impuesto_Especifico,0) AxPA_Impuesto_Especifico"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("", "  ISNULL(C.AxPA_Monto_Estiba,0) AxPA_Monto_Estiba"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("", "ISNULL(B.Articulo_Decimales,0) Articulo_Decimales"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Temporada_Cantidad"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Bonifica_CalcIV"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Recibido_Bonifica"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("", "ISNULL(C.AxPA_Parte,0) Codigo_Parte"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("temp", "Detalle_Cantidad_Transito"))
                ' A null last-purchase date becomes 1900-01-01 and a null quantity becomes 0, so
                ' both columns always hold a value.
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("", "ISNULL(E.AxB_Fec_Ult_Compra ,'1900-01-01') Detalle_Fecha_Ultima_Compra"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("", "ISNULL(E.AxB_Cant_Ult_Compra,0) Detalle_Cantidad_Ultima_Compra"))
                ' Quantity still pending on the line. Example: Detalle_Cantidad 100,
                ' Detalle_Recibido 30 and Detalle_Cancelado 10 give 60. Counted-only rows give 0
                ' because those three positions are 0.
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("", "(temp.detalle_cantidad - temp.detalle_recibido - temp.detalle_cancelado) cant_pedida"))
                ' Billed and scanned quantities both start as the summed count from the union. For
                ' order lines they therefore differ from cant_pedida whenever the counts do not
                ' match the pending amount.
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("", "(Detalle_Cantidad_Conteo) cant_facturada"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("", "(Detalle_Cantidad_Conteo) cant_scaneado"))

                'para Entrada_Pedido y Requisicion
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Ultimo_Costo"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Vence"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Dias_Vence"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Aplica_Lote"))
                ' The union is aliased temp, the name used by every join condition and column
                ' reference in this outer query.
                Tb_Detalle.From(New WELVAVEX.AccesoDatos.TFrom(un, "temp"))
                Tb_Detalle.From(Join_Detalle_fisico)
                Tb_Detalle.From(Det_Proveedor)
                Tb_Detalle.From(Bodega_Art)
                Tb_Detalle.From(Join_Casa)

                ' Open runs the query. On success its table is renamed "Detalle" and added to
                ' _Data before the discount and tax fillers are called, so those calls run with
                ' the detail already in place.
                If Tb_Detalle.Open Then
                    Tb_Detalle.Data.TableName = "Detalle"
                    _Data.Tables.Add(Tb_Detalle.Data)
                    LlenarDescuentosOrdenLocal("")
                    LlenarImpuestosOrdenLocal()
                    Return True
                Else
                    ' Turns the query's own error text into an exception, so the Catch logs it and
                    ' the function returns False. No Detalle table is added in that case.
                    Throw New System.Exception(Tb_Detalle.MSG_Error)
                End If
            Else
                ' With no earlier counts, the order lines are read directly. All three comparison
                ' quantities equal the pending quantity, and no count table is consulted.
                Dim Tb_Detalle As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Id"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Id"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
                ' Unlike the count branch, these article and Casa columns, and the supplier and
                ' warehouse ones below, are not wrapped in ISNULL, so they come through as stored.
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Codigo_Principal"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Nombre"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Nombre_Corto"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("F", "Casa_Nombre"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Transito"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Fecha"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Bulto"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Factor_Empaque"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Cantidad"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Cancelado"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Recibido"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Sugerido"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Demanda"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Bonifica"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Factor_Unitario"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Costo_Bruto"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Porc_Descuento"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Descuento"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Porc_ProntoPago"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_ProntoPago"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Costo_Neto"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Porc_Impuesto"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Impuesto"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_SubTotal_Bruto"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_SubTotal_Neto"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Gasto"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Bonificacion_Monto"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Total"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Estado"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Pedido_Esp"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Existencia"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Num_Factura"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("C", "AxPA_Impuesto_Especifico"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("C", "AxPA_Monto_Estiba"))

                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Decimales"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Temporada_Cantidad"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Bonifica_CalcIV"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Recibido_Bonifica"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("C", "AxPA_Parte", "Codigo_Parte"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Cantidad_Transito"))
                ' The last-purchase columns are renamed to the same names the count branch gives
                ' them.
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("E", "AxB_Fec_Ult_Compra", "Detalle_Fecha_Ultima_Compra"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("E", "AxB_Cant_Ult_Compra", "Detalle_Cantidad_Ultima_Compra"))
                ' This branch also returns Detalle_Costo_Bruto_Original and
                ' Detalle_Impuesto_Bonifica, plus Detalle_Costo_Bruto under the extra names
                ' Detalle_Factura and Detalle_Costo. The count branch selects none of these.
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Costo_Bruto_Original"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Costo_Bruto", "Detalle_Factura"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Costo_Bruto", "Detalle_Costo"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Impuesto_Bonifica"))

                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Aplica_Lote"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Vence"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Dias_Vence"))
                ' Same pending-quantity formula as the count branch, used here for all three
                ' columns: 100 ordered, 30 received and 10 cancelled give 60 pending, billed and
                ' scanned.
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("", "(A.Detalle_Cantidad - A.Detalle_Recibido - A.Detalle_Cancelado) cant_pedida"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("", "(A.Detalle_Cantidad - A.Detalle_Recibido - A.Detalle_Cancelado) cant_facturada"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("", "(A.Detalle_Cantidad - A.Detalle_Recibido - A.Detalle_Cancelado) cant_scaneado"))
                Tb_Detalle.Selected(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Ultimo_Costo"))
                ' Tables are listed separately and joined by the equality conditions in the WHERE
                ' below, which act as inner joins. A line lacking an Articulo, supplier-agency,
                ' warehouse or Casa match is left out.
                Tb_Detalle.From(New WELVAVEX.AccesoDatos.TFrom("Orden_Local_Detalle", "A", True))
                Tb_Detalle.From(New WELVAVEX.AccesoDatos.TFrom("Articulo", "B", True))
                Tb_Detalle.From(New WELVAVEX.AccesoDatos.TFrom("Articulo_X_Proveedor_Agencia", "C", True))
                Tb_Detalle.From(New WELVAVEX.AccesoDatos.TFrom("Articulo_X_Bodega", "E", True))
                Tb_Detalle.From(New WELVAVEX.AccesoDatos.TFrom("Casa", "F", True))
                Tb_Detalle.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
                Tb_Detalle.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
                Tb_Detalle.Where(New AccesoDatos.TField("A", "Orden_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Orden_Id))
                Tb_Detalle.Where(New AccesoDatos.TField("B", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Emp_Id"))
                Tb_Detalle.Where(New AccesoDatos.TField("B", "Articulo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Articulo_Id"))
                Tb_Detalle.Where(New AccesoDatos.TField("C", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Emp_Id"))
                Tb_Detalle.Where(New AccesoDatos.TField("C", "Articulo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Articulo_Id"))
                ' Same header dependency as the count branch: row 0 of "Encabezado" supplies
                ' agency and supplier.
                Tb_Detalle.Where(New AccesoDatos.TField("C", "Agencia_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField(CStr(_Data.Tables("Encabezado").Rows(0).Item("Agencia_Id"))))
                Tb_Detalle.Where(New AccesoDatos.TField("C", "Prov_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField(CStr(_Data.Tables("Encabezado").Rows(0).Item("Prov_Id"))))
                Tb_Detalle.Where(New AccesoDatos.TField("E", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Emp_Id"))
                Tb_Detalle.Where(New AccesoDatos.TField("E", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Suc_Id"))
                ' The warehouse row must belong to _Cols.Bodega_Id, matching the Bodega_Art join
                ' of the count branch.
                Tb_Detalle.Where(New AccesoDatos.TField("E", "Bodega_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Bodega_Id))
                Tb_Detalle.Where(New AccesoDatos.TField("E", "Articulo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Articulo_Id"))
                Tb_Detalle.Where(New AccesoDatos.TField("F", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Emp_Id"))
                Tb_Detalle.Where(New AccesoDatos.TField("F", "Casa_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Casa_Id"))


                ' Same completion as the count branch: name the table "Detalle", add it to _Data,
                ' then run discounts and taxes.
                If Tb_Detalle.Open Then
                    Tb_Detalle.Data.TableName = "Detalle"
                    _Data.Tables.Add(Tb_Detalle.Data)
                    LlenarDescuentosOrdenLocal("")
                    LlenarImpuestosOrdenLocal()
                    Return True
                Else
                    Throw New System.Exception(Tb_Detalle.MSG_Error)
                End If
            End If
        Catch ex As Exception
            ' Every failure path ends here. The message is saved with "LlenarDetalleOrdenLocal" as
            ' context and kept in _MsgError for callers, and False is returned instead of
            ' rethrowing.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "LlenarDetalleOrdenLocal")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
