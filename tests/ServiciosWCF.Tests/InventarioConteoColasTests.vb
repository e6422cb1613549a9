' Covers physical counts, stock by branch, special orders, the picking queue, demand, cash
' deposits, CEDI dispatch and foreign orders and receipts through the inventory, catalogue and
' billing services. Each test takes a new company number from a shared counter, so tests never see
' each other's rows and need no deletes first. Prerequisites are mostly created through the site's
' own services, with direct SQL only for tables these tests fill by hand. Outcomes are checked
' through service reads and direct queries alike. The helpers Articulo, Pedido_Aplicado and
' Orden_Exterior build the article, applied order and foreign order that later calls expect to
' find.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' Counts, stock by branch, special orders, picking queue, demand and deposits of WCFInventario and
''' WCFInventarioAux, through the services as the site creates them. Companies 62000-62999 from a random start.
''' </summary>
Public Class InventarioConteoColasTests
    Implements IClassFixture(Of RegistroInventario)

    ''' <summary>
    ''' Random.Next(0, 900) excludes 900, so the start lies in 62000 to 62899, and the first company
    ''' handed out is one above it. Being Shared, the counter lasts for the whole test run.
    ''' </summary>
    Private Shared _Ultima As Integer = 62000 + New Random().Next(0, 900)

    Private Shared Function Empresa_Nueva() As Integer
        ' The increment is atomic, so concurrent callers still get distinct numbers. It returns
        ' the new value, e.g. a start of 62417 gives 62418 first.
        Return Threading.Interlocked.Increment(_Ultima)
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
    ''' Logs in as the seeded admin user of company 1. Each call performs a new login.
    ''' </summary>
    Private Shared Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    ' An article the site makes in the catalogue, in branch 1 and in its warehouse 1 with the stock given.
    Private Shared Sub Articulo(pLlave As String, pEmp As Integer, pArticulo As String, pExistencia As Double)
        ' Initialize runs first, so the assignments below override whatever defaults it sets.
        Dim vArticulo As New TRegArticulo
        vArticulo.Initialize()
        vArticulo.Emp_Id = pEmp
        vArticulo.Articulo_Id = pArticulo
        vArticulo.Nombre = "Articulo " & pArticulo
        vArticulo.Articulo_Nuevo_Eco_FecInicial = Today
        vArticulo.Articulo_Nuevo_Eco_FecFinal = Today
        ' The three inserts run in order: the catalogue, then branch 1, then warehouse 1 of branch
        ' 1. Existencia on the last one sets the opening stock. The catalogue insert answers "ID:"
        ' followed by the article code.
        Assert.Equal("ID:" & pArticulo, New WCFCatalogo().Articulo_Insert(pLlave, vArticulo))
        Assert.Equal("", New WCFCatalogoAux().AXS_Insert(pLlave, New TRegArticuloXSucursal With {.Emp_Id = pEmp, .Suc_Id = 1, .Articulo_Id = pArticulo, .Activo = True}))
        Assert.Equal("", New WCFCatalogoAux().AXB_Insert(pLlave, New TRegArticuloXBodega With {.Emp_Id = pEmp, .Suc_Id = 1, .Bodega_Id = 1, .Articulo_Id = pArticulo, .Activo = True, .Existencia = pExistencia}))
    End Sub

    ' Physical counts: a count of two articles opened by the site is read back, printed and its differences listed.
    <Fact>
    Public Sub Conteo_DeDosArticulos_SeLeeImprimeYListaDiferencias()
        Dim vLlave = Token()
        Dim vEmp = Empresa_Nueva()
        Articulo(vLlave, vEmp, "C1", 5)
        Articulo(vLlave, vEmp, "C2", 7)
        Dim vServicio As New WCFInventario()
        ' The request names company, branch 1, warehouse 1, both articles and count type 1. The
        ' reply is the new count number as text, or otherwise the message the assert displays.
        Dim vConteo = vServicio.ConteoProductos_Toma_Fisica(vLlave, "<?xml version=""1.0""?><Toma><Empresa Id=""" & vEmp & """/><Sucursales Id=""1""/>" &
                                                            "<Bodega Id=""1""/><Artículo Id=""C1""/><Artículo Id=""C2""/><Tipo_TF Id=""1""/></Toma>")
        Assert.True(IsNumeric(vConteo), vConteo)
        ' The key is company, branch 1, warehouse 1, 0 and the count number. A count just opened
        ' has Mov_Id_Entrada 0.
        Dim vLeido = vServicio.ConteoProductos_ListKey(vLlave, vEmp, 1, 1, 0, CInt(vConteo))
        Assert.NotNull(vLeido)
        Assert.Equal(0, vLeido.Mov_Id_Entrada)
        ' The print has one row per counted article, two here.
        Assert.Equal(2, vServicio.ConteoProductos_Imprimir(vLlave, vEmp, 1, 1, 0, CInt(vConteo)).Tables(0).Rows.Count)
        Assert.NotNull(vServicio.ConteoProductos_Imprimir_Diferencia_General(vLlave, vEmp, 1, 1, 0, CInt(vConteo)))
        Assert.NotNull(vServicio.ConteoProductos_Imprimir_Diferencia_Conteo(vLlave, vEmp, 1, 1, 0, CInt(vConteo)))
    End Sub

    ' Stock by branch: an article's stock in the branch is read.
    <Fact>
    Public Sub Articulo_ExistenciaPorSucursal()
        Dim vLlave = Token()
        Dim vEmp = Empresa_Nueva()
        Articulo(vLlave, vEmp, "S1", 6)
        ' The branch-level read must report the 6 set on warehouse 1.
        Dim vArticulo = New WCFInventario().Articulo_ListKeyXSucursal(vLlave, vEmp, 1, "S1")
        Assert.NotNull(vArticulo)
        Assert.Equal(6.0, vArticulo.Existencia)
    End Sub

    ' Special orders: a saved order is changed and then listed by its key with the change.
    <Fact>
    Public Sub PedidoEspecial_ModificadoYListado()
        Dim vEmp = Empresa_Nueva()
        Dim vPedido As New Data.DataSet
        Dim vEncabezado = vPedido.Tables.Add("Encabezado")
        ' The column type is chosen by name: Pedido_Estado is a string, Pedido_Fecha_Vencimiento a
        ' date, and the rest integers.
        For Each vColumna In {"Emp_Id", "Suc_Id", "Cliente_Id", "Pedido_Estado", "Pedido_Usuario_Crea", "Pedido_Usuario_Aplica", "Pedido_Fecha_Vencimiento"}
            vEncabezado.Columns.Add(vColumna, If(vColumna = "Pedido_Estado", GetType(String), If(vColumna = "Pedido_Fecha_Vencimiento", GetType(Date), GetType(Integer))))
        Next
        ' Client 9, state PE, created by user 1, applied by user 0.
        vEncabezado.Rows.Add(vEmp, 1, 9, "PE", 1, 0, New Date(2031, 6, 1))
        Dim vDetalle = vPedido.Tables.Add("Detalle")
        ' Columns added without a type are String.
        vDetalle.Columns.Add("Articulo_Id") : vDetalle.Columns.Add("Articulo_Nombre") : vDetalle.Columns.Add("Detalle_TipoLinea") : vDetalle.Columns.Add("Detalle_Cantidad", GetType(Double))
        vDetalle.Rows.Add("A-1", "Arroz", "N", 2.0)
        Dim vLlave = Token()
        ' The article is created after the DataSet is built but before the insert that refers to
        ' it.
        Articulo(vLlave, vEmp, "A-1", 0)
        Dim vServicio As New WCFInventarioAux()
        ' This is the first special order of a new company, so it is numbered 1.
        Assert.Equal("ID:1", vServicio.Pedidos_Esp_Insert(vLlave, vPedido))

        Dim vLeido = vServicio.Pedidos_Esp_ListKey(vLlave, vEmp, 1, 1)
        ' The client is changed from 9 to 12 on the read-back set, and that whole set is passed to
        ' the update.
        vLeido.Tables("Encabezado").Rows(0)("Cliente_Id") = 12
        Assert.Equal("", vServicio.Pedidos_Esp_Update(vLlave, vLeido))
        Dim vLista = vServicio.Pedidos_Esp_List(vLlave, New ParamFilter With {.Empresa = vEmp, .Sucursal = 1, .Pedido = 1})
        ' Single requires exactly one listed row. CLng lets the comparison ignore the width of the
        ' integer column.
        Assert.Equal(12L, CLng(Assert.Single(vLista.Tables(0).Rows.Cast(Of Data.DataRow))("Cliente_Id")))
    End Sub

    ' Picking queue: a queued order gets its number, is read by its key and listed by the same key as filter.
    <Fact>
    Public Sub ColaPicking_LeidaPorLlaveYListada()
        Dim vEmp = Empresa_Nueva()
        Dim vLlave = Token()
        Dim vServicio As New WCFInventarioAux()
        ' The record's key fields take the values 1 to 6 in order: CEDI 1, branch 2, till 3,
        ' document type 4, origin 5, order 6. Client 8 is the value checked later.
        Assert.Equal("", vServicio.INV_Cola_Picking_Insert(vLlave, New TRegCola_Picking With {.Emp_id = vEmp, .Cedi_id = 1, .Suc_id = 2, .Caja_id = 3,
            .TipoDoc = 4, .Origen = 5, .Pedido_id = 6, .Tipo = 1, .PreFactura_id = 0, .Cliente_id = 8, .Estado = 0}))
        ' The read key repeats those values in the same order. Consecutivo is the number the
        ' insert assigned, so it must be above zero.
        Dim vCola = vServicio.INV_Cola_Picking_ListKey(vLlave, vEmp, 1, 2, 3, 4, 5, 6)
        Assert.NotNull(vCola)
        Assert.True(vCola.Consecutivo > 0)
        ' The filter carries the same key, with Origen passed as TipoElemento.
        Dim vLista = vServicio.INV_Cola_Picking_List(vLlave, New ParamFilter With {.Empresa = vEmp, .CEDI = 1, .Sucursal = 2, .Caja = 3, .TipoDoc = 4, .TipoElemento = 5, .Pedido = 6})
        Assert.Equal(8L, CLng(Assert.Single(vLista.Tables(0).Rows.Cast(Of Data.DataRow))("Cliente_id")))
    End Sub

    ' Demand: an unsupplied quantity the site records is listed with its number, read by it, changed and removed.
    <Fact>
    Public Sub Demanda_ListadaLeidaCambiadaYBorrada()
        Dim vLlave = Token()
        Dim vEmp = Empresa_Nueva()
        Articulo(vLlave, vEmp, "D1", 0)
        Dim vDatos As New Data.DataSet
        ' One unsupplied quantity: 4 of D1, recorded by "admin".
        Dim vTabla = vDatos.Tables.Add("Negados")
        vTabla.Columns.Add("Codigo") : vTabla.Columns.Add("Cantidad", GetType(Double)) : vTabla.Columns.Add("Usuario")
        vTabla.Rows.Add("D1", 4.0, "admin")
        Dim vServicio As New WCFInventarioAux()
        Assert.Equal("", vServicio.Inv_Demanda_Insert(vLlave, vEmp, 1, vDatos))
        ' Exactly one demand row must exist for the company. Its Id is the key for the reads
        ' below.
        Dim vFila = Assert.Single(vServicio.Inv_Demanda_List(vLlave, New ParamFilter With {.Empresa = vEmp, .Sucursal = 1}).Tables(0).Rows.Cast(Of Data.DataRow))
        Dim vDemanda = vServicio.Inv_Demanda_ListKey(vLlave, CLng(vFila("Id")))
        ' The concatenation gives "D1 4" because a Double 4 formats without decimals.
        Assert.Equal("D1 4", vDemanda.Articulo_Id & " " & vDemanda.Cantidad)
        vDemanda.Cantidad = 6
        Assert.Equal("", vServicio.Inv_Demanda_Update(vLlave, vDemanda))
        ' The read must show the updated quantity of 6.
        Assert.Equal(6.0, vServicio.Inv_Demanda_ListKey(vLlave, vDemanda.Demanda_Id).Cantidad)
        Assert.Equal("", vServicio.Inv_Demanda_Delete(vLlave, vDemanda.Demanda_Id))
        ' After the delete, the read by the same key returns Nothing.
        Assert.Null(vServicio.Inv_Demanda_ListKey(vLlave, vDemanda.Demanda_Id))
    End Sub

    ' Deposits: a till's withdrawal of 100 in a foreign currency at 36.5 is listed among the applied ones of that
    ' currency at 3650, and once deposited (3650 in the currency's total) it is no longer listed. An expense withdrawal
    ' (type D, stored DE) of the same currency is never listed.
    <Fact>
    Public Sub Deposito_RetiroEnMonedaExtranjeraListadoYDepositado()
        Dim vLlave = Token()
        Dim vEmp = Empresa_Nueva()
        ' Moneda_Insert answers "ID:n", and Substring(3) gives the currency id.
        Dim vMoneda = CInt(New WCFCatalogoAux().Moneda_Insert(vLlave, New TRegMoneda With {.Emp_Id = vEmp, .Nombre = "Dolar", .Simbolo = "$", .Activa = True, .Codigo_Interfaz = ""}).Substring(3))
        Dim vRetiro As New TRegCajaRetiro
        vRetiro.Initialize()
        ' MonedaExt 3650 equals 100 × 36.5, the foreign amount at its exchange rate.
        vRetiro.Emp_id = vEmp : vRetiro.Suc_id = 1 : vRetiro.Caja_id = 1 : vRetiro.Cierre_id = 1 : vRetiro.Retiro_id = 1 : vRetiro.Usuario_id = 1 : vRetiro.Fecha = Now : vRetiro.MonedaExt = 3650
        vRetiro.Detalle = New Data.DataSet
        Dim vMonedas = vRetiro.Detalle.Tables.Add("Monedas")
        vMonedas.Columns.Add("Moneda_id", GetType(Integer)) : vMonedas.Columns.Add("Moneda_Monto", GetType(Double)) : vMonedas.Columns.Add("Moneda_Cambio", GetType(Double))
        ' One currency row; the Tarjetas and Cheques tables are added empty.
        vMonedas.Rows.Add(vMoneda, 100.0, 36.5)
        vRetiro.Detalle.Tables.Add("Tarjetas") : vRetiro.Detalle.Tables.Add("Cheques")
        Assert.Equal("ID:1", New WCFFacturacion().OperacionCaja_Retiro(vLlave, vRetiro))
        ' A monthly limit of 5000 for expense type 1 in branch 1, for the current yyyyMM period,
        ' is recorded before the expense withdrawal below.
        Assert.Equal("", New WCFCatalogoAux3().Tipo_Gasto_X_Sucursal_Acumulado_Insert(vLlave, New TRegTipoGastoXSucursalAcumulado With {
            .Emp_id = vEmp, .Suc_Id = 1, .TipoGasto_Id = 1, .Periodo = Format(Now, "yyyyMM"), .MontoMaximo = 5000, .Fec_Actualizacion = Now}))
        ' The same record is reused, so the second withdrawal carries the same currency row and
        ' 3650. Only the id, type D and expense type change.
        vRetiro.Retiro_id = 2 : vRetiro.Retiro_Tipo = "D" : vRetiro.TipoGasto_id = 1
        Assert.Equal("ID:2", New WCFFacturacion().OperacionCaja_Retiro(vLlave, vRetiro))

        Dim vServicio As New WCFInventarioAux()
        Dim vFiltro As New ParamFilter With {.Empresa = vEmp, .Sucursal = 1, .Moneda = vMoneda}
        ' Only the withdrawals of this company, branch and currency are listed.
        Dim vRetiros = vServicio.Deposito_Retiros_Aplicados(vLlave, vFiltro).Datos.Tables("RetirosAplicados")
        Dim vListado = Assert.Single(vRetiros.Rows.Cast(Of Data.DataRow))
        ' Only withdrawal 1 appears, in state AP, with Moneda_Monto 3650 (100 × 36.5) rather than
        ' 100.
        Assert.Equal("1 AP 3650", vListado("Retiro_id") & " " & vListado("Retiro_Estado") & " " & vListado("Moneda_Monto"))
        Dim vDeposito As New TRegDepositoRetiro
        vDeposito.Initialize()
        vDeposito.Emp_Id = vEmp : vDeposito.Suc_Id = 1 : vDeposito.Deposito_Fecha = Today : vDeposito.Usuario_id = 1 : vDeposito.Moneda_id = vMoneda
        vDeposito.Detalle = New Data.DataSet
        vDeposito.Detalle.Tables.Add("DepositoDetalle")
        ' The listed table is renamed and then copied. A DataTable already in one DataSet cannot
        ' be added to another, so the deposit gets its own copy.
        vRetiros.TableName = "RetirosDepositados"
        vDeposito.Detalle.Tables.Add(vRetiros.Copy)
        ' This is the company's first deposit, and Deposito_Moneda must total the 3650 it covers.
        Assert.Equal("ID:1", vServicio.Deposito_Insert(vLlave, vDeposito))
        Assert.Equal(3650.0, CDbl(Escalar("Select Deposito_Monto From Deposito_Moneda Where Emp_Id = @p0", vEmp)))
        ' With no undeposited withdrawals left, Datos is Nothing rather than an empty set.
        Assert.Null(vServicio.Deposito_Retiros_Aplicados(vLlave, vFiltro).Datos)
    End Sub
    ' An order of branch 1 to the distribution centre 1 (its warehouse 1) of 2 of P1, saved and applied through the site:
    ' the apply commits the 2 at the CEDI.
    Private Shared Sub Pedido_Aplicado(pLlave As String, pEmp As Integer)
        ' Header: company, branch 1, CEDI 1, CEDI warehouse 1, state GU, one line of 2 units,
        ' gross and net cost 10 (2 × 5).
        Dim vPedido As New DataSet
        vPedido.Tables.Add(FacturaInsertTests.Tabla("Encabezado", "Pedido_Id Cliente_Id Pedido_PreFactura Pedido_Descuento Pedido_Impuesto Pedido_Usuario_Anula " &
            "Pedido_Usuario_Prepara Tipo_PVD Prov_Id Agencia_Id", "Pedido_Observacion", "Emp_Id", pEmp, "Suc_Id", 1, "CEDI_Id", 1, "Bodega_Cedi", 1, "Pedido_Tipo", 1,
            "Pedido_Costo_Bruto", 10.0, "Pedido_Costo_Neto", 10.0, "Pedido_Estado", "GU", "Pedido_Usuario_Crea", 1, "Pedido_Fecha_Aplica", Today, "Pedido_Usuario_Aplica", 1,
            "Pedido_Fecha_Anula", Today, "Pedido_Fecha_Prepara", Today, "Pedido_Lineas", 1, "Pedido_Cantidad", 2, "Pedido_Tipo_Transito", "N", "Pedido_Sugerido", False,
            "Pedido_Saldo_CEDI", False))
        vPedido.Tables.Add(FacturaInsertTests.Tabla("Detalle", "SubPedido_Id Sugerido_Original Detalle_Despachado Detalle_Despachado_Consig Detalle_Despachado_Firme " &
            "Detalle_Descuento Detalle_Impuesto Sugerido_Diferencia Detalle_Existencia Detalle_Existencia_Cedi Detalle_PromedioVentaDiaria Detalle_Rotacion_EnDias " &
            "Detalle_Minimo_Existencia Detalle_Maximo_Existencia Detalle_Cantidad_Minima Detalle_Cant_Transito Detalle_Comprometido", "", "Articulo_Id", "P1",
            "Detalle_Transito", False, "Detalle_Estado", "GU", "Detalle_Fecha", Today, "Detalle_Cantidad", 2.0, "Detalle_Precio_Unitario", 5.0, "Detalle_Costo_Bruto", 5.0,
            "Detalle_Costo_Neto", 5.0, "Detalle_Factor_Unitario", 1))
        ' Pedido_Insert answers "ID:n". The number is written into the header before applying,
        ' because Pedido_Aplicar receives the same set.
        Dim vId = New WCFInventario().Pedido_Insert(pLlave, vPedido)
        Assert.StartsWith("ID:", vId)
        vPedido.Tables("Encabezado").Rows(0)("Pedido_Id") = CInt(vId.Substring(3))
        Assert.Equal("", New WCFInventario().Pedido_Aplicar(pLlave, vPedido, 1))
    End Sub

    ' CEDI dispatch: of two applied orders (4 committed), one picked as not dispatched frees its 2, reactivated commits them
    ' again and applied releases them once; the picking of the other records its start.
    <Fact>
    Public Sub Despacho_PedidoNoDespachado_YTiempoDeOtro()
        Dim vEmp = Empresa_Nueva()
        Dim vLlave = Token()
        ' Warehouse 1 starts with 10 units of P1.
        Articulo(vLlave, vEmp, "P1", 10)
        Pedido_Aplicado(vLlave, vEmp)
        Pedido_Aplicado(vLlave, vEmp)
        ' Two applied orders of 2 units each leave 4 committed.
        Assert.Equal(4.0, New WCFCatalogoAux().AXB_ListKey(vLlave, vEmp, 1, 1, "P1").Comprometido)
        ' Marks order 1 as not dispatched, which frees its 2 units: 4 − 2 = 2.
        Assert.Equal("", New WCFInventario().Pedido_NoDespachar(vLlave, vEmp, 1, 1, 1))
        Assert.Equal("NO", Escalar("Select Desp_Estado From Inv_Despacho_Encabezado Where Emp_Id = @p0 And Pedido_Id = 1", vEmp))
        Assert.Equal(2.0, New WCFCatalogoAux().AXB_ListKey(vLlave, vEmp, 1, 1, "P1").Comprometido)
        ' Reactivating order 1, sub-order 1, commits its 2 units again, bringing the total back to
        ' 4.
        Assert.Equal("", New WCFInventarioAux().Despacho_Activar(vLlave, vEmp, 1, 1, 1, 1, 1))
        Assert.Equal(4.0, New WCFCatalogoAux().AXB_ListKey(vLlave, vEmp, 1, 1, "P1").Comprometido)
        ' Success here shows as MSG_Error Nothing, not an empty string. Applying releases the
        ' order's 2 units, leaving 2.
        Assert.Null(New WCFInventarioAux().Despacho_Aplicar(vLlave, vEmp, 1, 1, 1, 1, 1, 0).MSG_Error)
        Assert.Equal(2.0, New WCFCatalogoAux().AXB_ListKey(vLlave, vEmp, 1, 1, "P1").Comprometido)

        ' The picking list of order 2 comes back with a first table named "Picking".
        Assert.Equal("Picking", New WCFInventario().Pedido_Despacho_PickingList(vLlave, vEmp, 1, 2, False, 1).Tables(0).TableName)
        Dim vTiempo As New TRegDespachoTiempo With {.Emp_Id = vEmp, .CEDI_Id = 1, .Suc_Id = 1, .Pedido_Id = 2, .SubPedido_Id = 1,
            .Estado = "IN", .Usuario = "admin", .Password = "Welvavex1"}
        ' Estado IN starts preparation of order 2, and the header's Desp_Estado_Despacho must
        ' become IN.
        Assert.Equal("", New WCFInventarioAux().Inv_Despacho_Tiempo_Insert(vLlave, vTiempo))
        Assert.Equal("IN", Escalar("Select Desp_Estado_Despacho From Inv_Despacho_Encabezado Where Emp_Id = @p0 And Pedido_Id = 2", vEmp))
    End Sub
    ' A foreign order of branch 1's warehouse 1 to supplier 3, created today in the state given, with one line of the article.
    Private Shared Sub Orden_Exterior(pEmp As Integer, pOrden As Integer, pEstado As String, pArticulo As String, pCantidad As Double)
        ' The supplier is numbered the same as the order (both bound to @p1).
        Escalar("Insert Into Proveedor (Emp_Id, Prov_Id, Prov_Nombre, Proveedor_Activo) Values (@p0, @p1, 'Importadora', 1)", pEmp, pOrden)
        ' The creation time is Now, so a date range ending today includes it. Net cost is 100.
        Escalar("Insert Into Orden_Exterior_Encabezado (Emp_Id, Suc_Id, Orden_Id, Bodega_Id, Prov_Id, Orden_Estado, Orden_Fecha_Crea, Orden_Costo_Neto) Values (@p0, 1, @p1, 1, @p1, @p2, @p3, 100)",
                pEmp, pOrden, pEstado, Now)
        ' A single line, Detalle_Id 1, with nothing received yet.
        Escalar("Insert Into Orden_Exterior_Detalle (Emp_Id, Suc_Id, Orden_Id, Detalle_Id, Articulo_Id, Detalle_Cantidad, Detalle_Recibido) Values (@p0, 1, @p1, 1, @p2, @p3, 0)",
                pEmp, pOrden, pArticulo, pCantidad)
    End Sub

    ' Foreign orders: the orders created between two dates are listed.
    <Fact>
    Public Sub OrdenExterior_ListadaPorFechas()
        Dim vEmp = Empresa_Nueva()
        Dim vLlave = Token()
        ' Warehouse 1 is inserted directly before the order that refers to it.
        Escalar("Insert Into Bodega (Emp_Id, Suc_Id, Bodega_Id, Bodega_Nombre) Values (@p0, 1, 1, 'Central')", vEmp)
        Orden_Exterior(vEmp, 5, "GU", "E1", 1)
        ' The range runs from yesterday to today and covers the order created just now. The only
        ' listed Id must be 5.
        Dim vLista = New WCFInventario().Orden_Exterior_ListXFechas(vLlave, vEmp, 1, "TO", Today.AddDays(-1), Today)
        Assert.Equal(5, CInt(Assert.Single(vLista.Tables(0).Rows.Cast(Of Data.DataRow))("Id")))
    End Sub

    ' Costing scan: the line of a foreign order is read with its article's tariff code as stored, leading zero and dots kept.
    <Fact>
    Public Sub CalculoScaneo_LeeLaPartidaArancelariaTalCual()
        Dim vEmp = Empresa_Nueva()
        ' The tariff code is stored as text with a leading zero and dots, and must be read back
        ' unchanged.
        Escalar("Insert Into Articulo_Info (Emp_Id, Articulo_Id, Articulo_Nombre, Nauca_Id, Articulo_Cubicaje_Empaque, Articulo_Decimales) Values (@p0, 'E1', 'Queso', '0406.10.00', 0, 0)", vEmp)
        Orden_Exterior(vEmp, 5, "AP", "E1", 10)
        ' Fills the line's remaining columns: in transit, applied, dated today, zero amounts and
        ' exchange rate 1.
        Escalar("Update Orden_Exterior_Detalle Set Detalle_Transito = 1, Detalle_Fecha = @p1, Detalle_Bulto = 0, Detalle_Cancelado = 0, Detalle_Desalmacenado = 0, " &
                "Detalle_Sugerido = 0, Detalle_Bonifica = 0, Detalle_Factor_Unitario = 1, Detalle_Costo_Bruto = 0, Detalle_Porc_Descuento = 0, Detalle_Descuento = 0, " &
                "Detalle_Porc_ProntoPago = 0, Detalle_ProntoPago = 0, Detalle_Costo_Neto = 0, Detalle_Porc_Impuesto = 0, Detalle_Impuesto = 0, Detalle_SubTotal_Bruto = 0, " &
                "Detalle_SubTotal_Neto = 0, Detalle_Total = 0, Detalle_Estado = 'AP', Detalle_Costo_Neto_Dolar = 0, Detalle_Tipo_Cambio = 1, Detalle_Pedido_Esp = 0, " &
                "Detalle_Cantidad_Fiscal = 0 Where Emp_Id = @p0", vEmp, Today)
        ' Arguments are company, branch 1, article E1 and order 5.
        Dim vLinea = New WCFInventario().Calculo_Scaneo(Token(), vEmp, 1, "E1", 5)
        Assert.NotNull(vLinea)
        Assert.Equal("0406.10.00", vLinea.Nauca_Id)
    End Sub

    ' Foreign receipts: a receipt of an applied order, saved through the site with the order's costing, is applied:
    ' the warehouse's stock and the branch's cost take its 4 units at the costing's 20, the order counts them received
    ' and its transit goes down by them.
    <Fact>
    Public Sub BoletaExterior_AplicadaMueveExistenciaCostoYTransito()
        Dim vEmp = Empresa_Nueva()
        Dim vLlave = Token()
        Articulo(vLlave, vEmp, "E1", 0)
        Orden_Exterior(vEmp, 5, "AP", "E1", 10)
        ' Ten units of E1 are in transit for EXT document 5.
        Escalar("Insert Into Inv_Cola_Transito (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, Cola_Fecha, Cola_Cantidad, Documento_Tipo, Documento_Id, Cola_Tipo) Values (@p0, 1, 1, 'E1', @p1, 10, 'EXT', 5, 'E')", vEmp, Now)
        ' Applied costing 7 for order 5, with a unit cost of 20 for E1.
        Escalar("Insert Into Calculo_Encabezado (Emp_Id, Suc_Id, Calculo_Id, Orden_Id, Calculo_Estado) Values (@p0, 1, 7, 5, 'AP')", vEmp)
        Escalar("Insert Into Calculo_Detalle (Emp_Id, Suc_Id, Calculo_Id, Detalle_Id, Articulo_Id, Orden_Id, Detalle_Costo_Unitario) Values (@p0, 1, 7, 1, 'E1', 5, 20)", vEmp)

        Dim vBoleta As New Data.DataSet
        ' Boleta_Id 0 asks for a new number, and Calculo_Id 7 links the costing. The totals are 80
        ' = 4 × 20.
        Dim vValores As New Dictionary(Of String, Object) From {
            {"Emp_Id", vEmp}, {"Suc_Id", 1}, {"Bodega_Id", 1}, {"Boleta_Id", 0}, {"Calculo_Id", 7}, {"Usuario_Id", 1}, {"Usuario_Autoriza", 1}, {"Prov_Id", 5},
            {"Boleta_Subtotal", 80.0}, {"Boleta_Descuento", 0.0}, {"Boleta_Impuesto", 0.0}, {"Boleta_Total", 80.0}, {"Boleta_Estado", "GU"},
            {"Boleta_Fecha_Aplica", Today}, {"Boleta_Usuario_Aplica", 1}, {"Boleta_Fecha_Anula", Today}, {"Boleta_Usuario_Anula", 0}, {"Boleta_Subtotal_Dolar", 0.0}}
        Dim vDetalle As New Dictionary(Of String, Object) From {{"Articulo_Id", "E1"}, {"Detalle_Fecha", Today}, {"Detalle_Transito", True}}
        For Each vColumna In {"Detalle_Bulto", "Detalle_Cantidad", "Detalle_Cantidad_Calculo", "Detalle_Bonificacion", "Detalle_Costo_Bruto", "Detalle_Porc_Descuento",
                              "Detalle_Descuento", "Detalle_Costo_Neto", "Detalle_Porc_Impuesto", "Detalle_Impuesto", "Detalle_SubTotal_Bruto", "Detalle_SubTotal_Neto",
                              "Detalle_Total", "Detalle_Costo_Promedio_Inv", "Detalle_Ultimo_Costo_Inv", "Detalle_Costo_Neto_Dolar", "Detalle_Ultimo_Costo_Inv_Dolar",
                              "Detalle_Tipo_Cambio", "Detalle_Factor_Unidades", "Detalle_Pedido_Esp"}
            ' Detalle_Cantidad is 4, Detalle_Tipo_Cambio and Detalle_Factor_Unidades are 1, and
            ' every other listed column is 0.
            vDetalle.Add(vColumna, If(vColumna = "Detalle_Cantidad", 4.0, If(vColumna = "Detalle_Tipo_Cambio" OrElse vColumna = "Detalle_Factor_Unidades", 1.0, 0.0)))
        Next
        For Each vTabla In {vValores, vDetalle}
            Dim vDatos As New Data.DataTable(If(vTabla Is vValores, "Encabezado", "Detalle"))
            For Each vValor In vTabla
                ' Each column's type is the runtime type of its value: Integer, Double, String,
                ' Date or Boolean. Columns and Values.ToArray enumerate the same unchanged
                ' dictionary, so the values line up with the columns.
                vDatos.Columns.Add(vValor.Key, vValor.Value.GetType())
            Next
            vDatos.Rows.Add(vTabla.Values.ToArray())
            vBoleta.Tables.Add(vDatos)
        Next
        ' DataMatrix is added empty.
        vBoleta.Tables.Add("DataMatrix")
        Dim vServicio As New WCFInventario()
        Dim vRespuesta = vServicio.Boleta_Exterior_Insert(vLlave, vBoleta)
        Assert.StartsWith("ID:", vRespuesta)
        ' The new receipt number is written back before applying, since the apply call receives
        ' the same set.
        vBoleta.Tables("Encabezado").Rows(0)("Boleta_Id") = CInt(vRespuesta.Substring(3))
        Assert.Equal("", vServicio.Boleta_Exterior_Aplicar(vLlave, vBoleta, False, False))

        ' Stock goes from 0 to 4, the branch cost becomes the costing's 20, the order line counts
        ' 4 received, and transit drops from 10 to 6.
        Assert.Equal(4.0, New WCFCatalogoAux().AXB_ListKey(vLlave, vEmp, 1, 1, "E1").Existencia)
        Assert.Equal(20.0, CDbl(Escalar("Select AxS_Costo_Actual From Articulo_x_Sucursal Where Emp_Id = @p0 And Suc_Id = 1 And Articulo_Id = 'E1'", vEmp)))
        Assert.Equal(4.0, CDbl(Escalar("Select Detalle_Recibido From Orden_Exterior_Detalle Where Emp_Id = @p0 And Orden_Id = 5", vEmp)))
        Assert.Equal(6.0, CDbl(Escalar("Select Sum(Cola_Cantidad) From Inv_Cola_Transito Where Emp_Id = @p0 And Documento_Id = 5", vEmp)))
    End Sub
End Class
