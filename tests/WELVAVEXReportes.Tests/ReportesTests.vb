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

    <Fact>
    Public Sub Un_reporte_cuyo_procedimiento_falta_devuelve_el_error_de_la_base()
        Dim vReporte As New TRepInv_SaldosXDepartamento(New TParamRep With {
            .Empresa = 1, .Sucursales = "1", .Bodegas = "1", .Departamentos = "1", .TodosArticulos = True})
        Assert.False(vReporte.Generar())
        Assert.Contains("Rep_Inv_ExistenciasXDep", vReporte.Msg_error, StringComparison.OrdinalIgnoreCase)
        Assert.Contains("Rep_Inv_ExistenciasXDep", vReporte.Sql)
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
