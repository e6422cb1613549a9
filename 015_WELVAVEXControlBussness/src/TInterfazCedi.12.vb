' Turns an intercompany delivery from a third-party interface into a local purchase order, an
' entry count and a local receipt, and records the outcome on the interface's control row.
' Proceso_Recepcion_Orden_InterCompany_SQL drives the flow. It checks the log for a block entry,
' loads the delivery lines and checks their counts against the control row, then calls
' Crear_Orden_Local_SQL. That call builds order header and detail tables, adds totals into
' pInterfazMasiva.ColsOrden, then inserts and applies the order. Later steps rely on
' ColsOrden.Orden_Id set by that call, and every failure ends as a False return with the reason in
' _MsgError.
Imports WELVAVEX.AccesoTablas
Partial Public Class TInterfazCedi
    Inherits TControlBusiness

    ''' <summary>
    ''' Returns True only when every step succeeds and the control row has been removed. Once the
    ''' order exists, a failure annuls it, and a failed receipt also removes the count, before
    ''' throwing to the catch block.
    ''' </summary>
    Private Function Proceso_Recepcion_Orden_InterCompany_SQL(ByVal pInterfazMasiva As WELVAVEX.InterfazCedi.TCediInterfazMasiva, ByVal pInterfaz As WELVAVEX.InterfazCedi.TCediInterfaz, ByVal pDrControl As DataRow) As Boolean
        Try
            ' The log filter selects active entries named "BLO" whose Documento_Referencia equals
            ' the control row's Referencia2. The same filter object is reused at the end, with Id
            ' set, to write the success entry.
            Dim oBitacoraInterfaz As New WELVAVEX.InterfazCedi.TBitacoraInterfaz(_Transaccion.Conexion)
            Dim FilterBIT As New WELVAVEX.AccesoTablas.ParamFilter
            FilterBIT.Empresa = pInterfazMasiva.ColsOrden.Emp_Id
            FilterBIT.Sucursal = pInterfazMasiva.ColsOrden.Suc_Id
            FilterBIT.Bodega = pInterfazMasiva.ColsOrden.Bodega_Id
            FilterBIT.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Combo
            FilterBIT.Estado = WELVAVEX.AccesoTablas.TEstado.Activo
            FilterBIT.Filtrar_x_Tipo = True
            FilterBIT.Nombre = "BLO"
            FilterBIT.Filtro = "Documento_Referencia"
            FilterBIT.Referencia = pDrControl("Referencia2")
            ' A successful lookup means the delivery is blocked. Its control row is removed and
            ' False is returned without setting _MsgError, so the caller sees whatever message
            ' _MsgError already held.
            If oBitacoraInterfaz.List(FilterBIT) Then
                pInterfaz.Remove_Control_Entrega_SQL(pDrControl)
                Return False
            End If

            ' Key row for the delivery query: Numero_Entrega comes from Referencia2,
            ' Numero_Solicitud from Referencia3, and ID_Farmacia is fixed at 0. A successful
            ' List_Entrega_SQL leaves the lines in pInterfaz.Data.
            Dim dr As DataRow = pInterfaz.GenerarTablaEntrega.NewRow
            dr("Numero_Entrega") = pDrControl("Referencia2")
            dr("ID_Farmacia") = 0
            dr("Numero_Solicitud") = pDrControl("Referencia3")
            If Not pInterfaz.List_Entrega_SQL(dr, False) Then
                pInterfaz.Modify_Mensaja_Error_Control_SQL(pInterfaz.MSG_Error, pDrControl)
                Throw New Exception(pInterfaz.MSG_Error)
            End If

            ' The table can be missing even after a successful query, and the indexing below needs
            ' it.
            If Not pInterfaz.Data.Tables.Contains("CEFA_SELTAVEX_ENV_ENTREGA") Then
                pInterfaz.Modify_Mensaja_Error_Control_SQL(pInterfaz.MSG_Error, pDrControl)
                Throw New Exception(pInterfaz.MSG_Error)
            End If

            ' The count covers every delivery row, normal and bonus alike. For example, 3 'N'
            ' lines plus 1 'B' line must match a Cantidad_Lineas of 4.
            If pInterfaz.Data.Tables("CEFA_SELTAVEX_ENV_ENTREGA").Rows.Count <> CInt(pDrControl("Cantidad_Lineas")) Then
                _MsgError = "La cantidad de líneas de la entrega no concuerda con la interfaz, no se puede procesar."
                pInterfaz.Modify_Mensaja_Error_Control_SQL(_MsgError, pDrControl)
                Throw New Exception(_MsgError)
            End If


            ' Only the first delivery row's Cantidad_Items is checked, and it must not exceed the
            ' control row's value. For example, 12 against 10 stops the process.
            If Not pInterfaz.Data.Tables("CEFA_SELTAVEX_ENV_ENTREGA").Rows(0).Item("Cantidad_Items") <= pDrControl("Cantidad_Items") Then
                _MsgError = "La cantidad de items de la entrega no concuerda con la interfaz, no se puede procesar."
                pInterfaz.Modify_Mensaja_Error_Control_SQL(_MsgError, pDrControl)
                Throw New Exception(_MsgError)
            End If

            ' On success Crear_Orden_Local_SQL has stored the new Orden_Id in ColsOrden, which the
            ' detail lookup below uses. On failure it has already set _MsgError.
            If Not Crear_Orden_Local_SQL(pInterfazMasiva, pInterfaz, pDrControl) Then
                Throw New Exception(_MsgError)
            End If


            ' Reloads the detail of the order just created into pInterfazMasiva.Data. If the
            ' reload fails, the order is annulled with Usuario_Anula 3, the same user number
            ' written as Orden_Usuario_Crea, before throwing.
            If Not pInterfazMasiva.Obtener_Orden_Local_Detalle(pInterfazMasiva.ColsOrden.Emp_Id, pInterfazMasiva.ColsOrden.Suc_Id, pInterfazMasiva.ColsOrden.Orden_Id) Then
                pInterfaz.Modify_Mensaja_Error_Control_SQL(pInterfazMasiva.MSG_Error, pDrControl)
                Dim oOrdenLocal As New WELVAVEX.Inventario.TOrdenLocal(_Transaccion.Conexion)
                oOrdenLocal.Col = pInterfazMasiva.ColsOrden
                oOrdenLocal.Col.Usuario_Anula = 3
                oOrdenLocal.AnularOrdenInterCompany()
                Throw New Exception(pInterfazMasiva.MSG_Error)
            End If

            ' An order whose reloaded detail is empty is annulled the same way.
            If pInterfazMasiva.Data.Tables("Detalle").Rows.Count <= 0 Then
                _MsgError = "La orden no tiene detalle, no se puede procesar."
                pInterfaz.Modify_Mensaja_Error_Control_SQL(_MsgError, pDrControl)
                Dim oOrdenLocal As New WELVAVEX.Inventario.TOrdenLocal(_Transaccion.Conexion)
                oOrdenLocal.Col = pInterfazMasiva.ColsOrden
                oOrdenLocal.Col.Usuario_Anula = 3
                oOrdenLocal.AnularOrdenInterCompany()
                Throw New Exception(_MsgError)
            End If

            ' A failed count annuls the order but leaves nothing else to undo.
            If Not Creacion_Conteo_SQL(pInterfazMasiva, pInterfaz, pDrControl, False) Then
                Dim oOrdenLocal As New WELVAVEX.Inventario.TOrdenLocal(_Transaccion.Conexion)
                oOrdenLocal.Col = pInterfazMasiva.ColsOrden
                oOrdenLocal.Col.Usuario_Anula = 3
                oOrdenLocal.AnularOrdenInterCompany()
                Throw New Exception(_MsgError)
            End If

            ' A failed receipt undoes both earlier steps: the order is annulled and the count held
            ' in ColsConteo is removed.
            If Not Creacion_Boleta_Local_X_Interfaz(pInterfazMasiva, pInterfaz, pDrControl) Then
                Dim oOrdenLocal As New WELVAVEX.Inventario.TOrdenLocal(_Transaccion.Conexion)
                oOrdenLocal.Col = pInterfazMasiva.ColsOrden
                oOrdenLocal.Col.Usuario_Anula = 3
                oOrdenLocal.AnularOrdenInterCompany()

                Dim oConteo As New WELVAVEX.Inventario.TConteoEntrada(_Transaccion.Conexion)
                oConteo.Col = pInterfazMasiva.ColsConteo
                oConteo.Remove()

                Throw New Exception(_MsgError)
            End If

            ' The control row is removed only after order, count and receipt all exist.
            If Not pInterfaz.Remove_Control_Entrega_SQL(pDrControl) Then
                pInterfaz.Modify_Mensaja_Error_Control_SQL(pInterfaz.MSG_Error, pDrControl)
                Throw New Exception(pInterfaz.MSG_Error)
            End If

            ' The success entry carries the receipt id, so the log links the reference to the
            ' receipt created.
            FilterBIT.Id = pInterfazMasiva.ColsBoletaLocal.Boleta_Id
            Insertar_CEDI_Bitacora_Interfaz("Se ha recibido la orden Intercompany desde interfaz tercero de manera exitosa.", "EX", FilterBIT)

            ' Both datasets are cleared so the next control row does not find rows left over from
            ' this one.
            pInterfazMasiva.Data.Clear()
            pInterfaz.Data.Clear()

            Return True
        Catch ex As Exception
            ' Any thrown message is saved through Save_Msg and copied to _MsgError. Most of these
            ' messages were already written to the control row before the throw.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Builds one order detail row per normal ('N') delivery line. Bonus ('B') lines contribute
    ''' only their quantity, as Detalle_Bonifica. The header, insert and apply follow the loop. It
    ''' throws on validation errors and returns False when Insert or Aplicar fails.
    ''' </summary>
    Private Function Crear_Orden_Local_SQL(ByVal _InterfazMasiva As WELVAVEX.InterfazCedi.TCediInterfazMasiva, ByVal _Interfaz As WELVAVEX.InterfazCedi.TCediInterfaz, ByVal _DrControl As DataRow) As Boolean
        Try
            Dim dtDetalleOrden As DataTable = GenerarTablaOrdenDetalle()

            Dim dblCostoBrutoOrden As Double = 0
            Dim dtCabecera As DataTable = _Interfaz.Data.Tables("CEFA_SELTAVEX_ENV_ENTREGA").Clone

            'Detalle de orden local
            For Each drDetalleEntrega As DataRow In _Interfaz.Data.Tables("CEFA_SELTAVEX_ENV_ENTREGA").Select("Tipo_linea = 'N'")
                Dim iBonifica As Integer = 0
                ' Selects every row for the same product by building a filter string with the
                ' product id in quotes. A bonus quantity is taken only when exactly two rows
                ' match, from whichever one has Tipo_linea 'B'. For example, N qty 10 plus B qty 2
                ' gives iBonifica 2; three matching rows leave it at 0.
                Dim drBono As DataRow() = _Interfaz.Data.Tables("CEFA_SELTAVEX_ENV_ENTREGA").Select("ID_Producto = '" & drDetalleEntrega("ID_Producto") & "'")
                If drBono.Length = 2 Then
                    If drBono(0)("Tipo_linea") = "B" Then
                        iBonifica = drBono(0)("Cantidad_Entregada")
                    ElseIf drBono(1)("Tipo_linea") = "B" Then
                        iBonifica = drBono(1)("Cantidad_Entregada")
                    End If
                End If

                ' The zero check uses the unrounded cost, the same value used by the lines below.
                Dim inCostoCifer As Double = If(IsDBNull(drDetalleEntrega("Costo")), 0.0, CDbl(drDetalleEntrega("Costo")))
                ' Checks run in this order: missing cost, non-positive cost, empty invoice. Each
                ' writes its message onto the delivery line before throwing.
                If IsDBNull(drDetalleEntrega("Costo")) OrElse String.IsNullOrEmpty(drDetalleEntrega("Costo")) Then
                    _MsgError = "El Costo no existe en el detalle."
                    _Interfaz.Modify_Mensaja_Error_Entrega_SQL(_MsgError, drDetalleEntrega)
                    Throw New Exception(_MsgError)
                ElseIf inCostoCifer <= 0 Then
                    _MsgError = "El Costo es menor o igual a cero."
                    _Interfaz.Modify_Mensaja_Error_Entrega_SQL(_MsgError, drDetalleEntrega)
                    Throw New Exception(_MsgError)
                ElseIf String.IsNullOrEmpty(CStr(drDetalleEntrega("Factura"))) Then
                    _MsgError = "La Factura no existe en el detalle."
                    _Interfaz.Modify_Mensaja_Error_Entrega_SQL(_MsgError, drDetalleEntrega)
                    Throw New Exception(_MsgError)
                End If

                'Validamos el proveedor y artículo en la orden
                Dim nDtlOrd As New WELVAVEX.AccesoTablas.TRegOrdenDetalle
                nDtlOrd.Emp_Id = _InterfazMasiva.ColsOrden.Emp_Id
                nDtlOrd.Suc_Id = _InterfazMasiva.ColsOrden.Suc_Id
                nDtlOrd.Bod_id = _InterfazMasiva.ColsOrden.Bodega_Id
                nDtlOrd.Prov_Id = drDetalleEntrega("Proveedor")
                nDtlOrd.Art_Id = drDetalleEntrega("ID_Producto")
                nDtlOrd.Agencia = 1

                Dim oOrderDetail As New WELVAVEX.Inventario.TOrdenDetalle(_Transaccion.Conexion)
                With oOrderDetail
                    .Col = nDtlOrd
                    If Not .Scanea(False) Then
                        ' The control row gets the generic "Detalle con errores" text, and the
                        ' delivery line gets the specific message.
                        _Interfaz.Modify_Mensaja_Error_Control_SQL("Detalle con errores", _DrControl)
                        _Interfaz.Modify_Mensaja_Error_Entrega_SQL(.Col.MsgError, drDetalleEntrega)
                        Throw New Exception(.Col.MsgError)
                    End If
                End With

                Dim Proveedores As New WELVAVEX.Catalogos.TProveedor(_Transaccion.Conexion)
                Proveedores.Col.Emp_Id = _InterfazMasiva.ColsOrden.Emp_Id
                Proveedores.Col.Prov_Id = CInt(drDetalleEntrega("Proveedor"))
                ' Provider state is checked only when ListKey returns True. Otherwise neither
                ' check runs and the line continues.
                If Proveedores.ListKey Then
                    If Not Proveedores.Col.Activo Then
                        _Interfaz.Modify_Mensaja_Error_Control_SQL("Detalle con errores", _DrControl)
                        _Interfaz.Modify_Mensaja_Error_Entrega_SQL("Proveedor se encuentra inactivo", drDetalleEntrega)
                        Throw New Exception("Proveedor se encuentra inactivo")
                    ElseIf Proveedores.Col.Extranjero Then
                        _Interfaz.Modify_Mensaja_Error_Control_SQL("Detalle con errores", _DrControl)
                        _Interfaz.Modify_Mensaja_Error_Entrega_SQL("El proveedor es extranjero", drDetalleEntrega)
                        Throw New Exception("El proveedor es extranjero")
                    End If
                End If

                'Orden detalle
                Dim rowOrdenDet As DataRow = dtDetalleOrden.NewRow
                With rowOrdenDet
                    .Item("Emp_Id") = _InterfazMasiva.ColsOrden.Emp_Id
                    .Item("Suc_Id") = _InterfazMasiva.ColsOrden.Suc_Id
                    .Item("Bodega_Id") = _InterfazMasiva.ColsOrden.Bodega_Id
                    .Item("Orden_Id") = 0
                    .Item("Detalle_Id") = 0
                    .Item("Articulo_Id") = drDetalleEntrega("ID_Producto")
                    .Item("Codigo_Parte") = oOrderDetail.Col.Codigo_Parte
                    .Item("Articulo_Codigo_Principal") = oOrderDetail.Col.Codigo_Principal
                    .Item("Articulo_Nombre") = oOrderDetail.Col.Nombre
                    .Item("Detalle_Fecha") = Now
                    .Item("Detalle_Factor_Unitario") = oOrderDetail.Col.CantidadXEmpaque
                    .Item("Detalle_Cantidad") = drDetalleEntrega("Cantidad_Entregada")
                    .Item("Detalle_Factor_Empaque") = drDetalleEntrega("Cantidad_Entregada") / oOrderDetail.Col.CantidadXEmpaque
                    .Item("Detalle_Bulto") = drDetalleEntrega("Cantidad_Entregada")

                    .Item("Detalle_Bonifica") = iBonifica
                    .Item("Detalle_Pedido_Esp") = 0
                    .Item("Detalle_Transito") = 1
                    .Item("Detalle_Cancelado") = 0
                    .Item("Detalle_Recibido") = 0
                    .Item("Detalle_Sugerido") = 0
                    .Item("Detalle_Demanda") = 0
                    .Item("Detalle_Estado") = "GU"
                    ' Expense equals cost times the special tax percent, plus the estimated
                    ' amount. For example, cost 100, AxPA_Imp_Espe 2 and AxPA_Monto_Est 1.5 give
                    ' 3.5.
                    .Item("Detalle_Gasto") = (drDetalleEntrega("Costo") * (oOrderDetail.Col.AxPA_Imp_Espe / 100)) + oOrderDetail.Col.AxPA_Monto_Est
                    .Item("Detalle_Bonificacion_Monto") = oOrderDetail.Col.AxPA_Monto_Bonificacion
                    .Item("Detalle_Costo_Bruto") = drDetalleEntrega("Costo")
                    .Item("Detalle_Costo_Bruto_Original") = oOrderDetail.Col.Costo_Bruto_Original
                    .Item("Detalle_Porc_Impuesto") = oOrderDetail.Col.Porc_Impuesto
                    .Item("Detalle_Existencia") = oOrderDetail.Col.Existencia
                    .Item("Articulo_Decimales") = oOrderDetail.Col.Articulo_Decimales
                    .Item("Temporada_Cantidad") = oOrderDetail.Col.Temporada_Cantidad
                    .Item("Detalle_Bonifica_CalcIV") = oOrderDetail.Col.Porc_Impuesto > 0

                    ' Sums the discount percentages and sets each discount row's amount from the
                    ' cost. For example, cost 100 with rows of 5 and 3 gives descuento 8 and
                    ' amounts 5 and 3. The line discount below uses Porc_Descuento instead of this
                    ' sum.
                    Dim descuento As Double = 0
                    If Not IsNothing(oOrderDetail.Col.Descuentos) AndAlso Not IsNothing(oOrderDetail.Col.Descuentos.Tables(0)) Then
                        For Each dtlDescuentos As DataRow In oOrderDetail.Col.Descuentos.Tables(0).Rows
                            descuento += dtlDescuentos("Detalle_Porcentaje")
                            dtlDescuentos("Detalle_Monto") = ((CDbl(drDetalleEntrega("Costo")) * dtlDescuentos("Detalle_Porcentaje")) / 100)
                        Next
                    End If
                    .Item("Detalle_Porc_Descuento") = descuento
                    'Calculo de descuento por linea
                    Dim _Descuento As Double = (drDetalleEntrega("Costo") * oOrderDetail.Col.Porc_Descuento) / 100
                    'Calculo de iva por linea
                    Dim _Impuesto As Double = ((drDetalleEntrega("Costo") - _Descuento) * oOrderDetail.Col.Porc_Impuesto) / 100
                    .Item("Detalle_Factor_Empaque") = drDetalleEntrega("Cantidad_Entregada") / oOrderDetail.Col.CantidadXEmpaque
                    .Item("Detalle_Descuento") = _Descuento
                    .Item("Detalle_Impuesto") = _Impuesto
                    ' Net unit cost is cost minus discount plus tax plus expense. For example,
                    ' cost 100, Porc_Descuento 10 and Porc_Impuesto 13 give a discount of 10 and a
                    ' tax of 90 × 13% = 11.7. With expense 3.5, the net is 105.2.
                    .Item("Detalle_Costo_Neto") = drDetalleEntrega("Costo") - .Item("Detalle_Descuento") + .Item("Detalle_Impuesto") + .Item("Detalle_Gasto")
                    .Item("Detalle_SubTotal_Bruto") = .Item("Detalle_Costo_Bruto") * drDetalleEntrega("Cantidad_Entregada")
                    ' Each tax row uses the cost reduced by the summed discount percentage. For
                    ' example, cost 100 with descuento 8 gives 92, and a 13% row then gets 11.96.
                    If Not IsNothing(oOrderDetail.Col.Impuestos.Tables(0)) Then
                        For Each dtlImpuestos As DataRow In oOrderDetail.Col.Impuestos.Tables(0).Rows
                            dtlImpuestos("Detalle_CostoConDesc") = drDetalleEntrega("Costo") - (drDetalleEntrega("Costo") * (descuento / 100))
                            dtlImpuestos("Detalle_Impuesto_Monto") = dtlImpuestos("Detalle_CostoConDesc") * (dtlImpuestos("Detalle_Impuesto_Porc") / 100)
                        Next
                    End If
                    ' When the article is taxed, bonus units add their tax to the line total and
                    ' to the order tax. For example, net 105.2, qty 10, tax 11.7 and bonus 2 give
                    ' 1052 + 23.4 = 1075.4, and the order tax grows by 11.7 × 12 = 140.4.
                    If CBool(.Item("Detalle_Bonifica_CalcIV")) Then
                        .Item("Detalle_SubTotal_Neto") = (.Item("Detalle_Costo_Neto") * .Item("Detalle_Cantidad")) + (.Item("Detalle_Impuesto") * .Item("Detalle_Bonifica"))
                        .Item("Detalle_Total") = (.Item("Detalle_Costo_Neto") * .Item("Detalle_Cantidad")) + (.Item("Detalle_Impuesto") * .Item("Detalle_Bonifica"))
                        _InterfazMasiva.ColsOrden.Impuesto += (.Item("Detalle_Impuesto") * (drDetalleEntrega("Cantidad_Entregada") + .Item("Detalle_Bonifica")))
                    Else
                        .Item("Detalle_SubTotal_Neto") = .Item("Detalle_Costo_Neto") * .Item("Detalle_Cantidad")
                        .Item("Detalle_Total") = .Item("Detalle_Costo_Neto") * .Item("Detalle_Cantidad")
                        _InterfazMasiva.ColsOrden.Impuesto += (.Item("Detalle_Impuesto") * (drDetalleEntrega("Cantidad_Entregada")))
                    End If
                    .Item("Detalle_Cantidad_Transito") = oOrderDetail.Col.Transito
                    .Item("Detalle_Fecha_Ultima_Compra") = oOrderDetail.Col.Fecha_Ult_Compra
                    .Item("Detalle_Cantidad_Ultima_Compra") = oOrderDetail.Col.Cantidad_Ult_Compra

                End With

                dtDetalleOrden.Rows.Add(rowOrdenDet)

                ' Order totals grow by the unit amounts times the delivered quantity, so bonus
                ' units add nothing here. These are added onto whatever ColsOrden already held.
                dblCostoBrutoOrden += (rowOrdenDet("Detalle_Costo_Bruto") * drDetalleEntrega("Cantidad_Entregada"))
                _InterfazMasiva.ColsOrden.Descuento += (rowOrdenDet("Detalle_Descuento") * drDetalleEntrega("Cantidad_Entregada"))
                _InterfazMasiva.ColsOrden.Gasto += (rowOrdenDet("Detalle_Gasto") * drDetalleEntrega("Cantidad_Entregada"))
                _InterfazMasiva.ColsOrden.Monto_Bonificacion += (rowOrdenDet("Detalle_Bonificacion_Monto") * drDetalleEntrega("Cantidad_Entregada"))

            Next

            Dim dbNeto As Double = 0
            ' Order net uses the accumulated order amounts: gross minus discount plus tax plus
            ' expense.
            dbNeto = dblCostoBrutoOrden - _InterfazMasiva.ColsOrden.Descuento + _InterfazMasiva.ColsOrden.Impuesto + _InterfazMasiva.ColsOrden.Gasto

            'Encabezados de orden local
            _InterfazMasiva.ColsOrden.Prov_Id = _Interfaz.Data.Tables("CEFA_SELTAVEX_ENV_ENTREGA").Rows(0).Item("Proveedor")
            Dim dtEncabezado As DataTable = GenerarTablaOrdenEncabezado()
            Dim drEncabezado As DataRow = dtEncabezado.NewRow
            With drEncabezado
                .Item("Emp_Id") = _InterfazMasiva.ColsOrden.Emp_Id
                .Item("Suc_Id") = _InterfazMasiva.ColsOrden.Suc_Id
                .Item("Bodega_Id") = _InterfazMasiva.ColsOrden.Bodega_Id
                .Item("Orden_Id") = 0
                .Item("Prov_Id") = _InterfazMasiva.ColsOrden.Prov_Id
                .Item("Agencia_Id") = 1
                .Item("Orden_Descuento_Global") = 0  'Monto de descuento global aplicado a la orden
                .Item("Orden_Observacion") = "Orden creada a partir de Interfaz Tercero SELTAVEX"
                ' Amounts are rounded to two decimals and written as text with group separators,
                ' so 1234.5 becomes "1,234.50".
                .Item("Orden_Costo_Bruto") = Format(dblCostoBrutoOrden, "###,##0.00")
                .Item("Orden_Descuento") = Format(_InterfazMasiva.ColsOrden.Descuento, "###,##0.00")
                .Item("Orden_Impuesto") = Format(_InterfazMasiva.ColsOrden.Impuesto, "###,##0.00")
                .Item("Orden_Gasto") = Format(_InterfazMasiva.ColsOrden.Gasto, "###,##0.00")
                .Item("Orden_Bonificacion_Monto") = Format(_InterfazMasiva.ColsOrden.Monto_Bonificacion, "###,##0.00")
                .Item("Orden_Costo_Neto") = Format(dbNeto, "###,##0.00")
                .Item("Orden_Estado") = "GU"
                .Item("Orden_Consignacion") = False
                .Item("Orden_Fecha_Crea") = Now
                .Item("Orden_Usuario_Crea") = 3
                ' 1900-01-01 fills the dates of steps that have not happened yet, with user 0
                ' beside them.
                .Item("Orden_Fecha_Aplica") = CDate("1900-01-01")
                .Item("Orden_Usuario_Aplica") = 0
                .Item("Orden_Fecha_Anula") = CDate("1900-01-01")
                .Item("Orden_Usuario_Anula") = 0
                .Item("Orden_Numero_Compra_Dirigida") = 0
                .Item("Orden_Estado_Interfaz") = "IN" 'canje interno
                .Item("Orden_Tipo_Transito") = 0
                .Item("Prov_distribuye") = False

                .Item("Orden_Fecha_Entrada_Estimada") = CDate("1900-01-01")
                .Item("Orden_Descuento_Financiero") = 0
                .Item("Orden_Dias_Descuento_Financiero") = 0
            End With
            ' Ensures the header table carries exactly one row when handed to the order object.
            dtEncabezado.Rows.Clear()
            dtEncabezado.Rows.Add(drEncabezado)
            Dim oOrdeLocal As New WELVAVEX.Inventario.TOrdenLocal(_Transaccion.Conexion)
            With oOrdeLocal
                .Col = _InterfazMasiva.ColsOrden
                .Data.Tables.Add(dtEncabezado)
                .Data.Tables.Add(dtDetalleOrden)
                ' Insert and Aplicar failures return False without throwing, so nothing is written
                ' to the control row here. The caller throws with _MsgError.
                If Not .Insert Then
                    _MsgError = oOrdeLocal.MSG_Error
                    Return False
                End If

                ' Insert assigns the new id to .Col. It is copied into ColsOrden for the caller's
                ' later steps and into the header row, which still held 0, before Aplicar.
                _InterfazMasiva.ColsOrden.Orden_Id = .Col.Orden_Id

                oOrdeLocal.Data.Tables("Encabezado").Rows(0).Item("Orden_Id") = .Col.Orden_Id
                If Not .Aplicar(False) Then
                    _MsgError = oOrdeLocal.MSG_Error
                    Return False
                End If
            End With
            Return True
        Catch ex As Exception
            ' Validation throws from the loop arrive here. The message is saved and returned
            ' through _MsgError as a False result.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
