Imports System.IO
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Reportes
Imports Xunit

''' <summary>
''' The reports open their own connection by system name (LDOPERACION), which with no setting in the
''' host's config comes from the registry, as on a server: the fixture writes
''' HKLM\Software\CyvoDor\Config\LDOPERACION in a Mono registry folder of its own.
''' </summary>
Public Class RegistroOperacion
    ' The SQL Server stand-in that stubs/SqlServer/start.sh starts (SQLSTANDIN_CONNECTION overrides it).
    Public Shared ReadOnly Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")

    Public Sub New()
        Dim vCarpeta = Path.Combine(Path.GetTempPath(), "reportes-tests-" & Process.GetCurrentProcess().Id)
        Dim vLlave = Path.Combine(vCarpeta, "LocalMachine", "software", "cyvodor", "config", "ldoperacion")
        Directory.CreateDirectory(vLlave)
        File.WriteAllText(Path.Combine(vLlave, "values.xml"),
            "<values><value name=""Conexion"" type=""string"">" & Security.SecurityElement.Escape(Cadena) &
            "</value><value name=""Tipo"" type=""string"">MSSQL</value></values>")
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", vCarpeta)
    End Sub
End Class

''' <summary>
''' Rows of this project use company 1, branch 1 (the seed's), dates in 2029 and documents 29000 on.
''' </summary>
Public Class ReportesTests
    Implements IClassFixture(Of RegistroOperacion)

    Private Shared Function Conexion() As Acceso_Generico
        Return New TTransaction(New Acceso_MSSQLServer(RegistroOperacion.Cadena, TipoBaseDatos.MSSQL)).Conexion
    End Function

    <Fact>
    Public Sub Ventas_por_sucursal_y_dia_suman_solo_las_fechas_pedidas()
        Dim vInsert As New TInsert(Conexion())
        For Each vDia In {New Date(2029, 3, 1), New Date(2029, 3, 2)}
            vInsert.Clear()
            vInsert.Table = "Estadistica_Vta_Dia_Sucursal"
            vInsert.Into("Emp_Id", New TValue(1))
            vInsert.Into("Suc_Id", New TValue(1))
            vInsert.Into("Fecha_Id", New TValue(vDia))
            vInsert.Into("Estadistica_Precio_Gravado", New TValue(200))
            vInsert.Into("Estadistica_Precio_Exento", New TValue(100))
            vInsert.Into("Estadistica_Descuento", New TValue(20))
            vInsert.Into("Estadistica_Gasto", New TValue(10))
            vInsert.Into("Estadistica_Servicio", New TValue(5))
            vInsert.Into("Estadistica_Impuesto", New TValue(28))
            vInsert.Into("Estadistica_Clientes", New TValue(3))
            vInsert.Into("Estadistica_Articulos", New TValue(7))
            vInsert.Execute()
        Next

        Dim vReporte As New TRepFact_VentasXSucursalResDia(New TParamRep With {
            .Empresa = 1, .Sucursales = "1", .Fecha_Inicio = New Date(2029, 3, 1), .Fecha_Fin = New Date(2029, 3, 1)})
        Assert.True(vReporte.Generar(), vReporte.Msg_error)
        Dim vFila = Assert.Single(vReporte.Datos.Tables("VentasXSucursalRes").Rows.Cast(Of DataRow))
        Assert.Equal(300.0, CDbl(vFila("Venta_Bruta")))
        Assert.Equal(280.0, CDbl(vFila("Venta_Neta")))
        Assert.Equal(323.0, CDbl(vFila("Venta_Total")))
    End Sub

    ' A branch (and CEDI, policy...) of its own per test and run, so the reports see only the test's rows.
    Private Shared _Ultimo As Integer
    Private Shared Function NuevoId() As Integer
        _Ultimo = Math.Max(_Ultimo + 1, CInt((DateTime.Now.Ticks \ 10000) Mod 1000000000))
        Return _Ultimo
    End Function

    Private Shared Sub Insertar(pTabla As String, ParamArray pValores() As Object)
        Dim vInsert As New TInsert(Conexion())
        vInsert.Table = pTabla
        For i = 0 To pValores.Length - 1 Step 2
            vInsert.Into(CStr(pValores(i)), New TValue(pValores(i + 1)))
        Next
        Assert.True(vInsert.Execute(), vInsert.MSG_Error)
    End Sub

    Private Shared Function NuevaSucursal() As Integer
        Dim vSuc = NuevoId()
        Insertar("Sucursal", "Emp_Id", 1, "Suc_Id", vSuc, "Suc_Nombre", "Sucursal " & vSuc, "Zona_Id", 1)
        Return vSuc
    End Function

    <Fact>
    Public Sub Existencias_con_costo_filtran_por_cantidad_y_valoran_al_costo_de_la_sucursal()
        Dim vSuc = NuevaSucursal()
        Dim vArt = "R" & vSuc
        Insertar("Articulo", "Emp_Id", 1, "Articulo_Id", vArt, "Articulo_Nombre", "Tornillo", "Articulo_Costo_Actual", 9)
        Insertar("Articulo_x_Sucursal", "Emp_Id", 1, "Suc_Id", vSuc, "Articulo_Id", vArt, "AxS_Costo_Actual", 2.5)
        Insertar("Articulo_X_Bodega", "Emp_Id", 1, "Suc_Id", vSuc, "Bodega_Id", 1, "Articulo_Id", vArt, "AxB_Existencia", 4)
        Insertar("Articulo_X_Bodega", "Emp_Id", 1, "Suc_Id", vSuc, "Bodega_Id", 2, "Articulo_Id", vArt, "AxB_Existencia", 0)

        Dim vParam As New TParamRep With {.Empresa = 1, .Sucursales = CStr(vSuc), .Bodegas = "1,2", .Articulos = "'" & vArt & "'",
            .Cantidad_Existencia = 0}
        Dim vReporte As New TRepInv_SaldosConCosto(vParam)
        Assert.True(vReporte.Generar(), vReporte.Msg_error)
        Dim vFila = Assert.Single(vReporte.Datos.Tables("SaldoConCosto").Rows.Cast(Of DataRow))
        Assert.Equal(1, CInt(vFila("Bodega_Id")))
        Assert.Equal(10.0, CDbl(vFila("Costo_Total")))

        ' Specific articles asked for with none given stop before the procedure.
        vParam.Articulos = ""
        Assert.False(New TRepInv_SaldosConCosto(vParam).Generar())
    End Sub

    <Fact>
    Public Sub Rendimiento_de_despacho_cuenta_las_lineas_por_usuario_y_hora_de_la_jornada()
        Dim vCedi = NuevoId()
        Dim vDia = New Date(2029, 4, 2)
        For Each vMarca In {vDia.AddHours(10.1), vDia.AddHours(10.4), vDia.AddHours(10.7), vDia.AddHours(3)}
            Insertar("Inv_Despacho_Tiempo", "Emp_Id", 1, "CEDI_Id", vCedi, "Suc_Id", 1, "Pedido_Id", 1, "SubPedido_Id", 1,
                "Detalle_Id", vMarca.Minute + vMarca.Hour * 60, "Detalle_Usuario_Id", 1, "Detalle_Estado", "PR", "Detalle_Fecha", vMarca)
        Next
        For Each vEstado In {"AP", "PR"}
            Insertar("Inv_Despacho_Encabezado", "Emp_Id", 1, "CEDI_Id", vCedi, "Suc_Id", 1, "Pedido_Id", If(vEstado = "AP", 1, 2),
                "SubPedido_Id", 1, "Desp_Estado", vEstado, "Desp_Fecha_Prepara", vDia.AddHours(9))
        Next

        Dim vReporte As New TRep_Inv_DespRend(New TParamRep With {.Empresa = 1, .CEDI = vCedi, .Fecha_Inicio = vDia, .MinutosXLinea = 4})
        Assert.True(vReporte.Generar(), vReporte.Msg_error)
        ' The 3 a.m. mark falls before the working day (4 to 21 h) the report passes.
        Dim vHora = Assert.Single(vReporte.Datos.Tables("Rendimiento").Rows.Cast(Of DataRow))
        Assert.Equal(10, CInt(vHora("Hora")))
        Assert.Equal(3, CInt(vHora("Lineas")))
        Assert.Equal(20.0, CDbl(vHora("Rendimiento")))
        Assert.Equal(2, vReporte.Datos.Tables("Estados").Rows.Count)
    End Sub

    <Fact>
    Public Sub Politica_de_precios_lista_los_articulos_cuya_diferencia_llega_al_minimo()
        Dim vSuc = NuevaSucursal()
        Insertar("Precio_Politica", "Emp_Id", 1, "Politica_Id", vSuc, "Politica_Nombre", "Margen " & vSuc)
        Insertar("Precio_Politica_X_Sucursal", "Emp_Id", 1, "Politica_Id", vSuc, "Suc_Id", vSuc)
        For Each vPar In {({"A", 110}), ({"B", 101})}
            Dim vArt = vPar(0) & vSuc
            Insertar("Articulo", "Emp_Id", 1, "Articulo_Id", vArt, "Articulo_Nombre", "Articulo " & vArt)
            Insertar("Precio_Politica_X_Articulo", "Emp_Id", 1, "Politica_Id", vSuc, "Articulo_Id", vArt)
            Insertar("Precio_Articulo_x_Sucursal", "Emp_Id", 1, "Suc_Id", vSuc, "Articulo_Id", vArt, "PAxS_Precio1", 100,
                "PAxS_Politica_Precio1", vPar(1))
        Next

        Dim vReporte As New TRepPre_PoliticaPrecio(New TParamRep With {.Empresa = 1, .Sucursal = vSuc, .Valor_Minimo = 5, .Articulos = " "})
        Assert.True(vReporte.Generar(), vReporte.Msg_error)
        Dim vFila = Assert.Single(vReporte.Datos.Tables(0).Rows.Cast(Of DataRow))
        Assert.Equal("A" & vSuc, CStr(vFila("Articulo_Id")))
        Assert.Equal(10.0, CDbl(vFila("Diferencia")))
    End Sub

    <Fact>
    Public Sub Ventas_por_sucursal_detallado_suman_facturas_y_tiquetes_del_dia()
        Dim vSuc = NuevaSucursal()
        Dim vDia = New Date(2029, 5, 3)
        Insertar("Factura_Encabezado", "Emp_Id", 1, "TipoDoc_Id", 1, "Suc_Id", vSuc, "Caja_Id", 1, "Factura_Id", 1, "Factura_Fecha", vDia.AddHours(9),
            "Factura_Impuesto", 13, "Factura_Total", 113)
        Insertar("Ticket_Encabezado", "Emp_Id", 1, "TipoDoc_Id", 1, "Suc_Id", vSuc, "Caja_Id", 1, "Factura_Id", 2, "Factura_Fecha", vDia.AddHours(18),
            "Factura_Impuesto", 0, "Factura_Total", 50)
        Insertar("Ticket_Encabezado", "Emp_Id", 1, "TipoDoc_Id", 1, "Suc_Id", vSuc, "Caja_Id", 1, "Factura_Id", 3, "Factura_Fecha", vDia.AddDays(1),
            "Factura_Impuesto", 0, "Factura_Total", 70)

        Dim vReporte As New TRepFact_VentasXSucursalDetallado(New TParamRep With {.Empresa = 1, .Sucursales = CStr(vSuc),
            .Fecha_Inicio = vDia, .Fecha_Fin = vDia})
        Assert.True(vReporte.Generar(), vReporte.Msg_error)
        Dim vFila = Assert.Single(vReporte.Datos.Tables("Ventas").Rows.Cast(Of DataRow))
        Assert.Equal(2, CInt(vFila("Documentos")))
        Assert.Equal(163.0, CDbl(vFila("Total")))
    End Sub

    <Fact>
    Public Sub Kardex_muestra_entradas_de_movimientos_aplicados_y_salidas_por_venta()
        Dim vSuc = NuevaSucursal()
        Dim vArt = "K" & vSuc
        Dim vDia = New Date(2029, 6, 4)
        Insertar("Articulo", "Emp_Id", 1, "Articulo_Id", vArt, "Articulo_Nombre", "Clavo")
        Insertar("Tipo_Mov_Inventario", "Emp_Id", 1, "Tipo_Id", vSuc, "Tipo_Nombre", "Entrada " & vSuc, "Tipo_Suma_Inventario", True)
        For Each vEstado In {"AP", "GU"}
            Dim vMov = If(vEstado = "AP", 1, 2)
            Insertar("Mov_Inventario_Encabezado", "Emp_Id", 1, "Suc_Id", vSuc, "Bodega_Id", 1, "Mov_Id", vMov, "Tipo_Id", vSuc,
                "Mov_Tipo_Ajuste", 0, "Mov_Estado", vEstado, "Mov_Fecha", vDia.AddHours(8), "Mov_Fecha_Aplicado", vDia.AddHours(8))
            Insertar("Mov_Inventario_Detalle", "Emp_Id", 1, "Suc_Id", vSuc, "Bodega_Id", 1, "Mov_Id", vMov, "Detalle_Id", 1,
                "Articulo_Id", vArt, "Detalle_Cantidad", 10, "Detalle_Costo_Unitario", 2)
        Next
        Insertar("Ticket_Encabezado", "Emp_Id", 1, "TipoDoc_Id", 1, "Suc_Id", vSuc, "Caja_Id", 1, "Factura_Id", 1, "Factura_Fecha", vDia.AddHours(12))
        Insertar("Ticket_Detalle", "Emp_Id", 1, "TipoDoc_Id", 1, "Suc_Id", vSuc, "Caja_Id", 1, "Factura_Id", 1, "Detalle_Id", 1,
            "Articulo_Id", vArt, "Bodega_Id", 1, "Detalle_Cantidad", 3, "Detalle_Costo_Unitario", 2)

        Dim vReporte As New TRepInv_Kardex(New TParamRep With {.Empresa = 1, .Sucursales = CStr(vSuc), .Bodegas = "1",
            .TodosArticulos = True, .Fecha_Inicio = vDia, .Fecha_Fin = vDia})
        Assert.True(vReporte.Generar(), vReporte.Msg_error)
        ' The movement only saved (GU) has not touched the stock yet.
        Dim vFilas = vReporte.Datos.Tables("Kardex").Rows.Cast(Of DataRow).ToList()
        Assert.Equal(2, vFilas.Count)
        Assert.Equal({10.0, 0.0}, {CDbl(vFilas(0)("Entrada")), CDbl(vFilas(0)("Salida"))})
        Assert.Equal({0.0, 3.0}, {CDbl(vFilas(1)("Entrada")), CDbl(vFilas(1)("Salida"))})
    End Sub

    <Fact>
    Public Sub Cierres_por_cajero_y_retiros_que_ningun_deposito_lleva()
        ' The till tables key branches as smallint: the seed's branch 1, on a day and closings of this run's own.
        Dim vId = NuevoId()
        Dim vDia = New Date(2100, 1, 1).AddDays(vId Mod 2000000)
        For Each vCierre In {vId, vId + 1}
            Insertar("Caja_Cierre", "Emp_id", 1, "Suc_id", 1, "Caja_id", 1, "Cierre_id", vCierre, "Usuario_Id", 1,
                "Cierre_Fecha_Apertura", vDia.AddHours(6 + vCierre - vId), "Cierre_Estado", "C", "Cierre_Total", 100)
            Insertar("Caja_Cierre_Retiro", "Emp_id", 1, "Suc_id", 1, "Caja_id", 1, "Cierre_id", vCierre, "Retiro_id", 1,
                "Retiro_Fecha", vDia.AddHours(12 + vCierre - vId), "Retiro_Efectivo", 40)
        Next
        Insertar("Deposito_Detalle", "Emp_Id", 1, "Suc_Id", 1, "Deposito_Id", vId, "Detalle_Id", 1, "Caja_Id", 1, "Cierre_Id", vId, "Retiro_Id", 1)

        Dim vParam As New TParamRep With {.Empresa = 1, .Sucursales = "1", .Fecha_Inicio = vDia, .Fecha_Fin = vDia}
        Dim vCierres As New TRepFact_CierreXCajero(vParam)
        Assert.True(vCierres.Generar(), vCierres.Msg_error)
        Dim vFilas = vCierres.Datos.Tables("CIERRES").Rows.Cast(Of DataRow).ToList()
        Assert.Equal(2, vFilas.Count)
        Assert.All(vFilas, Sub(f) Assert.Equal(1, CInt(f("Agrupador_Id"))))

        Dim vRetiros As New TRepDep_RetiroSinDeposito(vParam)
        Assert.True(vRetiros.Generar())
        Assert.Equal(vId + 1, CInt(Assert.Single(vRetiros.Datos.Tables("Rep_Depositos").Rows.Cast(Of DataRow))("Cierre_Id")))
    End Sub

    <Fact>
    Public Sub Tiempos_de_express_por_hora_promedian_el_registro_de_las_ordenes()
        Dim vCallCenter = NuevoId()
        Dim vDia = New Date(2029, 8, 6)
        For Each vMinutos In {4, 6}
            Dim vInicio = vDia.AddHours(11).AddMinutes(vMinutos * 5)
            Insertar("Exp_Orden_Encabezado", "Emp_Id", 1, "CC_Id", vCallCenter, "Orden_Id", vMinutos, "Orden_Inicio_Registro", vInicio,
                "Orden_Fin_Registro", vInicio.AddMinutes(vMinutos), "Orden_Total", 25)
        Next

        Dim vReporte As New TRepExp_TiempoHora(New TParamRep With {.Empresa = 1, .CallCenter = vCallCenter, .Fecha_Inicio = vDia, .Fecha_Fin = vDia})
        Assert.True(vReporte.Generar(), vReporte.Msg_error)
        Dim vHora = Assert.Single(vReporte.Datos.Tables("TiempoHora").Rows.Cast(Of DataRow))
        Assert.Equal(11, CInt(vHora("Hora")))
        Assert.Equal(2, CInt(vHora("Ordenes")))
        Assert.Equal(5.0, CDbl(vHora("Minutos_Registro")))
    End Sub

    <Fact>
    Public Sub La_primera_impresion_es_el_original_y_las_siguientes_copias()
        Dim vBitacora As New TBitacoraEjecucion(Conexion())
        vBitacora.Col = New TRegBitacoraEjecucionReporte With {.Emp_Id = 1, .Suc_Id = 1, .Report_ID = 29,
            .Usuario_Id = 1, .Bodega_Id = 1, .Documento_Id = 29000 + DateTime.Now.Ticks Mod 1000000, .Documento_Tipo = "FAC"}

        vBitacora.Valida_Reimpresion_Reporte()
        Assert.Equal("** ORIGINAL **", vBitacora.MSG_Error)
        vBitacora.Valida_Reimpresion_Reporte()
        Assert.Equal("** COPIA **", vBitacora.MSG_Error)

        ' The same document under another type is printed apart.
        vBitacora.Col.Documento_Tipo = "DEV"
        Assert.True(vBitacora.Obtener_Registro_X_TipoDocumento())
    End Sub
End Class
