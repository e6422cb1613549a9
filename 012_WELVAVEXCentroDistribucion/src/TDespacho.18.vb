' Builds invoice rows in the _Factura tables for a dispatch: lot rows for one article taken from
' the dispatch's lot detail, and a detail line that is either priced fresh through the scan lookup
' or copied from a stored prefactura line. Every row is keyed by the company, branch, register and
' invoice number in _Caja.Col plus the subdocument's Doc_Id, so _Caja, _Subdocumento, _Factura,
' _Cols and _ParamSucursal must be loaded before any method runs. The prefactura path calls its
' gasto, impuesto, descuento, promocion and bonificacion helpers in a fixed order once its detail
' row exists. Determina_Lotes_Facturables and Determina_Art_PreFactura catch errors into _MsgError
' and return False or Nothing, while Determina_Art_Scaneo lets exceptions reach its caller.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Facturacion
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.FacturacionElectronica
Imports Newtonsoft.Json.Linq
Imports WELVAVEX.Comunicacion

Partial Public Class TDespacho
    Inherits TManagerTable


#Region "Facturacion"

    ''' <summary>
    ''' Copies the lots recorded for one article on this dispatch into _Factura.Detalle_Lote. It
    ''' returns True even when no lot matches. On a query error it returns False with the message in
    ''' _MsgError.
    ''' </summary>
    Private Function Determina_Lotes_Facturables(pArticulo_Id As String) As Boolean
        Try
            Dim vQalert As New TQuery(Me._Transaccion.Conexion)
            Dim vRalert As DataRow = Nothing
            Dim vDetalle_id As Integer

            ' Lote_Vence is read from the article's Articulo_Vence column under an alias, so each
            ' lot row carries the article-level flag rather than a per-lot value.
            vQalert.Selected(New TField("D", "Articulo_Id"))
            vQalert.Selected(New TField("D", "Lote_Numero"))
            vQalert.Selected(New TField("D", "Lote_Cantidad"))
            vQalert.Selected(New TField("A", "Articulo_Vence", "Lote_Vence"))
            vQalert.Selected(New TField("D", "Lote_Fecha_Vencimiento"))

            vQalert.From(New TFrom("Inv_Despacho_Detalle_Lote", "D", True))
            vQalert.From(New TFrom("Articulo", "A", True))
            ' The filter matches the dispatch's company, CEDI, branch and order. Only sub-order
            ' rows with SubPedido_id other than 0 are taken.
            vQalert.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            vQalert.Where(New TField("D", "Cedi_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.CEDI_Id))
            vQalert.Where(New TField("D", "Suc_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
            vQalert.Where(New TField("D", "Pedido_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Pedido_Id))
            vQalert.Where(New TField("D", "SubPedido_id"), OperadoresFiltros.Diferente, New TValue(0))
            vQalert.Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
            ' These two conditions join Articulo to the lot table on company and article, turning
            ' the two-table FROM into an inner join.
            vQalert.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            vQalert.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))

            If vQalert.Open() Then
                If vQalert.RowCount > 0 Then
                    ' Detalle_Id restarts at 1 on every call, so lot rows for different articles
                    ' share numbers and are told apart by Articulo_Id. For example, three lots
                    ' give ids 1, 2 and 3.
                    vDetalle_id = 1
                    For Each vReg As DataRow In vQalert.Data.Rows
                        vRalert = Me._Factura.Detalle_Lote.NewRow
                        ' The invoice keys come from the register (_Caja), not from the dispatch
                        ' columns used in the filter above.
                        vRalert("Emp_Id") = Me._Caja.Col.Emp_Id
                        vRalert("TipoDoc_id") = Me._Subdocumento.Col.Doc_Id
                        vRalert("Suc_Id") = Me._Caja.Col.Suc_Id
                        vRalert("Caja_Id") = Me._Caja.Col.Caja_Id
                        vRalert("Factura_Id") = Me._Caja.Col.Factura
                        vRalert("Detalle_Id") = vDetalle_id
                        vRalert("Articulo_Id") = pArticulo_Id
                        vRalert("Lote_Numero") = vReg("Lote_Numero")
                        vRalert("Lote_Cantidad") = vReg("Lote_Cantidad")
                        vRalert("Lote_Vence") = vReg("Lote_Vence")
                        vRalert("Lote_Fecha_Vencimiento") = vReg("Lote_Fecha_Vencimiento")

                        vRalert("Usuario_Id") = 0
                        vRalert("Usuario_Id_Autoriza") = 0
                        vRalert("Fecha_Despacho_Vale") = New DateTime(1900, 1, 1)
                        vRalert("Fecha_Actualizacion") = Now
                        Me._Factura.Detalle_Lote.Rows.Add(vRalert)
                        vDetalle_id = vDetalle_id + 1
                    Next
                End If
            Else : Throw New Exception(vQalert.MSG_Error)
            End If

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a single invoice detail line for a scanned article and adds the matching tax,
    ''' discount and promotion rows. ListScaneo supplies the price, cost, discount and promotion
    ''' data. Failures throw instead of setting _MsgError, so the caller must catch.
    ''' </summary>
    Private Function Determina_Art_Scaneo(ByVal pArt_id As String, ByVal pCantidad As Double) As DataRow

        Dim vRowImp As DataRow
        Dim vTot_Imp As Double = 0
        Dim vImp_Id As Integer = 1
        Dim vReg As DataRow
        Dim vRTemp As DataRow
        Dim vRPro As DataRow
        Dim vArt As New WELVAVEX.Facturacion.TFacturaLinea(Me._Transaccion.Conexion)
        Dim vPorcDesc As Double = 0

        'Buscar Producto en tabla scaneo
        If Not vArt.ListScaneo(Me._Cols.Emp_Id,
                         Me._Cols.CEDI_Id,
                         Me._Caja.Col.Bodega_Factura,
                         pArt_id,
                        Me._Cols.Cliente_Id,
                         pCantidad,
                         -1,
                         -1,
                         0,
                         "0",
                         0,
                         0,
                         0) Then
            ' If the lookup fails, nothing has been added yet to any _Factura table.
            Throw New Exception("Error al determinar producto")
        End If

        'Crear linea de detalle
        vReg = Me._Factura.Detalle.NewRow
        vReg("Emp_Id") = Me._Caja.Col.Emp_Id
        vReg("TipoDoc_id") = Me._Subdocumento.Col.Doc_Id
        vReg("Suc_Id") = Me._Caja.Col.Suc_Id
        vReg("Caja_Id") = Me._Caja.Col.Caja_Id
        vReg("Factura_Id") = Me._Caja.Col.Factura
        ' Every row this method creates uses Detalle_Id 1, including the discount and promotion
        ' rows. The tax rows instead use their own counter.
        vReg("Detalle_Id") = 1
        vReg("Articulo_Id") = vArt.Col.Art_id
        vReg("Articulo_Nombre") = vArt.Col.Nombre
        vReg("Bodega_Id") = Me._ParamSucursal.Param.Bodega_Facturacion
        vReg("Fecha") = Now
        vReg("Cantidad") = pCantidad
        vReg("Saldo") = 0
        vReg("Costo_Unitario") = vArt.Col.Costo
        vReg("Costo_Unitario_Dolar") = vArt.Col.Costo_Dolar
        vReg("Tipo_Cambio") = vArt.Col.Tipo_Cambio
        vReg("Porc_Precio_Sug") = 0
        vReg("Factor_Unidades") = 0
        vReg("Tiene_Serie") = False

        ' Price choice: an article with a list price always takes slot 6 of the Precio array.
        ' Otherwise an active promotion (ID > 0) uses its price level and any other case uses the
        ' client's level. Levels are 1-based and the array is 0-based, so level 3 reads Precio(2).
        If vArt.Col.Tiene_Precio_Lista = False Then
            If Not vArt.Col.Promociones Is Nothing Then
                If vArt.Col.Promociones.ID > 0 Then
                    vReg("Precio_Unitario") = vArt.Col.Precio(vArt.Col.Promociones.Precio - 1)
                Else
                    vReg("Precio_Unitario") = vArt.Col.Precio(Me._Cliente.Col.Precio - 1)
                End If
            Else
                vReg("Precio_Unitario") = vArt.Col.Precio(Me._Cliente.Col.Precio - 1)
            End If
        Else
            vReg("Precio_Unitario") = vArt.Col.Precio(6)
        End If

        ' Precio_Original always comes from the client's price level, even when a promotion or
        ' list price set Precio_Unitario.
        vReg("Precio_Original") = vArt.Col.Precio(Me._Cliente.Col.Precio - 1)

        ' The discount applies only when Descuentos exists and its percentage is positive;
        ' otherwise vPorcDesc stays 0.
        If Not vArt.Col.Descuentos Is Nothing Then
            If vArt.Col.Descuentos.Porcentaje > 0 Then
                vPorcDesc = vArt.Col.Descuentos.Porcentaje
            End If
        End If

        vReg("Descuento_Porc") = vPorcDesc
        ' Amounts here are per unit. For example, price 1000 at 10% gives Descuento_Monto 100 and
        ' Total 900. Quantity is applied only in the exempt/taxed totals below.
        vReg("Descuento_Monto") = (vReg("Precio_Unitario") * vPorcDesc) / 100
        vReg("Total") = vReg("Precio_Unitario") - ((vReg("Precio_Unitario") * vPorcDesc) / 100)

        If Not vArt.Col.Datos Is Nothing Then
            ' Each row of the Impuestos table adds one tax row. Its Impuesto_Monto is treated as a
            ' rate in percent and summed into vTot_Imp; for example, rates 13 and 2 give 15.
            For Each vRegImp As DataRow In vArt.Col.Datos.Tables("Impuestos").Rows
                vRowImp = Me._Factura.Impuestos.NewRow
                vTot_Imp = vTot_Imp + vRegImp("Impuesto_Monto")
                vRowImp("Emp_Id") = Me._Caja.Col.Emp_Id
                vRowImp("TipoDoc_id") = Me._Subdocumento.Col.Doc_Id
                vRowImp("Suc_Id") = Me._Caja.Col.Suc_Id
                vRowImp("Caja_Id") = Me._Caja.Col.Caja_Id
                vRowImp("Factura_Id") = Me._Caja.Col.Factura
                ' Tax rows are numbered 1, 2, 3 and so on in the order the lookup returns them,
                ' independent of the detail's Detalle_Id.
                vRowImp("Detalle_Id") = vImp_Id
                vRowImp("Articulo_Id") = vArt.Col.Art_id
                vRowImp("Impuesto_Id") = vRegImp("Impuesto_id")
                vRowImp("Cant") = pCantidad
                ' Precio is the discounted unit price before tax, because Total has not yet had
                ' tax added at this point.
                vRowImp("Precio") = vReg("Total")

                ' Exoneration works in percentage points. At 100 the rate becomes 0. Otherwise the
                ' exoneration is subtracted when it does not exceed the rate (13 with 4 exonerated
                ' gives Porc 9) and ignored when it does (13 with 20 keeps 13). Porc_Exoneracion
                ' records the difference.
                If Me._FacturaExonerada Then
                    vRowImp("Porc_Original") = vRegImp("Impuesto_Monto")
                    If Me._PorcExoneracion = 100 Then
                        vRowImp("Porc") = ((vRegImp("Impuesto_Monto") * (100 - Me._PorcExoneracion)) / 100)
                    Else
                        If Me._PorcExoneracion <= vRowImp("Porc_Original") Then
                            vRowImp("Porc") = vRegImp("Impuesto_Monto") - Me._PorcExoneracion
                        Else
                            vRowImp("Porc") = vRegImp("Impuesto_Monto")
                        End If
                    End If

                    vRowImp("Porc_Exoneracion") = vRowImp("Porc_Original") - vRowImp("Porc")
                Else
                    vRowImp("Porc") = vRegImp("Impuesto_Monto")
                    vRowImp("Porc_Original") = vRegImp("Impuesto_Monto")
                    vRowImp("Porc_Exoneracion") = 0
                End If

                vImp_Id = vImp_Id + 1

                Me._Factura.Impuestos.Rows.Add(vRowImp)
            Next
        End If

        ' vTot_Imp sums the Impuesto_Monto values as read, before any exoneration adjustment to
        ' Porc. For example, Total 900 at 13% gives Impuesto_Monto 117 per unit.
        vReg("Impuesto_Porc") = vTot_Imp
        vReg("Impuesto_Monto") = (vReg("Total") * vTot_Imp) / 100

        ' The exempt or taxed total uses the pre-tax unit Total times quantity. For example, 900 ×
        ' 2 = 1800 goes to Detalle_Total_Gravado when tax is positive.
        If vReg("Impuesto_Monto") > 0 Then
            vReg("Detalle_Total_Exento") = 0
            vReg("Detalle_Total_Gravado") = vReg("Total") * vReg("Cantidad")
        Else
            vReg("Detalle_Total_Exento") = vReg("Total") * vReg("Cantidad")
            vReg("Detalle_Total_Gravado") = 0
        End If

        vReg("Gasto_Monto") = 0
        vReg("Gasto_Tipo") = 0
        vReg("Gasto_Valor") = 0
        ' From here Total includes tax per unit, for example 900 + 117 = 1017. The zero check
        ' below tests this value.
        vReg("Total") = vReg("Total") + vReg("Impuesto_Monto")
        vReg("AcumMonedero") = 0
        vReg("PorcMonedero") = 0
        vReg("Puntaje") = 0
        vReg("Regalo") = False
        vReg("Costo_Fact") = vArt.Col.Costo
        vReg("Unidad_Simbolo") = vArt.Col.Unidad_Simbolo
        vReg("Peso_Total") = 0
        vReg("Desc_Financiero_Porc") = 0
        vReg("Desc_Financiero_Monto") = 0
        vReg("PV_Alerta_Id") = 0

        ' A zero Total stops the line with an exception. By then the tax rows have already been
        ' added to _Factura.Impuestos, but the discount, promotion and detail rows have not.
        If vReg("Total") = 0 Then
            Throw New Exception("El artículo " + vReg("Articulo_Id") + " no puede tener precio cero.")
        End If

        ' A discount row is written whenever Descuentos exists, even at 0%. Its Monto is the
        ' per-unit discount, not multiplied by quantity.
        If Not vArt.Col.Descuentos Is Nothing Then
            vRTemp = Me._Factura.Descuento.NewRow
            vRTemp("Emp_Id") = Me._Caja.Col.Emp_Id
            vRTemp("TipoDoc_id") = Me._Subdocumento.Col.Doc_Id
            vRTemp("Suc_Id") = Me._Caja.Col.Suc_Id
            vRTemp("Caja_Id") = Me._Caja.Col.Caja_Id
            vRTemp("Factura_Id") = Me._Caja.Col.Factura
            vRTemp("Detalle_Id") = 1
            vRTemp("Articulo_Id") = vArt.Col.Art_id
            vRTemp("Descuento_Id") = vArt.Col.Descuentos.ID
            vRTemp("Nombre") = vArt.Col.Descuentos.Nombre
            vRTemp("Monto") = vReg("Descuento_Monto")
            vRTemp("Porcentaje") = vArt.Col.Descuentos.Porcentaje
            Me._Factura.Descuento.Rows.Add(vRTemp)
        End If

        ' A promotion row is written whenever Promociones exists, including when its ID is 0 and
        ' the promotion did not drive the price.
        If Not vArt.Col.Promociones Is Nothing Then
            vRPro = Me._Factura.Promocion.NewRow
            vRPro("Emp_Id") = Me._Caja.Col.Emp_Id
            vRPro("TipoDoc_id") = Me._Subdocumento.Col.Doc_Id
            vRPro("Suc_Id") = Me._Caja.Col.Suc_Id
            vRPro("Caja_Id") = Me._Caja.Col.Caja_Id
            vRPro("Factura_Id") = Me._Caja.Col.Factura
            vRPro("Detalle_Id") = 1
            vRPro("Articulo_Id") = vArt.Col.Art_id
            vRPro("Tipo") = vArt.Col.Promociones.Tipo
            vRPro("Promocion_Id") = vArt.Col.Promociones.ID
            vRPro("Nombre") = vArt.Col.Promociones.Nombre
            vRPro("Precio") = vArt.Col.Promociones.Precio_Monto
            Me._Factura.Promocion.Rows.Add(vRPro)
        End If

        'Insertar linea de Detalle
        Me._Factura.Detalle.Rows.Add(vReg)
        Return vReg
    End Function

    ''' <summary>
    ''' Rebuilds one invoice line from a saved prefactura line, copying its stored prices,
    ''' discounts, taxes and gastos rather than repricing. It then runs the helper methods that fill
    ''' the line's side tables. It returns the new detail row, or Nothing with _MsgError set.
    ''' </summary>
    Private Function Determina_Art_PreFactura(ByVal pEncabezado As DataRow, ByVal pArt_id As String, ByVal pDetalle_id As Long, ByVal pCantidad As Double) As DataRow

        Try
            Dim vReg As DataRow
            Dim vQDes As New TQuery(Me._Transaccion.Conexion)
            vQDes.Selected(New TField("A", "Articulo_Nombre"))
            vQDes.Selected(New TField("D", "Detalle_Costo_Unitario"))
            vQDes.Selected(New TField("D", "Detalle_Costo_Unitario_Dolar"))
            vQDes.Selected(New TField("D", "Detalle_Tipo_Cambio"))
            vQDes.Selected(New TField("D", "Detalle_Precio_Unitario"))
            vQDes.Selected(New TField("D", "Detalle_Descuento_Monto"))
            vQDes.Selected(New TField("D", "Detalle_Descuento_Porc"))
            vQDes.Selected(New TField("D", "Detalle_Impuesto_Monto"))
            vQDes.Selected(New TField("D", "Detalle_Impuesto_Porc"))
            vQDes.Selected(New TField("D", "Detalle_Gasto_Monto"))
            vQDes.Selected(New TField("D", "Detalle_Total"))
            vQDes.Selected(New TField("D", "Detalle_Tipo_Linea"))
            vQDes.Selected(New TField("D", "Detalle_Porc_Precio_Sug"))
            vQDes.Selected(New TField("D", "Detalle_Factor_Unidades"))
            vQDes.Selected(New TField("D", "Detalle_Precio_Original"))
            vQDes.From(New TFrom("PV_Prefactura_Detalle", "D", True))
            ' Articulo_info supplies only the article name; the conditions on A below join it to
            ' the prefactura detail on company and article.
            vQDes.From(New TFrom("Articulo_info", "A", True))
            vQDes.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            vQDes.Where(New TField("D", "Suc_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.CEDI_Id))
            vQDes.Where(New TField("D", "PreFactura_id"), OperadoresFiltros.Igual, New TValue(Me._PreFactura.Col.Prefactura_Id))
            vQDes.Where(New TField("D", "Detalle_id"), OperadoresFiltros.Igual, New TValue(pDetalle_id))
            vQDes.Where(New TField("D", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pArt_id))
            vQDes.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
            vQDes.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("D", "Articulo_id"))
            ' Ordering by Detalle_Tipo_Linea means that when the filter matches several rows, the
            ' lowest line type is used, because only Rows(0) is read.
            vQDes.OrdenBy("D", "Detalle_Tipo_Linea", TipoOrden.Ascendente)
            If vQDes.Open Then
                If vQDes.RowCount > 0 Then
                    Dim vRDes As DataRow = vQDes.Data.Rows(0)

                    'Crear linea de detalle
                    vReg = Me._Factura.Detalle.NewRow
                    vReg("Emp_Id") = Me._Caja.Col.Emp_Id
                    vReg("TipoDoc_id") = Me._Subdocumento.Col.Doc_Id
                    vReg("Suc_Id") = Me._Caja.Col.Suc_Id
                    vReg("Caja_Id") = Me._Caja.Col.Caja_Id
                    vReg("Factura_Id") = Me._Caja.Col.Factura
                    vReg("Detalle_Id") = 1
                    vReg("Articulo_Id") = pArt_id
                    vReg("Articulo_Nombre") = vRDes("Articulo_Nombre")
                    vReg("Bodega_Id") = Me._ParamSucursal.Param.Bodega_Facturacion
                    vReg("Fecha") = Now
                    vReg("Cantidad") = pCantidad
                    vReg("Saldo") = 0
                    vReg("Costo_Unitario") = vRDes("Detalle_Costo_Unitario")
                    vReg("Costo_Unitario_Dolar") = vRDes("Detalle_Costo_Unitario_Dolar")
                    vReg("Tipo_Cambio") = vRDes("Detalle_Tipo_Cambio")
                    vReg("Precio_Unitario") = vRDes("Detalle_Precio_Unitario")
                    vReg("Descuento_Porc") = vRDes("Detalle_Descuento_Porc")
                    vReg("Descuento_Monto") = vRDes("Detalle_Descuento_Monto")
                    vReg("Impuesto_Porc") = vRDes("Detalle_Impuesto_Porc")
                    vReg("Impuesto_Monto") = vRDes("Detalle_Impuesto_Monto")
                    vReg("Gasto_Monto") = vRDes("Detalle_Gasto_Monto")
                    vReg("Total") = vRDes("Detalle_Total")
                    ' The taxed or exempt amount is the stored line total minus its tax. For
                    ' example, total 1130 with tax 130 gives Detalle_Total_Gravado 1000.
                    If vRDes("Detalle_Impuesto_Monto") > 0 Then
                        vReg("Detalle_Total_Exento") = 0
                        vReg("Detalle_Total_Gravado") = vRDes("Detalle_Total") - vRDes("Detalle_Impuesto_Monto")
                    Else
                        vReg("Detalle_Total_Exento") = vRDes("Detalle_Total") - vRDes("Detalle_Impuesto_Monto")
                        vReg("Detalle_Total_Gravado") = 0
                    End If
                    vReg("AcumMonedero") = 0
                    vReg("PorcMonedero") = 0
                    vReg("Puntaje") = 0
                    vReg("Tiene_Serie") = False
                    vReg("Regalo") = False
                    vReg("Porc_Precio_Sug") = vRDes("Detalle_Porc_Precio_Sug")
                    vReg("Factor_Unidades") = vRDes("Detalle_Factor_Unidades")
                    vReg("Costo_Fact") = vRDes("Detalle_Costo_Unitario")
                    vReg("Unidad_Simbolo") = ""
                    vReg("Peso_Total") = 0
                    vReg("Precio_Original") = vRDes("Detalle_Precio_Original")
                    vReg("Desc_Financiero_Porc") = 0
                    vReg("Desc_Financiero_Monto") = 0
                    vReg("PV_Alerta_Id") = 0
                    'Insertar linea de Detalle
                    Me._Factura.Detalle.Rows.Add(vReg)

                    ' The gasto helper receives the net unit price (price minus discount). A False
                    ' result becomes an exception carrying the helper's _MsgError.
                    If Not Me.Determina_Art_PreFactura_Gasto(pArt_id, pCantidad, vRDes("Detalle_Precio_Unitario") - vRDes("Detalle_Descuento_Monto")) Then
                        Throw New Exception(Me._MsgError)
                    End If

                    ' The default tax base is net price plus gasto. For a type 2 line with a
                    ' positive rate, the base is instead derived back from the stored tax. For
                    ' example, tax 26 at 13% gives 26 / 0.13 = 200.
                    Dim vMonto_Gravado As Double = vRDes("Detalle_Precio_Unitario") - vRDes("Detalle_Descuento_Monto") + vRDes("Detalle_Gasto_Monto")
                    If vRDes("Detalle_Tipo_Linea") = 2 AndAlso vRDes("Detalle_Impuesto_Porc") > 0 Then
                        vMonto_Gravado = vRDes("Detalle_Impuesto_Monto") / (vRDes("Detalle_Impuesto_Porc") / 100)
                    End If

                    If Not Me.Determina_Art_PreFactura_Impuestos(pArt_id, pCantidad, vMonto_Gravado) Then
                        Throw New Exception(Me._MsgError)
                    End If

                    If Not Me.Determina_Art_PreFactura_Descuentos(pArt_id) Then
                        Throw New Exception(Me._MsgError)
                    End If

                    If Not Me.Determina_Art_PreFactura_Promociones(pArt_id) Then
                        Throw New Exception(Me._MsgError)
                    End If

                    ' Bonificaciones are looked up only for type 1 lines. Type 2 lines instead add
                    ' their cost to the header below.
                    If vRDes("Detalle_Tipo_Linea") = 1 Then
                        If Not Me.Determina_Art_PreFactura_Bonificaciones(pArt_id) Then
                            Throw New Exception(Me._MsgError)
                        End If
                    End If

                    If vRDes("Detalle_Tipo_Linea") = 2 Then
                        ' This adds unit cost × quantity to the header's running
                        ' Costo_Bonificacion. For example, cost 50 × 3 = 150. It changes the
                        ' caller's pEncabezado row directly.
                        pEncabezado("Costo_Bonificacion") = pEncabezado("Costo_Bonificacion") + (vRDes("Detalle_Costo_Unitario") * pCantidad)
                    End If

                    Return vReg
                Else
                    ' An empty result is treated as an error, so a missing prefactura line also
                    ' returns Nothing.
                    Throw New Exception("No se selecciono detalle")
                End If
            Else
                Throw New Exception(vQDes.MSG_Error)
            End If

        Catch ex As Exception
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function


#End Region

End Class
