' Loads the lines of one local order into a table named Detalle inside the shared _Data set, and
' merges in quantities from incoming counts when any exist. LlenarDetalleOrdenLocal first
' refreshes the counts and gathers their ids. With counts, it builds a union of the order's lines,
' each left-joined to its summed counted quantity, and the counted articles that have no line in
' the order. It then enriches that union with article, supplier-agency, warehouse and house data.
' Without counts, it runs one plain query whose quantities all equal the pending quantity. Both
' paths fill Equivalente_Id per row, add Detalle to _Data and then load discounts and taxes; any
' failure is logged and reported as False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES.Metodos

Partial Public Class TOrdenLocal
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Metodos Privados de Lectura"
    ''' <summary>
    ''' Returns True once Detalle is in _Data and discounts and taxes have been loaded. Needs _Cols
    ''' filled and an Encabezado table with at least one row, because Agencia_Id and Prov_Id are
    ''' read from Rows(0). If Encabezado is missing or empty, the lookup throws and the catch turns
    ''' it into a False result.
    ''' </summary>
    Private Function LlenarDetalleOrdenLocal() As Boolean
        Try
            ' Runs before the Conteos table is inspected. From here on, whether counts exist is
            ' decided only by that table being present and having rows.
            LlenarConteosEntrada(_Cols.Tipo)

            Dim Ids_Conteo As String = Nothing
            Dim Ids_Conteo_IN As String = Nothing
            Dim Dr_Conteo As DataRow = Nothing
            Dim Hay_Conteo As Boolean = False

            ' Hay_Conteo stays False when there is no Conteos table or it is empty, and that sends
            ' control to the simpler query in the Else branch.
            If _Data.Tables.Contains("Conteos") AndAlso _Data.Tables("Conteos").Rows.Count >= 1 Then
                Hay_Conteo = True
                For Each Dr_Conteo In _Data.Tables("Conteos").Rows()
                    ' Both branches append the id and a trailing comma, so the list grows the same
                    ' way whatever its state.
                    If Ids_Conteo = Nothing Then
                        Ids_Conteo &= Dr_Conteo("Conteo_Id").ToString & ","
                    Else
                        Ids_Conteo &= Dr_Conteo("Conteo_Id").ToString & ","
                    End If
                Next
                ' Drops the final comma to get an IN list; for example, ids 4 and 7 build "4,7,"
                ' and become "4,7".
                Ids_Conteo_IN = Ids_Conteo.TrimEnd(","c)
            End If

            If (Hay_Conteo = True) Then

                ' Inner subquery: total counted quantity per company, branch, article and counted
                ' document. It is used below as alias B and joined to the order lines.
                Dim Q_TEMP As New TQuery(_Transaccion.Conexion)
                Q_TEMP.Selected(New TField("Emp_id"))
                Q_TEMP.Selected(New TField("Suc_id"))
                Q_TEMP.Selected(New TField("Articulo_Id"))
                Q_TEMP.Selected(New TField("Conteo_Documento"))
                Q_TEMP.Selected(New TSum(New TField("Detalle_Cantidad_Conteo"), "Detalle_Cantidad_Conteo"))
                Q_TEMP.From(New TFrom("INV_Conteo_Entrada_Detalle", True))

                Q_TEMP.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                Q_TEMP.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                ' Limits the counts to the same type as the order and leaves out details whose
                ' state is BO.
                Q_TEMP.Where(New TField("Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
                Q_TEMP.Where(New TField("Detalle_Estado"), OperadoresFiltros.Diferente, New TValue("BO"))
                ' The counted document is matched against Pedido_Id when it is positive and
                ' otherwise against Orden_Id. The same choice is repeated in Q_TEMP2 and in the
                ' name lookup, so all three read the same counts.
                If (_Cols.Pedido_Id > 0) Then
                    Q_TEMP.Where(New TField("conteo_documento"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
                Else
                    Q_TEMP.Where(New TField("conteo_documento"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
                End If

                ' Only the counts collected from the Conteos table above are summed. The grouping
                ' below then yields one row per article of that document.
                Q_TEMP.Where(New TField("conteo_id"), OperadoresFiltros.En, New TConjunto(Ids_Conteo_IN))
                Q_TEMP.GroupBy("", "Emp_Id")
                Q_TEMP.GroupBy("", "Suc_id")
                Q_TEMP.GroupBy("", "Articulo_Id")
                Q_TEMP.GroupBy("", "Conteo_Documento")

                ' A left join keeps every line of the order even when its article was not counted;
                ' Q later replaces the missing sum with 0.
                Dim J_TEMP As New TJoin(TTipoJoin.Left, Q_TEMP, "B")

                J_TEMP.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))

                ' J1, J5, J2 and J4 are attached to the outer query Q1, whose FROM is the union
                ' aliased temp. They are all left joins, so rows without catalogue, house, agency
                ' or warehouse data still survive.
                Dim J1 As New TJoin(TTipoJoin.Left, "Articulo", "B", True)
                J1.Where(New TField("temp", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                J1.Where(New TField("temp", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))

                ' J5 hangs off the article row B, not off temp, so the house name is found through
                ' the article's Casa_Id.
                Dim J5 As New TJoin(TTipoJoin.Left, "Casa", "F", True)
                J5.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
                J5.Where(New TField("B", "Casa_Id"), OperadoresFiltros.Igual, New TField("F", "Casa_Id"))

                Dim J2 As New TJoin(TTipoJoin.Left, "Articulo_X_Proveedor_Agencia", "C", True)
                J2.Where(New TField("temp", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                J2.Where(New TField("temp", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_id"))
                ' The agency and the provider come from the first row of the header. Only the
                ' article terms of this supplier and agency are joined.
                J2.Where(New TField("C", "Agencia_Id"), OperadoresFiltros.Igual, New TField(_Data.Tables("Encabezado").Rows(0).Item("Agencia_Id")))
                J2.Where(New TField("C", "Prov_Id"), OperadoresFiltros.Igual, New TField(_Data.Tables("Encabezado").Rows(0).Item("Prov_Id")))

                ' Warehouse data is limited to the order's Bodega_Id, so last-purchase values come
                ' from that warehouse only.
                Dim J4 As New TJoin(TTipoJoin.Left, "Articulo_X_Bodega", "E", True)
                J4.Where(New TField("temp", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                J4.Where(New TField("temp", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
                J4.Where(New TField("temp", "Articulo_Id"), OperadoresFiltros.Igual, New TField("E", "Articulo_Id"))
                J4.Where(New TField("E", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))

                ' First half of the union: every detail line of this order together with its
                ' counted quantity. Its 40 columns set the names and the order that Q_TEMP3 has to
                ' follow position by position.
                Dim Q As New TQuery(_Transaccion.Conexion)
                Q.Selected(New TField("A", "Emp_Id"))
                Q.Selected(New TField("A", "Suc_Id"))
                Q.Selected(New TField("A", "Orden_Id"))
                Q.Selected(New TField("A", "Detalle_Id"))
                Q.Selected(New TField("A", "Articulo_Id"))
                Q.Selected(New TField("A", "Detalle_Transito"))
                Q.Selected(New TField("A", "Detalle_Fecha"))
                Q.Selected(New TField("A", "Detalle_Bulto"))
                Q.Selected(New TField("A", "Detalle_Factor_Empaque"))
                Q.Selected(New TField("A", "Detalle_Cantidad"))
                Q.Selected(New TField("A", "Detalle_Cancelado"))
                Q.Selected(New TField("A", "Detalle_Recibido"))
                Q.Selected(New TField("A", "Detalle_Sugerido"))
                Q.Selected(New TField("A", "Detalle_Demanda"))
                Q.Selected(New TField("A", "Detalle_Bonifica"))
                Q.Selected(New TField("A", "Detalle_Factor_Unitario"))
                Q.Selected(New TField("A", "Detalle_Costo_Bruto"))
                Q.Selected(New TField("A", "Detalle_Costo_Bruto_Original"))
                Q.Selected(New TField("A", "Detalle_Porc_Descuento"))
                Q.Selected(New TField("A", "Detalle_Descuento"))
                Q.Selected(New TField("A", "Detalle_Porc_ProntoPago"))
                Q.Selected(New TField("A", "Detalle_ProntoPago"))
                Q.Selected(New TField("A", "Detalle_Costo_Neto"))
                Q.Selected(New TField("A", "Detalle_Porc_Impuesto"))
                Q.Selected(New TField("A", "Detalle_Impuesto"))
                Q.Selected(New TField("A", "Detalle_SubTotal_Bruto"))
                Q.Selected(New TField("A", "Detalle_SubTotal_Neto"))
                Q.Selected(New TField("A", "Detalle_Gasto"))
                Q.Selected(New TField("A", "Detalle_Bonificacion_Monto"))
                Q.Selected(New TField("A", "Detalle_Total"))
                Q.Selected(New TField("A", "Detalle_Estado"))
                Q.Selected(New TField("A", "Detalle_Pedido_Esp"))
                Q.Selected(New TField("A", "Detalle_Existencia"))
                Q.Selected(New TField("A", "Detalle_Num_Factura"))
                Q.Selected(New TField("A", "Temporada_Cantidad"))
                Q.Selected(New TField("A", "Detalle_Bonifica_CalcIV"))
                Q.Selected(New TField("A", "Detalle_Recibido_Bonifica"))
                Q.Selected(New TField("A", "Detalle_Cantidad_Transito"))
                ' The raw expression turns a missing sum from the left join into 0, so uncounted
                ' lines show a counted quantity of 0.
                Q.Selected(New TField("", "ISNULL( B.Detalle_Cantidad_Conteo ,0) Detalle_Cantidad_Conteo"))
                ' An empty name keeps this column in line with the Articulo_Nombre that Q_TEMP3
                ' supplies in the same position.
                Q.Selected(New TValue("''", "Articulo_Nombre"))

                Q.From(New TFrom("Orden_Local_Detalle", "A", True))
                Q.From(J_TEMP)

                Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                Q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                Q.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))


                '                TABLA JOIN PRODUTOS PRINCIPAL
                Dim Q_TEMP2 As New TQuery(_Transaccion.Conexion)
                ' Q_TEMP2 repeats the aggregation of Q_TEMP with the same filters. It also tags
                ' each row with the name 'no definido', which the second half of the union carries
                ' as its Articulo_Nombre.
                Q_TEMP2.Selected(New TField("Emp_id"))
                Q_TEMP2.Selected(New TField("Suc_id"))
                Q_TEMP2.Selected(New TField("Articulo_Id"))
                Q_TEMP2.Selected(New TField("Conteo_Documento"))
                Q_TEMP2.Selected(New TSum(New TField("Detalle_Cantidad_Conteo"), "Detalle_Cantidad_Conteo"))
                Q_TEMP2.Selected(New TValue("'no definido'", "Articulo_Nombre"))
                Q_TEMP2.From(New TFrom("INV_Conteo_Entrada_Detalle", True))

                Q_TEMP2.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                Q_TEMP2.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                Q_TEMP2.Where(New TField("Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
                Q_TEMP2.Where(New TField("Detalle_Estado"), OperadoresFiltros.Diferente, New TValue("BO"))

                If (_Cols.Pedido_Id > 0) Then
                    Q_TEMP2.Where(New TField("conteo_documento"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
                Else
                    Q_TEMP2.Where(New TField("conteo_documento"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
                End If

                Q_TEMP2.Where(New TField("conteo_id"), OperadoresFiltros.En, New TConjunto(Ids_Conteo_IN))
                Q_TEMP2.GroupBy("", "Emp_Id")
                Q_TEMP2.GroupBy("", "Suc_id")
                Q_TEMP2.GroupBy("", "Articulo_Id")
                Q_TEMP2.GroupBy("", "Conteo_Documento")

                ' A right join keeps every counted article, including those with no line in the
                ' order.
                Dim J_TEMP2 As New TJoin(TTipoJoin.Right, Q_TEMP2, "B")
                J_TEMP2.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))
                ' The order filters sit in the ON clause, not in a WHERE. Lines of other orders
                ' therefore just fail to match, instead of removing counted rows.
                J_TEMP2.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                J_TEMP2.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                J_TEMP2.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))

                '                TABLA DE  NODIFICACIOES POR detalle que no estan en fisica
                Dim Q_TEMP3 As New TQuery(_Transaccion.Conexion)
                ' Each selected value lands under the column name of Q at the same position, in
                ' the same 40-column order. Conteo_Documento fills Orden_Id, and the constants 1
                ' fill Detalle_Id and Detalle_Transito.
                Q_TEMP3.Selected(New TField("B", "Emp_Id"))
                Q_TEMP3.Selected(New TField("B", "Suc_Id"))
                Q_TEMP3.Selected(New TField("B", "Conteo_Documento"))
                Q_TEMP3.Selected(New TValue(1))
                Q_TEMP3.Selected(New TField("B", "Articulo_Id"))
                Q_TEMP3.Selected(New TValue(1))
                Q_TEMP3.Selected(New TField("", "getdate()")) 'detalle_fecha
                Q_TEMP3.Selected(New TField("B", "Detalle_Cantidad_Conteo")) 'detalle_bulto
                Q_TEMP3.Selected(New TField("B", "Detalle_Cantidad_Conteo"))
                ' These three zeros fill Detalle_Cantidad, Detalle_Cancelado and Detalle_Recibido.
                ' As a result, cant_pedida later works out to 0 for counted articles that are not
                ' in the order.
                Q_TEMP3.Selected(New TValue(0))
                Q_TEMP3.Selected(New TValue(0))
                Q_TEMP3.Selected(New TValue(0))
                Q_TEMP3.Selected(New TValue(0))
                Q_TEMP3.Selected(New TValue(0))
                Q_TEMP3.Selected(New TValue(0))
                ' Detalle_Factor_Unitario is set to 1; the cost, discount, tax and total positions
                ' around it are 0.
                Q_TEMP3.Selected(New TValue(1))
                Q_TEMP3.Selected(New TValue(0))
                Q_TEMP3.Selected(New TValue(0))
                Q_TEMP3.Selected(New TValue(0))
                Q_TEMP3.Selected(New TValue(0))
                Q_TEMP3.Selected(New TValue(0))
                Q_TEMP3.Selected(New TValue(0))
                Q_TEMP3.Selected(New TValue(0))
                Q_TEMP3.Selected(New TValue(0))
                Q_TEMP3.Selected(New TValue(0))
                Q_TEMP3.Selected(New TValue(0))
                Q_TEMP3.Selected(New TValue(0))
                Q_TEMP3.Selected(New TValue(0))
                Q_TEMP3.Selected(New TValue(0))
                Q_TEMP3.Selected(New TValue(0))
                ' Rows added from the counts get the state AP in the Detalle_Estado position.
                Q_TEMP3.Selected(New TValue("AP"))
                Q_TEMP3.Selected(New TValue(0))
                Q_TEMP3.Selected(New TValue(0))
                Q_TEMP3.Selected(New TValue(0))
                Q_TEMP3.Selected(New TValue(0))
                ' Detalle_Bonifica_CalcIV position receives 1; Detalle_Recibido_Bonifica and
                ' Detalle_Cantidad_Transito follow as 0.
                Q_TEMP3.Selected(New TValue(1))
                Q_TEMP3.Selected(New TValue(0))
                Q_TEMP3.Selected(New TValue(0))
                ' The last two positions match Detalle_Cantidad_Conteo and Articulo_Nombre of Q,
                ' so counted rows bring along their quantity and the 'no definido' name.
                Q_TEMP3.Selected(New TField("B", "Detalle_Cantidad_Conteo"))
                Q_TEMP3.Selected(New TField("B", "Articulo_Nombre"))
                Q_TEMP3.From(New TFrom("Orden_Local_Detalle", "A", True))
                Q_TEMP3.From(J_TEMP2)
                ' Only right-join rows where the order side is null remain: counted articles
                ' absent from the order. This keeps articles that Q already returns from appearing
                ' twice.
                Q_TEMP3.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Es_Nulo, Nothing)

                '                   UNION
                Dim UNION_TEMP1 As New TUnion(_Transaccion.Conexion)
                UNION_TEMP1.AddSql(Q)
                UNION_TEMP1.AddSql(Q_TEMP3)

                ' The outer query reads the union as temp and adds catalogue data through J1, J2,
                ' J4 and J5.
                Dim Q1 As New TQuery(_Transaccion.Conexion)

                Q1.Selected(New TField("temp", "Emp_Id"))
                Q1.Selected(New TField("temp", "Suc_Id"))
                Q1.Selected(New TField("temp", "Orden_Id"))
                Q1.Selected(New TField("temp", "Detalle_Id"))
                Q1.Selected(New TField("temp", "Articulo_Id"))
                ' Articles missing from the catalogue get an empty main code instead of null.
                Q1.Selected(New TIsNull(New TField("B", "Articulo_Codigo_Principal"), New TValue(""), "Articulo_Codigo_Principal"))
                ' When the catalogue has no name for the article, the name is taken from the first
                ' non-empty Detalle_Art_Nombre among the count details. Those details are matched
                ' by company, branch, type, document and article. The ids are written into the SQL
                ' text directly.
                If (_Cols.Pedido_Id > 0) Then
                    Q1.Selected(New TField("", " CASE WHEN " & "B.Articulo_Nombre" & " IS NULL" & " THEN " & "(select top(1) Detalle_Art_Nombre from INV_Conteo_Entrada_Detalle A1 where " &
                                           "  A1.Emp_Id = " & _Cols.Emp_Id & "  AND " &
                                           "  A1.Suc_Id = " & _Cols.Suc_Id & "  AND " &
                                           "  A1.Conteo_Tipo = " & _Cols.Tipo & " and A1.Conteo_Documento= " & _Cols.Pedido_Id & " and A1.Detalle_Art_Nombre<>''" & " and temp.Articulo_Id=A1.Articulo_id )" &
                                           " ELSE " & " " &
                                           "ISNULL( " & "B.Articulo_Nombre" & ",'')" & " END " & "Articulo_Nombre"))
                Else
                    Q1.Selected(New TField("", " CASE WHEN " & "B.Articulo_Nombre" & " IS NULL" & " THEN " & "(select top(1) Detalle_Art_Nombre from INV_Conteo_Entrada_Detalle A1 where " &
                                           "  A1.Emp_Id = " & _Cols.Emp_Id & "  AND " &
                                           "  A1.Suc_Id = " & _Cols.Suc_Id & "  AND " &
                                           "  A1.Conteo_Tipo = " & _Cols.Tipo & " and A1.Conteo_Documento= " & _Cols.Orden_Id & " and A1.Detalle_Art_Nombre<>''" & " and temp.Articulo_Id=A1.Articulo_id )" &
                                           " ELSE " & " " &
                                           "ISNULL( " & "B.Articulo_Nombre" & ",'')" & " END " & "Articulo_Nombre"))
                End If
                Q1.Selected(New TIsNull(New TField("B", "Articulo_Nombre"), New TValue(""), "Articulo_Nombre"))
                Q1.Selected(New TIsNull(New TField("B", "Articulo_Nombre_Corto"), New TValue(""), "Articulo_Nombre_Corto"))
                Q1.Selected(New TIsNull(New TField("F", "Casa_Nombre"), New TValue(""), "Casa_Nombre"))
                Q1.Selected(New TField("temp", "Detalle_Transito"))
                Q1.Selected(New TField("temp", "Detalle_Fecha"))
                Q1.Selected(New TField("temp", "Detalle_Bulto"))
                Q1.Selected(New TField("temp", "Detalle_Factor_Empaque"))
                Q1.Selected(New TField("temp", "Detalle_Cantidad"))
                Q1.Selected(New TField("temp", "Detalle_Cancelado"))
                Q1.Selected(New TField("temp", "Detalle_Recibido"))
                Q1.Selected(New TField("temp", "Detalle_Sugerido"))
                Q1.Selected(New TField("temp", "Detalle_Demanda"))
                Q1.Selected(New TField("temp", "Detalle_Bonifica"))
                Q1.Selected(New TField("temp", "Detalle_Factor_Unitario"))
                Q1.Selected(New TField("temp", "Detalle_Costo_Bruto"))
                Q1.Selected(New TField("temp", "Detalle_Costo_Bruto_Original"))
                Q1.Selected(New TField("temp", "Detalle_Porc_Descuento"))
                Q1.Selected(New TField("temp", "Detalle_Descuento"))
                Q1.Selected(New TField("temp", "Detalle_Porc_ProntoPago"))
                Q1.Selected(New TField("temp", "Detalle_ProntoPago"))
                Q1.Selected(New TField("temp", "Detalle_Costo_Neto"))
                Q1.Selected(New TField("temp", "Detalle_Porc_Impuesto"))
                Q1.Selected(New TField("temp", "Detalle_Impuesto"))
                Q1.Selected(New TField("temp", "Detalle_SubTotal_Bruto"))
                Q1.Selected(New TField("temp", "Detalle_SubTotal_Neto"))
                Q1.Selected(New TField("temp", "Detalle_Gasto"))
                Q1.Selected(New TField("temp", "Detalle_Bonificacion_Monto"))
                Q1.Selected(New TField("temp", "Detalle_Total"))
                Q1.Selected(New TField("temp", "Detalle_Estado"))
                Q1.Selected(New TField("temp", "Detalle_Pedido_Esp"))
                Q1.Selected(New TField("temp", "Detalle_Existencia"))
                Q1.Selected(New TField("temp", "Detalle_Num_Factura"))
                ' The ISNULL defaults let rows without an agency or article match show 0 for
                ' specific tax, stowage amount and decimals.
                Q1.Selected(New TField("", "ISNULL(C.AxPA_Impuesto_Especifico,0) AxPA_Impuesto_Especifico"))
                Q1.Selected(New TField("", "  ISNULL(C.AxPA_Monto_Estiba,0) AxPA_Monto_Estiba"))
                Q1.Selected(New TField("", "ISNULL(B.Articulo_Decimales,0) Articulo_Decimales"))
                Q1.Selected(New TField("temp", "Temporada_Cantidad"))
                Q1.Selected(New TField("temp", "Detalle_Bonifica_CalcIV"))
                Q1.Selected(New TField("temp", "Detalle_Recibido_Bonifica"))
                Q1.Selected(New TField("", "ISNULL(C.AxPA_Parte,0) Codigo_Parte"))
                Q1.Selected(New TField("temp", "Detalle_Cantidad_Transito"))
                ' When the article has no row for the warehouse, the last purchase date falls back
                ' to 1900-01-01 and the quantity to 0.
                Q1.Selected(New TField("", "ISNULL(E.AxB_Fec_Ult_Compra ,'1900-01-01') Detalle_Fecha_Ultima_Compra"))
                Q1.Selected(New TField("", "ISNULL(E.AxB_Cant_Ult_Compra,0) Detalle_Cantidad_Ultima_Compra"))
                ' Pending quantity; for example, quantity 12, received 5 and cancelled 2 give 5.
                ' For counted rows that are not in the order, all three values are 0, so the
                ' result is 0.
                Q1.Selected(New TField("", "(temp.detalle_cantidad - temp.detalle_recibido - temp.detalle_cancelado) cant_pedida"))
                ' Both the invoiced and the scanned quantity start at the counted quantity from
                ' the union.
                Q1.Selected(New TField("", "(Detalle_Cantidad_Conteo) cant_facturada"))
                Q1.Selected(New TField("", "(Detalle_Cantidad_Conteo) cant_scaneado")) 'cantidad scaneada
                ' Empty placeholder column that is filled row by row after the query opens.
                Q1.Selected(New TField("", "'' Equivalente_Id"))
                Q1.Selected(New TField("B", "Articulo_Vence"))
                Q1.Selected(New TField("B", "Articulo_Dias_Vence"))
                Q1.Selected(New TField("B", "Articulo_Aplica_Lote"))

                ' The union becomes the base table of the outer query. The joins that follow refer
                ' to it by the alias temp.
                Q1.From(New TFrom(UNION_TEMP1, "temp"))
                Q1.From(J1)
                Q1.From(J2)
                Q1.From(J4)
                Q1.From(J5)

                ' Open runs the SQL. On success Q1.Data holds the rows; on failure the message is
                ' in MSG_Error.
                If Q1.Open Then
                    If Q1.Data.Rows.Count > 0 Then
                        For Each _Dr As DataRow In Q1.Data.Rows()
                            ' Each row's equivalent is looked up by company and by the article id
                            ' as a string, and replaces the empty placeholder.
                            _Dr("Equivalente_Id") = Obtener_Equivalente(_Cols.Emp_Id, CType(_Dr("Articulo_Id"), String))
                        Next
                    End If
                    ' Tables.Add throws if _Data already contains a table named Detalle. That
                    ' error also reaches the catch and makes the method return False.
                    Q1.Data.TableName = "Detalle"
                    _Data.Tables.Add(Q1.Data)
                    ' Discounts and taxes are loaded only after Detalle has been added to _Data,
                    ' and only when the query succeeded.
                    LlenarDescuentosOrdenLocal("")
                    LlenarImpuestosOrdenLocal()
                    Return True
                Else
                    ' A failed Open is turned into an exception, so it is logged and reported
                    ' through the same catch.
                    Throw New Exception(Q1.MSG_Error)
                End If
            Else

                ' This path is used when there are no counts: only the order's own lines, with no
                ' counted quantities.
                Dim Q1 As New TQuery(_Transaccion.Conexion)
                Q1.Selected(New TField("A", "Emp_Id"))
                Q1.Selected(New TField("A", "Suc_Id"))
                Q1.Selected(New TField("A", "Orden_Id"))
                Q1.Selected(New TField("A", "Detalle_Id"))
                Q1.Selected(New TField("A", "Articulo_Id"))
                Q1.Selected(New TField("B", "Articulo_Codigo_Principal"))
                Q1.Selected(New TField("B", "Articulo_Nombre"))
                Q1.Selected(New TField("B", "Articulo_Nombre_Corto"))
                Q1.Selected(New TField("F", "Casa_Nombre"))
                Q1.Selected(New TField("A", "Detalle_Transito"))
                Q1.Selected(New TField("A", "Detalle_Fecha"))
                Q1.Selected(New TField("A", "Detalle_Bulto"))
                Q1.Selected(New TField("A", "Detalle_Factor_Empaque"))
                Q1.Selected(New TField("A", "Detalle_Cantidad"))
                Q1.Selected(New TField("A", "Detalle_Cancelado"))
                Q1.Selected(New TField("A", "Detalle_Recibido"))
                Q1.Selected(New TField("A", "Detalle_Sugerido"))
                Q1.Selected(New TField("A", "Detalle_Demanda"))
                Q1.Selected(New TField("A", "Detalle_Bonifica"))
                Q1.Selected(New TField("A", "Detalle_Factor_Unitario"))
                Q1.Selected(New TField("A", "Detalle_Costo_Bruto"))
                Q1.Selected(New TField("A", "Detalle_Porc_Descuento"))
                Q1.Selected(New TField("A", "Detalle_Descuento"))
                Q1.Selected(New TField("A", "Detalle_Porc_ProntoPago"))
                Q1.Selected(New TField("A", "Detalle_ProntoPago"))
                Q1.Selected(New TField("A", "Detalle_Costo_Neto"))
                Q1.Selected(New TField("A", "Detalle_Porc_Impuesto"))
                Q1.Selected(New TField("A", "Detalle_Impuesto"))
                Q1.Selected(New TField("A", "Detalle_SubTotal_Bruto"))
                Q1.Selected(New TField("A", "Detalle_SubTotal_Neto"))
                Q1.Selected(New TField("A", "Detalle_Gasto"))
                Q1.Selected(New TField("A", "Detalle_Bonificacion_Monto"))
                Q1.Selected(New TField("A", "Detalle_Total"))
                Q1.Selected(New TField("A", "Detalle_Estado"))
                Q1.Selected(New TField("A", "Detalle_Pedido_Esp"))
                Q1.Selected(New TField("A", "Detalle_Existencia"))
                Q1.Selected(New TField("A", "Detalle_Num_Factura"))
                Q1.Selected(New TField("C", "AxPA_Impuesto_Especifico"))
                Q1.Selected(New TField("C", "AxPA_Monto_Estiba"))
                Q1.Selected(New TField("B", "Articulo_Decimales"))
                Q1.Selected(New TField("B", "Articulo_Vence"))
                Q1.Selected(New TField("B", "Articulo_Dias_Vence"))
                Q1.Selected(New TField("A", "Temporada_Cantidad"))
                Q1.Selected(New TField("A", "Detalle_Bonifica_CalcIV"))
                Q1.Selected(New TField("A", "Detalle_Recibido_Bonifica"))
                ' AxPA_Parte is renamed Codigo_Parte, and the last-purchase warehouse fields get
                ' the same names as on the path with counts.
                Q1.Selected(New TField("C", "AxPA_Parte", "Codigo_Parte"))
                Q1.Selected(New TField("A", "Detalle_Cantidad_Transito"))
                Q1.Selected(New TField("E", "AxB_Fec_Ult_Compra", "Detalle_Fecha_Ultima_Compra"))
                Q1.Selected(New TField("E", "AxB_Cant_Ult_Compra", "Detalle_Cantidad_Ultima_Compra"))
                Q1.Selected(New TField("A", "Detalle_Costo_Bruto_Original"))
                ' Detalle_Factura and Detalle_Costo are both copies of Detalle_Costo_Bruto under
                ' new names.
                Q1.Selected(New TField("A", "Detalle_Costo_Bruto", "Detalle_Factura"))
                Q1.Selected(New TField("A", "Detalle_Costo_Bruto", "Detalle_Costo"))
                Q1.Selected(New TField("A", "Detalle_Impuesto_Bonifica"))
                Q1.Selected(New TField("B", "Articulo_Aplica_Lote"))
                Q1.Selected(New TField("B", "Articulo_Dias_Vence"))
                Q1.Selected(New TField("B", "Articulo_Vence"))
                ' With no counts, pedida, facturada and scaneado all equal the pending quantity.
                ' For example, 10 ordered, 4 received and 1 cancelled give 5 in each.
                Q1.Selected(New TField("", "(A.Detalle_Cantidad - A.Detalle_Recibido - A.Detalle_Cancelado) cant_pedida"))
                Q1.Selected(New TField("", "(A.Detalle_Cantidad - A.Detalle_Recibido - A.Detalle_Cancelado) cant_facturada"))
                Q1.Selected(New TField("", "(A.Detalle_Cantidad - A.Detalle_Recibido - A.Detalle_Cancelado) cant_scaneado"))
                Q1.Selected(New TField("", "'' Equivalente_Id"))

                ' These tables are linked only by the WHERE equalities below. A line therefore
                ' appears only if it has an article, agency terms for this supplier, a row in the
                ' warehouse and a house.
                Q1.From(New TFrom("Orden_Local_Detalle", "A", True))
                Q1.From(New TFrom("Articulo", "B", True))
                Q1.From(New TFrom("Articulo_X_Proveedor_Agencia", "C", True))
                Q1.From(New TFrom("Articulo_X_Bodega", "E", True))
                Q1.From(New TFrom("Casa", "F", True))

                Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                Q1.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                Q1.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))

                ' Article and house are joined on company and id, the same keys that J1 and J5 use
                ' on the path with counts.
                Q1.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                Q1.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

                Q1.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                Q1.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
                ' Like J2, the agency and provider come from the first header row, and lines
                ' without terms for them are dropped here.
                Q1.Where(New TField("C", "Agencia_Id"), OperadoresFiltros.Igual, New TField(_Data.Tables("Encabezado").Rows(0).Item("Agencia_Id")))
                Q1.Where(New TField("C", "Prov_Id"), OperadoresFiltros.Igual, New TField(_Data.Tables("Encabezado").Rows(0).Item("Prov_Id")))

                Q1.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                Q1.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                ' Warehouse rows are limited to the order's Bodega_Id, matching J4 on the path
                ' with counts.
                Q1.Where(New TField("E", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                Q1.Where(New TField("E", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

                Q1.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                Q1.Where(New TField("F", "Casa_Id"), OperadoresFiltros.Igual, New TField("B", "Casa_Id"))

                ' After a successful open this branch follows the same steps as the path with
                ' counts: equivalents, Detalle, discounts, then taxes.
                If Q1.Open Then
                    If Q1.Data.Rows.Count > 0 Then
                        For Each _Dr As DataRow In Q1.Data.Rows()
                            _Dr("Equivalente_Id") = Obtener_Equivalente(_Cols.Emp_Id, CType(_Dr("Articulo_Id"), String))
                        Next
                    End If
                    Q1.Data.TableName = "Detalle"
                    ' The name Detalle must not already be taken in _Data, or Add throws and the
                    ' method returns False.
                    _Data.Tables.Add(Q1.Data)
                    LlenarDescuentosOrdenLocal("")
                    LlenarImpuestosOrdenLocal()
                    Return True
                Else
                    ' Turns the query's error text into an exception so it is handled in the catch
                    ' below.
                    Throw New Exception(Q1.MSG_Error)
                End If
            End If

        Catch ex As Exception
            ' Logs the message with this object and the method name. _MsgError keeps the text for
            ' callers, which receive False instead of an exception.
            Save_Msg(Me, ex.Message, "LlenarDetalleOrdenLocal")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
