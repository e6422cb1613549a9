' Runs inventory reports against SQL Server and checks what they return. Each test first seeds
' rows through TInsert, then builds a report from a TParamRep, calls Generar and reads the rows of
' one named table in Datos. NuevoId gives each test a fresh branch or document key, so rows that
' earlier runs left in the same database fall outside the test's filters. Insertar and
' InsertarSiFalta both build their statement through Insercion, which opens a new connection for
' every row. Insertar fails the test when the database rejects a row, while InsertarSiFalta
' ignores the outcome. The connection string comes from the RegistroOperacion class fixture.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Reportes
Imports Xunit

''' <summary>
''' Inventory reports: companies 28700-28799, a branch of its own per test and run.
''' </summary>
Public Class ReportesInventarioTests
    Implements IClassFixture(Of RegistroOperacion)

    ''' <summary>
    ''' Last id handed out, shared by every test in this class; NuevoId only ever raises it within
    ''' the process.
    ''' </summary>
    Private Shared _Ultimo As Integer
    Private Shared Function NuevoId() As Integer
        ' Ticks \ 10000 is the clock in milliseconds, and Mod 1000000000 keeps it small enough for
        ' CInt. Math.Max with _Ultimo + 1 makes two calls in the same millisecond differ: a clock
        ' value of 500 seen twice yields 500, then 501.
        _Ultimo = Math.Max(_Ultimo + 1, CInt((DateTime.Now.Ticks \ 10000) Mod 1000000000))
        Return _Ultimo
    End Function

    ''' <summary>
    ''' Inserts one row and fails the test, showing MSG_Error, when Execute returns False.
    ''' </summary>
    Private Shared Sub Insertar(pTabla As String, ParamArray pValores() As Object)
        Dim vInsert = Insercion(pTabla, pValores)
        Assert.True(vInsert.Execute(), vInsert.MSG_Error)
    End Sub

    ' A row of a fixed key, which an earlier run on the same database may have left.
    Private Shared Sub InsertarSiFalta(pTabla As String, ParamArray pValores() As Object)
        ' Unlike Insertar, the result of Execute is not asserted.
        Insercion(pTabla, pValores).Execute()
    End Sub

    ''' <summary>
    ''' Builds an insert without running it. Even indexes of pValores are column names and the
    ''' following odd index is that column's value, so ("Emp_Id", 28701) sets Emp_Id to 28701. An
    ''' odd count of values makes pValores(i + 1) run past the end of the array.
    ''' </summary>
    Private Shared Function Insercion(pTabla As String, pValores() As Object) As TInsert
        ' Every insert gets its own TTransaction over the connection string held by
        ' RegistroOperacion.
        Dim vInsert As New TInsert(New TTransaction(New Acceso_MSSQLServer(RegistroOperacion.Cadena, TipoBaseDatos.MSSQL)).Conexion)
        vInsert.Table = pTabla
        For i = 0 To pValores.Length - 1 Step 2
            vInsert.Into(CStr(pValores(i)), New TValue(pValores(i + 1)))
        Next
        Return vInsert
    End Function

    ''' <summary>
    ''' Asserts that Generar succeeded, so a failing report shows its Msg_error, then returns the
    ''' rows of the named table. The table must exist: DataTableCollection gives Nothing for an
    ''' unknown name, and .Rows would then throw.
    ''' </summary>
    Private Shared Function Filas(pReporte As TReporteBase, pTabla As String) As List(Of DataRow)
        Assert.True(pReporte.Generar(), pReporte.Msg_error)
        Return pReporte.Datos.Tables(pTabla).Rows.Cast(Of DataRow).ToList()
    End Function

    <Fact>
    Public Sub Movimientos_y_ajustes_del_primer_dia_del_rango_aparecen()
        Dim vSuc = NuevoId()
        Dim vDia = New Date(2029, 9, 3)
        ' The fresh id serves as both the branch and the movement type key.
        Insertar("Tipo_Mov_Inventario", "Emp_Id", 28701, "Tipo_Id", vSuc, "Tipo_Nombre", "Salida " & vSuc)
        ' The movement at 8 h and the adjustment at 9 h both fall on the range's only day.
        Insertar("Mov_Inventario_Encabezado", "Emp_Id", 28701, "Suc_Id", vSuc, "Bodega_Id", 1, "Mov_Id", 1, "Tipo_Id", vSuc,
            "Mov_Tipo_Ajuste", 0, "Mov_Estado", "AP", "Mov_Fecha", vDia.AddHours(8), "Usuario_Id", 1)
        Insertar("Ajuste_Produccion_Encabezado", "Emp_Id", 28701, "Suc_Id", vSuc, "Bodega_Id", 1, "Ajuste_Id", 1,
            "Ajuste_Fecha", vDia.AddHours(9), "Usuario_Id", 1)

        ' Fecha_Inicio and Fecha_Fin are the same midnight, yet both rows stamped later that day
        ' are expected back.
        Dim vFilas = Filas(New TRepInv_Movimientos(New TParamRep With {.Empresa = 28701, .Sucursales = CStr(vSuc), .Bodegas = "1",
            .Fecha_Inicio = vDia, .Fecha_Fin = vDia}), "Movimientos_Detalle")
        ' The types are sorted before comparing, so the check does not depend on the report's row
        ' order.
        Assert.Equal({"Ajuste", "Movimiento"}, vFilas.Select(Function(f) CStr(f("Tipo"))).OrderBy(Function(t) t).ToArray())
    End Sub

    <Fact>
    Public Sub Saldos_con_precio_de_todos_los_articulos_cuentan_la_existencia_una_vez_con_dos_impuestos()
        Dim vSuc = NuevoId()
        Dim vArt = "P" & vSuc
        Insertar("Sucursal", "Emp_Id", 28702, "Suc_Id", vSuc, "Suc_Nombre", "Sucursal " & vSuc)
        Insertar("Bodega", "Emp_Id", 28702, "Suc_Id", vSuc, "Bodega_Id", 1, "Bodega_Nombre", "Principal")
        Insertar("Articulo", "Emp_Id", 28702, "Articulo_Id", vArt, "Articulo_Nombre", "Pintura")
        ' Price 200 at the branch and stock 4 in warehouse 1 are the inputs for the expected
        ' figures.
        Insertar("Articulo_x_Sucursal", "Emp_Id", 28702, "Suc_Id", vSuc, "Articulo_Id", vArt, "AxS_Precio1", 200)
        Insertar("Articulo_X_Bodega", "Emp_Id", 28702, "Suc_Id", vSuc, "Bodega_Id", 1, "Articulo_Id", vArt, "AxB_Existencia", 4)
        ' Two taxes of 13 and 2 percent, both applying to sales at this branch, each with its own
        ' article and branch rows.
        For Each vImp In {({1, 13}), ({2, 2})}
            Insertar("Impuesto_Articulo", "Emp_Id", 28702, "Articulo_Id", vArt, "Impuesto_Id", vImp(0))
            Insertar("Impuesto_Sucursal", "Emp_Id", 28702, "Suc_Id", vSuc, "Impuesto_Id", vImp(0), "Impuesto_Aplica_Venta", True,
                "Impuesto_Porcentaje", vImp(1))
        Next

        Dim vFila = Assert.Single(Filas(New TRepInv_SaldosConPrecio(New TParamRep With {.Empresa = 28702, .Sucursales = CStr(vSuc),
            .Bodegas = "1", .TodosArticulos = True, .Cantidad_Existencia = 1}), "SaldoConPrecio"))
        ' Stock stays 4, not the 8 it would show if counted once per tax row, and Impuesto_Monto
        ' 30 equals 200 × (13 + 2) / 100.
        Assert.Equal(4.0, CDbl(vFila("AxB_Existencia")))
        Assert.Equal(30.0, CDbl(vFila("Impuesto_Monto")))
    End Sub

    <Fact>
    Public Sub Pedido_detalle_de_un_solo_dia_lista_los_pedidos_de_ese_dia()
        Dim vSuc = NuevoId()
        Dim vDia = New Date(2029, 9, 4)
        Dim vArt = "D" & vSuc
        Insertar("Sucursal", "Emp_Id", 28703, "Suc_Id", vSuc, "Suc_Nombre", "Sucursal " & vSuc)
        Insertar("Bodega", "Emp_Id", 28703, "Suc_Id", vSuc, "Bodega_Id", 1, "Bodega_Nombre", "Principal")
        Insertar("Articulo_Info", "Emp_Id", 28703, "Articulo_Id", vArt, "Articulo_Nombre", "Cemento", "Articulo_Codigo_Principal", vArt)
        ' The order is created at 10 h in state GU, which is also the report's Estado.
        Insertar("Pedido_Encabezado", "Emp_Id", 28703, "Suc_Id", vSuc, "Pedido_Id", 1, "CEDI_Id", vSuc, "Bodega_Cedi", 1,
            "Pedido_Estado", "GU", "Pedido_Fecha_Crea", vDia.AddHours(10))
        Insertar("Pedido_Detalle", "Emp_Id", 28703, "Suc_Id", vSuc, "Pedido_Id", 1, "Detalle_Id", 1, "Articulo_Id", vArt,
            "Detalle_Cantidad", 6, "Detalle_Costo_Neto", 2)

        Dim vFila = Assert.Single(Filas(New TRepInv_PedidoDetalle(New TParamRep With {.Empresa = 28703, .Sucursales = CStr(vSuc),
            .Estado = "GU", .TodosArticulos = True, .Fecha_Inicio = vDia, .Fecha_Fin = vDia}), "PedidoDetalle"))
        ' Detalle_Total 12 is 6 units × net cost 2.
        Assert.Equal(12.0, CDbl(vFila("Detalle_Total")))
    End Sub

    <Fact>
    Public Sub Comprometidos_cuentan_una_vez_el_pedido_de_varios_subpedidos()
        Dim vCedi = NuevoId()
        ' vCedi serves as the CEDI, the order id and the report's branch; vOrigen is the ordering
        ' branch.
        Dim vOrigen = NuevoId()
        Dim vArt = "C" & vCedi
        Insertar("Sucursal", "Emp_Id", 28704, "Suc_Id", vOrigen, "Suc_Nombre", "Sucursal " & vOrigen)
        Insertar("Pedido_Encabezado", "Emp_Id", 28704, "Suc_Id", vOrigen, "Pedido_Id", vCedi, "CEDI_Id", vCedi, "Bodega_Cedi", 1,
            "Pedido_Estado", "AP", "Pedido_Fecha_Crea", New Date(2029, 9, 5), "Pedido_Fecha_Aplica", New Date(2029, 9, 5))
        ' A single detail line of 5 units, marked as committed.
        Insertar("Pedido_Detalle", "Emp_Id", 28704, "Suc_Id", vOrigen, "Pedido_Id", vCedi, "Detalle_Id", 1, "Articulo_Id", vArt,
            "Detalle_Cantidad", 5, "Detalle_Comprometido", 1)
        ' Two dispatch sub-orders of the same order. The expected 5 rather than 10 shows the order
        ' is counted once despite them.
        For Each vSub In {1, 2}
            Insertar("Inv_Despacho_Encabezado", "Emp_Id", 28704, "CEDI_Id", vCedi, "Suc_Id", vOrigen, "Pedido_Id", vCedi, "SubPedido_Id", vSub)
        Next

        ' Sucursales takes the CEDI, not the ordering branch.
        Dim vFila = Assert.Single(Filas(New TRepInv_ArticulosConComprometido(New TParamRep With {.Empresa = 28704, .Sucursales = CStr(vCedi),
            .Bodegas = "1", .Articulos = ""}), "ArticulosConComprometido"))
        Assert.Equal(5.0, CDbl(vFila("Comprometidos")))
    End Sub

    <Fact>
    Public Sub Boletas_resumidas_de_dos_bodegas_con_el_mismo_numero_no_se_cruzan()
        Dim vSuc = NuevoId()
        Dim vArt = "B" & vSuc
        Dim vDia = New Date(2029, 9, 6)
        Insertar("Sucursal", "Emp_Id", 28705, "Suc_Id", vSuc, "Suc_Nombre", "Sucursal " & vSuc)
        Insertar("Proveedor", "Emp_Id", 28705, "Prov_Id", vSuc, "Prov_Nombre", "Proveedor " & vSuc)
        Insertar("Articulo_Info", "Emp_Id", 28705, "Articulo_Id", vArt, "Articulo_Nombre", "Varilla")
        ' Both warehouses use Boleta_Id 1 and Detalle_Id 1 and differ only in Bodega_Id, holding
        ' 10 and 20 units.
        For Each vBodega In {1, 2}
            Insertar("Boleta_Local_Encabezado", "Emp_Id", 28705, "Suc_Id", vSuc, "Bodega_Id", vBodega, "Boleta_Id", 1, "Prov_Id", vSuc,
                "Boleta_Fecha", vDia.AddHours(9), "Boleta_Estado", "AP")
            Insertar("Boleta_Local_Detalle", "Emp_Id", 28705, "Suc_Id", vSuc, "Bodega_Id", vBodega, "Boleta_Id", 1, "Detalle_Id", 1,
                "Articulo_Id", vArt, "Detalle_Cantidad_Entrada", vBodega * 10, "Detalle_Cantidad_Facturada", vBodega * 10)
        Next

        Dim vParam As New TParamRep With {.Empresa = 28705, .Sucursales = CStr(vSuc), .Estado = "AP", .Detallado = False,
            .TodosArticulos = True, .Fecha_Inicio = vDia, .Fecha_Fin = vDia}
        ' Both report variants are checked against the same summary table and column.
        For Each vReporte As TReporteBase In {New TRepInv_BoletaLocalCantEntrada(vParam), New TRepInv_BoletaLocalCantFactura(vParam)}
            Dim vFilas = Filas(vReporte, "BoletaLocalResumen")
            ' Pairing each warehouse with its quantity, "1 10" and "2 20", shows that one
            ' warehouse's receipt does not pick up the other's lines.
            Assert.Equal({"1 10", "2 20"}, vFilas.Select(Function(f) CInt(f("Bodega_Id")) & " " & CDbl(f("Detalle_Cantidad_Facturada"))).OrderBy(Function(t) t).ToArray())
        Next
    End Sub

    <Fact>
    Public Sub Variacion_de_costos_llega_al_fin_del_ultimo_dia_y_no_al_siguiente()
        Dim vSuc = NuevoId()
        Dim vArt = "V" & vSuc
        Dim vDia = New Date(2029, 9, 7)
        Insertar("Sucursal", "Emp_Id", 28706, "Suc_Id", vSuc, "Suc_Nombre", "Sucursal " & vSuc)
        Insertar("Articulo_Info", "Emp_Id", 28706, "Articulo_Id", vArt, "Articulo_Nombre", "Arena")
        ' One cost change at 18 h on the range's day and one at the following midnight, both 20
        ' percent, above the 5 percent asked for.
        For Each vMarca In {vDia.AddHours(18), vDia.AddDays(1)}
            Insertar("Inv_Bitacora_Ent_Cambio_Costo", "Emp_Id", 28706, "Suc_Id", vSuc, "Articulo_Id", vArt, "Bit_Fecha", vMarca,
                "Bit_Costo_Actual", 10, "Bit_Nuevo_Costo", 12, "Bit_Porc_Variacion", 20)
        Next

        Dim vFila = Assert.Single(Filas(New TRep_Inv_VariacionCostos(New TParamRep With {.Empresa = 28706, .Sucursales = CStr(vSuc),
            .Costo_x_Sucursal = True, .Porcentaje_Variacion = 5, .Fecha_Inicio = vDia, .Fecha_Fin = vDia}), "Variacion"))
        ' Only the 18 h row comes back, so the range reaches the end of its last day but not the
        ' next midnight.
        Assert.Equal(vDia, CDate(vFila("Fecha")).Date)
    End Sub

    <Fact>
    Public Sub Series_del_ultimo_dia_salen_una_vez_aunque_otra_empresa_tenga_la_misma_sucursal()
        ' Serial tables key branches as smallint: branch 1 of two companies, on a day of this run's own.
        Dim vId = NuevoId()
        ' Mod 2000000 keeps the number of added days small enough that the date stays within
        ' DateTime's range from that start.
        Dim vDia = New Date(2100, 1, 1).AddDays(vId Mod 2000000)
        ' Both companies get branch 1, inserted with InsertarSiFalta because these keys repeat on
        ' every run.
        For Each vEmpresa In {28708, 28709}
            InsertarSiFalta("Sucursal", "Emp_Id", vEmpresa, "Suc_Id", 1, "Suc_Nombre", "Sucursal " & vEmpresa)
        Next
        Insertar("Articulo_Info", "Emp_Id", 28708, "Articulo_Id", "S" & vId, "Articulo_Nombre", "Taladro")
        Insertar("Factura_Encabezado", "Emp_Id", 28708, "TipoDoc_Id", 1, "Suc_Id", 1, "Caja_Id", 1, "Factura_Id", vId, "Factura_Fecha", vDia.AddHours(10))
        ' The serial hangs off company 28708's invoice vId at branch 1, caja 1.
        Insertar("Factura_Detalle_Serie", "Emp_Id", 28708, "TipoDoc_Id", 1, "Suc_Id", 1, "Caja_Id", 1, "Factura_Id", vId, "Detalle_Id", 1,
            "Articulo_Id", "S" & vId, "Detalle_Serie", "X" & vId, "Detalle_Fecha", vDia.AddHours(10), "Detalle_Devuelto", False)

        Dim vFila = Assert.Single(Filas(New TRepFact_Series(New TParamRep With {.Empresa = 28708, .Sucursales = "1",
            .Fecha_Inicio = vDia, .Fecha_Fin = vDia}), "Fact_Series"))
        ' A single row carrying company 28708's branch name shows that the other company's branch
        ' 1 neither duplicates the row nor lends it its name.
        Assert.Equal("Sucursal 28708", CStr(vFila("suc_nombre")))
    End Sub
End Class
