' Tests local purchase orders, their goods receipts, annulment, cost adjustments and CEDI orders
' through WCFInventario and WCFInventarioAux for company 2260. Setup mixes direct SQL with service
' calls. Articulo writes a fresh article, its branch cost, its warehouse stock and supplier 3
' straight into the tables, while Orden_Aplicada and Pedido create documents through the services
' and hand back the dataset or id. Results are read either through the services or by SQL via
' Escalar, Transito and Estado. Each test takes its own key from Token and its own article, so
' tests share only supplier 3 and the company.
Imports System.Data.SqlClient
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' Local purchases and cost adjustments through WCFInventario as the site runs them: an order is created
''' and applied (its goods go into transit), its goods receipt applied (stock, cost and transit move), or
''' the order annulled (its transit leaves); a cost adjustment applied; a CEDI order's maximum check. Company 2260; each test has an
''' article of its own.
''' </summary>
Public Class ComprasLocalesTests
    Implements IClassFixture(Of RegistroInventario)

    ''' <summary>
    ''' Every seeded row, document and query below uses this company, while the login in Token goes
    ''' to company 1.
    ''' </summary>
    Private Const Emp As Integer = 2260

    ''' <summary>
    ''' Logs in as the admin user of company 1 and returns the key that the service calls take.
    ''' </summary>
    Private Shared Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    Private Shared Function Escalar(pSql As String, ParamArray pValores() As Object) As Object
        Using vConexion As New SqlConnection(RegistroMaestro.Cadena)
            vConexion.Open()
            Dim vComando As New SqlCommand(pSql, vConexion)
            For i As Integer = 0 To pValores.Length - 1
                vComando.Parameters.AddWithValue("@p" & i, pValores(i))
            Next
            Return vComando.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Same one-row table builder as the other suite. Column types come from each value's runtime
    ''' type, so 0L makes a Long column. Values line up with keys because both come from the same
    ''' dictionary.
    ''' </summary>
    Private Shared Function Tabla(pNombre As String, pValores As Dictionary(Of String, Object)) As DataTable
        Dim vTabla As New DataTable(pNombre)
        For Each vValor In pValores
            vTabla.Columns.Add(vValor.Key, vValor.Value.GetType())
        Next
        vTabla.Rows.Add(pValores.Values.ToArray())
        Return vTabla
    End Function

    ' An article of its own with 5 in stock at cost 4 in warehouse 2 of branch 1, and supplier 3.
    Private Shared Function Articulo() As String
        ' A fresh "OL" id with 10 hex GUID digits keeps each test's stock, transit and cost apart
        ' from every other test and run.
        Dim vArticulo = "OL" & Guid.NewGuid().ToString("N").Substring(0, 10)
        ' The article id is bound both as its id and as its principal code; its last cost is 4.
        Escalar("Insert Into Articulo (Emp_Id, Articulo_Id, Articulo_Codigo_Principal, Articulo_Nombre, Articulo_Compuesto, Articulo_Ultimo_costo, Articulo_Decimales, " &
                "Articulo_DevuelveProveedor, Articulo_Aplica_Lote, Articulo_Vence, Articulo_Dias_Vence, Articulo_Activo) Values (@p0, @p1, @p1, 'Clavo', 0, 4, 0, 1, 0, 0, 0, 1)", Emp, vArticulo)
        Escalar("Insert Into Articulo_x_Sucursal (Emp_Id, Suc_Id, Articulo_Id, AxS_Costo_Actual, AxS_Precio1, AxS_Activo, AxS_Activo_Venta) Values (@p0, 1, @p1, 4, 9, 1, 1)", Emp, vArticulo)
        ' Warehouse 2 starts with 5 in stock, which the receipt test's 15 and its average cost
        ' build on.
        Escalar("Insert Into Articulo_X_Bodega (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, AxB_Existencia, AxB_Comprometido) Values (@p0, 1, 2, @p1, 5, 0)", Emp, vArticulo)
        ' Supplier 3 is only inserted when missing, so all articles and runs share one row instead
        ' of inserting it twice.
        If CInt(Escalar("Select Count(*) From Proveedor Where Emp_Id = @p0 And Prov_Id = 3", Emp)) = 0 Then
            Escalar("Insert Into Proveedor (Emp_Id, Prov_Id, Prov_Nombre, Proveedor_Activo) Values (@p0, 3, 'Ferreteria', 1)", Emp)
        End If
        Return vArticulo
    End Function

    ' A local order of 10 units at 6 for the article, created and applied; gives its dataset back.
    Private Shared Function Orden_Aplicada(pLlave As String, pArticulo As String) As DataSet
        ' One fixed date serves every order date, so the documents don't depend on the day the
        ' tests run.
        Dim vFecha As New Date(2031, 3, 1)
        Dim vOrden As New DataSet
        ' The header totals match the single line: 10 units at 6 give 60. Orden_Id starts as 0L,
        ' so its column is Long and later takes the new id.
        vOrden.Tables.Add(Tabla("Encabezado", New Dictionary(Of String, Object) From {
            {"Emp_Id", Emp}, {"Suc_Id", 1}, {"Bodega_Id", 2}, {"Orden_Id", 0L}, {"Prov_Id", 3}, {"Agencia_Id", 1}, {"Orden_Descuento_Global", 0.0},
            {"Orden_Observacion", ""}, {"Orden_Costo_Bruto", 60.0}, {"Orden_Descuento", 0.0}, {"Orden_Impuesto", 0.0}, {"Orden_Gasto", 0.0},
            {"Orden_Bonificacion_Monto", 0.0}, {"Orden_Costo_Neto", 60.0}, {"Orden_Estado", "GU"}, {"Orden_Consignacion", False}, {"Orden_Fecha_Crea", vFecha},
            {"Orden_Usuario_Crea", 1}, {"Orden_Fecha_Aplica", vFecha}, {"Orden_Usuario_Aplica", 1}, {"Orden_Fecha_Anula", vFecha}, {"Orden_Usuario_Anula", 0},
            {"Orden_Tipo_Transito", "N"}, {"Prov_distribuye", False}, {"Orden_Fecha_Entrada_Estimada", vFecha}, {"Orden_Descuento_Financiero", 0.0},
            {"Orden_Dias_Descuento_Financiero", 0}}))
        ' The line is flagged with Detalle_Transito 1, and the tests expect its 10 units in
        ' transit once the order is applied; Detalle_Existencia 5 repeats the seeded stock.
        vOrden.Tables.Add(Tabla("Detalle", New Dictionary(Of String, Object) From {
            {"Articulo_Id", pArticulo}, {"Detalle_Transito", 1}, {"Detalle_Fecha", vFecha}, {"Detalle_Factor_Empaque", 1.0}, {"Detalle_Cantidad", 10.0},
            {"Detalle_Cancelado", 0.0}, {"Detalle_Recibido", 0.0}, {"Detalle_Sugerido", 0.0}, {"Detalle_Demanda", 0.0}, {"Detalle_Pedido_Esp", 0.0},
            {"Detalle_Bonifica", 0.0}, {"Detalle_Factor_Unitario", 1}, {"Detalle_Costo_Bruto", 6.0}, {"Detalle_Porc_Descuento", 0.0}, {"Detalle_Descuento", 0.0},
            {"Detalle_Costo_Neto", 6.0}, {"Detalle_Porc_Impuesto", 0.0}, {"Detalle_Impuesto", 0.0}, {"Detalle_Gasto", 0.0}, {"Detalle_Bonificacion_Monto", 0.0},
            {"Detalle_SubTotal_Bruto", 60.0}, {"Detalle_SubTotal_Neto", 60.0}, {"Detalle_Total", 60.0}, {"Detalle_Estado", "GU"}, {"Detalle_Existencia", 5.0},
            {"Temporada_Cantidad", 0.0}, {"Detalle_Bonifica_CalcIV", False}, {"Detalle_Cantidad_Transito", 0.0}, {"Detalle_Costo_Bruto_Original", 6.0},
            {"Detalle_Impuesto_Bonifica", 0.0}}))
        Dim vServicio As New WCFInventario()
        Dim vRespuesta = vServicio.Orden_Local_Insert(pLlave, vOrden)
        Assert.StartsWith("ID:", vRespuesta)
        ' The new id is written into the header row, so that Orden_Local_Aplicar, which gets only
        ' this dataset, receives the order's id.
        vOrden.Tables("Encabezado").Rows(0)("Orden_Id") = CLng(vRespuesta.Substring(3))
        Assert.Equal("", vServicio.Orden_Local_Aplicar(pLlave, vOrden))
        Return vOrden
    End Function

    ''' <summary>
    ''' Sums the transit queue for the article in branch 1, warehouse 2. IsNull turns an empty
    ''' queue's Null sum into 0, so CDbl never sees DBNull.
    ''' </summary>
    Private Shared Function Transito(pArticulo As String) As Double
        Return CDbl(Escalar("Select IsNull(Sum(Cola_Cantidad), 0) From Inv_Cola_Transito Where Emp_Id = @p0 And Suc_Id = 1 And Bodega_Id = 2 And Articulo_Id = @p1", Emp, pArticulo))
    End Function

    ''' <summary>
    ''' Reads the order's header state straight from the table; with no such order, ExecuteScalar
    ''' gives Nothing and so does CStr.
    ''' </summary>
    Private Shared Function Estado(pOrden As Long) As String
        Return CStr(Escalar("Select Orden_Estado From Orden_Local_Encabezado Where Emp_Id = @p0 And Suc_Id = 1 And Orden_Id = @p1", Emp, pOrden))
    End Function

    ' A local order made by the site is read back by its key (Orden_Local_ListKey).
    <Fact>
    Public Sub OrdenLocal_ListKey_LeeLaOrdenCreada()
        Dim vLlave = Token()
        Dim vOrden = Orden_Aplicada(vLlave, Articulo())
        Dim vDatos = New WCFInventario().Orden_Local_ListKey(vLlave, Emp, 1, 2, CInt(vOrden.Tables("Encabezado").Rows(0)("Orden_Id")), 0)
        ' The order read back by its key must carry the net cost of 60, built as 10 units at 6.
        Assert.Equal(60.0, CDbl(vDatos.Tables(0).Rows(0)("Orden_Costo_Neto")))
    End Sub

    ' Two local orders made by the site are each listed by the filter's company, branch and id (Orden_Local_List).
    <Fact>
    Public Sub OrdenLocal_List_LeeCadaOrdenPorElFiltro()
        Dim vLlave = Token()
        ' Two orders on two fresh articles, so each id filter should match exactly one row.
        For Each vOrden In {Orden_Aplicada(vLlave, Articulo()), Orden_Aplicada(vLlave, Articulo())}
            Dim vId = CLng(vOrden.Tables("Encabezado").Rows(0)("Orden_Id"))
            Dim vDatos = New WCFInventario().Orden_Local_List(vLlave, New WELVAVEX.AccesoTablas.ParamFilter With {.Empresa = Emp, .Sucursal = 1, .Id = vId})
            ' Assert.Single fails on zero or several rows, so the filter must narrow the list to
            ' the one order with that id.
            Assert.Equal(vId, CLng(Assert.Single(vDatos.Tables(0).Rows.Cast(Of DataRow))("Orden_Id")))
        Next
    End Sub

    ' An applied CEDI order of pCantidad of the article from warehouse 2 of CEDI 1, made by the site; gives its id.
    Private Shared Function Pedido(pLlave As String, pArticulo As String, pCantidad As Double) As Integer
        ' Only the detail quantity follows pCantidad. The header totals stay at 3 units and 12, as
        ' for an order of 3 at 4.
        Dim vFecha As New Date(2031, 3, 1)
        Dim vPedido As New DataSet
        vPedido.Tables.Add(Tabla("Encabezado", New Dictionary(Of String, Object) From {
            {"Emp_Id", Emp}, {"Suc_Id", 1}, {"CEDI_Id", 1}, {"Cliente_Id", 0}, {"Bodega_Cedi", 2}, {"Pedido_Tipo", 1}, {"Pedido_PreFactura", 0},
            {"Pedido_Costo_Bruto", 12.0}, {"Pedido_Descuento", 0.0}, {"Pedido_Impuesto", 0.0}, {"Pedido_Costo_Neto", 12.0}, {"Pedido_Estado", "AP"},
            {"Pedido_Usuario_Crea", 1}, {"Pedido_Fecha_Aplica", vFecha}, {"Pedido_Usuario_Aplica", 1}, {"Pedido_Fecha_Anula", vFecha}, {"Pedido_Usuario_Anula", 0},
            {"Pedido_Fecha_Prepara", vFecha}, {"Pedido_Usuario_Prepara", 0}, {"Pedido_Lineas", 1}, {"Pedido_Cantidad", 3}, {"Pedido_Tipo_Transito", "N"},
            {"Pedido_Observacion", ""}, {"Pedido_Sugerido", False}, {"Tipo_PVD", 0}, {"Pedido_Saldo_CEDI", False}, {"Prov_Id", 3}, {"Agencia_Id", 1}}))
        vPedido.Tables.Add(Tabla("Detalle", New Dictionary(Of String, Object) From {
            {"Articulo_Id", pArticulo}, {"SubPedido_Id", 0}, {"Detalle_Transito", False}, {"Detalle_Estado", "AP"}, {"Detalle_Fecha", vFecha},
            {"Sugerido_Original", 0.0}, {"Detalle_Cantidad", pCantidad}, {"Detalle_Despachado", 0.0}, {"Detalle_Despachado_Consig", 0.0}, {"Detalle_Despachado_Firme", 0.0},
            {"Detalle_Precio_Unitario", 4.0}, {"Detalle_Costo_Bruto", 12.0}, {"Detalle_Descuento", 0.0}, {"Detalle_Impuesto", 0.0}, {"Detalle_Costo_Neto", 12.0},
            {"Sugerido_Diferencia", 0.0}, {"Detalle_Existencia", 0.0}, {"Detalle_Existencia_Cedi", 5.0}, {"Detalle_PromedioVentaDiaria", 0.0},
            {"Detalle_Cant_Transito", 0.0}, {"Detalle_Cantidad_Minima", 0.0}, {"Detalle_Comprometido", 0.0}, {"Detalle_Factor_Unitario", 1},
            {"Detalle_Maximo_Existencia", 0.0}, {"Detalle_Minimo_Existencia", 0.0}, {"Detalle_Rotacion_EnDias", 0.0}}))
        ' The order is inserted already in state "AP", and no separate apply call follows.
        Dim vRespuesta = New WCFInventario().Pedido_Insert(pLlave, vPedido)
        Assert.StartsWith("ID:", vRespuesta)
        Return CInt(vRespuesta.Substring(3))
    End Function

    ' An applied CEDI order made by the site is turned into a dispatch by its picking list.
    <Fact>
    Public Sub Pedido_Aplicado_PickingListHaceElDespacho()
        Dim vLlave = Token()
        Dim vServicio As New WCFInventario()
        Dim vPedidoId = Pedido(vLlave, Articulo(), 3.0)
        ' One detail line gives one picking row, and building the picking list must leave the
        ' order header in state "PR".
        Assert.Equal(1, vServicio.Pedido_Despacho_PickingList(vLlave, Emp, 1, vPedidoId, False, 1).Tables("Picking").Rows.Count)
        Assert.Equal("PR", CStr(Escalar("Select Pedido_Estado From Pedido_Encabezado Where Emp_Id = @p0 And Suc_Id = 1 And Pedido_Id = @p1", Emp, vPedidoId)))
    End Sub

    ' The order maximum check (Pedido_ValidarMaximoXArticulo) flags an order that takes the article over its maximum
    ' of 5 in warehouse 2 and passes one that keeps it under.
    <Fact>
    Public Sub Pedido_ValidarMaximo_MarcaElQueLoSupera()
        Dim vLlave = Token()
        Dim vArticulo = Articulo()
        ' Gives the article an AxC_Rotacion_Maximo of 5 in warehouse 2, with zero stock, transit
        ' and daily average, as the limit the check compares against.
        Escalar("Insert Into Articulo_x_Compra (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, AxC_Existencia_Total, AxC_Transito, AxC_Promedio_Diario, AxC_Rotacion_Dias, " &
                "AxC_Rotacion_Maximo) Values (@p0, 1, 2, @p1, 0, 0, 0, 0, 5)", Emp, vArticulo)
        ' 6 lies above the maximum of 5 and 3 below it; each quantity gets an order of its own.
        For Each vCantidad In {6.0, 3.0}
            Dim vDatos As New DataSet
            vDatos.Tables.Add(Tabla("Encabezado", New Dictionary(Of String, Object) From {
                {"Emp_Id", Emp}, {"Suc_Id", 1}, {"CEDI_Id", 1}, {"Pedido_Id", Pedido(vLlave, vArticulo, vCantidad)}}))
            ' Only the order's keys are sent, with warehouse 2 as the last argument.
            Dim vTabla = New WCFInventarioAux().Pedido_ValidarMaximoXArticulo(vLlave, vDatos, 2).Tables(0)
            ' For 6 the first cell must hold the article id; for 3 it must hold the text "No hay
            ' datos".
            Assert.Equal(If(vCantidad > 5, vArticulo, "No hay datos"), CStr(vTabla.Rows(0)(0)))
        Next
    End Sub

    ' Applying an order puts its goods in transit; applying its receipt adds them to the stock, averages
    ' the cost, takes them out of transit and leaves the order received.
    <Fact>
    Public Sub OrdenLocal_AplicadaYRecibida_SumaLaExistencia()
        Dim vLlave = Token()
        Dim vArticulo = Articulo()
        Dim vOrden = Orden_Aplicada(vLlave, vArticulo)
        Dim vOrdenId = CLng(vOrden.Tables("Encabezado").Rows(0)("Orden_Id"))
        ' Before the receipt, the order is in state "AP" and its 10 units sit in transit.
        Assert.Equal("AP", Estado(vOrdenId))
        Assert.Equal(10.0, Transito(vArticulo))

        Dim vFecha As New Date(2031, 3, 2)
        Dim vBoleta As New DataSet
        ' Receipt of the whole order, 10 units at 6 for a total of 60, linked by Orden_Id.
        ' Boleta_Id starts as 0L and is replaced after the insert.
        vBoleta.Tables.Add(Tabla("Encabezado", New Dictionary(Of String, Object) From {
            {"Emp_Id", Emp}, {"Suc_Id", 1}, {"Bodega_Id", 2}, {"Boleta_Id", 0L}, {"Orden_Id", vOrdenId}, {"Prov_Id", 3}, {"Pedido_Id", 0}, {"Usuario_Id", 1},
            {"Agencia_Id", 1}, {"Boleta_Subtotal", 60.0}, {"Boleta_Descuento", 0.0}, {"Boleta_Impuesto", 0.0}, {"Boleta_Gasto", 0.0}, {"Boleta_Total", 60.0},
            {"Boleta_Bonificacion_Monto", 0.0}, {"Boleta_Estado", "GU"}, {"Boleta_Fecha_Aplica", vFecha}, {"Boleta_Usuario_Aplica", 1},
            {"Boleta_Fecha_Calculo", vFecha}, {"Boleta_Usuario_Calculo", 1}, {"Prov_Distribuye", False}}))
        ' Detalle_Costo_Promedio_Inv and Detalle_Ultimo_Costo_Inv carry the article's current cost
        ' of 4, the base of the average checked below.
        vBoleta.Tables.Add(Tabla("Detalle", New Dictionary(Of String, Object) From {
            {"Detalle_Num_Factura", "F1"}, {"Detalle_Art_Nombre", "Clavo"}, {"Detalle_Tipo_Linea", "N"}, {"Articulo_Id", vArticulo}, {"Detalle_Fecha", vFecha},
            {"Detalle_Transito", True}, {"Detalle_Bulto", 0.0}, {"Detalle_Cantidad_Pedida", 10.0}, {"Detalle_Cantidad_Entrada", 10.0},
            {"Detalle_Cantidad_Facturada", 10.0}, {"Detalle_Cantidad_Scaneo", 10.0}, {"Detalle_Bonificacion", 0.0}, {"Detalle_Costo_Bruto", 6.0},
            {"Detalle_Porc_Descuento", 0.0}, {"Detalle_Descuento", 0.0}, {"Detalle_Costo_Neto", 6.0}, {"Detalle_Porc_Impuesto", 0.0}, {"Detalle_Impuesto", 0.0},
            {"Detalle_SubTotal_Bruto", 60.0}, {"Detalle_SubTotal_Neto", 60.0}, {"Detalle_Gasto", 0.0}, {"Detalle_Gasto_Externo", 0.0}, {"Detalle_Total", 60.0},
            {"Detalle_Bonificacion_Monto", 0.0}, {"Detalle_Costo_Promedio_Inv", 4.0}, {"Detalle_Ultimo_Costo_Inv", 4.0}, {"Detalle_Factor_Unidades", 1.0},
            {"Detalle_Pedido_Esp", 0.0}, {"Detalle_Bonifica_CalcIV", False}, {"Detalle_Bonifica_AfectaCosto", False}, {"Detalle_Costo_Bruto_Orden", 6.0},
            {"Detalle_Descuento_Orden", 0.0}, {"Detalle_Impuesto_Orden", 0.0}, {"Detalle_Impuesto_Bonifica", 0.0}}))
        Dim vServicio As New WCFInventario()
        Dim vRespuesta = vServicio.Boleta_Local_Insert(vLlave, vBoleta)
        Assert.StartsWith("ID:", vRespuesta)
        Dim vBoletaId = CInt(vRespuesta.Substring(3))
        ' The new id goes into the header before Boleta_Local_Aplicar, which gets the dataset
        ' along with the ids.
        vBoleta.Tables("Encabezado").Rows(0)("Boleta_Id") = vBoletaId
        Assert.Equal("", vServicio.Boleta_Local_Aplicar(vLlave, Emp, 1, 2, vBoletaId, CInt(vOrdenId), 3, 1, 1, False, vBoleta))

        ' The 5 units seeded plus the 10 received give 15.
        Assert.Equal(15.0, vServicio.Articulo_ListKey(vLlave, Emp, 1, 2, vArticulo).Existencia)
        ' Weighted average: (5 × 4 + 10 × 6) / 15 = 80 / 15 ≈ 5.333333, compared to 6 decimal
        ' places.
        Assert.Equal((5 * 4 + 10 * 6) / 15.0, CDbl(Escalar("Select AxS_Costo_Actual From Articulo_x_Sucursal Where Emp_Id = @p0 And Suc_Id = 1 And Articulo_Id = @p1", Emp, vArticulo)), 6)
        ' The 10 received units leave transit, the order moves to "RE" and the receipt itself must
        ' read "AP".
        Assert.Equal(0.0, Transito(vArticulo))
        Assert.Equal("RE", Estado(vOrdenId))
        Assert.Equal("AP", vServicio.Boleta_Local_Obtiene_Estado(vLlave, Emp, 1, vBoletaId))
    End Sub

    ' Annulling an applied order takes what it still had in transit out of the transit.
    <Fact>
    Public Sub OrdenLocal_AnuladaDevuelveSuTransito()
        Dim vLlave = Token()
        Dim vArticulo = Articulo()
        Dim vOrdenId = CLng(Orden_Aplicada(vLlave, vArticulo).Tables("Encabezado").Rows(0)("Orden_Id"))
        Assert.Equal(10.0, Transito(vArticulo))
        ' After annulling with the order id and warehouse 2, the state must be "AN" and the 10
        ' units in transit gone.
        Assert.Equal("", New WCFInventario().Orden_Local_Anular(vLlave, Emp, 1, vOrdenId, 2, 1))
        Assert.Equal("AN", Estado(vOrdenId))
        Assert.Equal(0.0, Transito(vArticulo))
    End Sub

    ' Applying a cost adjustment gives the article its new cost in the branch and leaves it applied.
    <Fact>
    Public Sub AjusteCosto_AplicadoCambiaElCosto()
        Dim vLlave = Token()
        Dim vArticulo = Articulo()
        Dim vDetalle As New DataSet
        ' The line moves the article's cost in branch 1 from 4 to 7, a difference of 3, over 5
        ' units in stock.
        vDetalle.Tables.Add(Tabla("Detalle", New Dictionary(Of String, Object) From {
            {"Suc_Id_Detalle", 1}, {"Articulo_id", vArticulo}, {"Articulo_Existencia", 5.0}, {"Detalle_Costo_Actual", 4.0}, {"Detalle_Costo_Nuevo", 7.0},
            {"Detalle_Diferencia_Costo", 3.0}, {"Detalle_Codigo_Hijo", ""}, {"Detalle_Codigo_Padre", ""}, {"Detalle_Hijo_Hereda_Precio", False},
            {"Detalle_Considera_Existencia", False}, {"Detalle_Factor_Unitario", 1}, {"Detalle_Modifica_Precio", False}}))
        ' The header costs are the line's costs times the 5 units: 5 × 4 = 20, 5 × 7 = 35, a
        ' difference of 15.
        Dim vAjuste As New WELVAVEX.AccesoTablas.TRegAjusteCosto With {.Emp_Id = Emp, .Suc_Id = 1, .Tipo = 1, .Comentario = "Costo", .Estado = "GU",
            .Usuario_Crea = 1, .Usuario_Aplica = 1, .Costo_Actual = 20, .Costo_Nuevo = 35, .Costo_Diferencia = 15, .Detalle = vDetalle}
        Dim vServicio As New WCFInventario()
        Dim vRespuesta = vServicio.Ajuste_Costo_Insert(vLlave, vAjuste)
        Assert.StartsWith("ID:", vRespuesta)
        ' The inserted id is set on the record, so both applying and the later ListKey address
        ' this adjustment.
        vAjuste.Ajuste_Id = CLng(vRespuesta.Substring(3))
        Assert.Equal("", vServicio.Ajuste_Costo_Aplicar(vLlave, vAjuste))
        ' The branch cost must now equal the line's new cost, 7, rather than the header's 35.
        Assert.Equal(7.0, CDbl(Escalar("Select AxS_Costo_Actual From Articulo_x_Sucursal Where Emp_Id = @p0 And Suc_Id = 1 And Articulo_Id = @p1", Emp, vArticulo)))
        Assert.Equal("AP", vServicio.Ajuste_Costo_ListKey(vLlave, Emp, 1, vAjuste.Ajuste_Id).Estado)
    End Sub
End Class
