' Turns a web-order prefactura into a purchase order for one supplier agency, then applies and
' sends it. Crear_Orden_Compra loads the web order and has Llenar_Detalle_Orden build one detail
' row per prefactura line, priced from supplier-agency article data. Llenar_Detalle_Orden passes
' each row to Calcular_Totales_Orden, which rewrites the row's amounts and adds them to the
' class-level running totals. Those totals then fill the header, so the detail rows must be filled
' before the header is built. Prefacura_Asociada_PedidoWeb finds the web order, branch, supplier
' and agency tied to a prefactura, and reports 0 as the web order id when there is none.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES

Partial Public Class TOrdenLocal
    Inherits TManagerTable

    ''' <summary>
    ''' Fills pDetalle from the lines of pPrefactura_Id and returns False when the lines cannot be
    ''' read, when the first article has no supplier-agency row, or on any exception, with the
    ''' message left in _MsgError. It also resets and accumulates the class running totals, and may
    ''' add rows to pDescuentos and pImpuestos through the helper calls.
    ''' </summary>
    Private Function Llenar_Detalle_Orden(ByRef pDetalle As DataTable, pDescuentos As DataTable, pImpuestos As DataTable,
                                          pPedidoWeb As TArchivo, pPrefactura_Id As Integer, pProv_Id As Integer, pAgenciaProv_Id As Integer) As Boolean
        Try
            ' vQryDetalle is built once, while vQryLinea is reused for every article and cleared
            ' at the end of each pass.
            Dim vQryLinea As New TQuery(_Transaccion.Conexion)
            Dim vQryDetalle As New TQuery(_Transaccion.Conexion)


            vQryDetalle.Selected(New TField("A", "Articulo_Id"))
            vQryDetalle.Selected(New TField("B", "Articulo_Codigo_Principal"))
            vQryDetalle.Selected(New TField("B", "Articulo_Nombre"))
            vQryDetalle.Selected(New TField("A", "Detalle_Cantidad"))
            vQryDetalle.Selected(New TField("B", "Articulo_Factor_Unidades"))
            vQryDetalle.Selected(New TField("B", "Articulo_Factor_Unitario"))
            vQryDetalle.Selected(New TField("A", "Detalle_Costo_Unitario"))
            vQryDetalle.Selected(New TField("A", "Detalle_Descuento_Porc"))
            vQryDetalle.Selected(New TField("A", "Detalle_Descuento_Monto"))
            vQryDetalle.Selected(New TField("A", "Detalle_Impuesto_Porc"))
            vQryDetalle.Selected(New TField("A", "Detalle_Impuesto_Monto"))
            vQryDetalle.Selected(New TField("C", "AxB_Existencia"))
            ' The field-to-field conditions below join the three tables, so a prefactura line
            ' comes back only if its article exists in Articulo and has a Articulo_x_Bodega row
            ' for the web order's warehouse; lines missing either are left out.
            vQryDetalle.From(New TFrom("PV_Prefactura_Detalle", "A", True))
            vQryDetalle.From(New TFrom("Articulo", "B", True))
            vQryDetalle.From(New TFrom("Articulo_x_Bodega", "C", True))
            vQryDetalle.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pPedidoWeb.Col.Emp_Id))
            ' Company and warehouse come from the web order, but the branch comes from this
            ' object's own _Cols.
            vQryDetalle.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            vQryDetalle.Where(New TField("A", "Prefactura_Id"), OperadoresFiltros.Igual, New TValue(pPrefactura_Id))

            vQryDetalle.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            vQryDetalle.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            vQryDetalle.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            vQryDetalle.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            vQryDetalle.Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pPedidoWeb.Col.Bodega_id))
            vQryDetalle.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            ' Contador becomes Detalle_Id, so the rows added are numbered 1, 2, 3 in the order the
            ' query returns them.
            Dim Contador As Integer = 1

            If vQryDetalle.Open Then
                ' vLinea is declared once, outside the loop, and is never set back to Nothing, so
                ' it is Nothing only until the first article finds a supplier-agency row.
                Dim vLinea As DataRow = Nothing


                ' The totals are zeroed here so that they hold only this call's rows, which
                ' Crear_Orden_Compra then copies into the header.
                _Costo_Bruto = 0.0
                _Descuento = 0.0
                _Impuesto = 0.0
                _Gasto = 0.0
                _Costo_Neto = 0.0
                _Monto_Bonificacion = 0.0

                For Each vRow As DataRow In vQryDetalle.Data.Rows

                    With pPedidoWeb.Col
                        ' The handling charge is worked out in SQL as AxPA_Monto_Estiba times
                        ' (AxPA_Costo - AxPA_Impuesto_Especifico) / 100, and read back as
                        ' Detalle_Gasto. For example, a cost of 250 with a specific tax of 50
                        ' gives 2 for the second part.
                        Dim vFormula1 As New TExpOperation(New TField("AxPA_Costo"), OperacionExp.Resta, New TField("AxPA_Impuesto_Especifico"))
                        Dim vFormula2 As New TExpOperation(vFormula1, OperacionExp.Div, New TValue(100))
                        Dim vFormula3 As New TExpOperation(New TField("AxPA_Monto_Estiba"), OperacionExp.Mult, vFormula2, "Detalle_Gasto")

                        vQryLinea.Selected(New TField("AxPA_Costo"))
                        vQryLinea.Selected(New TField("AxPA_Parte"))
                        vQryLinea.Selected(New TField("AxPA_Bonificacion_Monto"))
                        vQryLinea.Selected(vFormula3)

                        vQryLinea.From(New TFrom("Articulo_x_Proveedor_Agencia", True))

                        vQryLinea.Where(New TField("Emp_Id"), , New TValue(.Emp_Id))
                        vQryLinea.Where(New TField("Prov_Id"), , New TValue(pProv_Id))
                        vQryLinea.Where(New TField("Agencia_Id"), , New TValue(pAgenciaProv_Id))
                        ' Pricing is looked up per supplier, agency and article; if several rows
                        ' match, only the first is read.
                        vQryLinea.Where(New TField("Articulo_Id"), , New TValue(vRow("Articulo_Id")))
                        ' An article with no row here gets no new detail row in this pass.
                        If vQryLinea.Open AndAlso vQryLinea.RowCount > 0 Then
                            vLinea = pDetalle.NewRow
                            vLinea("Emp_Id") = .Emp_Id
                            vLinea("Suc_Id") = _Cols.Suc_Id
                            ' Orden_Id is 0 on every row at this point, on the header as well as
                            ' the details.
                            vLinea("Orden_Id") = 0
                            vLinea("Detalle_Id") = Contador
                            vLinea("Articulo_Id") = vRow("Articulo_Id")
                            vLinea("Codigo_Parte") = vQryLinea.Data.Rows(0)("AxPA_Parte")
                            vLinea("Articulo_Codigo_Principal") = vRow("Articulo_Codigo_Principal")
                            vLinea("Articulo_Nombre") = vRow("Articulo_Nombre")
                            vLinea("Detalle_Transito") = 1
                            vLinea("Detalle_Fecha") = Now
                            vLinea("Detalle_Bulto") = vRow("Detalle_Cantidad")
                            vLinea("Detalle_Factor_Empaque") = vRow("Articulo_Factor_Unidades")
                            vLinea("Detalle_Empaques") = 0
                            vLinea("Detalle_Cantidad") = vRow("Detalle_Cantidad")
                            vLinea("Detalle_Cancelado") = 0
                            vLinea("Detalle_Recibido") = 0
                            vLinea("Detalle_Sugerido") = 0
                            vLinea("Detalle_Bonifica") = 0
                            vLinea("Detalle_Factor_Unitario") = vRow("Articulo_Factor_Unitario")

                            ' Gross cost comes from the supplier-agency cost, while the prefactura
                            ' unit cost feeds only the provisional net cost and the discount
                            ' helper.
                            vLinea("Detalle_Costo_Bruto") = vQryLinea.Data.Rows(0)("AxPA_Costo")
                            vLinea("Detalle_Porc_Descuento") = vRow("Detalle_Descuento_Porc")
                            vLinea("Detalle_Descuento") = vRow("Detalle_Descuento_Monto")
                            vLinea("Detalle_Porc_ProntoPago") = 0
                            vLinea("Detalle_ProntoPago") = 0
                            vLinea("Detalle_Costo_Neto") = vRow("Detalle_Costo_Unitario") - vRow("Detalle_Descuento_Monto")
                            vLinea("Detalle_Porc_Impuesto") = vRow("Detalle_Impuesto_Porc")
                            vLinea("Detalle_Impuesto") = vRow("Detalle_Impuesto_Monto")
                            vLinea("Detalle_Gasto") = vQryLinea.Data.Rows(0)("Detalle_Gasto")
                            vLinea("Detalle_Bonificacion_Monto") = vQryLinea.Data.Rows(0)("AxPA_Bonificacion_Monto")

                            ' These subtotal and total values are provisional:
                            ' Calcular_Totales_Orden later recomputes discount, tax, net cost,
                            ' subtotals and total from the percentages. Until then, only
                            ' Llenar_Detalle_Impuestos sees these figures.
                            vLinea("Detalle_SubTotal_Bruto") = vLinea("Detalle_Costo_Bruto") * vLinea("Detalle_Cantidad")
                            vLinea("Detalle_SubTotal_Neto") = vLinea("Detalle_Costo_Neto") * vLinea("Detalle_Cantidad")
                            vLinea("Detalle_Total") = vLinea("Detalle_SubTotal_Neto") + (vLinea("Detalle_Impuesto") * vLinea("Detalle_Cantidad"))
                            vLinea("Detalle_Estado") = "AP"
                            vLinea("Detalle_Pedido_Esp") = 0
                            vLinea("Temporada_Cantidad") = 0
                            vLinea("Detalle_Existencia") = vRow("AxB_Existencia")

                            ' Discount rows are made only for lines with a positive prefactura
                            ' discount percentage, and they are based on the prefactura unit cost.
                            If vRow("Detalle_Descuento_Porc") > 0 Then
                                Llenar_Detalle_Descuento(pDescuentos, pProv_Id, pAgenciaProv_Id, vRow("Articulo_Id"), vRow("Detalle_Costo_Unitario"), pPedidoWeb)
                            End If

                            If vRow("Detalle_Impuesto_Porc") > 0 Then
                                ' This runs before Calcular_Totales_Orden, so the tax helper sees
                                ' the row with the amounts set above, not the recomputed ones.
                                Llenar_Detalle_Impuestos(pImpuestos, vLinea, pPedidoWeb)
                            End If
                        End If
                        ' Clearing removes the select, from and where parts, so the next article's
                        ' query does not pile up conditions from the previous one.
                        vQryLinea.Clear()

                    End With

                    ' Because vLinea carries over between passes, this Return False is reached
                    ' only when the first article has no supplier-agency row.
                    If Not vLinea Is Nothing Then
                        pDetalle.Rows.Add(vLinea)
                        ' Each added row is recomputed and its quantity-weighted amounts are added
                        ' to the running totals.
                        Calcular_Totales_Orden(vLinea)
                    Else
                        Return False
                    End If
                    Contador += 1
                Next
                ' With no prefactura lines the loop never runs, and the method returns True with
                ' an empty pDetalle and all totals at zero.
                Return True
            Else
                _MsgError = vQryDetalle.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Recomputes one line from its percentages. For example, a gross cost of 100 with 10%
    ''' discount, 13% tax, a Detalle_Gasto of 2 and a quantity of 5 gives a discount of 10 and a tax
    ''' of 90*13/100 = 11.7. The net cost is 100-10+11.7+2 = 103.7, the gross subtotal is 500, and
    ''' both the net subtotal and the total are 518.5.
    ''' </summary>
    Private Sub Calcular_Totales_Orden(pLinea As DataRow)
        Dim vDetalle_Descuento_Monto As Double = pLinea("Detalle_Costo_Bruto") * pLinea("Detalle_Porc_Descuento") / 100
        ' The tax is charged on the cost after discount, not on the gross cost.
        Dim vDetalle_Impuesto_Monto As Double = (pLinea("Detalle_Costo_Bruto") - vDetalle_Descuento_Monto) * pLinea("Detalle_Porc_Impuesto") / 100

        ' The packing factor is replaced by quantity divided by the unit factor, so 24 units with
        ' a factor of 12 give 2.
        pLinea("Detalle_Factor_Empaque") = CDbl(pLinea("Detalle_Cantidad") / pLinea("Detalle_Factor_Unitario"))
        pLinea("Detalle_Descuento") = vDetalle_Descuento_Monto
        pLinea("Detalle_Impuesto") = vDetalle_Impuesto_Monto
        ' Net cost here includes both tax and Detalle_Gasto, which makes Detalle_Total equal to
        ' Detalle_SubTotal_Neto.
        pLinea("Detalle_Costo_Neto") = pLinea("Detalle_Costo_Bruto") - pLinea("Detalle_Descuento") + pLinea("Detalle_Impuesto") + pLinea("Detalle_Gasto")
        pLinea("Detalle_SubTotal_Bruto") = pLinea("Detalle_Costo_Bruto") * pLinea("Detalle_Cantidad")
        pLinea("Detalle_SubTotal_Neto") = pLinea("Detalle_Costo_Neto") * pLinea("Detalle_Cantidad")
        pLinea("Detalle_Total") = pLinea("Detalle_Costo_Neto") * pLinea("Detalle_Cantidad")

        ' Each header total adds per-unit amounts multiplied by the line quantity, so they match
        ' the sums of the line subtotals.
        _Costo_Bruto += pLinea("Detalle_Costo_Bruto") * pLinea("Detalle_Cantidad")
        _Descuento += vDetalle_Descuento_Monto * pLinea("Detalle_Cantidad")
        _Impuesto += vDetalle_Impuesto_Monto * pLinea("Detalle_Cantidad")
        _Gasto += pLinea("Detalle_Gasto") * pLinea("Detalle_Cantidad")
        _Costo_Neto += pLinea("Detalle_Costo_Neto") * pLinea("Detalle_Cantidad")
        _Monto_Bonificacion += pLinea("Detalle_Bonificacion_Monto") * pLinea("Detalle_Cantidad")
    End Sub


    ''' <summary>
    ''' Builds, inserts, applies and sends a purchase order for one web order and supplier agency.
    ''' It returns False with _MsgError set when the web order is missing or yields no detail, and
    ''' False when Insert or Aplicar fails.
    ''' </summary>
    Private Function Crear_Orden_Compra(pPedidoWeb_Id As Integer, pSuc_Id As Integer, pProv_Id As Integer, pAgencia_Id As Integer, pUsuario_Id As Integer, pPrefactura_Id As Integer, pCliente_Id As Integer, pRegInsDespacho As TRegInstruccionDespacho) As Boolean
        Try

            Dim vDtEnc As New DataTable("Encabezado")
            Dim vDtDet As New DataTable("Detalle")
            Dim vDTImps As New DataTable("Impuestos")
            Dim vDTDescs As New DataTable("Descuentos")
            ' The home branch is captured before any other step and is passed to both status-log
            ' calls.
            Dim vSucHome_id As Integer = _Cols.Suc_Id

            ' The four tables get their column structures before any rows are added to them.
            CrearEstructurasOrden(vDtEnc, vDtDet, vDTDescs, vDTImps)
            Dim vPedidoWeb As New TArchivo(_Transaccion.Conexion)

            With vPedidoWeb.Col
                ' The web order is looked up with this object's company but with the pSuc_Id
                ' branch, while the detail query filters on _Cols.Suc_Id.
                .Emp_Id = _Cols.Emp_Id
                .Suc_Id = pSuc_Id
                .PedidoWeb_id = pPedidoWeb_Id

                If vPedidoWeb.ListKey Then
                    ' The header below reads the running totals that this call has just
                    ' accumulated.
                    If Llenar_Detalle_Orden(vDtDet, vDTDescs, vDTImps, vPedidoWeb, pPrefactura_Id, pProv_Id, pAgencia_Id) Then
                        Dim vLineaEnc As DataRow = vDtEnc.NewRow

                        With vPedidoWeb.Col
                            vLineaEnc("Emp_Id") = .Emp_Id
                            vLineaEnc("Suc_Id") = _Cols.Suc_Id
                            vLineaEnc("Orden_Id") = 0
                            vLineaEnc("Bodega_Id") = .Bodega_id
                            vLineaEnc("Prov_Id") = pProv_Id
                            vLineaEnc("Agencia_Id") = pAgencia_Id
                            vLineaEnc("Orden_Descuento_Global") = 0
                            ' The header is written already in state AP, with both the creation
                            ' and the apply fields set to the current time and user.
                            vLineaEnc("Orden_Observacion") = "Orden de compra generada a partir de Pedido Web"
                            vLineaEnc("Orden_Costo_Bruto") = _Costo_Bruto
                            vLineaEnc("Orden_Descuento") = _Descuento
                            vLineaEnc("Orden_ProntoPago") = 0
                            vLineaEnc("Orden_Impuesto") = _Impuesto
                            vLineaEnc("Orden_Gasto") = _Gasto
                            vLineaEnc("Orden_Bonificacion_Monto") = _Monto_Bonificacion
                            vLineaEnc("Orden_Costo_Neto") = _Costo_Neto
                            vLineaEnc("Orden_Estado") = "AP"
                            vLineaEnc("Orden_Consignacion") = False
                            vLineaEnc("Orden_Fecha_Crea") = Now
                            vLineaEnc("Orden_Usuario_Crea") = pUsuario_Id
                            vLineaEnc("Orden_Fecha_Aplica") = Now
                            vLineaEnc("Orden_Usuario_Aplica") = pUsuario_Id
                            ' The annul fields get a fixed 1900-01-01 date and user 0 instead of
                            ' being left empty.
                            vLineaEnc("Orden_Fecha_Anula") = New DateTime(1900, 1, 1)
                            vLineaEnc("Orden_Usuario_Anula") = 0
                            vLineaEnc("Orden_Tipo_Transito") = 0

                        End With
                        vDtEnc.Rows.Add(vLineaEnc)
                        ' All four tables are added to _Data only after the detail and header rows
                        ' are complete, just before Insert.
                        _Data.Tables.Add(vDtEnc)
                        _Data.Tables.Add(vDtDet)
                        _Data.Tables.Add(vDTDescs)
                        _Data.Tables.Add(vDTImps)

                        If [Insert]() Then

                            If Aplicar(True) Then
                                ' Status 4 is logged only after both Insert and Aplicar(True)
                                ' succeed, using _Cols.Orden_Id as it stands after those calls.
                                Insertar_Bitacora_Estatus(vSucHome_id, pPrefactura_Id, 4, pPedidoWeb_Id, pSuc_Id, _Cols.Orden_Id, pCliente_Id, pProv_Id,
                                                          pAgencia_Id, pUsuario_Id)

                                Dim vId As New ParamFilter

                                With vPedidoWeb.Col
                                    vId.Empresa = .Emp_Id
                                    vId.Sucursal = _Cols.Suc_Id
                                    vId.Bodega = .Bodega_id
                                    vId.Proveedor = pProv_Id
                                    vId.Agencia = pAgencia_Id
                                    ' The send filter takes the order id that this object now
                                    ' holds, together with the web order's company and warehouse.
                                    vId.Id = _Cols.Orden_Id
                                End With

                                ' Status 5 is logged only if EnviarOrden succeeds, but once the
                                ' order is applied the method returns True whether or not sending
                                ' worked.
                                If EnviarOrden(vId, pRegInsDespacho) Then

                                    Insertar_Bitacora_Estatus(vSucHome_id, pPrefactura_Id, 5,
                                                             pPedidoWeb_Id, pSuc_Id, _Cols.Orden_Id, pCliente_Id, pProv_Id, pAgencia_Id, pUsuario_Id)

                                End If
                                Return True
                            Else
                                Return False
                            End If
                        Else
                            Return False
                        End If
                    Else
                        _MsgError = "No se obtuvo detalle para el pedido"
                        Return False
                    End If
                Else
                    _MsgError = "El Pedido no existe"
                    Return False
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the web order, supplier and agency linked to a prefactura within this object's company
    ''' and branch, then the web order's branch. pPedidoWeb_Id is 0 when the lookup fails, finds
    ''' nothing, or throws.
    ''' </summary>
    Private Sub Prefacura_Asociada_PedidoWeb(pPreFactura_id As Long, ByRef pPedidoWeb_Id As Integer, ByRef pSucursal_Id As Integer, ByRef pProv_Id As Integer, ByRef pAgencia_Id As Integer)
        Try
            Dim qry1 As New TQuery(_Transaccion.Conexion)
            qry1.Selected(New TField("PedidoWeb_Id"))
            qry1.Selected(New TField("Detalle_Prov_Id"))
            qry1.Selected(New TField("Detalle_Agencia_id"))

            qry1.From(New TFrom("Inv_Pedido_Web_Estatus_Detalle", True))

            qry1.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            qry1.Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
            qry1.Where(New TField("Prefactura_Id"), , New TValue(pPreFactura_id))

            If qry1.Open Then
                If qry1.RowCount > 0 Then

                    ' Only the first status-detail row is read, even if several rows link to the
                    ' prefactura.
                    pPedidoWeb_Id = qry1.Data.Rows(0)("PedidoWeb_Id")
                    pProv_Id = qry1.Data.Rows(0)("Detalle_Prov_Id")
                    pAgencia_Id = qry1.Data.Rows(0)("Detalle_Agencia_id")
                    ' The query is cleared so the same object can be reused for the header lookup.
                    qry1.Clear()

                    qry1.Selected(New TField("Suc_Id"))
                    qry1.From(New TFrom("Inv_Pedido_Web_Encabezado", True))
                    qry1.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                    qry1.Where(New TField("PedidoWeb_Id"), , New TValue(pPedidoWeb_Id))

                    ' If this lookup fails, pSucursal_Id keeps the value the caller passed in,
                    ' even though the other outputs have already been set.
                    If qry1.Open AndAlso qry1.RowCount > 0 Then
                        pSucursal_Id = qry1.Data.Rows(0)("Suc_Id")
                    End If
                Else
                    ' When nothing is found, only pPedidoWeb_Id is changed; the supplier, agency
                    ' and branch outputs keep the caller's values.
                    pPedidoWeb_Id = 0
                End If
            Else
                pPedidoWeb_Id = 0
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' After an exception, the outputs assigned before the error keep their new values and
            ' only pPedidoWeb_Id is forced to 0.
            pPedidoWeb_Id = 0
        End Try
    End Sub


End Class
