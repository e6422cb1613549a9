' Checks sales reports, each test owning one company. Empresa wipes that company from the named
' tables plus Sucursal and Empresa, then recreates it with branches 1 and 2. This lets fixed keys
' be reused on every run, so it must be called before the test inserts its rows. Insertar seeds
' rows from name/value pairs on a fresh connection. Filas runs Generar and returns a named table's
' rows, or none when the table is absent. Several tests place a row at the following midnight to
' check that the range stops before it.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Reportes
Imports Xunit

''' <summary>
''' Sales reports: companies 28600 to 28699, whose rows each case clears first.
''' </summary>
Public Class ReportesVentasTests
    Implements IClassFixture(Of RegistroOperacion)

    ''' <summary>
    ''' The day that the dated tests build their rows and ranges on.
    ''' </summary>
    Private Shared ReadOnly _Dia As New Date(2029, 9, 10)

    ''' <summary>
    ''' Each call opens a fresh TTransaction over the fixture's connection string.
    ''' </summary>
    Private Shared Function Conexion() As Acceso_Generico
        Return New TTransaction(New Acceso_MSSQLServer(RegistroOperacion.Cadena, TipoBaseDatos.MSSQL)).Conexion
    End Function

    ''' <summary>
    ''' Inserts one row from alternating column names and values, failing the test with MSG_Error
    ''' when Execute returns False.
    ''' </summary>
    Private Shared Sub Insertar(pTabla As String, ParamArray pValores() As Object)
        Dim vInsert As New TInsert(Conexion())
        vInsert.Table = pTabla
        For i = 0 To pValores.Length - 1 Step 2
            vInsert.Into(CStr(pValores(i)), New TValue(pValores(i + 1)))
        Next
        Assert.True(vInsert.Execute(), vInsert.MSG_Error)
    End Sub

    ' Clears the company's rows of each table and gives it branches 1 and 2.
    Private Shared Sub Empresa(pEmpresa As Integer, ParamArray pTablas() As String)
        ' Concat puts Sucursal and Empresa after the caller's tables, so they are deleted last;
        ' callers list child tables before their parents.
        For Each vTabla In pTablas.Concat({"Sucursal", "Empresa"})
            Dim vDelete As New TDelete(Conexion())
            vDelete.Table = vTabla
            vDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
            ' The result of Execute is not checked.
            vDelete.Execute()
        Next
        ' The company and its two branches are recreated only after every delete has run.
        Insertar("Empresa", "Emp_Id", pEmpresa, "Emp_Nombre", "Empresa " & pEmpresa)
        For Each vSuc In {1, 2}
            Insertar("Sucursal", "Emp_Id", pEmpresa, "Suc_Id", vSuc, "Suc_Nombre", "Sucursal " & vSuc, "Zona_Id", 1)
        Next
    End Sub

    Private Shared Function Filas(pReporte As TReporteBase, pTabla As String) As List(Of DataRow)
        Assert.True(pReporte.Generar(), pReporte.Msg_error)
        ' When Datos has no table of that name, an empty list is returned instead of reading
        ' Nothing.
        If Not pReporte.Datos.Tables.Contains(pTabla) Then Return New List(Of DataRow)
        Return pReporte.Datos.Tables(pTabla).Rows.Cast(Of DataRow).ToList()
    End Function

    <Fact>
    Public Sub Cupones_no_redimidos_salen_sin_sucursal_de_redencion()
        Empresa(28600, "Factura_Detalle_Promocion_Patrocinador_Cupon")
        ' An active (AC) coupon of promotion 7, created at 9 h and never redeemed.
        Insertar("Factura_Detalle_Promocion_Patrocinador_Cupon", "Emp_Id", 28600, "TipoDoc_Id", 1, "Suc_Id", 1, "Caja_Id", 1, "Factura_Id", 1,
            "Detalle_Id", 1, "Promocion_Patrocinador_Cupon_Id", 7, "Promocion_Patrocinador_Cupon_Numero", 1, "Promocion_Patrocinador_Cupon_Estado", "AC",
            "Promocion_Patrocinador_Cupon_Monto", 5, "Usuario_Id_Creacion", 1, "Promocion_Patrocinador_Cupon_Fecha_Creacion", _Dia.AddHours(9))

        Dim vFila = Assert.Single(Filas(New TRepFact_PromocionCupones(New TParamRep With {.Empresa = 28600, .Sucursales = "1", .Promociones = "7",
            .Estado = "TO", .Fecha_Inicio = _Dia, .Fecha_Fin = _Dia}), "PromocionCupones"))
        Assert.Equal(0, CInt(vFila("Redimido")))
        ' CStr would throw on DBNull, so the redemption branch must come back as an empty string,
        ' not a null.
        Assert.Equal("", CStr(vFila("Suc_Nombre_Redencion")))
    End Sub

    <Fact>
    Public Sub Saldos_de_monedero_solo_de_la_empresa_y_hasta_el_ultimo_dia()
        Empresa(28601, "Monedero_Tarjetas_Mov_Histo", "Monedero_Tarjetas")
        ' 28602 is cleared too, as the other company whose movement must stay out.
        Empresa(28602, "Monedero_Tarjetas_Mov_Histo", "Monedero_Tarjetas")
        ' consecutivo runs from 28601001 to 28601003, one per movement.
        Dim vConsecutivo = 28601000
        ' Each tuple is company, card, time and amount: 10 at 10 h, 7 at the following midnight,
        ' and 4 for the other company at 11 h.
        For Each vMov In {(28601, "H6-28601", _Dia.AddHours(10), 10.0), (28601, "H6-28601", _Dia.AddDays(1), 7.0), (28602, "H6-28602", _Dia.AddHours(11), 4.0)}
            vConsecutivo += 1
            Insertar("Monedero_Tarjetas_Mov_Histo", "Emp_Id", vMov.Item1, "monederotarj_id", vMov.Item2, "mov_Fecha", vMov.Item3, "consecutivo", vConsecutivo,
                "mov_inicial", 0, "mov_origen", "FAC", "mov_acumula", vMov.Item4, "mov_cancela", 0, "mov_final", vMov.Item4)
        Next

        Dim vFila = Assert.Single(Filas(New TRepFact_SaldosMonedero(New TParamRep With {.Empresa = 28601, .TodosMonederos = "SI",
            .Fecha_Inicio = _Dia, .Fecha_Fin = _Dia}), "VentaXCategoria"))
        Assert.Equal("H6-28601", CStr(vFila("No.Tarjeta")))
        ' Only the 10 counts: the 7 at the following midnight and company 28602's 4 are both left
        ' out.
        Assert.Equal(10.0, CDbl(vFila("Monto Acumulado")))
    End Sub

    <Fact>
    Public Sub Articulos_mas_vendidos_cuentan_los_dias_del_rango_y_las_sucursales_elegidas()
        Empresa(28603, "Estadistica_Vta_Dia_Articulo", "Articulo")
        Insertar("Articulo", "Emp_Id", 28603, "Articulo_Id", "H6A", "Articulo_Nombre", "Cafe")
        ' Branch 1 sells 3 lines and branch 2 sells 6.
        For Each vSuc In {1, 2}
            Insertar("Estadistica_Vta_Dia_Articulo", "Emp_Id", 28603, "Suc_Id", vSuc, "Articulo_Id", "H6A", "Fecha_Id", _Dia, "Estadistica_Cantidad_Lineas", vSuc * 3)
        Next

        Dim vParam As New TParamRep With {.Empresa = 28603, .Sucursales = "1,2", .Top = 10, .Fecha_Inicio = _Dia, .Fecha_Fin = _Dia}
        ' The company total is 9, that is 3 + 6.
        Assert.Equal(9.0, CDbl(Assert.Single(Filas(New TRepFact_Venta_Top_Empresa(vParam), "Fact_Venta_Top_Empresa"))("Cantidad")))
        ' Per-branch rows must come out as 6, then 3, since Assert.Equal compares the sequences in
        ' order.
        Assert.Equal({6.0, 3.0}, Filas(New TRepFact_Venta_Top_Sucursal(vParam), "Fact_Venta_Top_Sucursal").Select(Function(f) CDbl(f("Cantidad"))))
    End Sub

    <Fact>
    Public Sub Ventas_en_dolares_con_un_dia_sin_tipo_de_cambio()
        Empresa(28604, "Estadistica_Vta_Dia_Sucursal")
        ' Day one has an exchange rate of 500 and day two a rate of 0.
        For Each vDia In {(_Dia, 500.0), (_Dia.AddDays(1), 0.0)}
            Insertar("Estadistica_Vta_Dia_Sucursal", "Emp_Id", 28604, "Suc_Id", 1, "Fecha_Id", vDia.Item1, "Estadistica_Precio_Gravado", 100000,
                "Estadistica_Precio_Exento", 50000, "Estadistica_Descuento", 10000, "Estadistica_Gasto", 5000, "Estadistica_Servicio", 2500,
                "Estadistica_Impuesto", 13000, "Estadistica_Clientes", 1, "Estadistica_Articulos", 1, "Estadistica_Tipo_Cambio", vDia.Item2)
        Next

        Dim vFilas = Filas(New TRepFact_VentasXSucursalResDiaDolar(New TParamRep With {.Empresa = 28604, .Sucursales = "1",
            .Fecha_Inicio = _Dia, .Fecha_Fin = _Dia.AddDays(1)}), "VentasXSucursalRes")
        ' On day one, gasto 5000 / 500 = 10 and servicio 2500 / 500 = 5. The day with rate 0 must
        ' yield 0, and Generar must still succeed.
        Assert.Equal({10.0, 0.0}, vFilas.Select(Function(f) CDbl(f("Estadistica_Gasto"))))
        Assert.Equal({5.0, 0.0}, vFilas.Select(Function(f) CDbl(f("Estadistica_Servicio"))))
    End Sub

    <Fact>
    Public Sub Articulos_en_vale_pendiente_son_los_que_faltan_por_entregar()
        Empresa(28605, "Factura_Detalle_Pendiente_Entrega", "Articulo")
        Insertar("Articulo", "Emp_Id", 28605, "Articulo_Id", "H6P", "Articulo_Nombre", "Silla")
        ' Each tuple is Detalle_Id, quantity and amount delivered: 5 with 2 delivered, and 1 with
        ' 1 delivered.
        For Each vLinea In {(1, 5, 2), (2, 1, 1)}
            Insertar("Factura_Detalle_Pendiente_Entrega", "Emp_Id", 28605, "TipoDoc_Id", 1, "Suc_Id", 1, "Caja_Id", 1, "Factura_Id", 1,
                "Detalle_Id", vLinea.Item1, "Articulo_Id", "H6P", "Detalle_Cantidad", vLinea.Item2, "Detalle_Entregado", vLinea.Item3)
        Next

        Dim vFila = Assert.Single(Filas(New TRepINV_ArticuloEnValePendiente(New TParamRep With {.Empresa = 28605, .Sucursales = "1"}),
            "ArticuloEnValePendiente"))
        ' 3 is (5 − 2) + (1 − 1); the fully delivered line adds nothing.
        Assert.Equal(3.0, CDbl(vFila("Pendiente")))
    End Sub

    <Fact>
    Public Sub Cupon_automatico_cuenta_una_vez_el_articulo_de_varias_lineas()
        Empresa(28606, "Factura_Detalle_Cupon", "Factura_Detalle", "Factura_Encabezado", "Articulo", "Casa")
        Insertar("Casa", "Emp_Id", 28606, "Casa_Id", 1, "Casa_Nombre", "Casa")
        Insertar("Factura_Encabezado", "Emp_Id", 28606, "TipoDoc_Id", 1, "Suc_Id", 1, "Caja_Id", 1, "Factura_Id", 1, "Usuario_Id", 1,
            "Factura_Fecha", _Dia.AddHours(9))
        ' Lines: 1 another article, 2 and 3 the coupon's; the coupon line is the document's first coupon.
        For Each vLinea In {(1, "H6Y"), (2, "H6X"), (3, "H6X")}
            If vLinea.Item1 < 3 Then Insertar("Articulo", "Emp_Id", 28606, "Articulo_Id", vLinea.Item2, "Articulo_Nombre", vLinea.Item2, "Casa_Id", 1)
            ' Each line's quantity equals its line number, at a unit price of 10.
            Insertar("Factura_Detalle", "Emp_Id", 28606, "TipoDoc_Id", 1, "Suc_Id", 1, "Caja_Id", 1, "Factura_Id", 1, "Detalle_Id", vLinea.Item1,
                "Articulo_Id", vLinea.Item2, "Detalle_Cantidad", vLinea.Item1, "Detalle_Precio_Unitario", 10)
        Next
        Insertar("Factura_Detalle_Cupon", "Emp_Id", 28606, "TipoDoc_Id", 1, "Suc_Id", 1, "Caja_Id", 1, "Factura_Id", 1, "Detalle_Id", 1,
            "Articulo_Id", "H6X", "Promocion_Cupon_Id", 1, "Promocion_Cupon_Tipo", 2, "Detalle_Cupon_Monto", 4)

        Dim vFila = Assert.Single(Filas(New TRepFact_VentasXArticuloCuponAutomatico(New TParamRep With {.Empresa = 28606, .Sucursales = "1",
            .Casas = "", .Cajeros = "", .Fecha_Inicio = _Dia, .Fecha_Fin = _Dia}), "Ventas"))
        Assert.Equal("H6X", CStr(vFila("Articulo_Id")))
        ' The coupon's 4 appears once, although H6X sits on two lines.
        Assert.Equal(4.0, CDbl(vFila("Promocion_Cupon_Monto")))
    End Sub

    <Fact>
    Public Sub Ventas_por_campos_personalizados_de_la_empresa_y_del_valor_elegido()
        Dim vArticulos = {("H6R", "ROJO"), ("H6V", "VERDE")}
        ' Both companies get the same two articles, tagged ROJO and VERDE in Articulo_Custom1.
        For Each vEmpresa In {28607, 28608}
            Empresa(vEmpresa, "Estadistica_Vta_Dia_Articulo", "Articulo_Info")
            For Each vArt In vArticulos
                Insertar("Articulo_Info", "Emp_Id", vEmpresa, "Articulo_Id", vArt.Item1, "Articulo_Nombre", vArt.Item1, "Articulo_Custom1", vArt.Item2)
                ' Precio_Gravado is vEmpresa − 28600, which is 7 for 28607 and 8 for 28608, so the
                ' total shows which company's rows were summed.
                Insertar("Estadistica_Vta_Dia_Articulo", "Emp_Id", vEmpresa, "Suc_Id", 1, "Articulo_Id", vArt.Item1, "Fecha_Id", _Dia,
                    "Estadistica_Precio_Gravado", vEmpresa - 28600, "Estadistica_Precio_Exento", 0, "Estadistica_Descuento", 0,
                    "Estadistica_Impuesto", 0, "Estadistica_Gasto", 0)
            Next
        Next

        ' CamposCustomPredefinidos pairs custom field 1 with the value ROJO that Articulo_Custom1
        ' holds.
        Dim vFila = Assert.Single(Filas(New TRepFact_VentasXCamposPersonalizados(New TParamRep With {.Empresa = 28607, .Sucursales = "1",
            .CamposCustomPredefinidos = "1|ROJO", .Fecha_Inicio = _Dia, .Fecha_Fin = _Dia}), "Ventas"))
        Assert.Equal("H6R", CStr(vFila("Nombre")))
        ' 7 is company 28607's H6R alone; company 28608's row would add 8, and H6V another 7.
        Assert.Equal(7.0, CDbl(vFila("Venta_Total")))
    End Sub

    <Fact>
    Public Sub Ventas_por_vendedor_y_cliente_de_las_sucursales_elegidas_desde_la_medianoche()
        Empresa(28609, "Factura_Detalle", "Factura_Encabezado", "Vendedor", "Tipo_Documento")
        Insertar("Vendedor", "Emp_Id", 28609, "Vendedor_Id", 1, "Vendedor_Nombre", "Ana")
        Insertar("Tipo_Documento", "Emp_Id", 28609, "Tipo_Id", 1, "Tipo_Nombre", "Factura")
        ' Branch 1's invoice is stamped exactly at midnight and branch 2's at 1 h, each for 2
        ' units × 10.
        For Each vSuc In {1, 2}
            Insertar("Factura_Encabezado", "Emp_Id", 28609, "TipoDoc_Id", 1, "Suc_Id", vSuc, "Caja_Id", 1, "Factura_Id", 1, "Vendedor_Id", 1,
                "Cliente_Id", 5, "Factura_Fecha", _Dia.AddHours(vSuc - 1))
            Insertar("Factura_Detalle", "Emp_Id", 28609, "TipoDoc_Id", 1, "Suc_Id", vSuc, "Caja_Id", 1, "Factura_Id", 1, "Detalle_Id", 1,
                "Articulo_Id", "H6C", "Detalle_Cantidad", 2, "Detalle_Precio_Unitario", 10)
        Next

        Dim vFilas = Filas(New TRepFact_VentasXVendedorClienteFact(New TParamRep With {.Empresa = 28609, .Sucursales = "1,2", .Vendedores = "1",
            .TodosClientes = True, .TodosArticulos = True, .Fecha_Inicio = _Dia, .Fecha_Fin = _Dia}), "Venta_Factura_Cliente")
        ' One row per branch, compared after sorting.
        Assert.Equal({"1-1-1", "2-1-1"}, vFilas.Select(Function(f) CStr(f("Factura"))).OrderBy(Function(x) x))
        ' Each row's 20 is 2 units × a unit price of 10.
        Assert.All(vFilas, Sub(f) Assert.Equal(20.0, CDbl(f("Venta_Bruta"))))
    End Sub

    <Fact>
    Public Sub Ventas_por_vendedor_dejan_fuera_la_medianoche_siguiente()
        Empresa(28610, "Factura_Encabezado", "Ticket_Encabezado", "Vendedor")
        Insertar("Vendedor", "Emp_Id", 28610, "Vendedor_Id", 1, "Vendedor_Nombre_Completo", "Ana")
        ' Invoice 1 at 10 h and invoice 2 at the following midnight, each for 100.
        For Each vFactura In {(1, _Dia.AddHours(10)), (2, _Dia.AddDays(1))}
            Insertar("Factura_Encabezado", "Emp_Id", 28610, "TipoDoc_Id", 1, "Suc_Id", 1, "Caja_Id", 1, "Factura_Id", vFactura.Item1, "Vendedor_Id", 1,
                "Factura_Fecha", vFactura.Item2, "Factura_Total", 100)
        Next

        Dim vFila = Assert.Single(Filas(New TRepFact_VentasXVendedor(New TParamRep With {.Empresa = 28610, .Sucursales = "1", .Vendedores = "1",
            .Fecha_Inicio = _Dia, .Fecha_Fin = _Dia}), "VentasxVendedor"))
        ' Only invoice 1's 100 counts.
        Assert.Equal(100.0, CDbl(vFila("Factura_Total")))
    End Sub
End Class
