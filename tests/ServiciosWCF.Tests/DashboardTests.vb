Imports System.IO
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' WCFDashboard and WCFConsultaArticulo as the site creates them, with a token from the seeded
''' login. Company 2507 keeps these rows apart.
''' </summary>
Public Class DashboardConsultaArticuloTests
    Implements IClassFixture(Of RegistroCatalogo), IClassFixture(Of RegistroDashboard)

    Private Const Emp As Integer = 2507

    ' News: a news item recorded through the service is in the company's news list (Noticias_Lista).
    <Fact>
    Public Sub ConsultaArticulo_Noticias_List()
        Dim llave = New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
        Dim respuesta = New WCFConsultaArticulo().Noticias_Insert(llave, New TRegNoticias With {.Emp_id = Emp, .Descripcion = "Noticia 2507", .Activo = True, .Fecha_Inicial = Today, .Fecha_Final = Today.AddDays(7)})
        Assert.StartsWith("ID:", respuesta)
        Dim filtro As New ParamFilter With {.Empresa = Emp, .TipoFiltro = TParam.ClavePrimaria, .Id = CLng(respuesta.Substring(3))}
        Assert.Contains(New WCFConsultaArticulo().Noticias_List(llave, filtro), Function(n) n.Descripcion = "Noticia 2507")
    End Sub

    ' Recording dashboard facts needs a valid key: a wrong one records nothing and says so.
    <Fact>
    Public Sub Dashboard_Registro_ClaveInvalida()
        Assert.Equal("Conexion invalid!", New WCFDashboard().RegistroMeta("clave-falsa", New List(Of TRegMetasDashboard)))
    End Sub
End Class

''' <summary>TDashboard works over the LD_Dashboard system: its registry entry beside RegistroCatalogo's, pointing at the same stand-in.</summary>
Public Class RegistroDashboard
    Public Sub New()
        Dim llave = Path.Combine(Path.GetTempPath(), "serviciowcf-tests-" & Process.GetCurrentProcess().Id, "LocalMachine", "software", "cyvodor", "config", "ld_dashboard")
        Directory.CreateDirectory(llave)
        File.WriteAllText(Path.Combine(llave, "values.xml"), "<values><value name=""Conexion"" type=""string"">" & Security.SecurityElement.Escape(RegistroMaestro.Cadena) & "</value><value name=""Tipo"" type=""string"">MSSQL</value></values>")
    End Sub
End Class
