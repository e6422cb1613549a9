' Drives one article through the CEDI's own stock movements with the WCF services, then checks the
' kardex report against the warehouse stock. The test logs in and registers a fresh article for
' branch 1 and warehouse 2 at cost 4. It inserts an order and applies its dispatch, puts that
' dispatch on a guide that is applied and liquidated with 1 returned, and inserts and applies a
' distribution of 2. Each step's ids feed the next: the order id and picking sub-order go into the
' guide, and the guide id goes into the returns table's name.
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' The CEDI's stock card (WCFReportes, Inv_Kardex) after its own movements made through WCFInventario and
''' WCFInventarioAux: a dispatch applied, a guide liquidated with a returned quantity and a distribution applied.
''' Company 1 (its parameters are the seed's), branch 1 as CEDI with warehouse 2, an article of its own at a cost of 4 there.
''' </summary>
Public Class CediKardexTests
    Implements IClassFixture(Of RegistroInventario)

    ''' <summary>
    ''' Builds a one-row table named pNombre. Each dictionary key becomes a column typed by its
    ''' value's runtime type, so 12.0 gives a Double column and 3 gives an Integer one. The row
    ''' takes the values in the same enumeration order as the keys. A Nothing value would fail at
    ''' GetType, so every entry needs a real value.
    ''' </summary>
    Private Shared Function Tabla(pNombre As String, pValores As Dictionary(Of String, Object)) As DataTable
        Dim vTabla As New DataTable(pNombre)
        For Each vValor In pValores
            vTabla.Columns.Add(vValor.Key, vValor.Value.GetType())
        Next
        vTabla.Rows.Add(pValores.Values.ToArray())
        Return vTabla
    End Function

    ' The CEDI's kardex lists the dispatch (3 out), the guide's return (1 in) and the distribution (2 out), each at
    ' the article's cost, and nets to the warehouse's stock.
    <Fact>
    Public Sub Kardex_ListaDespachoDevolucionDeGuiaYDistribucion_YCuadraConLaExistencia()
        ' The key from this login is passed to every service call below.
        Dim vLlave = New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
        Dim vArticulo As New TRegArticulo
        vArticulo.Initialize()
        vArticulo.Emp_Id = 1
        ' A new 12-character id, "CK" plus 10 hex digits of a fresh GUID, so the kardex query
        ' below can only find this run's movements.
        vArticulo.Articulo_Id = "CK" & Guid.NewGuid().ToString("N").Substring(0, 10)
        vArticulo.Nombre = "Clavo"
        vArticulo.Articulo_Nuevo_Eco_FecInicial = Today
        vArticulo.Articulo_Nuevo_Eco_FecFinal = Today
        Dim vArt = vArticulo.Articulo_Id
        Assert.Equal("ID:" & vArt, New WCFCatalogo().Articulo_Insert(vLlave, vArticulo))
        ' Links the article to warehouse 2 and, on the next line, to branch 1 with cost 4; that
        ' cost is the Costo_Unitario every kardex row is expected to carry. An empty string is the
        ' success answer for these calls.
        Assert.Equal("", New WCFCatalogoAux().AXB_Insert(vLlave, New TRegArticuloXBodega With {.Emp_Id = 1, .Suc_Id = 1, .Bodega_Id = 2, .Articulo_Id = vArt, .Activo = True}))
        Assert.Equal("", New WCFCatalogoAux().AXS_Insert(vLlave, New TRegArticuloXSucursal With {.Emp_Id = 1, .Suc_Id = 1, .Articulo_Id = vArt, .Costo_Actual = 4, .Activo = True}))

        ' The branch's order to the CEDI, its picking list (the dispatch) and the dispatch applied.
        Dim vPedido As New DataSet
        ' The header totals follow the detail line: 3 units at 4 give a gross and net cost of 12.
        vPedido.Tables.Add(Tabla("Encabezado", New Dictionary(Of String, Object) From {
            {"Emp_Id", 1}, {"Suc_Id", 1}, {"CEDI_Id", 1}, {"Cliente_Id", 0}, {"Bodega_Cedi", 2}, {"Pedido_Tipo", 1}, {"Pedido_PreFactura", 0},
            {"Pedido_Costo_Bruto", 12.0}, {"Pedido_Descuento", 0.0}, {"Pedido_Impuesto", 0.0}, {"Pedido_Costo_Neto", 12.0}, {"Pedido_Estado", "AP"},
            {"Pedido_Usuario_Crea", 1}, {"Pedido_Fecha_Aplica", Today}, {"Pedido_Usuario_Aplica", 1}, {"Pedido_Fecha_Anula", Today}, {"Pedido_Usuario_Anula", 0},
            {"Pedido_Fecha_Prepara", Today}, {"Pedido_Usuario_Prepara", 0}, {"Pedido_Lineas", 1}, {"Pedido_Cantidad", 3}, {"Pedido_Tipo_Transito", "N"},
            {"Pedido_Observacion", ""}, {"Pedido_Sugerido", False}, {"Tipo_PVD", 0}, {"Pedido_Saldo_CEDI", False}, {"Prov_Id", 3}, {"Agencia_Id", 1}}))
        vPedido.Tables.Add(Tabla("Detalle", New Dictionary(Of String, Object) From {
            {"Articulo_Id", vArt}, {"SubPedido_Id", 0}, {"Detalle_Transito", False}, {"Detalle_Estado", "AP"}, {"Detalle_Fecha", Today},
            {"Sugerido_Original", 0.0}, {"Detalle_Cantidad", 3.0}, {"Detalle_Despachado", 0.0}, {"Detalle_Despachado_Consig", 0.0}, {"Detalle_Despachado_Firme", 0.0},
            {"Detalle_Precio_Unitario", 4.0}, {"Detalle_Costo_Bruto", 12.0}, {"Detalle_Descuento", 0.0}, {"Detalle_Impuesto", 0.0}, {"Detalle_Costo_Neto", 12.0},
            {"Sugerido_Diferencia", 0.0}, {"Detalle_Existencia", 0.0}, {"Detalle_Existencia_Cedi", 5.0}, {"Detalle_PromedioVentaDiaria", 0.0},
            {"Detalle_Cant_Transito", 0.0}, {"Detalle_Cantidad_Minima", 0.0}, {"Detalle_Comprometido", 0.0}, {"Detalle_Factor_Unitario", 1},
            {"Detalle_Maximo_Existencia", 0.0}, {"Detalle_Minimo_Existencia", 0.0}, {"Detalle_Rotacion_EnDias", 0.0}}))
        ' A successful insert answers "ID:" plus the new id; Substring(3) strips that prefix.
        Dim vRespuesta = New WCFInventario().Pedido_Insert(vLlave, vPedido)
        Assert.StartsWith("ID:", vRespuesta)
        Dim vPedidoId = CInt(vRespuesta.Substring(3))
        ' The first row of the picking list's "Picking" table gives the sub-order that the
        ' dispatch, the guide detail and the returns all refer to.
        Dim vSubPedido = CInt(New WCFInventario().Pedido_Despacho_PickingList(vLlave, 1, 1, vPedidoId, False, 1).Tables("Picking").Rows(0)("SubPedido_Id"))
        Dim vServicio As New WCFInventarioAux()
        Assert.Null(vServicio.Despacho_Aplicar(vLlave, 1, 1, 1, vPedidoId, vSubPedido, 1, 0).MSG_Error)

        ' The dispatch goes on a guide, the guide leaves and comes back with 1 returned.
        Dim vDetalle As New DataSet
        ' The guide's only detail line points at the dispatch by type "DES", order id and
        ' sub-order.
        vDetalle.Tables.Add(Tabla("Detalle", New Dictionary(Of String, Object) From {
            {"Cedi_id", 1}, {"Suc_id", 1}, {"Tipo_id", "DES"}, {"Documento_id", vPedidoId}, {"SubDocumento_id", vSubPedido}, {"Documento_Bultos", 1},
            {"Orden", 1}, {"Cliente_Id", 0}, {"Estado", "E"}}))
        Dim vGuia As New TRegGuia With {.Emp_id = 1, .Camion_id = 1, .Ruta_id = 1, .Chofer_id = 1, .Suc_id = 1, .Origen = 1, .Marchamo = "", .Observaciones = "",
            .Estado = "P", .Fec_Crea = Today, .Usuario_Crea = 1, .Fec_Aplicada = Today, .Usuario_Aplica = 1, .Detalle = vDetalle}
        vRespuesta = vServicio.Guia_Insert(vLlave, vGuia)
        Assert.StartsWith("ID:", vRespuesta)
        vGuia.Guia_id = CInt(vRespuesta.Substring(3))
        Assert.Equal("", vServicio.Guia_Aplicar(vLlave, 1, vGuia.Guia_id, 1))
        Dim vDevoluciones As New DataSet
        ' The returns table is named from the CEDI, branch, order, sub-order and guide ids joined
        ' by hyphens, for example 1-1-57-2-9. It returns 1 unit of the article.
        vDevoluciones.Tables.Add(Tabla("1-1-" & vPedidoId & "-" & vSubPedido & "-" & vGuia.Guia_id, New Dictionary(Of String, Object) From {
            {"CEDI_id", 1}, {"Suc_id", 1}, {"Pedido_id", vPedidoId}, {"SubPedido_id", vSubPedido}, {"Id", vArt}, {"Devuelto", 1.0}}))
        Assert.Equal("", vServicio.Guia_Guardar_Liquidacion(vLlave, 1, vGuia.Guia_id, vGuia, vDevoluciones, 1))
        ' The same returns go first to the liquidation save and then again to the liquidation
        ' itself.
        Assert.Equal("", vServicio.Guia_Liquidar(vLlave, 1, vGuia.Guia_id, vGuia, 1, 1, 2, vDevoluciones))

        ' A distribution of 2 from the CEDI to branch 1.
        Dim vDistribucion As New TRegDistribucion
        vDistribucion.Initialize()
        vDistribucion.Emp_id = 1
        vDistribucion.Suc_id = 1
        vDistribucion.Estado = "GU"
        vDistribucion.Fecha_Crea = Today
        vDistribucion.Fecha_Aplica = Today
        vDistribucion.DsPedDetalle = New DataSet
        ' One line sends 2 units to destination 1.
        vDistribucion.DsPedDetalle.Tables.Add(Tabla("Detalle", New Dictionary(Of String, Object) From {
            {"Destino", 1}, {"Articulo_id", vArt}, {"Tipo", 0}, {"Detalle_Cantidad", 2.0}, {"Detalle_Existencia", 0.0}, {"Detalle_PVD", 0.0}}))
        vRespuesta = vServicio.Distribucion_Insert(vLlave, vDistribucion)
        Assert.StartsWith("ID:", vRespuesta)
        ' The inserted id and the state "AP" are both set on the record before it is sent to be
        ' applied.
        vDistribucion.Dist_id = CLng(vRespuesta.Substring(3))
        vDistribucion.Estado = "AP"
        Assert.Equal("", vServicio.Distribucion_Aplicar(vLlave, vDistribucion))

        ' Only today, company 1, branch 1, warehouse 2 and this article are asked for, so no other
        ' movement can enter the rows.
        Dim vKardex = New WCFReportes().Generar_Reporte(vLlave, New TParamRep With {.Tipo = TTipoReporte.Inv_Kardex, .Empresa = 1, .Sucursales = "1",
            .Bodegas = "2", .Articulos = vArt, .Fecha_Inicio = Today, .Fecha_Fin = Today}).Tables("Kardex").Rows.Cast(Of DataRow).ToList()
        ' Each row becomes Documento:Entrada:Salida:Costo_Unitario, and 3.0 prints as 3. The list
        ' is sorted, so the report's row order doesn't matter. The expected rows are the dispatch
        ' with 3 out, the distribution with 2 out and the guide with 1 in, each at cost 4.
        Assert.Equal({"DES:0:3:4", "DIS:0:2:4", "GUI:1:0:4"}, vKardex.Select(Function(f) f("Documento") & ":" & CDbl(f("Entrada")) & ":" & CDbl(f("Salida")) & ":" & CDbl(f("Costo_Unitario"))).OrderBy(Function(s) s))
        Dim vExistencia = New WCFCatalogoAux().AXB_ListKey(vLlave, 1, 1, 2, vArt).Existencia
        ' 1 in minus 3 and 2 out gives -4, which also means the warehouse row started at 0.
        Assert.Equal(-4.0, vExistencia)
        ' The kardex's net, 1 − 3 − 2 = −4, has to equal that stock.
        Assert.Equal(vExistencia, vKardex.Sum(Function(f) CDbl(f("Entrada")) - CDbl(f("Salida"))))
    End Sub
End Class
