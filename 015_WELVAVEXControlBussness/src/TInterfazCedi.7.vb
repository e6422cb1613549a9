' Receives an intercompany delivery from the SELTAVEX third-party interface and turns it into a
' local purchase order, an entry count and a local receipt.
' Proceso_Recepcion_Orden_InterCompany_SELTAVEX loads the delivery named by a control row, checks
' it against the control, and calls Crear_Orden_Local_SELTAVEX, then count creation, then receipt
' creation. When a later step fails it undoes the earlier ones. Every step shares the order header
' in pInterfazMasiva.ColsOrden, and errors travel in _MsgError. Each step also writes its error
' back to the control or delivery rows through pInterfaz.
Imports System.Data.SqlClient
Imports WELVAVEX.CentroDistribucion
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.InterfazCedi
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.Precio
Imports WELVAVEX.Contabilidad
Imports WELVAVEX.Facturacion
Imports WELVAVEX.Inventario
Imports WELVAVEX.Compras
Imports WELVAVEX.Parametros
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Indicadores
Imports WELVAVEX.Catalogos
Imports WELVAVEX.RECURSOS

Partial Public Class TInterfazCedi
    Inherits TControlBusiness
    ''' <summary>
    ''' Returns True only after the order, count and receipt have been created, the success has been
    ''' logged and the control entry has been removed. A repeated delivery returns False without
    ''' creating anything. Any exception is caught at the end, where its message is saved and copied
    ''' into _MsgError before False is returned.
    ''' </summary>
    Private Function Proceso_Recepcion_Orden_InterCompany_SELTAVEX(ByVal pInterfazMasiva As WELVAVEX.InterfazCedi.TCediInterfazMasiva, _
                                                           ByVal pInterfaz As WELVAVEX.InterfazCedi.TCediInterfaz, _
                                                           ByVal pDrControl As DataRow) As Boolean

        Try

            ' The log object shares the current transaction's connection, so its lookup runs
            ' against the same data as the records being created.
            Dim bitacora As New WELVAVEX.InterfazCedi.TBitacoraInterfaz(Me._Transaccion.Conexion)
            Dim Empresa As Integer = pInterfazMasiva.ColsOrden.Emp_Id
            Dim Sucursal As Integer = pInterfazMasiva.ColsOrden.Suc_Id
            Dim Bodega As Integer = pInterfazMasiva.ColsOrden.Bodega_Id
            ' Filter for looking up the interface log by the delivery number (Referencia2), under
            ' the name "BLO", active state and the order's company, branch and warehouse. The same
            ' filter is reused at the end to write the success entry.
            Dim lFiltro As New ParamFilter
            lFiltro.Empresa = Empresa
            lFiltro.Sucursal = Sucursal
            lFiltro.Bodega = Bodega
            lFiltro.TipoFiltro = TParam.Filtro_Tabla_Fuente
            lFiltro.Estado = Estados.Activo
            lFiltro.Filtrar_x_Tipo = True
            lFiltro.Nombre = "BLO"
            lFiltro.Filtro = "Documento_Referencia"
            lFiltro.Referencia = pDrControl("Referencia2")

            ' A one-row control table gives List_Entrega_SELTAVEX the delivery and request numbers
            ' to load.
            Dim DtControl As DataTable = pInterfaz.GenerarTablaEntrega()
            ' Referencia2 is the delivery number and Referencia3 the request number; ID_Farmacia
            ' is always 0 here.
            Dim DrControl As DataRow = DtControl.NewRow
            DrControl("Numero_Entrega") = pDrControl("Referencia2")
            DrControl("ID_Farmacia") = 0
            DrControl("Numero_Solicitud") = pDrControl("Referencia3")
            DtControl.Rows.Add(DrControl)
            pInterfaz.Cols.Tables.Add(DtControl)

            ' Loads the delivery lines into pInterfaz.Data, reading the table just added to
            ' pInterfaz.Cols.
            If pInterfaz.List_Entrega_SELTAVEX() = False Then
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfaz.MSG_Error, pDrControl)
                Throw New Exception(_MsgError)
            End If

            ' A successful load that does not produce the delivery table is still treated as an
            ' error, because every later step reads that table.
            If Not pInterfaz.Data.Tables.Contains("LORLEREN_SELTAVEX_ENV_ENTREGA") Then
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfaz.MSG_Error, pDrControl)
                Throw New Exception(_MsgError)
            End If

            ' When the delivery has lines and the log already holds a matching entry for this
            ' delivery number, the control entry is removed and the method returns False without
            ' building an order. Removal uses the order type from the first delivery line.
            If pInterfaz.Data.Tables("LORLEREN_SELTAVEX_ENV_ENTREGA").Rows.Count > 0 AndAlso bitacora.List(lFiltro) = True Then
                pInterfaz.Remove_Control_Entrega_SELTAVEX(pDrControl, pInterfaz.Data.Tables("LORLEREN_SELTAVEX_ENV_ENTREGA").Rows(0)("Tipo_Pedido"))
                Return False
            End If

            ' The number of delivery rows, counting both normal and bonus lines, must equal the
            ' line count declared on the control row. For example, 3 rows against Cantidad_Lineas
            ' = 4 is rejected.
            If pInterfaz.Data.Tables("LORLEREN_SELTAVEX_ENV_ENTREGA").Rows.Count <> CInt(pDrControl("Cantidad_Lineas")) Then
                _MsgError = "La cantidad de líneas de la entrega no concuerda con la interfaz, no se puede procesar."
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(_MsgError, pDrControl)
                Throw New Exception(_MsgError)
            End If

            ' The item count on the first delivery row may be lower than or equal to the control's
            ' Cantidad_Items, but not higher. For example, 10 against 12 passes and 13 against 12
            ' is rejected.
            If Not pInterfaz.Data.Tables("LORLEREN_SELTAVEX_ENV_ENTREGA").Rows(0)("Cantidad_Items") <= pDrControl("Cantidad_Items") Then
                _MsgError = "La cantidad de items de la entrega no concuerda con la interfaz, no se puede procesar."
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(_MsgError, pDrControl)
                Throw New Exception(_MsgError)
            End If

            ' On failure the order step has already set _MsgError and marked the failing rows.
            ' Nothing is undone here because that step creates nothing until its final insert.
            If Not Me.Crear_Orden_Local_SELTAVEX(pInterfazMasiva, pInterfaz, pDrControl) Then
                Throw New Exception(_MsgError)
            End If

            ' Reads back the detail of the order just created, using the Orden_Id that
            ' Crear_Orden_Local_SELTAVEX stored in ColsOrden. An order with no detail rows is
            ' treated as a failure.
            If Not pInterfazMasiva.Obtener_Orden_Local_Detalle(pInterfazMasiva.ColsOrden.Emp_Id, pInterfazMasiva.ColsOrden.Suc_Id, pInterfazMasiva.ColsOrden.Orden_Id) Then
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfazMasiva.MSG_Error, pDrControl)
                Throw New Exception(_MsgError)
            Else
                If pInterfazMasiva.Data.Tables("Detalle").Rows.Count <= 0 Then
                    pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfazMasiva.MSG_Error, pDrControl)
                    Throw New Exception(_MsgError)
                End If
            End If

            ' If the count cannot be created, the order is annulled so that no orphan order
            ' remains. User 3 is the same user that is recorded as the order's creator.
            If Not Me.Creacion_Conteo_SELTAVEX(pInterfazMasiva, pInterfaz, pDrControl, False) Then
                Dim lConsOrden As New WELVAVEX.Inventario.TOrdenLocal(Me._Transaccion.Conexion)
                lConsOrden.Col = pInterfazMasiva.ColsOrden
                lConsOrden.Col.Usuario_Anula = 3
                lConsOrden.AnularOrdenInterCompany()
                Throw New Exception(_MsgError)
            End If

            ' If the receipt fails, both earlier results are undone: first the order is annulled,
            ' then the count in ColsConteo is removed.
            If Not Me.Creacion_Boleta_Local_X_Interfaz(pInterfazMasiva, pInterfaz, pDrControl) Then

                Dim lConsOrden As New WELVAVEX.Inventario.TOrdenLocal(Me._Transaccion.Conexion)
                lConsOrden.Col = pInterfazMasiva.ColsOrden
                lConsOrden.Col.Usuario_Anula = 3
                lConsOrden.AnularOrdenInterCompany()

                Dim lConsConteo As New WELVAVEX.Inventario.TConteoEntrada(Me._Transaccion.Conexion)
                lConsConteo.Col = pInterfazMasiva.ColsConteo
                lConsConteo.Remove()
                Throw New Exception(_MsgError)
            End If
            ' The success log entry is keyed by the new receipt id, with state "EX", and reuses
            ' the filter built at the start.
            lFiltro.Id = pInterfazMasiva.ColsBoletaLocal.Boleta_Id
            Insertar_CEDI_Bitacora_Interfaz("Se ha recibido la orden Intercompany desde interfaz tercero de manera exitosa.", "EX", lFiltro)

            ' Removing the control entry is the last step. If it fails, the method throws even
            ' though the order, count and receipt already exist.
            If Not pInterfaz.Remove_Control_Entrega_SELTAVEX(pDrControl, pInterfaz.Data.Tables("LORLEREN_SELTAVEX_ENV_ENTREGA").Rows(0)("Tipo_Pedido")) Then
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfaz.MSG_Error, pDrControl)
                Throw New Exception(pInterfaz.MSG_Error)
            End If

            Return True

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the detail and header tables for a local order from the delivery's normal lines, then
    ''' inserts the order and applies it. Costs, discounts, taxes and expenses are added into the
    ''' totals of ColsOrden, which are not reset here, so the header totals include whatever
    ''' ColsOrden already held. Validation failures throw and are caught below. Insert or apply
    ''' failures return False directly with the object's MSG_Error.
    ''' </summary>
    Private Function Crear_Orden_Local_SELTAVEX(_InterfazMasiva As WELVAVEX.InterfazCedi.TCediInterfazMasiva, _
                                           _Interfaz As WELVAVEX.InterfazCedi.TCediInterfaz, _
                                           _DrControl As DataRow) As Boolean
        Try
            Dim DtDetalleConsOrden As DataTable = GenerarTablaOrdenDetalle()
            Dim Orden_costo_Bruto As Double = 0

            ' Only normal lines ('N') become order details. Bonus lines ('B') are folded into the
            ' normal line of the same product.
            For Each dr_Entrega As DataRow In _Interfaz.Data.Tables("LORLEREN_SELTAVEX_ENV_ENTREGA").Select("Tipo_linea = 'N'")
                Dim Cantidad_Bonifica As Integer = 0
                ' A bonus quantity is taken only when exactly two rows share the product id and
                ' one of them is 'B'. For example, rows N:24 and B:2 give Cantidad_Bonifica = 2. A
                ' product with one row or more than two rows gets no bonus.
                Dim cols As DataRow() = _Interfaz.Data.Tables("LORLEREN_SELTAVEX_ENV_ENTREGA").Select("ID_Producto = '" & dr_Entrega("ID_Producto") & "'")
                If cols.Length = 2 Then
                    If cols(0)("Tipo_linea") = "B" Then
                        Cantidad_Bonifica = cols(0)("Cantidad_Entregada")
                    ElseIf cols(1)("Tipo_linea") = "B" Then
                        Cantidad_Bonifica = cols(1)("Cantidad_Entregada")
                    End If
                End If

                ' Costo and Factura are first checked for DBNull and then for an empty value. Each
                ' failure marks both the delivery line and the control row before throwing.
                If IsDBNull(dr_Entrega("Costo")) Then
                    _MsgError = "El Costo no existe en el detalle."
                    _Interfaz.Modify_Mensaja_Error_Entrega_SELTAVEX(_MsgError, dr_Entrega)
                    _Interfaz.Modify_Mensaja_Error_Control_SELTAVEX("Detalle con errores", _DrControl)
                    Throw New Exception(_MsgError)
                End If

                If IsDBNull(dr_Entrega("Factura")) Then
                    _MsgError = "La Factura no existe en el detalle."
                    _Interfaz.Modify_Mensaja_Error_Entrega_SELTAVEX(_MsgError, dr_Entrega)
                    _Interfaz.Modify_Mensaja_Error_Control_SELTAVEX("Detalle con errores", _DrControl)
                    Throw New Exception(_MsgError)
                End If

                If String.IsNullOrEmpty(dr_Entrega("Costo")) Then
                    _MsgError = "El Costo no existe en el detalle."
                    _Interfaz.Modify_Mensaja_Error_Entrega_SELTAVEX(_MsgError, dr_Entrega)
                    _Interfaz.Modify_Mensaja_Error_Control_SELTAVEX("Detalle con errores", _DrControl)
                    Throw New Exception(_MsgError)
                ElseIf CDbl(dr_Entrega("Costo")) <= 0 Then
                    _MsgError = "El Costo es menor o igual a cero."
                    _Interfaz.Modify_Mensaja_Error_Entrega_SELTAVEX(_MsgError, dr_Entrega)
                    _Interfaz.Modify_Mensaja_Error_Control_SELTAVEX("Detalle con errores", _DrControl)
                    Throw New Exception(_MsgError)
                End If

                If String.IsNullOrEmpty(dr_Entrega("Factura")) Then
                    _MsgError = "La Factura no existe en el detalle."
                    _Interfaz.Modify_Mensaja_Error_Entrega_SELTAVEX(_MsgError, dr_Entrega)
                    _Interfaz.Modify_Mensaja_Error_Control_SELTAVEX("Detalle con errores", _DrControl)
                    Throw New Exception(_MsgError)
                End If

                Dim regDetalle As New WELVAVEX.AccesoTablas.TRegOrdenDetalle
                regDetalle.Emp_id = _InterfazMasiva.ColsOrden.Emp_Id
                regDetalle.Suc_id = _InterfazMasiva.ColsOrden.Suc_Id
                regDetalle.Bod_id = _InterfazMasiva.ColsOrden.Bodega_Id
                regDetalle.Prov_id = dr_Entrega("Proveedor")
                regDetalle.Art_id = dr_Entrega("ID_Producto")
                regDetalle.Agencia = 1

                Dim pObjDetalle As New WELVAVEX.Inventario.TOrdenDetalle(Me._Transaccion.Conexion)
                With pObjDetalle
                    .Col = regDetalle
                    ' Scanea(True) loads the article's data for this company, branch, warehouse
                    ' and supplier: packing factor, codes, taxes, discounts and expense
                    ' parameters. Every line below reads these values.
                    If .Scanea(True) = False Then
                        _Interfaz.Modify_Mensaja_Error_Control_SELTAVEX("Detalle con errores", _DrControl)
                        _Interfaz.Modify_Mensaja_Error_Entrega_SELTAVEX(.Col.MsgError, dr_Entrega)
                        Throw New Exception(.Col.MsgError)
                    End If

                    Dim proveedor As New WELVAVEX.Catalogos.TProveedor(Me._Transaccion.Conexion)
                    proveedor.Col.Emp_Id = _InterfazMasiva.ColsOrden.Emp_Id
                    proveedor.Col.Prov_Id = dr_Entrega("Proveedor")

                    ' The supplier is checked only when ListKey finds it. An inactive or foreign
                    ' supplier rejects the whole delivery, but a supplier that is not found passes
                    ' unchecked.
                    If proveedor.ListKey() Then
                        If Not proveedor.Col.Activo Then
                            _Interfaz.Modify_Mensaja_Error_Control_SELTAVEX("Detalle con errores", _DrControl)
                            _Interfaz.Modify_Mensaja_Error_Entrega_SELTAVEX("Proveedor se encuentra inactivo", dr_Entrega)
                            Throw New Exception("Proveedor se encuentra inactivo")
                        ElseIf proveedor.Col.Extranjero Then
                            _Interfaz.Modify_Mensaja_Error_Control_SELTAVEX("Detalle con errores", _DrControl)
                            _Interfaz.Modify_Mensaja_Error_Entrega_SELTAVEX("El proveedor es extranjero", dr_Entrega)
                            Throw New Exception("El proveedor es extranjero")
                        End If
                    End If

                    ' The detail row is created with Orden_Id and Detalle_Id set to 0. It is saved
                    ' as status "GU" and marked as in transit.
                    Dim DrDetalleConsOrden As DataRow = DtDetalleConsOrden.NewRow
                    With DrDetalleConsOrden
                        .Item("Emp_Id") = _InterfazMasiva.ColsOrden.Emp_Id
                        .Item("Suc_Id") = _InterfazMasiva.ColsOrden.Suc_Id
                        .Item("Bodega_Id") = _InterfazMasiva.ColsOrden.Bodega_Id
                        .Item("Orden_Id") = 0
                        .Item("Detalle_Id") = 0
                        .Item("Articulo_Id") = dr_Entrega("ID_Producto")
                        .Item("Codigo_Parte") = pObjDetalle.Col.Codigo_Parte
                        .Item("Articulo_Codigo_Principal") = pObjDetalle.Col.Codigo_Principal
                        .Item("Articulo_Nombre") = pObjDetalle.Col.Nombre
                        .Item("Detalle_Fecha") = Now()
                        .Item("Detalle_Factor_Unitario") = pObjDetalle.Col.CantidadXEmpaque
                        .Item("Detalle_Cantidad") = dr_Entrega("Cantidad_Entregada")
                        ' The packing factor is the delivered quantity divided by units per
                        ' package, so 24 units at 12 per package gives 2.
                        .Item("Detalle_Factor_Empaque") = CDbl(dr_Entrega("Cantidad_Entregada") / pObjDetalle.Col.CantidadXEmpaque)
                        .Item("Detalle_Bulto") = dr_Entrega("Cantidad_Entregada")
                        .Item("Detalle_Bonifica") = Cantidad_Bonifica
                        .Item("Detalle_Pedido_Esp") = 0
                        .Item("Detalle_Transito") = 1
                        .Item("Detalle_Cancelado") = 0
                        .Item("Detalle_Recibido") = 0
                        .Item("Detalle_Sugerido") = 0
                        .Item("Detalle_Demanda") = 0
                        .Item("Detalle_Estado") = "GU"
                        ' The expense is a percentage of the unit cost plus a fixed amount. For
                        ' example, cost 100 with AxPA_Imp_Espe 5 and AxPA_Monto_Est 2 gives 100 ×
                        ' 0.05 + 2 = 7.
                        .Item("Detalle_Gasto") = (dr_Entrega("Costo") * (pObjDetalle.Col.AxPA_Imp_Espe / 100)) + pObjDetalle.Col.AxPA_Monto_Est
                        .Item("Detalle_Bonificacion_Monto") = pObjDetalle.Col.AxPA_Monto_Bonificacion
                        .Item("Detalle_Costo_Bruto") = (dr_Entrega("Costo"))
                        .Item("Detalle_Costo_Bruto_Original") = pObjDetalle.Col.Costo_Bruto_Original
                        .Item("Detalle_Porc_Impuesto") = pObjDetalle.Col.Porc_Impuesto
                        .Item("Detalle_Existencia") = pObjDetalle.Col.Existencia
                        .Item("Articulo_Decimales") = pObjDetalle.Col.Articulo_Decimales
                        .Item("Temporada_Cantidad") = pObjDetalle.Col.Temporada_Cantidad
                        ' Taxes on bonus units are counted only when the article carries a tax
                        ' percentage above zero.
                        .Item("Detalle_Bonifica_CalcIV") = pObjDetalle.Col.Porc_Impuesto > 0

                        'descuentos'
                        Dim Porc_Total_Descuento As Double = 0
                        ' Each discount row of the article gets its amount set from the delivery
                        ' cost, and their percentages are summed. For example, 5% and 3% give 8%,
                        ' and on cost 100 the amounts are 5 and 3.
                        If Not IsNothing(pObjDetalle.Col.Descuentos) AndAlso Not IsNothing(pObjDetalle.Col.Descuentos.Tables(0)) Then
                            For Each drDesc As DataRow In pObjDetalle.Col.Descuentos.Tables(0).Rows
                                Porc_Total_Descuento += drDesc("Detalle_Porcentaje")
                                drDesc("Detalle_Monto") = (CDbl(dr_Entrega("Costo")) * drDesc("Detalle_Porcentaje")) / 100
                            Next
                        End If
                        .Item("Detalle_Porc_Descuento") = Porc_Total_Descuento

                        ' The line discount and tax use the article's Porc_Descuento and
                        ' Porc_Impuesto, not the summed percentage. For example, cost 100 with 10%
                        ' discount and 13% tax gives a discount of 10 and a tax of (100 − 10) ×
                        ' 0.13 = 11.7.
                        Dim Detalle_Descuento As Double = (dr_Entrega("Costo") * pObjDetalle.Col.Porc_Descuento) / 100
                        Dim detalle_impuesto As Double = ((dr_Entrega("Costo") - Detalle_Descuento) * pObjDetalle.Col.Porc_Impuesto) / 100
                        .Item("Detalle_Factor_Empaque") = CDbl(dr_Entrega("Cantidad_Entregada") / pObjDetalle.Col.cantidadxempaque)

                        .Item("Detalle_Descuento") = Detalle_Descuento
                        .Item("Detalle_Impuesto") = detalle_impuesto
                        ' The net unit cost is cost − discount + tax + expense. With the numbers
                        ' above this is 100 − 10 + 11.7 + 7 = 108.7.
                        .Item("Detalle_Costo_Neto") = dr_Entrega("Costo") - .Item("Detalle_Descuento") + .Item("Detalle_Impuesto") + .Item("Detalle_Gasto")
                        .Item("Detalle_SubTotal_Bruto") = .Item("Detalle_Costo_Bruto") * dr_Entrega("Cantidad_Entregada")

                        'impuestos'
                        If Not IsNothing(pObjDetalle.Col.Impuestos.Tables(0)) Then
                            For Each drDesc As DataRow In pObjDetalle.Col.Impuestos.Tables(0).Rows
                                drDesc("Detalle_CostoConDesc") = dr_Entrega("Costo") - (dr_Entrega("Costo") * (Porc_Total_Descuento / 100))
                                drDesc("Detalle_Impuesto_Monto") = drDesc("Detalle_CostoConDesc") * (drDesc("Detalle_Impuesto_Porc") / 100)
                            Next
                        End If

                        ' When bonus units are taxed, the line total adds the unit tax on those
                        ' units. For example, 24 × 108.7 + 11.7 × 2 = 2632.2, and the order tax
                        ' grows by 11.7 × 26. Otherwise the total is 24 × 108.7 and the order tax
                        ' grows by 11.7 × 24.
                        If .Item("Detalle_Bonifica_CalcIV") Then
                            .Item("Detalle_SubTotal_Neto") = (.Item("Detalle_Costo_Neto") * .Item("Detalle_Cantidad")) + (.Item("Detalle_Impuesto") * .Item("Detalle_Bonifica"))
                            .Item("Detalle_Total") = (.Item("Detalle_Costo_Neto") * .Item("Detalle_Cantidad")) + (.Item("Detalle_Impuesto") * .Item("Detalle_Bonifica"))
                            _InterfazMasiva.ColsOrden.Impuesto += (.Item("Detalle_Impuesto") * (dr_Entrega("Cantidad_Entregada") + .Item("Detalle_Bonifica")))
                        Else
                            .Item("Detalle_SubTotal_Neto") = .Item("Detalle_Costo_Neto") * .Item("Detalle_Cantidad")
                            .Item("Detalle_Total") = .Item("Detalle_Costo_Neto") * .Item("Detalle_Cantidad")
                            _InterfazMasiva.ColsOrden.Impuesto += (.Item("Detalle_Impuesto") * (dr_Entrega("Cantidad_Entregada")))
                        End If

                        .Item("Detalle_Cantidad_Transito") = pObjDetalle.Col.Transito
                        .Item("Detalle_Fecha_Ultima_Compra") = pObjDetalle.Col.Fecha_Ult_Compra
                        .Item("Detalle_Cantidad_Ultima_Compra") = pObjDetalle.Col.Cantidad_Ult_Compra

                        DtDetalleConsOrden.Rows.Add(DrDetalleConsOrden)

                        ' Per-unit values are multiplied by the delivered quantity and added to
                        ' the order totals. Bonus units count only toward tax.
                        Orden_costo_Bruto += .Item("Detalle_Costo_Bruto") * dr_Entrega("Cantidad_Entregada")
                        _InterfazMasiva.ColsOrden.Descuento += .Item("Detalle_Descuento") * dr_Entrega("Cantidad_Entregada")
                        _InterfazMasiva.ColsOrden.Gasto += .Item("Detalle_Gasto") * dr_Entrega("Cantidad_Entregada")
                        _InterfazMasiva.ColsOrden.Monto_Bonificacion += .Item("Detalle_Bonificacion_Monto") * dr_Entrega("Cantidad_Entregada")
                    End With
                End With
            Next

            Dim Orden_costo_Neto As Double = 0
            ' The order's net cost is gross − discount + tax + expense. The bonus amount is kept
            ' separately and is not included.
            Orden_costo_Neto = (Orden_costo_Bruto - _InterfazMasiva.ColsOrden.Descuento + _InterfazMasiva.ColsOrden.Impuesto + _InterfazMasiva.ColsOrden.Gasto)

            ' The order's supplier is taken from the first row of the delivery table, whatever its
            ' line type.
            _InterfazMasiva.ColsOrden.Prov_Id = _Interfaz.Data.Tables("LORLEREN_SELTAVEX_ENV_ENTREGA").Rows(0)("Proveedor")

            Dim DtEncabezadoConsOrden As DataTable = GenerarTablaOrdenEncabezado()
            Dim DrEncabezadoConsOrden As DataRow = DtEncabezadoConsOrden.NewRow
            With DrEncabezadoConsOrden
                .Item("Emp_Id") = _InterfazMasiva.ColsOrden.Emp_Id
                .Item("Suc_Id") = _InterfazMasiva.ColsOrden.Suc_Id
                .Item("Bodega_Id") = _InterfazMasiva.ColsOrden.Bodega_Id
                .Item("Orden_Id") = 0
                .Item("Prov_Id") = _InterfazMasiva.ColsOrden.Prov_Id
                .Item("Agencia_Id") = 1
                .Item("Orden_Descuento_Global") = 0
                .Item("Orden_Observacion") = "Orden creada a partir de Interfaz Tercero SELTAVEX"
                ' The totals are stored as text with two decimals and thousands separators, so
                ' 2632.2 becomes "2,632.20".
                .Item("Orden_Costo_Bruto") = Format(Orden_costo_Bruto, "###,##0.00")
                .Item("Orden_Descuento") = Format(_InterfazMasiva.ColsOrden.Descuento, "###,##0.00")
                .Item("Orden_Impuesto") = Format(_InterfazMasiva.ColsOrden.Impuesto, "###,##0.00")
                .Item("Orden_Gasto") = Format(_InterfazMasiva.ColsOrden.Gasto, "###,##0.00")
                .Item("Orden_Bonificacion_Monto") = Format(_InterfazMasiva.ColsOrden.Monto_Bonificacion, "###,##0.00")
                .Item("Orden_Costo_Neto") = Format(Orden_costo_Neto, "###,##0.00")
                .Item("Orden_Estado") = "GU"
                .Item("Orden_Consignacion") = False
                .Item("Orden_Fecha_Crea") = Now()
                .Item("Orden_Usuario_Crea") = 3
                ' The date 1900-01-01, with user 0, marks the apply, annul and estimated-entry
                ' fields as not yet set.
                .Item("Orden_Fecha_Aplica") = CDate("1900-01-01")
                .Item("Orden_Usuario_Aplica") = 0
                .Item("Orden_Fecha_Anula") = CDate("1900-01-01")
                .Item("Orden_Usuario_Anula") = 0
                .Item("Orden_Numero_Compra_Dirigida") = 0
                .Item("Orden_Estado_Interfaz") = "IN"
                .Item("Orden_Tipo_Transito") = 0
                .Item("Prov_distribuye") = False
                .Item("Orden_Fecha_Entrada_Estimada") = CDate("1900-01-01")
                .Item("Orden_Descuento_Financiero") = 0
                .Item("Orden_Dias_Descuento_Financiero") = 0
            End With

            ' Clearing the table before the add guarantees the header table holds exactly this one
            ' row.
            DtEncabezadoConsOrden.Rows.Clear()
            DtEncabezadoConsOrden.Rows.Add(DrEncabezadoConsOrden)

            ' The order object shares ColsOrden with pInterfazMasiva, so the Orden_Id assigned by
            ' Insert becomes visible to the caller's later steps.
            Dim pObjOrden As New WELVAVEX.Inventario.TOrdenLocal(Me._Transaccion.Conexion)
            With pObjOrden
                .Col = _InterfazMasiva.ColsOrden
                .Data.Tables.Add(DtEncabezadoConsOrden)
                .Data.Tables.Add(DtDetalleConsOrden)
                If .Insert() = False Then
                    _MsgError = .MSG_Error
                    Return False
                End If

                ' Insert returns the new order id. It is copied back into ColsOrden and into the
                ' header row before Aplicar runs on the same data.
                _InterfazMasiva.ColsOrden.Orden_Id = .Col.Orden_Id
                pObjOrden.Data.Tables("Encabezado").Rows(0).Item("Orden_Id") = .Col.Orden_Id

                If .Aplicar(False) = False Then
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

            Return True

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
