Imports System.IO
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Dashboard
Imports Xunit

''' <summary>
''' The dashboard reads users and their branches through the Galvovel system's connection, from the
''' registry as the site does: the fixture writes HKLM\Software\CyvoDor\Config\Galvovel in a Mono
''' registry folder of its own, pointing at the same database.
''' </summary>
Public Class RegistroGalvovel
    ' The SQL Server stand-in that stubs/SqlServer/start.sh starts (SQLSTANDIN_CONNECTION overrides it).
    Public Shared ReadOnly Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")

    Public Sub New()
        Dim vCarpeta = Path.Combine(Path.GetTempPath(), "dashboard-tests-" & Process.GetCurrentProcess().Id)
        Dim vLlave = Path.Combine(vCarpeta, "LocalMachine", "software", "cyvodor", "config", "galvovel")
        Directory.CreateDirectory(vLlave)
        File.WriteAllText(Path.Combine(vLlave, "values.xml"),
            "<values><value name=""Conexion"" type=""string"">" & Security.SecurityElement.Escape(Cadena) &
            "</value><value name=""Tipo"" type=""string"">MSSQL</value></values>")
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", vCarpeta)
    End Sub
End Class

''' <summary>
''' Venta_Insert empties DSB_Venta before each load (ServiciosWCF.Tests' dashboard facts also write it; projects run one at a time). The seed's user 1
''' (role 1) sees branch 1 of company 1 and not branch 2.
''' </summary>
Public Class DashVentaTests
    Implements IClassFixture(Of RegistroGalvovel)

    Private Shared Function Conexion() As Acceso_Generico
        Return New Acceso_MSSQLServer(RegistroGalvovel.Cadena, TipoBaseDatos.MSSQL)
    End Function

    Private Shared Function Venta(pSucursal As Integer, pGravado As Double) As TRegVentasDashboard
        Return New TRegVentasDashboard With {.Emp_Id = 1, .Suc_Id = pSucursal, .Periodo = "2026-17", .Suc_Nombre = "Sucursal " & pSucursal,
            .Suc_Direccion = "", .Tipo_Sucursal_Nombre = "", .Zona_Nombre = "", .Nivel1_Nombre = "", .Nivel2_Nombre = "", .Nivel3_Nombre = "",
            .Gravado = pGravado, .Exento = 10, .Descuento = 5, .Impuesto = pGravado * 0.13}
    End Function

    Private Shared Sub Registrar(ParamArray pVentas() As TRegVentasDashboard)
        Dim vVenta As New TDashVenta(Conexion())
        Assert.True(vVenta.Venta_Insert(pVentas.ToList()), vVenta.MSG_Error)
    End Sub

    <Fact>
    Public Sub Ventas_registradas_se_leen_solo_de_las_sucursales_del_usuario()
        Registrar(Venta(1, 1000), Venta(2, 2000))

        Dim vLista As New List(Of TRegVentasDashboard)
        Dim vDatos As New TDashboardData(Conexion())
        Assert.True(vDatos.Lista_Ventas_XML(vLista, "2026-17", 1, 1, 1), vDatos.MSG_Error)
        Dim vLeida = Assert.Single(vLista)
        Assert.Equal(1, vLeida.Suc_Id)
        Assert.Equal(1000.0, vLeida.Gravado)
        Assert.Equal(130.0, vLeida.Impuesto, 6)
        Assert.Equal(Today, vLeida.FechaGeneracion.Date)
    End Sub

    <Fact>
    Public Sub Cada_carga_reemplaza_la_anterior()
        Registrar(Venta(1, 1000))
        Registrar(Venta(1, 500))

        Dim vLista As New List(Of TRegVentasDashboard)
        Assert.True(New TDashboardData(Conexion()).Lista_Ventas_XML(vLista, "2026-17", 1, 1, 1))
        Assert.Equal(500.0, Assert.Single(vLista).Gravado)
    End Sub
End Class
