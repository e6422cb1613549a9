' Dispatches an express order inside one database transaction. It moves the suborder header and
' the order header to a new status, subtracts each dispatched article quantity from the suborder
' detail and tax rows, recomputes the order total and copies it into each payment row, then
' adjusts the linked inventory movement or queues committed-stock entries. Every DAO is built on
' Me._Transaccion.Conexion, is read by setting key fields on its Col before ListKey, Lista or
' ListaPorOrden, and is written by assigning Col before a Modificar-style call. Any exception
' rolls back every write and its message becomes the return value.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.EXPRESS
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Facturacion
Imports WELVAVEX.CentroDistribucion

Partial Public Class TExpress
    Inherits TControlBusiness

#Region "Orden Elaboracion de Orden de Despacho"

    ''' <summary>
    ''' Runs the whole dispatch for one order, identified by company, call center and order number,
    ''' with pSucursal used only where a branch key is needed. pDetalles carries the article ids and
    ''' quantities being dispatched. The string returned is resultado, which holds the exception
    ''' message when a step fails.
    ''' </summary>
    Public Function Exp_Orden_Encabezado_Par_Despacho(pConexion As String, pEmpresa As Integer, pCallcenter As Integer, pOrden As Long, pSucursal As Integer, pDetalles As List(Of TRegDespacho_Articulo)) As String
        Dim resultado As String = ""
        ' The transaction is opened before the Try, so a failure in BeginTransaction itself is not
        ' caught by the rollback handler below.
        _Transaccion.BeginTransaction()
        Try
            ' Nothing is read or written unless ValidarConexion accepts pConexion; otherwise the
            ' fixed message at the Else branch is returned after rollback.
            If Me.ValidarConexion(pConexion) Then

                Dim mFacturada As Boolean = False
                'Verificar si ya existe una factura a partir de esta preventa
                Dim mExp_SubOrdenEnc As New WELVAVEX.EXPRESS.TExp_Suborden_Encabezado_Par(Me._Transaccion.Conexion)
                ' Loads the suborder header by its full key, including the branch. ListKey's
                ' return value is not checked here, so a missing row is caught only by the null
                ' test on Col that follows.
                mExp_SubOrdenEnc.Col.Emp_Id = pEmpresa
                mExp_SubOrdenEnc.Col.Suc_Id = pSucursal
                mExp_SubOrdenEnc.Col.CC_ID = pCallcenter
                mExp_SubOrdenEnc.Col.Orden_Id = pOrden
                Dim mExp_SubOrdenEnc_Col As WELVAVEX.AccesoTablas.TRegExp_Suborden_Encabezado_Par = New WELVAVEX.AccesoTablas.TRegExp_Suborden_Encabezado_Par
                mExp_SubOrdenEnc.ListKey()
                mExp_SubOrdenEnc_Col = mExp_SubOrdenEnc.Col
                If IsNothing(mExp_SubOrdenEnc_Col) Then
                    Throw New Exception("")
                Else
                    If mExp_SubOrdenEnc_Col.Estatus_Id.ToString.ToUpper = "O".ToUpper Or mExp_SubOrdenEnc_Col.Estatus_Id.ToString.ToUpper = "V".ToUpper Or mExp_SubOrdenEnc_Col.Estatus_Id.ToString.ToUpper = "I".ToUpper Then
                        If mExp_SubOrdenEnc_Col.Estatus_Id.ToString.ToUpper = "V".ToUpper Then
                            If Not mExp_SubOrdenEnc.Modifica_OrdenEstado(pEmpresa, pSucursal, pCallcenter, pOrden, "F", False) Then
                                Throw New Exception("")
                            End If
                        Else
                            If Not mExp_SubOrdenEnc.Modifica_OrdenEstado(pEmpresa, pSucursal, pCallcenter, pOrden, "D", False) Then
                                Throw New Exception("")
                            End If
                        End If
                    End If
                End If
                mExp_SubOrdenEnc.Col.Emp_Id = pEmpresa
                ' The same DAO is reused for a second query with the branch set to -1, so its Col
                ' no longer reflects the row loaded above.
                mExp_SubOrdenEnc.Col.Suc_Id = -1
                mExp_SubOrdenEnc.Col.CC_ID = pCallcenter
                mExp_SubOrdenEnc.Col.Orden_Id = pOrden
                Dim mFacturasAsociadas As Object = New List(Of TRegExp_Suborden_Encabezado_Par)
                ' mFacturada becomes True when ListaPorOrden("D") returns Nothing or an empty
                ' list, and stays False when it returns at least one row.
                mFacturasAsociadas = mExp_SubOrdenEnc.ListaPorOrden("D")
                If Not IsNothing(mFacturasAsociadas) Then
                    If mFacturasAsociadas.Count = 0 Then
                        mFacturada = True
                    End If
                Else
                    mFacturada = True
                End If
                Dim mDAO As New WELVAVEX.EXPRESS.TExp_Orden_Encabezado_Par(Me._Transaccion.Conexion)
                mDAO.Col.Emp_Id = pEmpresa
                mDAO.Col.CC_Id = pCallcenter
                mDAO.Col.Orden_Id = pOrden
                Dim mCol As TRegExp_Orden_Encabezado_Par = New TRegExp_Orden_Encabezado_Par
                ' Unlike the suborder lookup, a failed ListKey on the order header aborts at once
                ' with the DAO's own error text.
                If Not mDAO.ListKey() Then Throw New Exception(mDAO.MSG_Error)
                mCol = mDAO.Col
                If IsNothing(mCol) Then
                    Throw New Exception("")
                End If
                If mFacturada Then
                    If mCol.Estatus_id.ToString.ToUpper = "O".ToUpper Or mCol.Estatus_id.ToString.ToUpper = "V".ToUpper Or mCol.Estatus_id.ToString.ToUpper = "I".ToUpper Then
                        If mCol.Estatus_id.ToString.ToUpper = "V".ToUpper Then
                            mCol.Estatus_id = "F"
                            mCol.Fec_Factura = Now
                        Else
                            mCol.Estatus_id = "D"
                        End If
                        mCol.Fec_Despacho = Now
                        mDAO.Col = mCol
                        If Not mDAO.Modicar Then Throw New Exception(mDAO.MSG_Error)
                    End If
                Else
                    If mCol.Estatus_id.ToString.ToUpper = "V".ToUpper Then
                        mCol.Estatus_id = "F"
                        mCol.Fec_Factura = Now
                        mDAO.Col = mCol
                        If Not mDAO.Modicar Then Throw New Exception(mDAO.MSG_Error)
                    End If
                End If

                ' With no detail list, or an empty one, the method stops after the status changes
                ' and commits them.
                If Not IsNothing(pDetalles) Then
                    If pDetalles.Count > 0 Then
                        mDAO.Col.Emp_Id = pEmpresa
                        mDAO.Col.CC_Id = pCallcenter
                        mDAO.Col.Orden_Id = pOrden
                        ' Reloads the header so the status test below sees the values just
                        ' written. A header that was V is now F, so its details are never
                        ' adjusted.
                        mDAO.ListKey()
                        mCol = mDAO.Col
                        ' Quantities and totals are recalculated only when the header is now O or
                        ' D.
                        If mCol.Estatus_id.ToString.ToUpper = "O".ToUpper Or mCol.Estatus_id.ToString.ToUpper = "D".ToUpper Then
                            Dim mDAO_factor As New WELVAVEX.EXPRESS.TExp_Suborden_Detalle_Par(Me._Transaccion.Conexion)

                            mDAO_factor.Col.Emp_Id = pEmpresa
                            mDAO_factor.Col.CC_Id = pCallcenter
                            mDAO_factor.Col.Orden_Id = pOrden
                            Dim mCantidadAFac As Double
                            Dim mDetallesBD = New List(Of TRegExp_Suborden_Detalle_Par)
                            ' mDetallesBD and mDetalles_imp_BD are read once, before the loop, and
                            ' every later sum is computed from these in-memory lists as they are
                            ' modified.
                            mDetallesBD = mDAO_factor.ListaPorOrden()
                            Dim mDAO_BD_det_imp = New WELVAVEX.EXPRESS.TExp_Suborden_Detalle_Impuesto_Par(Me._Transaccion.Conexion)
                            mDAO_BD_det_imp.Col.Emp_Id = pEmpresa
                            mDAO_BD_det_imp.Col.CC_Id = pCallcenter
                            mDAO_BD_det_imp.Col.Orden_Id = pOrden
                            Dim mDetalles_imp_BD = mDAO_BD_det_imp.Lista()
                            ' One DAO instance is reused for every detail write, with its Col
                            ' replaced before each Modificar call.
                            Dim mDAO_Factorar_articulo = New WELVAVEX.EXPRESS.TExp_Suborden_Detalle_Par(Me._Transaccion.Conexion)

                            For Each mDespArt As TRegDespacho_Articulo In pDetalles
                                ' Only the first detail row for the article is reduced. An article
                                ' in pDetalles that has no row in the suborder aborts the whole
                                ' dispatch.
                                Dim mSubFacturar As Object = (From r As TRegExp_Suborden_Detalle_Par In mDetallesBD Where r.Articulo_Id = mDespArt.Articulo_Id Select r).FirstOrDefault
                                If IsNothing(mSubFacturar) Then
                                    Throw New Exception("")
                                Else
                                    ' Subtracts the dispatched quantity from the row's
                                    ' pending-to-bill quantity and persists it. For example, 10
                                    ' pending and 3 dispatched leaves 7.
                                    mSubFacturar.Detalle_Facturar -= mDespArt.Cantidad
                                    mDAO_Factorar_articulo.Col = mSubFacturar
                                    If Not mDAO_Factorar_articulo.Modificar_DetFactuar() Then Throw New Exception(mDAO_Factorar_articulo.MSG_Error)
                                    mCantidadAFac = 0

                                    Dim mCantPorArt As Double = 0
                                    If Not IsNothing(mDetallesBD) Then
                                        ' Adds up Detalle_Facturar over every row of mDetallesBD
                                        ' with this article, the same list whose row was just
                                        ' decremented.
                                        For Each mDet As TRegExp_Suborden_Detalle_Par In mDetallesBD
                                            If mDet.Articulo_Id = mDespArt.Articulo_Id Then mCantPorArt += mDet.Detalle_Facturar
                                        Next
                                    End If
                                    mCantidadAFac = mCantPorArt
                                    Dim mSubDetalles = (From r In mDetallesBD Where r.Articulo_Id = mDespArt.Articulo_Id Select r).ToList
                                    If Not IsNothing(mSubDetalles) Then
                                        For Each mSubDet As TRegExp_Suborden_Detalle_Par In mSubDetalles
                                            ' Writes that summed quantity into Detalle_Pedido of
                                            ' every row for the article. Continuing the example
                                            ' with a single row, Detalle_Pedido becomes 7.
                                            mSubDet.Detalle_Pedido = mCantidadAFac
                                            mDAO_Factorar_articulo.Col = mSubDet
                                            If Not mDAO_Factorar_articulo.Modificar_DetPedido() Then Throw New Exception(mDAO_Factorar_articulo.MSG_Error)
                                        Next
                                    End If
                                    Dim mSubDetImp = (From r In mDetalles_imp_BD Where r.Articulo_Id = mDespArt.Articulo_Id Select r).ToList
                                    If Not IsNothing(mSubDetImp) Then
                                        Dim mDAO_BD_det_imp_modificacion = New WELVAVEX.EXPRESS.TExp_Suborden_Detalle_Impuesto_Par(Me._Transaccion.Conexion)
                                        For Each mSubDetImp_local As TRegExp_Suborden_Detalle_Impuesto_Par In mSubDetImp
                                            ' Each tax row for the article takes the same
                                            ' quantity, so the tax total below is based on the
                                            ' pending quantity rather than the original one.
                                            mSubDetImp_local.Impuesto_Cantidad = mCantidadAFac
                                            mDAO_BD_det_imp_modificacion.Col = mSubDetImp_local
                                            If Not mDAO_BD_det_imp_modificacion.Modificar_DetImpCant() Then Throw New Exception(mDAO_BD_det_imp_modificacion.MSG_Error)
                                        Next
                                    End If
                                End If
                            Next

                            Dim mSubTotal As Double = 0
                            Dim mSubFac As Double = 0
                            Dim mDesc As Double = 0
                            Dim mTotal As Double = 0
                            Dim mTotalServicio As Double = 0
                            Dim mOtrosCargos As Double = 0
                            If Not IsNothing(mDetallesBD) Then
                                For Each mDet As TRegExp_Suborden_Detalle_Par In mDetallesBD
                                    ' Gross amount is pending quantity times unit price over all
                                    ' detail rows, including articles not in this dispatch. For
                                    ' example, 7 units at 20 give 140.
                                    mOtrosCargos += Convert.ToDouble(mDet.Detalle_Facturar * mDet.Detalle_Precio_Unit)
                                Next
                            End If
                            mSubTotal = mOtrosCargos
                            Dim mImpTotal As Double = 0
                            If Not IsNothing(mDetalles_imp_BD) Then
                                For Each mDet_imp As TRegExp_Suborden_Detalle_Impuesto_Par In mDetalles_imp_BD
                                    ' Each tax row adds quantity × price × percent / 100. For
                                    ' example, 7 × 20 × 13 / 100 = 18.2.
                                    mImpTotal += Convert.ToDouble(mDet_imp.Impuesto_Cantidad * (mDet_imp.Impuesto_Precio * (mDet_imp.Impuesto_Porc / 100)))
                                Next
                            End If
                            mSubFac = mImpTotal
                            Dim mDAO_Articulo_Descuento As New WELVAVEX.EXPRESS.TExp_Orden_Detalle_Descuento_Par(Me._Transaccion.Conexion)
                            mDAO_Articulo_Descuento.Col.Emp_Id = pEmpresa
                            mDAO_Articulo_Descuento.Col.CC_Id = pCallcenter
                            mDAO_Articulo_Descuento.Col.Orden_Id = pOrden
                            Dim mDescuentos = New List(Of TRegExp_Orden_Detalle_Descuento_Par)
                            mDescuentos = mDAO_Articulo_Descuento.Lista()
                            Dim mDesTotal As Double = 0
                            If Not IsNothing(mDescuentos) Then
                                For Each mDDesc As TRegExp_Orden_Detalle_Descuento_Par In mDescuentos
                                    For Each mDet As TRegExp_Suborden_Detalle_Par In mDetallesBD
                                        ' Each discount row adds, for every detail row with the
                                        ' same article, pending quantity × unit price × percent /
                                        ' 100. For example, 7 × 20 × 10 / 100 = 14. Two discount
                                        ' rows for one article both count.
                                        If mDDesc.Articulo_Id = mDet.Articulo_Id Then mDesTotal += Convert.ToDouble(mDet.Detalle_Facturar * (mDet.Detalle_Precio_Unit * (mDDesc.Descuento_Porcentaje / 100)))
                                    Next
                                Next
                            End If
                            mDesc = mDesTotal
                            Dim mDAO_Servicio_Cargos = New WELVAVEX.EXPRESS.TExp_Orden_Servicio_Par(Me._Transaccion.Conexion)
                            mDAO_Servicio_Cargos.Col.Emp_Id = pEmpresa
                            mDAO_Servicio_Cargos.Col.CC_Id = pCallcenter
                            mDAO_Servicio_Cargos.Col.Orden_Id = pOrden
                            Dim mServicios = mDAO_Servicio_Cargos.Lista
                            If Not IsNothing(mServicios) Then
                                For Each mServ As TRegExp_Orden_Servicio_Par In mServicios
                                    ' Service charges are summed as stored and are not scaled by
                                    ' the dispatched quantities.
                                    mTotalServicio += Convert.ToDouble(mServ.Servicio_Total)
                                Next
                            End If
                            ' Total is gross plus taxes minus discounts plus services, rounded to
                            ' two decimals. With the figures above and 5 in services: 140 + 18.2 −
                            ' 14 + 5 = 149.2.
                            mTotal = (Math.Round((mSubTotal + mSubFac) - mDesc + mTotalServicio, 2))
                            If Not IsNothing(mCol) Then
                                mCol.Total = mTotal
                                ' Rounding and cash change are reset to zero whenever the total is
                                ' rewritten, and ModicarTotal is called on a new DAO that holds
                                ' the reloaded header.
                                mCol.Redondeo = 0
                                mCol.Cambio_Efectivo = 0
                                Dim mDAO_Total_Preventa = New WELVAVEX.EXPRESS.TExp_Orden_Encabezado_Par(Me._Transaccion.Conexion)
                                mDAO_Total_Preventa.Col = mCol
                                If Not mDAO_Total_Preventa.ModicarTotal() Then Throw New Exception(mDAO_Total_Preventa.MSG_Error)
                            End If
                            '------------------------------------------------------MONTO A PAGAR-----------------------------------------------------

                            Dim mDAO_pago_venta = New WELVAVEX.EXPRESS.TExp_Orden_Pago_Par(Me._Transaccion.Conexion)
                            Dim mDAO_pago_venta_ = New WELVAVEX.EXPRESS.TExp_Orden_Pago_Par(Me._Transaccion.Conexion)
                            mDAO_pago_venta.Col.Emp_Id = pEmpresa
                            mDAO_pago_venta.Col.CC_Id = pCallcenter
                            mDAO_pago_venta.Col.Orden_Id = pOrden
                            Dim mPago = mDAO_pago_venta.Lista
                            If Not IsNothing(mPago) Then
                                For Each mTip_Pago As TRegExp_Orden_Pago_Par In mPago
                                    ' Every payment row receives the full new total, not a share
                                    ' of it. Its currency amount is the total divided by that
                                    ' row's exchange rate; for example, 149.2 at a rate of 2 gives
                                    ' 74.6.
                                    mTip_Pago.Pago_Total = mTotal
                                    mTip_Pago.Pago_Total_Moneda = (mTotal / Convert.ToDouble(mTip_Pago.Pago_Total_Tipo_Cambio))
                                    mDAO_pago_venta_.Col = mTip_Pago
                                    If Not mDAO_pago_venta_.Modificar_Totales() Then Throw New Exception(mDAO_pago_venta_.MSG_Error)
                                Next
                            End If

                            'Recuperar encabezado
                            Dim mComprometerPreventa As Boolean = False
                            Dim mdao_pamtrosEmpresa As New Welvavex.Parametros.TParametrosEmpresa(Me._Transaccion.Conexion)
                            Try
                                ' Stock is committed only when the company parameter equals
                                ' exactly "SI". Any exception while reading it is treated as "not
                                ' committing" instead of failing the dispatch.
                                mComprometerPreventa = (mdao_pamtrosEmpresa.ParametroValor(pEmpresa, "Comprometer_Existencia_Express_Preventa") = "SI")
                            Catch ex As Exception
                                mComprometerPreventa = False
                            End Try
                            Dim mColasComprometido As New List(Of TRegColaComprometido)
                            mExp_SubOrdenEnc.Col.Emp_Id = pEmpresa
                            mExp_SubOrdenEnc.Col.Suc_Id = pSucursal
                            mExp_SubOrdenEnc.Col.CC_ID = pCallcenter
                            mExp_SubOrdenEnc.Col.Orden_Id = pOrden

                            Dim mExpSubEnc As New TRegExp_Suborden_Encabezado_Par
                            ' Uses the first suborder header returned for the order. Its Mov_Id
                            ' decides between adjusting an inventory movement and only queuing
                            ' committed stock.
                            mExpSubEnc = mExp_SubOrdenEnc.ListaPorOrden("").FirstOrDefault

                            If Not IsNothing(mExpSubEnc) Then
                                ' A nonzero Mov_Id links the suborder to an inventory movement,
                                ' which is looked up by company, branch, warehouse and movement id
                                ' taken from that header.
                                If mExpSubEnc.Mov_Id <> 0 Then
                                    Dim mDAO_Mov_Inv = New WELVAVEX.Inventario.TMovimiento(Me._Transaccion.Conexion, True)
                                    Dim mCol_Mov_Inv As New TRegMovimiento
                                    mDAO_Mov_Inv.Col.Emp_Id = mExpSubEnc.Emp_Id
                                    mDAO_Mov_Inv.Col.Suc_Id = mExpSubEnc.Suc_Id
                                    mDAO_Mov_Inv.Col.Bodega_Id = mExpSubEnc.Mov_Bodega
                                    mDAO_Mov_Inv.Col.Mov_Id = mExpSubEnc.Mov_Id
                                    If mDAO_Mov_Inv.ListKey() Then
                                        mCol_Mov_Inv = mDAO_Mov_Inv.Col
                                        If Not IsNothing(mCol_Mov_Inv) Then
                                            ' Movements in state AP or RE are left untouched: no
                                            ' detail, total or committed-stock change is made for
                                            ' them.
                                            If mCol_Mov_Inv.Estado = "AP" Or mCol_Mov_Inv.Estado = "RE" Then
                                            Else
                                                Dim mDAO_Detalle As New WELVAVEX.Inventario.TMov_Inventario_Detalle(Me._Transaccion.Conexion)
                                                mDAO_Detalle.Col.Emp_Id = mExpSubEnc.Emp_Id
                                                mDAO_Detalle.Col.Suc_Id = mExpSubEnc.Suc_Id
                                                mDAO_Detalle.Col.Bodega_Id = mExpSubEnc.Mov_Bodega
                                                mDAO_Detalle.Col.Mov_Id = mExpSubEnc.Mov_Id
                                                Dim mDet = mDAO_Detalle.Lista
                                                If Not IsNothing(mDet) Then

                                                    For Each mDespacho As TRegDespacho_Articulo In pDetalles
                                                        Dim mMov = (From mMov_det In mDet Where mMov_det.Articulo_Id = mDespacho.Articulo_Id Select mMov_det).FirstOrDefault
                                                        If Not IsNothing(mMov) Then
                                                            With mMov
                                                                ' Both the quantity and the firm quantity of the
                                                                ' first matching movement line drop by the
                                                                ' dispatched amount, and the line subtotal is
                                                                ' recomputed at unit cost. For example, 10 at cost 4
                                                                ' with 3 dispatched becomes 7 and 28.
                                                                .Cantidad -= mDespacho.Cantidad
                                                                .Cantidad_Firme -= mDespacho.Cantidad
                                                                .SubTotal = .Costo_Bruto_Unitario * .Cantidad
                                                            End With
                                                            Dim mDAO_Detalle_Update = New WELVAVEX.Inventario.TMov_Inventario_Detalle(Me._Transaccion.Conexion)
                                                            mDAO_Detalle_Update.Col = mMov
                                                            If Not mDAO_Detalle_Update.Modificar_Totales() Then Throw New Exception(mDAO_Detalle_Update.MSG_Error)
                                                            If mComprometerPreventa Then
                                                                Dim mdatos As New TRegColaComprometido
                                                                mdatos.Emp_id = mMov.Emp_Id
                                                                mdatos.Suc_id = mMov.Suc_Id
                                                                mdatos.Articulo_id = mMov.Articulo_Id
                                                                mdatos.Fecha = Now
                                                                ' Committed entries are stored with a negative
                                                                ' quantity, so dispatching 3 records −3 under
                                                                ' document type EXA for this order.
                                                                mdatos.Cantidad = (mDespacho.Cantidad * (-1))
                                                                mdatos.Documento_Tipo = "EXA"
                                                                mdatos.Bodega_id = mMov.Bodega_Id
                                                                mdatos.Documento_Id = pOrden
                                                                mColasComprometido.Add(mdatos)
                                                            End If
                                                        End If
                                                    Next

                                                    ' The queued entries are inserted only after every
                                                    ' movement line has been updated. The return value
                                                    ' of Insert is not checked, so a failed insert does
                                                    ' not stop the commit.
                                                    If mComprometerPreventa Then
                                                        Dim mDAO_ColComprometido As New WELVAVEX.Inventario.TColaComprometido(Me._Transaccion.Conexion)
                                                        For Each mCola As TRegColaComprometido In mColasComprometido
                                                            mDAO_ColComprometido.Col = mCola
                                                            mDAO_ColComprometido.Insert()
                                                        Next
                                                    End If

                                                    mSubTotal = 0
                                                    Dim mTotal_pre As Double = 0
                                                    Dim mTotal_con_precio As Double = 0
                                                    If Not IsNothing(mDet) Then
                                                        ' The movement totals are rebuilt from every line in
                                                        ' mDet, including lines not in this dispatch.
                                                        ' Subtotal and Total both take the summed cost
                                                        ' subtotals, while Precio_Total sums unit price
                                                        ' times the new quantity. For example, 7 units at
                                                        ' price 6 add 42.
                                                        For Each r As TRegMov_Inventario_Detalle In mDet
                                                            mTotal_pre += Convert.ToDouble(r.SubTotal)
                                                            mTotal_con_precio += Convert.ToDouble(Decimal.Multiply(r.Precio_Unitario, r.Cantidad))
                                                        Next
                                                    End If
                                                    mSubTotal = mTotal_pre


                                                    mTotal = 0

                                                    mTotal = mTotal_con_precio
                                                    mCol_Mov_Inv.Subtotal = mSubTotal
                                                    mCol_Mov_Inv.Total = mSubTotal
                                                    mCol_Mov_Inv.Precio_Total = mTotal
                                                    mDAO_Mov_Inv.Col = mCol_Mov_Inv
                                                    If Not mDAO_Mov_Inv.Modificar_Totales() Then Throw New Exception(mDAO_Mov_Inv.MSG_Error)
                                                End If
                                            End If
                                        End If
                                    End If
                                ElseIf mComprometerPreventa Then
                                    ' Solo genera el comprometido cuando sea la facturacion
                                    Dim mdao_param As New Welvavex.Parametros.TParametrosSucursal(Me._Transaccion.Conexion)
                                    ' This branch runs only when the suborder has no movement and
                                    ' commitment is enabled. It queues stock against the branch's
                                    ' billing warehouse instead of a movement's warehouse.
                                    Dim mBodega_Preventa As Int32 = 0
                                    ' The warehouse is the branch parameter's value, read from
                                    ' MSG_Error; a missing parameter stops the dispatch.
                                    If mdao_param.ObtieneParametroSucursal(mExpSubEnc.Emp_Id, mExpSubEnc.Suc_Id, "Bodega_Facturacion") Then
                                        mBodega_Preventa = mdao_param.MSG_Error
                                    Else
                                        Throw New Exception(String.Format("No se encontró el parámetro Bodega_Facturacion de la sucursal {0}.", mExpSubEnc.Suc_Id))
                                    End If
                                    ' One committed entry is created per dispatched article with a
                                    ' negated quantity and document type EXF. No movement lookup
                                    ' is done, so articles are not checked against any stock line
                                    ' here.
                                    For Each mDespacho As TRegDespacho_Articulo In pDetalles
                                        Dim mdatos As New TRegColaComprometido
                                        mdatos.Emp_id = mExpSubEnc.Emp_Id
                                        mdatos.Suc_id = mExpSubEnc.Suc_Id
                                        mdatos.Articulo_id = mDespacho.Articulo_Id
                                        mdatos.Fecha = Now
                                        mdatos.Cantidad = (mDespacho.Cantidad * (-1))
                                        mdatos.Documento_Tipo = "EXF"
                                        mdatos.Bodega_id = mBodega_Preventa
                                        mdatos.Documento_Id = pOrden
                                        mColasComprometido.Add(mdatos)
                                    Next
                                    Dim mDAO_ColComprometido As New WELVAVEX.Inventario.TColaComprometido(Me._Transaccion.Conexion)
                                    For Each mCola As TRegColaComprometido In mColasComprometido
                                        mDAO_ColComprometido.Col = mCola
                                        mDAO_ColComprometido.Insert()
                                    Next
                                End If
                            End If
                        End If
                    End If
                End If
            Else
                Throw New Exception("Conexion invalid!")
            End If
            ' Commit is reached only when every step above succeeded; any Throw skips it and lands
            ' in the rollback below.
            _Transaccion.Commit()
        Catch ex As Exception
            ' Rollback undoes all status, detail, tax, total, payment, inventory and queue writes
            ' made in this call, and the exception text becomes the return value.
            _Transaccion.RollBack()
            resultado = ex.Message
        Finally
            ' The connection is closed in Finally, so it is closed on success, on failure and on
            ' an invalid connection.
            _Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function

#End Region

End Class
