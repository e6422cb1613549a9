' Turns a table of client, article and quantity rows into one prefactura per client and then
' invoices each one, and reads the net suggested order lines linked to a historical local receipt.
' Distribuye_Clientes drives the flow: it loads each client and each article line, fills the
' Detalle, Descuentos and Promociones tables, builds the Encabezado row with totals, saves the
' prefactura and calls Realizar_Factura with the current exchange rate. The helper methods share
' the dataset from CreaTablas and the _Cols, _Transaccion and _MsgError members. On any failure
' they set _MsgError and return False or Nothing instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Facturacion
Imports WELVAVEX.FacturacionElectronica
Imports WELVAVEX.MENSAJES
Imports Welvavex.Parametros
Imports WELVAVEX.Comunicacion


Partial Public Class TDistribucion
    Inherits TManagerTable

#Region "Distribución"

    ''' <summary>
    ''' Expects pDt to hold the columns Cliente, Articulo and Cantidad. The first error stops the
    ''' loop and returns False, so the clients handled before it stay inserted and invoiced through
    ''' the same connection.
    ''' </summary>
    Private Function Distribuye_Clientes(ByVal pDt As DataTable) As Boolean
        Try
            Dim _DvDatos As DataView = New DataView(pDt)
            Dim _DtDias As DataTable
            Dim _DtDatosDias As DataTable
            Dim _pRegCliente As TRegCliente = Nothing

            ' Company parameters are loaded once and shared by every client; the discount rules
            ' and the dollar currency used for the exchange rate come from here.
            Dim _ClsParamEmpresa As TParametrosEmpresa = New TParametrosEmpresa(_Transaccion.Conexion)

            If Not _ClsParamEmpresa.Load(_Cols.Emp_id) Then
                _MsgError = "Error al cargar los parametros de la empresa"
                Return False
            End If

            ' Distinct client values, so each client gets exactly one prefactura however many
            ' article rows it has.
            _DtDias = _DvDatos.ToTable(True, "Cliente")

            For Each dr As DataRow In _DtDias.Rows

                ' Each client gets a fresh dataset, so detail, discount and promotion rows never
                ' carry over from the previous client.
                Dim _Ds As DataSet = CreaTablas()
                Dim _CCliente As TCliente = New TCliente(_Transaccion.Conexion)

                _CCliente.Col.Emp_Id = _Cols.Emp_id
                _CCliente.Col.Cliente_Id = dr("Cliente")

                ' The loaded client record supplies the price level, name and payment term used by
                ' the detail and header builders.
                If _CCliente.ListKey Then
                    _pRegCliente = _CCliente.Col
                Else
                    _MsgError = _CCliente.MSG_Error
                    Return False
                End If

                Dim _ClsArticulo As TFacturaLinea = New TFacturaLinea(_Transaccion.Conexion)
                ' The filter concatenates the client value unquoted, so it compares Cliente as a
                ' number and yields only that client's article rows.
                _DvDatos.RowFilter = "Cliente = " & dr("Cliente")
                _DtDatosDias = _DvDatos.ToTable()

                For Each drDias As DataRow In _DtDatosDias.Rows

                    ' When the scan fails, the distribution stops with an error.
                    If _ClsArticulo.ListScaneo(_Cols.Emp_id, _Cols.Suc_id, _Cols.Bodega_id, drDias("Articulo"), dr("Cliente"),
                                   drDias("Cantidad"), -1, -1, 0, "0", 0, 0L, 0L) Then

                        ' Price levels are 1-based on the client while the price array is 0-based;
                        ' a client on level 3 reads Precio(2).
                        Dim dblPrecio As Double = _ClsArticulo.Col.Precio(_pRegCliente.Precio - 1)

                        ' Discounts are added to the client's dataset before the detail line is
                        ' built.
                        If Not ObtenerDescuentos(_ClsArticulo.Col, dblPrecio,
                                                 _Ds.Tables("Descuentos"),
                                                 _ClsParamEmpresa.Param) Then

                            _MsgError = "Error al obtener los descuentos " & _MsgError
                            Return False
                        End If

                        ' Quantity is per line. The detail row stores unit price, discount and
                        ' tax, and CalcularTotalesPrefactura later multiplies them by this
                        ' quantity.
                        If Not ObtenerDetalle(_ClsArticulo.Col,
                                              drDias("Cantidad"),
                                              _pRegCliente,
                                              _Ds.Tables("Detalle")) Then
                            _MsgError = "Error al obtener los detalles " & _MsgError
                            Return False

                        Else
                            ' Receives the client-level price computed above, not the promotion's
                            ' own price level.
                            If Not ObtenerPromociones(_ClsArticulo.Col.Promociones, dblPrecio, _ClsArticulo.Col, _Ds.Tables("Promociones")) Then
                                _MsgError = "Error al obtener las promociones " & _MsgError
                                Return False
                            End If
                        End If
                    Else
                        _MsgError = "Error al cargar el articulo " & drDias("Articulo").ToString() & " " & _MsgError
                        Return False
                    End If

                Next

                ' The header reads only the client and the dataset. The check makes sure at least
                ' the last scanned article loaded a record.
                If Not IsNothing(_ClsArticulo.Col) _
                Then

                    ObtenerEncabezado(_ClsArticulo.Col, _pRegCliente, _Ds)

                Else
                    _MsgError = "Error al cargar los datos " & _MsgError
                    Return False
                End If

                ' An empty Servicios table is added, since this flow produces no service lines.
                _Ds.Tables.Add("Servicios")

                Dim _CPrefact_Prof As TPrefacProforma = New TPrefacProforma(_Transaccion.Conexion)
                _CPrefact_Prof.Data = _Ds
                ' Stored as a prefactura, not a proforma, so the record can be invoiced right
                ' after it is inserted.
                _CPrefact_Prof.Col.Tipo = tipoFactura.Prefactura

                ' After a successful insert, Col.Prefactura_Id holds the new id, which the
                ' invoicing call needs.
                If Not _CPrefact_Prof.Insertar_Distribucion() Then
                    _MsgError = _CPrefact_Prof.MSG_Error
                    Return False
                Else

                    Dim _DblMonto As Double
                    Dim _IntPrefactura_Id As Integer

                    _IntPrefactura_Id = _CPrefact_Prof.Col.Prefactura_Id

                    ' Declared as Object, so Devuelve_Diferencial, Col and MSG_Error bind late at
                    ' run time; a member name typed wrong fails only when this line runs.
                    Dim _ClsMonedaCambio As Object = New TMonedaCambio(_Transaccion.Conexion)

                    ' A negative return means the rate lookup failed. Any other value means
                    ' Col.Monto holds the rate for the dollar currency at the current time.
                    If _ClsMonedaCambio.Devuelve_Diferencial(_Cols.Emp_id, Now(), _ClsParamEmpresa.Param.Moneda_Dolar) < 0 Then
                        _MsgError = "Error al obtener el tipo de cambio " & _ClsMonedaCambio.MSG_Error
                        Return False
                    End If
                    _DblMonto = _ClsMonedaCambio.Col.Monto

                    ' Invoices the prefactura just created, in the same warehouse, with the
                    ' exchange rate just read.
                    If Not Realizar_Factura(_Cols.Bodega_id, _IntPrefactura_Id, _DblMonto) Then

                        _MsgError = "Error al cargar los datos " & _MsgError
                        Return False
                    End If
                End If


            Next

            ' Reached only when every client was inserted and invoiced.
            Return True

        Catch ex As Exception
            ' Unexpected exceptions are logged and turned into a False result with the message,
            ' like the explicit error paths.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Hands the whole invoicing of a prefactura to the stored procedure Inv_Prefactura_Facturar
    ''' and reports only whether it succeeded.
    ''' </summary>
    Function Realizar_Factura(ByVal pBodega_Id As Integer, ByVal pPrefactura_Id As Integer, ByVal pTipo_Cambio As Double) As Boolean
        Try

            Dim _CStoreProcedure As TStoreProcedure = New TStoreProcedure(_Transaccion.Conexion)
            _CStoreProcedure.SpName = "Inv_Prefactura_Facturar"
            ' Parameters are positional: company, branch, warehouse, prefactura id, applying user
            ' and exchange rate. Their order must match the procedure's signature.
            _CStoreProcedure.Param(New TValue(_Cols.Emp_id), TTipoParamSP.Input)
            _CStoreProcedure.Param(New TValue(_Cols.Suc_id), TTipoParamSP.Input)
            _CStoreProcedure.Param(New TValue(pBodega_Id), TTipoParamSP.Input)
            _CStoreProcedure.Param(New TValue(pPrefactura_Id), TTipoParamSP.Input)
            _CStoreProcedure.Param(New TValue(_Cols.Usuario_Aplica), TTipoParamSP.Input)
            _CStoreProcedure.Param(New TValue(pTipo_Cambio), TTipoParamSP.Input)

            ' A procedure failure is logged under this method's name, while exceptions are logged
            ' with the exception source.
            If Not _CStoreProcedure.Execute Then
                Metodos.Save_Msg(Me, _CStoreProcedure.MSG_Error, "Realizar_Factura")
                _MsgError = _CStoreProcedure.MSG_Error
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds one detail row from the scanned article, holding per-unit price, discount and tax.
    ''' Detail and document ids stay 0 because the insert assigns them.
    ''' </summary>
    Private Function ObtenerDetalle(pLinea As TRegFacturaLinea, pCantidad As Integer, pCliente As TRegCliente, ByRef pDetalle As DataTable) As Boolean
        Dim _Row As DataRow = Nothing

        _Row = pDetalle.NewRow()

        _Row("Emp_Id") = _Cols.Emp_id
        _Row("Suc_Id") = _Cols.Suc_id
        _Row("Prefactura_Id") = 0
        _Row("Proforma_Id") = 0
        _Row("Detalle_Id") = 0
        _Row("Articulo_Id") = pLinea.Art_id
        _Row("Articulo_Nombre") = pLinea.Nombre
        _Row("Detalle_Cantidad") = pCantidad
        _Row("Detalle_Cantidad_Comprometida") = pCantidad
        _Row("Detalle_Costo_Unitario") = pLinea.Costo
        _Row("Detalle_Porc_Precio_Sugerido") = pLinea.Porc_Precio_Sugerido
        ' Whole packages by integer division, with the leftover units dropped; 25 units with a
        ' factor of 12 give 2 packages.
        _Row("Detalle_Empaques") = pCantidad \ pLinea.Factor_Unidades
        _Row("Detalle_CantXEmp") = pLinea.Factor_Unidades


        ' A list price always wins and uses the seventh price slot. Otherwise a promotion with a
        ' positive id picks its own price level, and failing that the client's level is used.
        Dim _Precio As Double = 0
        If Not pLinea.Tiene_Precio_Lista Then
            If pLinea.Promociones IsNot Nothing Then
                If pLinea.Promociones.ID > 0 Then
                    _Precio = pLinea.Precio(pLinea.Promociones.Precio - 1)
                Else
                    _Precio = pLinea.Precio(pCliente.Precio - 1)
                End If
            Else
                _Precio = pLinea.Precio(pCliente.Precio - 1)
            End If
        Else
            _Precio = pLinea.Precio(6)
        End If

        _Row("Detalle_Precio_Unitario") = _Precio

        Dim _DblPorcentDcto As Double = 0

        ' Adds up discount percentages in the order given, each one taken from the base price and
        ' not compounded.
        If pLinea.Datos IsNot Nothing Then
            Dim _RowDescuento As DataRow
            Dim _Dblprecio As Double = _Precio
            If pLinea.Datos.Tables.Contains("Descuentos") Then
                For Each _RowDescuento In pLinea.Datos.Tables("Descuentos").Rows
                    'Tomequel el nvo precio  del descuento con siguiente con la formula : Precio Base - ( Precio Base * ( Monto / 100))
                    _Dblprecio -= (_Precio * (_RowDescuento("Descuento_Monto") / 100))
                    ' A discount that would push the price below cost is not counted, and later
                    ' ones are skipped. With price 100, cost 85 and two 10% discounts: the first
                    ' leaves 90 and counts, the second leaves 80 and stops, so the total is 10%.
                    If _Dblprecio < pLinea.Costo Then
                        Exit For
                    End If
                    _DblPorcentDcto = _DblPorcentDcto + _RowDescuento("Descuento_Monto")
                Next
            End If
        End If

        ' The discount amount is per unit: 10% of 100 gives 10.
        If _DblPorcentDcto > 0 Then
            _Row("Detalle_Descuento_Monto") = (_Precio * _DblPorcentDcto) / 100
            _Row("Detalle_Descuento_Porc") = _DblPorcentDcto
        Else
            _Row("Detalle_Descuento_Monto") = 0
            _Row("Detalle_Descuento_Porc") = 0
        End If

        ' Tax percentages are added together and applied to the discounted unit price.
        Dim _DblPorcentImp As Double = 0

        If pLinea.Datos IsNot Nothing Then
            Dim _RowImpuesto As DataRow
            For Each _RowImpuesto In pLinea.Datos.Tables("Impuestos").Rows
                _DblPorcentImp = _DblPorcentImp + _RowImpuesto("Impuesto_Monto")
            Next
            ' With price 100, discount 10 and taxes of 13% in total: (100 - 10) * 13 / 100 = 11.7.
            _Row("Detalle_Impuesto_Monto") = (_Precio - _Row("Detalle_Descuento_Monto")) * _DblPorcentImp / 100
            _Row("Detalle_Impuesto_Porc") = _DblPorcentImp
        End If

        ' Per-unit total: 100 - 10 + 11.7 = 101.7. The quantity is applied only in the header
        ' totals.
        _Row("Detalle_Total") = (_Row("Detalle_Precio_Unitario") - _Row("Detalle_Descuento_Monto")) + _Row("Detalle_Impuesto_Monto")
        _Row("Detalle_Tipo_Linea") = 0
        _Row("Detalle_Articulo_Principal") = ""

        ' Inserted at the top, so detail rows end up in reverse scan order.
        pDetalle.Rows.InsertAt(_Row, 0)
        Return True

    End Function

    ''' <summary>
    ''' Must run after every detail row for the client exists, because the article count and all
    ''' totals come from the Detalle table.
    ''' </summary>
    Private Function ObtenerEncabezado(pLinea As TRegFacturaLinea, pCliente As TRegCliente, ByRef pDs As DataSet) As Boolean

        Dim _Row As DataRow = Nothing

        _Row = pDs.Tables("Encabezado").NewRow()

        _Row("Emp_Id") = _Cols.Emp_id
        _Row("Suc_Id") = _Cols.Suc_id
        _Row("PrefacProf_Id") = 0
        _Row("Proforma_Id") = 0
        _Row("Taller_Id") = 0
        _Row("Reparacion_Id") = 0
        _Row("Cliente_Id") = pCliente.Cliente_Id
        _Row("Usuario_Id") = _Cols.Usuario_Aplica
        _Row("Prefactura_Cliente") = pCliente.Nombre
        _Row("PrefacProf_Fecha") = Now()
        ' The due date is the current time plus the client's term in days, and the prefactura is
        ' marked as credit.
        _Row("PrefacProf_Fecha_Vencimiento") = Now.AddDays(pCliente.Plazo)
        _Row("PrefacProf_Observacion") = "Distribución para el cliente: " & pCliente.Cliente_Id
        _Row("PrefacProf_Nota_Encabezado") = ""
        _Row("PrefacProf_Nota_Pie") = ""
        _Row("PrefacProf_Credito") = 1
        ' Counts detail rows, that is article lines, not units.
        _Row("PrefacProf_Articulos") = pDs.Tables("Detalle").Rows.Count
        _Row("PrefacProf_Costo") = 0
        _Row("PrefacProf_Exento") = 0
        _Row("PrefacProf_Gravado") = 0
        _Row("PrefacProf_Subtotal") = 0
        _Row("PrefacProf_Descuento") = 0
        _Row("PrefacProf_Impuesto") = 0
        _Row("PrefacProf_Total") = 0
        _Row("PrefacProf_Costo_Bonificacion") = 0
        _Row("PrefacProf_Estado") = "AP"
        _Row("PrefacProf_Transporte_Fecha") = Now()

        Dim _pClsParamSucursal As New TParametrosSucursal(_Transaccion.Conexion)

        ' The default seller is set only when the branch parameters load; otherwise the column
        ' keeps its default.
        If _pClsParamSucursal.Load(_Cols.Emp_id, _Cols.Suc_id) Then
            _Row("Vendedor_Id") = _pClsParamSucursal.Param.Vendedor_Default
        End If

        _Row("PrefacProf_Servicios") = 0
        _Row("PrefacProf_Transporte") = 0
        _Row("PrefacProf_Porc_Descuento") = 0

        ' The row is added first and filled afterwards. DataRow is a reference, so the totals
        ' written next land on the row already in the table.
        pDs.Tables("Encabezado").Rows.Add(_Row)

        ' Replaces the zero totals set above with sums over the detail rows.
        CalcularTotalesPrefactura(_Row, pDs.Tables("Detalle"))

        Return True

    End Function

    ''' <summary>
    ''' Rolls the per-unit detail values up to document totals by multiplying each one by its line
    ''' quantity. The bonus cost stays 0.
    ''' </summary>
    Private Sub CalcularTotalesPrefactura(ByRef pDr As DataRow, pDetalles As DataTable)

        Dim _DblCosto As Double = 0
        Dim _DblExento As Double = 0
        Dim _DblGravado As Double = 0
        Dim _DblSubtotal As Double = 0
        Dim _DblDescuento As Double = 0
        Dim _DblImpuesto As Double = 0
        Dim _DblTotal As Double = 0
        Dim _DblCostoBonificacion As Double = 0

        ' Example line: quantity 5, price 100, discount 10, tax 11.7 adds 500 taxed, 50 discount
        ' and 58.5 tax.
        For Each drDetalles As DataRow In pDetalles.Rows

            _DblCosto = _DblCosto + (drDetalles("Detalle_Costo_Unitario") * drDetalles("Detalle_Cantidad"))

            ' A line counts as exempt only when its tax amount is exactly zero; any other amount
            ' counts as taxed.
            If drDetalles("Detalle_Impuesto_Monto") = 0 Then
                _DblExento = _DblExento + (drDetalles("Detalle_Precio_Unitario") * drDetalles("Detalle_Cantidad"))
            Else
                _DblGravado = _DblGravado + (drDetalles("Detalle_Precio_Unitario") * drDetalles("Detalle_Cantidad"))
            End If
            _DblDescuento = _DblDescuento + (drDetalles("Detalle_Descuento_Monto") * drDetalles("Detalle_Cantidad"))
            _DblImpuesto = _DblImpuesto + (drDetalles("Detalle_Impuesto_Monto") * drDetalles("Detalle_Cantidad"))

        Next

        ' Subtotal is the gross value before discounts.
        _DblSubtotal = _DblExento + _DblGravado

        ' Total = subtotal - discount + tax; for the example line, 500 - 50 + 58.5 = 508.5.
        _DblTotal = _DblSubtotal - _DblDescuento + _DblImpuesto

        pDr("PrefacProf_Costo") = _DblCosto
        pDr("PrefacProf_Exento") = _DblExento
        pDr("PrefacProf_Gravado") = _DblGravado
        pDr("PrefacProf_Subtotal") = _DblSubtotal
        pDr("PrefacProf_Descuento") = _DblDescuento
        pDr("PrefacProf_Impuesto") = _DblImpuesto
        pDr("PrefacProf_Total") = _DblTotal
        pDr("PrefacProf_Costo_Bonificacion") = _DblCostoBonificacion

    End Sub

    ''' <summary>
    ''' Adds at most one promotion row per article and returns True even when the article has no
    ''' promotion.
    ''' </summary>
    Private Function ObtenerPromociones(pRegPromocion As TRegFacturaPromocion, pPrecio As Double, pLinea As TRegFacturaLinea, ByRef pPromociones As DataTable) As Boolean
        Try
            If Not IsNothing(pRegPromocion) Then
                Dim _Row As DataRow = Nothing

                _Row = pPromociones.NewRow()

                _Row("Articulo_Id") = pLinea.Art_id
                _Row("Tipo") = pRegPromocion.Tipo
                _Row("Promocion_Id") = pRegPromocion.ID
                _Row("Nombre") = pRegPromocion.Nombre
                ' Records the price passed in by the caller, which is the client-level price.
                _Row("Precio") = pPrecio

                pPromociones.Rows.Add(_Row)
            End If

            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike ObtenerDetalle, each discount here is taken from the already reduced price
    ''' (compounding), and the loop stops at a price equal to cost.
    ''' </summary>
    Private Function ObtenerDescuentos(pLinea As TRegFacturaLinea, pPrecio As Double, ByRef pDescuentos As DataTable, pParamEmp As TRegParamEmpresa) As Boolean

        Try
            If pLinea.Datos.Tables.Contains("Descuentos") Then

                Dim _Rowdescuento As DataRow = Nothing
                For Each item As DataRow In pLinea.Datos.Tables("Descuentos").Rows

                    _Rowdescuento = item
                    ' pPrecio is passed ByVal, so the reduced price stays local. Price 100 with
                    ' 10% and then 10% gives 90 and then 81.
                    pPrecio = pPrecio - (pPrecio * (_Rowdescuento("Descuento_Monto") / 100))
                    If pPrecio <= pLinea.Costo Then
                        Exit For
                    End If
                    Dim _Row As DataRow
                    _Row = pDescuentos.NewRow()
                    _Row("Articulo_Id") = pLinea.Art_id
                    _Row("Descuento_Id") = _Rowdescuento("Descuento_id")
                    _Row("Nombre") = _Rowdescuento("Descuento_Nombre")
                    ' The Porcentaje column receives an amount: the reduced price times the
                    ' percentage / 100. The raw percentage goes into Monto.
                    _Row("Porcentaje") = (pPrecio * _Rowdescuento("Descuento_Monto")) / 100
                    _Row("Monto") = _Rowdescuento("Descuento_Monto")

                    pDescuentos.Rows.Add(_Row)
                    ' When the company does not enable DescuentoMaximo_Venta, only the first
                    ' discount that keeps the price above cost is recorded.
                    If Not pParamEmp.DescuentoMaximo_Venta Then
                        Exit For
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Follows the receipt to its purchase order and provider, then to the linked suggestion, and
    ''' returns that suggestion's lines with a positive net quantity. Returns Nothing both when no
    ''' suggestion exists and on error; only the error path sets _MsgError.
    ''' </summary>
    Private Function Cargar_Sugerido_BoletaHist(pParam As ParamFilter) As DataTable
        Try
            Dim _OrdenId As Int64 = 0

            Dim _ProvId As Int64 = 0

            Dim _SugeridoId As Int64 = 0

            Dim _oQuery As TQuery = New TQuery(_Transaccion.Conexion)

            'realizar consulta de Boleta_Local_Encabezado_Hist y asignar los valores de id y prov
            _oQuery.Clear()
            ' Only the first matching receipt row is used.
            _oQuery.Selected(New TField("A", "Orden_Id"))
            _oQuery.Selected(New TField("A", "Prov_Id"))
            _oQuery.From(New TFrom("Boleta_Local_Encabezado_Hist", "A", True))
            _oQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            _oQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            _oQuery.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pParam.Bodega))
            _oQuery.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(pParam.DocId))
            If _oQuery.Open Then
                If _oQuery.RowCount > 0 Then
                    _OrdenId = _oQuery.Data.Rows(0)("Orden_Id")
                    _ProvId = _oQuery.Data.Rows(0)("Prov_Id")
                End If
            Else
                Throw New Exception(_oQuery.MSG_Error)
            End If

            ' Missing or zero order or provider ids abort the method through the catch block,
            ' which sets _MsgError and returns Nothing.
            If (_OrdenId = 0) Or (_ProvId = 0) Then
                Throw New Exception("No hay referencia con la boleta")
            End If

            ' Looks up the suggestion id through the order detail rows of document type LOC in the
            ' same company and branch.
            _oQuery.Clear()
            _oQuery.Selected(New TField("A", "Sugerido_Id"))
            _oQuery.From(New TFrom("Sugerido_Pedido_Orden_Detalle", "A", True))
            _oQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            _oQuery.Where(New TField("A", "Tipo_Doc"), OperadoresFiltros.Igual, New TValue("LOC"))
            _oQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            _oQuery.Where(New TField("A", "Documento_Id"), OperadoresFiltros.Igual, New TValue(_OrdenId))
            If _oQuery.Open Then
                If _oQuery.RowCount > 0 Then
                    _SugeridoId = _oQuery.Data.Rows(0)("Sugerido_Id")
                End If
            Else
                Throw New Exception(_oQuery.MSG_Error)
            End If


            ' With no linked suggestion the method returns Nothing without setting _MsgError.
            If _SugeridoId > 0 Then


                _oQuery.Clear()
                _oQuery.Selected(New TField("A", "Suc_Id"))
                _oQuery.Selected(New TField("A", "Articulo_Id"))
                ' Net quantity Cantidad - Bonificado, returned under the name Cantidad; 10
                ' requested with 4 bonus gives 6.
                _oQuery.Selected(New TExpOperation(New TField("A", "Cantidad"), OperacionExp.Resta, New TField("A", "Bonificado"), "Cantidad"))
                _oQuery.From(New TFrom("Sugerido_Detalle", "A", True))
                _oQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                _oQuery.Where(New TField("A", "Sugerido_Id"), OperadoresFiltros.Igual, New TValue(_SugeridoId))
                _oQuery.Where(New TField("A", "Proveedor_Id"), OperadoresFiltros.Igual, New TValue(_ProvId))
                ' Lines whose bonus covers the whole quantity are excluded; 3 requested with 3
                ' bonus is left out. No branch filter applies here, so every branch's lines for
                ' this suggestion and provider are returned.
                _oQuery.Where(New TExpOperation(New TField("A", "Cantidad"), OperacionExp.Resta, New TField("A", "Bonificado")), OperadoresFiltros.Mayor, New TValue(0))
                _oQuery.OrdenBy("A", "Suc_Id", TipoOrden.Ascendente)
                _oQuery.OrdenBy("A", "Articulo_Id", TipoOrden.Ascendente)
                If _oQuery.Open Then
                    ' The result table is named Sugerido and is sorted by branch and then by
                    ' article.
                    _oQuery.Data.TableName = "Sugerido"
                    Return _oQuery.Data
                Else
                    Throw New Exception(_oQuery.MSG_Error)
                End If
            Else
                Return Nothing
            End If

        Catch ex As Exception
            ' Errors are logged under the name Cargar_Sugerido, not under the full method name.
            _MsgError = ex.Message
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _MsgError, "Cargar_Sugerido")
            Return Nothing
        End Try
    End Function


End Class
