' Integration tests that drive WCFInventario, and for setup also WCFCatalogo and WCFCatalogoAux,
' against the database behind RegistroMaestro.Cadena. Most tests follow one path: clear their own
' company's rows with Escalar, insert rows or create them through the service, call one inventory
' operation with a session key from Token, and then check the returned object, message or DataSet,
' or read the stored row back with Escalar. Each fixed-company test clears only its own company
' number, so the tests do not share rows and can be rerun. The two tests that create articles
' through the site never delete them, so they add a random suffix to each article id.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' The stock, physical count and directed purchase jobs of WCFInventario, through the service as
''' the site creates it, with a token from the seeded login. Companies 2210-2229 keep these rows apart.
''' </summary>
Public Class InventarioJobsTests
    Implements IClassFixture(Of RegistroInventario)

    ''' <summary>
    ''' Each call logs in again through WCFSeguridad and keeps only the key. Tests that make several
    ''' service calls fetch the key once into vLlave and reuse it.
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

    ' Stock queries: an article's stock, cost and price in one warehouse of one branch.
    <Fact>
    Public Sub Existencia_DeUnArticuloEnBodega()
        ' Deleting every row for company 2210 before inserting makes the test repeatable.
        ' Warehouse and branch rows are removed before the article they belong to.
        Escalar("Delete From Articulo_x_Bodega Where Emp_Id = 2210")
        Escalar("Delete From Articulo_x_Sucursal Where Emp_Id = 2210")
        Escalar("Delete From Articulo Where Emp_Id = 2210")
        ' The article's last cost is 3 while the branch row below says 4. The assertion
        ' Costo_Actual = 4 therefore shows that the cost comes from the branch row, and Precio = 9
        ' comes from AXS_Precio1.
        Escalar("Insert Into Articulo (Emp_Id, Articulo_Id, Consecutivo, Articulo_Codigo_Principal, Articulo_Nombre, Articulo_Compuesto, Articulo_Ultimo_costo, " &
                "Articulo_Decimales, Articulo_DevuelveProveedor, Articulo_Aplica_Lote, Articulo_Vence, Articulo_Dias_Vence, Articulo_Activo) " &
                "Values (2210, 'A2210', 2210, 'A2210', 'Tornillo', 0, 3, 0, 1, 0, 0, 0, 1)")
        Escalar("Insert Into Articulo_x_Sucursal (Emp_Id, Suc_Id, Articulo_Id, AXS_Costo_Actual, AXS_Precio1, AxS_Activo, AxS_Activo_Venta) Values (2210, 1, 'A2210', 4, 9, 1, 1)")
        ' Only warehouse 2 gets a row, with 17 in stock and 5 committed. Warehouse 3 is left empty
        ' for the Nothing check at the end.
        Escalar("Insert Into Articulo_x_Bodega (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, AXB_Existencia, AxB_Comprometido) Values (2210, 1, 2, 'A2210', 17, 5)")
        Dim vServicio As New WCFInventario()
        Dim vArticulo = vServicio.Articulo_ListKey(Token(), 2210, 1, 2, "A2210")
        Assert.Equal(17.0, vArticulo.Existencia)
        Assert.Equal(5.0, vArticulo.Comprometido)
        Assert.Equal(4.0, vArticulo.Costo_Actual)
        Assert.Equal(9.0, vArticulo.Precio)
        ' Same company, branch and article but warehouse 3, which has no row, so the lookup yields
        ' Nothing rather than an article with zeros.
        Assert.Null(vServicio.Articulo_ListKey(Token(), 2210, 1, 3, "A2210"))
    End Sub

    ' Physical counts: a count is found by its whole key, type included.
    <Fact>
    Public Sub Conteo_ExistePorSuLlave()
        Escalar("Delete From INV_Conteo_Encabezado Where Emp_id = 2211")
        ' The count has type 1 and id 7. The second check keeps every other key part and changes
        ' only the type to 2, so the False result shows that type is part of the key.
        Escalar("Insert Into INV_Conteo_Encabezado (Emp_id, Suc_id, Bodega_id, Conteo_Tipo, Conteo_id, Conteo_Estado, Conteo_Tipo_TF) Values (2211, 1, 2, 1, 7, 'GU', 1)")
        Dim vLlave = Token()
        Dim vServicio As New WCFInventario()
        Assert.True(vServicio.ConteoProductos_Existe(vLlave, 2211, 1, 2, 1, 7))
        Assert.False(vServicio.ConteoProductos_Existe(vLlave, 2211, 1, 2, 2, 7))
    End Sub

    ' Directed purchases: the totals of a purchase are read back, and cancelling one stores it cancelled by the user.
    <Fact>
    Public Sub CompraDirigida_TotalesYAnular()
        Escalar("Delete From Inv_Compra_Dirigida_Encabezado Where Emp_Id = 2212")
        Escalar("Insert Into Inv_Compra_Dirigida_Encabezado (Emp_Id, Suc_Id, CDirigida_Id, CDirigida_Costo_Bruto, CDirigida_Descuento, CDirigida_Impuesto, CDirigida_Estado) " &
                "Values (2212, 1, 3, 100, 10, 13, 'GU')")
        Dim vLlave = Token()
        Dim vServicio As New WCFInventario()
        ' Usuario 8 is not in the seeded row. After Anular_Compra_Dirigida it appears as
        ' CDirigida_Usuario_Anula, which shows that the filter's user is recorded as the one who
        ' cancelled.
        Dim vFiltro As New ParamFilter With {.Empresa = 2212, .Sucursal = 1, .Id = 3, .Usuario = 8}
        ' The totals come back as a DataSet, and the seeded purchase is read from the first row of
        ' its first table.
        Dim vFila = vServicio.Totales_Compra_Dirigida(vLlave, vFiltro).Tables(0).Rows(0)
        Assert.Equal(100.0, CDbl(vFila("CDirigida_Costo_Bruto")))
        Assert.Equal(13.0, CDbl(vFila("CDirigida_Impuesto")))

        ' The returned value is not checked. The effect is verified in the table instead: the
        ' state goes from GU to AN.
        vServicio.Anular_Compra_Dirigida(vLlave, vFiltro)
        Assert.Equal("AN", CStr(Escalar("Select CDirigida_Estado From Inv_Compra_Dirigida_Encabezado Where Emp_Id = 2212 And CDirigida_Id = 3")))
        Assert.Equal(8, CInt(Escalar("Select CDirigida_Usuario_Anula From Inv_Compra_Dirigida_Encabezado Where Emp_Id = 2212 And CDirigida_Id = 3")))
    End Sub
    ' Movements/transfers: a transfer takes the next number of its warehouse and is stored with its destination.
    <Fact>
    Public Sub Movimiento_TrasladoTomaElSiguienteNumero()
        ' Removing all movement headers of 2213 makes numbering start over, which the assertions
        ' ID:1 and ID:2 depend on.
        Escalar("Delete From Mov_Inventario_Encabezado Where Emp_Id = 2213")
        Dim vEncabezado As New Data.DataTable("Encabezado")
        ' Mov_Id is sent as 0. The number comes back from the service in its "ID:n" answer.
        Dim vValores As New Dictionary(Of String, Object) From {
            {"Emp_Id", 2213}, {"Suc_Id", 1}, {"Bodega_Id", 2}, {"Mov_Id", 0}, {"Tipo_Id", 3}, {"Usuario_Id", 1}, {"Suc_Destino", 4}, {"Bodega_Destino", 5},
            {"Mov_Tipo_Ajuste", 3}, {"Mov_Fecha", New Date(2031, 5, 1)}, {"Mov_Fecha_Aplicado", New Date(2031, 5, 1)}, {"Mov_Fecha_Anulado", New Date(2031, 5, 1)},
            {"Mov_Fecha_Despachado", New Date(2031, 5, 1)}, {"Mov_Fecha_Impreso", New Date(2031, 5, 1)}, {"Mov_Fecha_Ingreso", New Date(2031, 5, 1)},
            {"Mov_Fecha_Recibido", New Date(2031, 5, 1)}, {"Mov_Subtotal", 50.0}, {"Mov_Total", 50.0}, {"Mov_Precio_Total", 80.0}, {"Mov_Comentario", "Traslado"},
            {"Mov_Estado", "GU"}, {"Mov_Utilizado", False}, {"Mov_Interbodega", False}, {"Mov_Aplicar_Consignacion", False},
            {"Mov_Usuario_Aplica", 0}, {"Mov_Usuario_Anula", 0}, {"Mov_Usuario_Recibe", 0}}
        ' Each column takes the runtime type of its sample value, such as Integer, Date, Double,
        ' String or Boolean, so the table matches the values exactly.
        For Each vValor In vValores
            vEncabezado.Columns.Add(vValor.Key, vValor.Value.GetType())
        Next
        ' The dictionary's Values are enumerated in the same order as its Keys, so each value
        ' lands in the column created for it above.
        vEncabezado.Rows.Add(vValores.Values.ToArray())
        Dim vMovimiento As New Data.DataSet
        vMovimiento.Tables.Add(vEncabezado)
        ' The detail table has no columns and no rows, so the transfer is stored with a header
        ' only.
        vMovimiento.Tables.Add(New Data.DataTable("Detalle"))
        Dim vLlave = Token()
        Dim vServicio As New WCFInventario()
        ' Inserting the same DataSet twice takes consecutive numbers for warehouse 2: 1, then 2.
        Assert.Equal("ID:1", vServicio.Movimiento_Insert(vLlave, vMovimiento))
        Assert.Equal("ID:2", vServicio.Movimiento_Insert(vLlave, vMovimiento))
        ' The second transfer keeps the destination branch 4 from the header.
        Assert.Equal(4, CInt(Escalar("Select Suc_Destino From Mov_Inventario_Encabezado Where Emp_Id = 2213 And Mov_Id = 2")))
    End Sub
    ' CEDI picking lists: an order already picked (no longer applied) gets no second picking list.
    <Fact>
    Public Sub PickingList_PedidoYaPreparadoNoSeRepite()
        Escalar("Delete From Pedido_Encabezado Where Emp_Id = 2214")
        ' The pedido is seeded in state PR. The single date argument is bound to every @p0 in the
        ' statement.
        Escalar("Insert Into Pedido_Encabezado (Emp_Id, Suc_Id, Pedido_Id, CEDI_Id, Bodega_Cedi, Pedido_Tipo, Pedido_Prefactura, Pedido_Costo_Bruto, Pedido_Descuento, " &
                "Pedido_Impuesto, Pedido_Costo_Neto, Pedido_Estado, Pedido_Usuario_Crea, Pedido_Fecha_Crea, Pedido_Fecha_Aplica, Pedido_Usuario_Aplica, Pedido_Fecha_Anula, " &
                "Pedido_Usuario_Anula, Pedido_Fecha_Prepara, Pedido_Usuario_Prepara, Pedido_Lineas, Pedido_Cantidad, Pedido_Costo_Neto_Dolar, Pedido_Tipo_Transito, " &
                "Pedido_Observacion, Pedido_Sugerido, Tipo_PVD, Pedido_Saldo_CEDI, Pedido_Estado_Interfaz, Tipo_Articulo_Id) " &
                "Values (2214, 1, 6, 1, 1, 1, 0, 10, 0, 0, 10, 'PR', 1, @p0, @p0, 1, @p0, 0, @p0, 1, 1, 2, 0, 'N', '', 0, 0, 0, 'NA', 1)", New Date(2031, 6, 1))
        ' The call asks for the picking list of order 6 of company 2214, branch 1.
        Dim vRespuesta = New WCFInventario().Pedido_Despacho_PickingList(Token(), 2214, 1, 6, False, 1)
        ' The refusal comes back as data in a MensajeError column of the first row, not as an
        ' exception.
        Assert.Equal("Al pedido se le hizo picking previamente.", CStr(vRespuesta.Tables(0).Rows(0)("MensajeError")))
    End Sub
    ' Goods receipts: a receipt's state is read from the current receipts, then from their history.
    <Fact>
    Public Sub BoletaLocal_EstadoActualOHistorico()
        ' Receipt 8 exists only in the current table and receipt 9 only in the history table. Each
        ' lookup can therefore succeed only from one source.
        Escalar("Delete From Boleta_Local_Encabezado Where Emp_Id = 2215")
        Escalar("Delete From Boleta_Local_Encabezado_Hist Where Emp_Id = 2215")
        Escalar("Insert Into Boleta_Local_Encabezado (Emp_Id, Suc_Id, Bodega_Id, Boleta_Id, Boleta_Estado) Values (2215, 1, 2, 8, 'GU')")
        Escalar("Insert Into Boleta_Local_Encabezado_Hist (Emp_Id, Suc_Id, Bodega_Id, Boleta_Id, Boleta_Estado) Values (2215, 1, 2, 9, 'AP')")
        Dim vLlave = Token()
        Dim vServicio As New WCFInventario()
        Assert.Equal("GU", vServicio.Boleta_Local_Obtiene_Estado(vLlave, 2215, 1, 8))
        Assert.Equal("AP", vServicio.Boleta_Local_Obtiene_Estado(vLlave, 2215, 1, 9))
    End Sub
    ' Local purchase orders: an order already cancelled is not cancelled again.
    <Fact>
    Public Sub OrdenLocal_AnuladaNoSeAnulaOtraVez()
        Escalar("Delete From Orden_Local_Encabezado Where Emp_Id = 2216")
        Escalar("Delete From Proveedor Where Emp_Id = 2216")
        ' The provider row lets the seeded order refer to provider 3.
        Escalar("Insert Into Proveedor (Emp_Id, Prov_Id, Prov_Nombre) Values (2216, 3, 'Ferreteria')")
        Escalar("Insert Into Orden_Local_Encabezado (Emp_Id, Suc_Id, Orden_Id, Bodega_Id, Prov_Id, Orden_Estado) Values (2216, 1, 5, 2, 3, 'AN')")
        ' The arguments are company, branch, order 5 and warehouse 2. The message carries the
        ' order number.
        Assert.Equal("La orden de compra 5 fue anulada por otro usuario.", New WCFInventario().Orden_Local_Anular(Token(), 2216, 1, 5, 2, 1))
    End Sub
    ' Foreign purchase orders: an order already cancelled is not cancelled again.
    <Fact>
    Public Sub OrdenExterior_AnuladaNoSeAnulaOtraVez()
        Escalar("Delete From Orden_Exterior_Encabezado Where Emp_Id = 2217")
        Escalar("Delete From Bodega Where Emp_Id = 2217")
        Escalar("Delete From Proveedor Where Emp_Id = 2217")
        ' A warehouse and a provider are seeded alongside the order.
        Escalar("Insert Into Bodega (Emp_Id, Suc_Id, Bodega_Id, Bodega_Nombre) Values (2217, 1, 2, 'Central')")
        Escalar("Insert Into Proveedor (Emp_Id, Prov_Id, Prov_Nombre) Values (2217, 3, 'Importadora')")
        Escalar("Insert Into Orden_Exterior_Encabezado (Emp_Id, Suc_Id, Orden_Id, Bodega_Id, Prov_Id, Orden_Estado) Values (2217, 1, 5, 2, 3, 'AN')")
        ' Unlike Orden_Local_Anular, this call takes the warehouse (2) before the order (5).
        Assert.Equal("La Orden de Compra Exterior 5 fue anulada por otro usuario.", New WCFInventario().Orden_Exterior_Anular(Token(), 2217, 1, 2, 5, 1))
    End Sub

    ' Warehouses: one made by the site gets its unplaced X, Y and Z positions.
    <Fact>
    Public Sub Bodega_NuevaConSusTresPosiciones()
        ' Bodega_Insert answers with the "ID:" prefix followed by the new number. Substring(3)
        ' strips the prefix and leaves the warehouse id used below.
        Dim vBodega = CInt(New WCFCatalogo().Bodega_Insert(Token(), New TRegBodega With {.Emp_Id = 2218, .Suc_Id = 1, .Nombre = "Bodega 2218"}).Substring(3))
        ' The cross join of the three position tables returns a row only when each table holds a
        ' row for the new warehouse. The names are joined with '|' so that one value checks all
        ' three.
        Assert.Equal("(No Ubicado)|(No Ubicado)|(No Ubicado)", CStr(Escalar("Select X.Posicion_X_Nombre + '|' + Y.Posicion_Y_Nombre + '|' + Z.Posicion_Z_Nombre " &
            "From Inv_Posicion_X X, Inv_Posicion_Y Y, Inv_Posicion_Z Z Where X.Emp_Id = 2218 And X.Bodega_Id = @p0 And Y.Emp_Id = 2218 And Y.Bodega_Id = @p0 " &
            "And Z.Emp_Id = 2218 And Z.Bodega_Id = @p0", vBodega)))
    End Sub

    ' Stock queries: an article the site made in the catalogue, the branch and a warehouse is read back.
    <Fact>
    Public Sub Existencia_DeUnArticuloCreadoPorElSitio()
        ' No rows are deleted here. Each run creates a new article in company 1, branch 1,
        ' warehouse 1.
        Dim vLlave = Token()
        Dim vArticulo As New TRegArticulo
        ' Initialize runs before any field is set, so the values set below are not overwritten.
        vArticulo.Initialize()
        vArticulo.Emp_Id = 1
        ' Eight hex characters of a new Guid keep the article id apart from those created by
        ' earlier runs.
        vArticulo.Articulo_Id = "A2218-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        vArticulo.Nombre = "Arandela"
        vArticulo.Articulo_Nuevo_Eco_FecInicial = Today
        vArticulo.Articulo_Nuevo_Eco_FecFinal = Today
        ' Articulo_Insert answers "ID:" plus the article id, while the two assignment inserts
        ' below answer an empty string on success.
        Assert.Equal("ID:" & vArticulo.Articulo_Id, New WCFCatalogo().Articulo_Insert(vLlave, vArticulo))
        Assert.Equal("", New WCFCatalogoAux().AXS_Insert(vLlave, New TRegArticuloXSucursal With {.Emp_Id = 1, .Suc_Id = 1, .Articulo_Id = vArticulo.Articulo_Id, .Activo = True}))
        Assert.Equal("", New WCFCatalogoAux().AXB_Insert(vLlave, New TRegArticuloXBodega With {.Emp_Id = 1, .Suc_Id = 1, .Bodega_Id = 1, .Articulo_Id = vArticulo.Articulo_Id, .Activo = True, .Existencia = 4}))
        ' The stock of 4 written through WCFCatalogoAux is read back through the inventory
        ' service.
        Assert.Equal(4.0, New WCFInventario().Articulo_ListKey(vLlave, 1, 1, 1, vArticulo.Articulo_Id).Existencia)
    End Sub

    ' Stock adjustments: an applied adjustment (type 1) moves the warehouse's stock by its lines at once (its queued rows
    ' are applied as they are queued).
    <Fact>
    Public Sub Movimiento_AjusteAplicadoMueveLaExistencia()
        Dim vLlave = Token()
        Dim vArticulo As New TRegArticulo
        vArticulo.Initialize()
        vArticulo.Emp_Id = 2218
        ' A random six-digit suffix keeps each run's article distinct in company 2218.
        vArticulo.Articulo_Id = "A2218-" & New Random().Next(100000, 999999)
        vArticulo.Nombre = "Ajustado 2218"
        vArticulo.Articulo_Nuevo_Eco_FecInicial = Today
        vArticulo.Articulo_Nuevo_Eco_FecFinal = Today
        Assert.Equal("ID:" & vArticulo.Articulo_Id, New WCFCatalogo().Articulo_Insert(vLlave, vArticulo))
        ' Warehouse 2 starts with 35 in stock.
        Assert.Equal("", New WCFCatalogoAux().AXB_Insert(vLlave, New TRegArticuloXBodega With {.Emp_Id = 2218, .Suc_Id = 1, .Bodega_Id = 2, .Articulo_Id = vArticulo.Articulo_Id, .Existencia = 35, .Activo = True}))
        ' Tipo_Id 1 and Mov_Tipo_Ajuste 1 mark the movement as an adjustment. Mov_Id 0 is replaced
        ' once the insert answers.
        Dim vValores As New Dictionary(Of String, Object) From {
            {"Emp_Id", 2218}, {"Suc_Id", 1}, {"Bodega_Id", 2}, {"Mov_Id", 0}, {"Tipo_Id", 1}, {"Usuario_Id", 1}, {"Suc_Destino", 0}, {"Bodega_Destino", 0},
            {"Mov_Tipo_Ajuste", 1}, {"Mov_Fecha", Today}, {"Mov_Fecha_Aplicado", Today}, {"Mov_Fecha_Anulado", Today}, {"Mov_Fecha_Despachado", Today},
            {"Mov_Fecha_Impreso", Today}, {"Mov_Fecha_Ingreso", Today}, {"Mov_Fecha_Recibido", Today}, {"Mov_Subtotal", 40.0}, {"Mov_Total", 40.0},
            {"Mov_Precio_Total", 60.0}, {"Mov_Comentario", "Ajuste"}, {"Mov_Estado", "GU"}, {"Mov_Utilizado", False}, {"Mov_Interbodega", False},
            {"Mov_Aplicar_Consignacion", False}, {"Mov_Usuario_Aplica", 1}, {"Mov_Usuario_Anula", 0}, {"Mov_Usuario_Recibe", 0}}
        ' One line of quantity 4 at a unit cost of 10 gives the subtotal of 40, which matches
        ' Mov_Subtotal in the header.
        Dim vDetalle As New Dictionary(Of String, Object) From {
            {"Articulo_Id", vArticulo.Articulo_Id}, {"Detalle_Fecha", Today}, {"Detalle_Bulto", 0.0}, {"Detalle_Cantidad", 4.0}, {"Detalle_Cantidad_Consignacion", 0.0},
            {"Detalle_Cantidad_Firme", 4.0}, {"Detalle_Costo_Bruto_Unitario", 10.0}, {"Detalle_Costo_Unitario", 10.0}, {"Detalle_Precio_Unitario", 15.0},
            {"Detalle_SubTotal", 40.0}, {"Detalle_Costo_Unitario_Ant", 10.0}, {"Detalle_Costo_Bruto_Anterior", 10.0}, {"Detalle_Estado", "GU"}}
        Dim vMovimiento As New Data.DataSet
        ' The same loop builds both tables. The reference check picks the name, so the header
        ' table is "Encabezado" and the detail table is "Detalle".
        For Each vTabla In {vValores, vDetalle}
            Dim vDatos As New Data.DataTable(If(vTabla Is vValores, "Encabezado", "Detalle"))
            For Each vValor In vTabla
                vDatos.Columns.Add(vValor.Key, vValor.Value.GetType())
            Next
            vDatos.Rows.Add(vTabla.Values.ToArray())
            vMovimiento.Tables.Add(vDatos)
        Next
        Dim vServicio As New WCFInventario()
        Dim vRespuesta = vServicio.Movimiento_Insert(vLlave, vMovimiento)
        Assert.StartsWith("ID:", vRespuesta)
        ' The number returned by the insert is written back into the header, so the apply call
        ' refers to the stored movement and not to id 0.
        vMovimiento.Tables("Encabezado").Rows(0)("Mov_Id") = CInt(vRespuesta.Substring(3))
        ' An empty string is the success answer.
        Assert.Equal("", vServicio.Movimiento_Aplicar(vLlave, vMovimiento))
        ' The stock of 35 plus the line quantity of 4 gives 39, so the applied adjustment added
        ' its lines right away.
        Assert.Equal(39.0, New WCFCatalogoAux().AXB_ListKey(vLlave, 2218, 1, 2, vArticulo.Articulo_Id).Existencia)
    End Sub
End Class
