' Runs xUnit tests for billing, merchandise, commission and customer reports against a SQL Server
' database, taking the connection string from the RegistroOperacion class fixture. Each test
' clears its company's rows from the tables it uses with Borrar, seeds new rows with Insertar,
' builds a report from a TParamRep of filters, then calls Generar and checks the rows in Datos.
' Both helpers use the project's query builders on a new connection per statement and assert
' success, so a failed seed stops the test at once.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Reportes
Imports Xunit

''' <summary>
''' Reports of sales, costs and closings. Each test has a company of its own (28500 on), whose rows it
''' deletes first, so a run again finds only its own data.
''' </summary>
Public Class ReportesFacturacionTests
    Implements IClassFixture(Of RegistroOperacion)

    Private Shared Function Conexion() As Acceso_Generico
        Return New TTransaction(New Acceso_MSSQLServer(RegistroOperacion.Cadena, TipoBaseDatos.MSSQL)).Conexion
    End Function

    ''' <summary>
    ''' Arguments come in name and value pairs: ("Suc_Id", 1, "Suc_Nombre", "Centro") adds two
    ''' columns. An odd count leaves a name without a value, and pValores(i + 1) then throws.
    ''' </summary>
    Private Shared Sub Insertar(pTabla As String, ParamArray pValores() As Object)
        Dim vInsert As New TInsert(Conexion())
        vInsert.Table = pTabla
        For i = 0 To pValores.Length - 1 Step 2
            vInsert.Into(CStr(pValores(i)), New TValue(pValores(i + 1)))
        Next
        Assert.True(vInsert.Execute(), vInsert.MSG_Error)
    End Sub

    ''' <summary>
    ''' Runs one delete per table, in the order given, removing every row whose Emp_Id is the
    ''' company.
    ''' </summary>
    Private Shared Sub Borrar(pEmpresa As Integer, ParamArray pTablas() As String)
        For Each vTabla In pTablas
            Dim vDelete As New TDelete(Conexion())
            vDelete.Table = vTabla
            vDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
            Assert.True(vDelete.Execute(), vDelete.MSG_Error)
        Next
    End Sub

    <Fact>
    Public Sub La_semana_1_de_un_anno_cuyo_4_de_enero_es_domingo_empieza_el_lunes_anterior()
        ' 4 January 2015 is a Sunday: ISO week 1 runs from Monday 29 December 2014 to that Sunday.
        Dim vFiltros As New TFiltros(Conexion())
        ' ListaFecha takes the week number first and the year second. Valida tells whether a range
        ' could be built.
        Dim vRango = vFiltros.ListaFecha(1, 2015)
        Assert.True(vRango.Valida, vFiltros.MSG_Error)
        Assert.Equal(New Date(2014, 12, 29), vRango.FechaInicio)
        Assert.Equal(New Date(2015, 1, 4), vRango.FechaFinal)
    End Sub

    ''' <summary>
    ''' Each branch gets one cash register with a closing in state OPEN. Asking for branches 1,2
    ''' must give one row per branch, in branch order.
    ''' </summary>
    <Fact>
    Public Sub Cierres_pendientes_de_una_lista_de_sucursales()
        Const Emp = 28501
        Borrar(Emp, "Sucursal", "Caja", "Caja_Cierre")
        For Each vSuc In {1, 2}
            Insertar("Sucursal", "Emp_Id", Emp, "Suc_Id", vSuc, "Suc_Nombre", "Sucursal " & vSuc)
            Insertar("Caja", "Emp_Id", Emp, "Suc_Id", vSuc, "Caja_Id", 1, "Caja_Nombre", "Caja 1")
            Insertar("Caja_Cierre", "Emp_id", Emp, "Suc_id", vSuc, "Caja_id", 1, "Cierre_id", 1, "Usuario_Id", 1,
                "Cierre_Estado", "OPEN", "Cierre_Fecha_Apertura", New Date(2029, 2, 1, 8, 0, 0))
        Next

        Dim vReporte As New TRepFact_CierresPendientes(New TParamRep With {.Empresa = Emp, .Sucursales = "1,2"})
        Assert.True(vReporte.Generar(), vReporte.Msg_error)
        Assert.Equal({1, 2}, vReporte.Datos.Tables(0).Rows.Cast(Of DataRow).Select(Function(f) CInt(f("Suc_Id"))).ToArray())
    End Sub

    ''' <summary>
    ''' For department 1 the expected net sale is 450, which equals both 100 exempt plus 350 taxed
    ''' and 500 price less 50 discount. Its factor is cost over net sale, 200 / 450 = 0.4444.
    ''' Department 2 has a price of 100 and a discount of 100, and its factor is expected to be
    ''' null.
    ''' </summary>
    <Fact>
    Public Sub Costo_de_ventas_da_el_costo_sobre_la_venta_y_la_venta_neta_exenta_mas_gravada()
        Const Emp = 28502
        Borrar(Emp, "Sucursal", "Departamento", "Estadistica_Vta_Dia_Depto")
        Insertar("Sucursal", "Emp_Id", Emp, "Suc_Id", 1, "Suc_Nombre", "Centro")
        For Each vDepto In {1, 2}
            Insertar("Departamento", "Emp_Id", Emp, "Depto_Id", vDepto, "Depto_Nombre", "Depto " & vDepto)
        Next
        ' Department 2 gave all its sales away: no net sale, so no factor, and the report still runs.
        For Each vFila In {({1, 500, 50, 200}), ({2, 100, 100, 50})}
            Insertar("Estadistica_Vta_Dia_Depto", "Emp_Id", Emp, "Suc_Id", 1, "Depto_Id", vFila(0), "Fecha_Id", New Date(2029, 2, 1),
                "Estadistica_Precio", vFila(1), "Estadistica_Descuento", vFila(2), "Estadistica_Costo", vFila(3),
                "Estadistica_Precio_Exento", 100, "Estadistica_Precio_Gravado", 350, "Estadistica_Impuesto", 60, "Estadistica_Gasto", 20)
        Next

        Dim vReporte As New TRepFact_CostoDeVentas(New TParamRep With {.Empresa = Emp, .Sucursales = "1", .Departamentos = "1,2",
            .Fecha_Inicio = New Date(2029, 2, 1), .Fecha_Fin = New Date(2029, 2, 1)})
        Assert.True(vReporte.Generar(), vReporte.Msg_error)
        Dim vFilas = vReporte.Datos.Tables("CostoDeVentas").Rows.Cast(Of DataRow).OrderBy(Function(f) CInt(f("Depto_Id"))).ToList()
        Assert.Equal(2, vFilas.Count)
        Assert.Equal(450.0, CDbl(vFilas(0)("Venta_Neta")))
        ' The last argument makes the comparison use four decimal places.
        Assert.Equal(0.4444, CDbl(vFilas(0)("Factor")), 4)
        Assert.True(IsDBNull(vFilas(1)("Factor")))
    End Sub

    ''' <summary>
    ''' A pending receipt with id 1 and a historical receipt with id 2, both in state AP on the same
    ''' day. The summary must return both, each carrying the supplier's name from Proveedor.
    ''' </summary>
    <Fact>
    Public Sub Entrada_de_mercaderia_resumida_une_boletas_pendientes_e_historicas()
        Const Emp = 28503
        Borrar(Emp, "Sucursal", "Bodega", "Proveedor", "Boleta_Local_Encabezado", "Boleta_Local_Encabezado_Hist")
        Insertar("Sucursal", "Emp_Id", Emp, "Suc_Id", 1, "Suc_Nombre", "Centro")
        Insertar("Bodega", "Emp_Id", Emp, "Suc_Id", 1, "Bodega_Id", 1, "Bodega_Nombre", "Principal")
        Insertar("Proveedor", "Emp_Id", Emp, "Prov_Id", 7, "Prov_Nombre", "Proveedor 7")
        For Each vTabla In {"Boleta_Local_Encabezado", "Boleta_Local_Encabezado_Hist"}
            Insertar(vTabla, "Emp_Id", Emp, "Suc_Id", 1, "Bodega_Id", 1, "Boleta_Id", If(vTabla.EndsWith("Hist"), 2, 1), "Prov_Id", 7,
                "Boleta_Fecha", New Date(2029, 2, 1, 10, 0, 0), "Boleta_Estado", "AP", "Boleta_Total", 100)
        Next

        Dim vReporte As New TRepEntradaMercaderia_Resumido(New TParamRep With {.Empresa = Emp, .Sucursales = "1", .Estado = "AP",
            .Fecha_Inicio = New Date(2029, 2, 1), .Fecha_Fin = New Date(2029, 2, 1)})
        Assert.True(vReporte.Generar(), vReporte.Msg_error)
        Dim vFilas = vReporte.Datos.Tables("BoletaLocalResumen").Rows.Cast(Of DataRow).ToList()
        ' The pending receipt is expected first and the historical one second.
        Assert.Equal({1, 2}, vFilas.Select(Function(f) CInt(f("Boleta_Id"))).ToArray())
        Assert.All(vFilas, Sub(f) Assert.Equal("Proveedor 7", CStr(f("Prov_Nombre"))))
    End Sub

    ''' <summary>
    ''' Commission rows fall at 9 hours on the first day, 18 hours on the second and 9 hours on the
    ''' third. With a range of the first two days, the 18-hour row must be included and the third
    ''' day's row left out, so the end date counts as a whole day.
    ''' </summary>
    <Fact>
    Public Sub Comision_por_vendedor_lista_del_primer_al_ultimo_dia_pedido()
        Const Emp = 28504
        Borrar(Emp, "Comision_Bitacora", "Articulo", "Vendedor")
        Insertar("Articulo", "Emp_Id", Emp, "Articulo_Id", "C1", "Articulo_Nombre", "Crema")
        Insertar("Vendedor", "Emp_Id", Emp, "Vendedor_Id", 3, "Vendedor_Nombre_Completo", "Ana Mora")
        ' The first and last day of the range and the day after it.
        For Each vFecha In {New Date(2029, 2, 1, 9, 0, 0), New Date(2029, 2, 2, 18, 0, 0), New Date(2029, 2, 3, 9, 0, 0)}
            Insertar("Comision_Bitacora", "Emp_Id", Emp, "Suc_Id", 1, "Comision_Fecha", vFecha, "Vendedor_Id", 3, "Articulo_Id", "C1",
                "Comision_CantArticulo", 2, "Comision_Monto", 10)
        Next

        Dim vReporte As New TRegFact_ComisionXVendedor(New TParamRep With {.Empresa = Emp, .Sucursales = "1", .Vendedores = "3",
            .Fecha_Inicio = New Date(2029, 2, 1), .Fecha_Fin = New Date(2029, 2, 2)})
        Assert.True(vReporte.Generar(), vReporte.Msg_error)
        Assert.Equal({1, 2}, vReporte.Datos.Tables(0).Rows.Cast(Of DataRow).Select(Function(f) CDate(f("Comision_Fecha")).Day).ToArray())
    End Sub

    ''' <summary>
    ''' Two houses each sell one ticket with identical figures. Filtering on house 1 must give a
    ''' single summary row with a net sale of 190, so the house 2 ticket must not be added in.
    ''' </summary>
    <Fact>
    Public Sub Descuento_financiero_resumido_suma_solo_las_casas_pedidas()
        Const Emp = 28506
        Borrar(Emp, "Parametro", "Sucursal", "Zona", "Nivel3", "Cliente", "Tipo_Cliente", "Articulo", "Departamento", "Casa",
            "Ticket_Encabezado", "Ticket_Detalle", "Ticket_Detalle_Descuento")
        Insertar("Parametro", "Emp_Id", Emp, "Parametro_Nombre", "Formato_Pais", "Parametro_Valor", "2")
        ' These zone and level ids match the Zona and Nivel3 rows seeded next.
        Insertar("Sucursal", "Emp_Id", Emp, "Suc_Id", 1, "Suc_Nombre", "Centro", "Zona_Id", 1, "Nivel1_Id", 1, "Nivel2_Id", 1, "Nivel3_Id", 1)
        Insertar("Zona", "Emp_Id", Emp, "Zona_Id", 1, "Zona_Nombre", "Norte")
        Insertar("Nivel3", "Emp_Id", Emp, "Nivel1_Id", 1, "Nivel2_Id", 1, "Nivel3_Id", 1, "Nivel3_Nombre", "Urbano")
        Insertar("Tipo_Cliente", "Emp_Id", Emp, "Tipo_Id", 1, "Tipo_Nombre", "Contado")
        Insertar("Cliente", "Emp_Id", Emp, "Cliente_Id", 1, "Cliente_Nombre", "Luis", "Tipo_Id", 1)
        Insertar("Departamento", "Emp_Id", Emp, "Depto_Id", 1, "Depto_Nombre", "Farmacia")
        ' Article D1 of house 1 and D2 of house 2, one ticket each.
        For Each vCasa In {1, 2}
            Insertar("Casa", "Emp_Id", Emp, "Casa_Id", vCasa, "Casa_Nombre", "Casa " & vCasa)
            Insertar("Articulo", "Emp_Id", Emp, "Articulo_Id", "D" & vCasa, "Articulo_Nombre", "Jarabe " & vCasa, "Depto_Id", 1,
                "Casa_Id", vCasa, "Categoria_Id", 1, "SubCategoria_Id", 1)
            Insertar("Ticket_Encabezado", "Emp_Id", Emp, "TipoDoc_Id", 1, "Suc_Id", 1, "Caja_Id", 1, "Factura_Id", vCasa, "Cliente_Id", 1,
                "Factura_Fecha", New Date(2029, 2, 1, 10, 0, 0), "Usuario_Id", 1, "Factura_Origen", "FA")
            Insertar("Ticket_Detalle", "Emp_Id", Emp, "TipoDoc_Id", 1, "Suc_Id", 1, "Caja_Id", 1, "Factura_Id", vCasa, "Detalle_Id", 1,
                "Articulo_Id", "D" & vCasa, "Detalle_Cantidad", 2, "Detalle_Precio_Unitario", 100, "Detalle_Descuento_Monto", 15,
                "Detalle_Costo_Unitario", 60, "Detalle_Desc_Financiero_Monto", 4, "Detalle_Comision_Adm_Seguro", 2, "Detalle_AcumMonedero", 1)
            Insertar("Ticket_Detalle_Descuento", "Emp_Id", Emp, "TipoDoc_Id", 1, "Suc_Id", 1, "Caja_Id", 1, "Factura_Id", vCasa,
                "Articulo_Id", "D" & vCasa, "Descuento_Origen", 6, "Descuento_Porcentaje", 10)
        Next

        Dim vReporte As New TRegFact_Descuento_Financiero(New TParamRep With {.Empresa = Emp, .Sucursales = "1", .Detallado = False,
            .TiposDeCliente = "1", .Departamentos = "1", .Subcategorias = "1,1", .Casas = "1",
            .Fecha_Inicio = New Date(2029, 2, 1), .Fecha_Fin = New Date(2029, 2, 1)})
        Assert.True(vReporte.Generar(), vReporte.Msg_error)
        Dim vFila = Assert.Single(vReporte.Datos.Tables(0).Rows.Cast(Of DataRow))
        Assert.Equal(190.0, CDbl(vFila("Venta Neta")))
    End Sub

    ''' <summary>
    ''' Two orders of one customer in status T on the same day must fold into one row with 2 orders
    ''' and a total of 2 × 25 = 50.
    ''' </summary>
    <Fact>
    Public Sub Cliente_frecuente_da_una_fila_por_cliente_con_todos_sus_pedidos()
        Const Emp = 28508
        Borrar(Emp, "Cliente", "Exp_Cliente", "Exp_Orden_Encabezado")
        Insertar("Cliente", "Emp_Id", Emp, "Cliente_Id", 1, "Cliente_Nombre", "Rosa")
        Insertar("Exp_Cliente", "Emp_Id", Emp, "Cliente_Id", 1, "Cliente_Ultima_Orden", "2")
        ' Two completed orders of the same day, at 9 and at 15 hours.
        For Each vOrden In {1, 2}
            Insertar("Exp_Orden_Encabezado", "Emp_Id", Emp, "CC_Id", 1, "Orden_Id", vOrden, "Cliente_Id", 1, "Estatus_Id", "T",
                "Orden_Inicio_Registro", New Date(2029, 2, 1, 3 + 6 * vOrden, 0, 0), "Orden_Total", 25)
        Next

        Dim vReporte As New TRepExp_ClienteFrecuente(New TParamRep With {.Empresa = Emp,
            .Fecha_Inicio = New Date(2029, 2, 1), .Fecha_Fin = New Date(2029, 2, 2)})
        Assert.True(vReporte.Generar(), vReporte.Msg_error)
        Dim vFila = Assert.Single(vReporte.Datos.Tables("ClienteFrecuente").Rows.Cast(Of DataRow))
        Assert.Equal(2, CInt(vFila("Pedidos")))
        Assert.Equal(50.0, CDbl(vFila("Total")))
    End Sub
End Class
