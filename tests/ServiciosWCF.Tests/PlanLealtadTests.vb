Imports System.IO
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' TPlanLealtad works over the PlanLealtad system: the fixture adds its registry entry beside the
''' Maestro one (in RegistroMaestro's folder), pointing at the same stand-in.
''' </summary>
Public Class RegistroPlanLealtad
    Public Sub New()
        Dim carpeta = Path.Combine(Path.GetTempPath(), "serviciowcf-tests-" & Process.GetCurrentProcess().Id)
        For Each sistema In {"maestro", "planlealtad"}
            Dim llave = Path.Combine(carpeta, "LocalMachine", "software", "cyvodor", "config", sistema)
            Directory.CreateDirectory(llave)
            If File.Exists(Path.Combine(llave, "values.xml")) Then Continue For
            Dim temporal = Path.Combine(llave, Guid.NewGuid.ToString("N"))
            File.WriteAllText(temporal,
                "<values><value name=""Conexion"" type=""string"">" & Security.SecurityElement.Escape(RegistroMaestro.Cadena) &
                "</value><value name=""Tipo"" type=""string"">MSSQL</value></values>")
            Try
                File.Move(temporal, Path.Combine(llave, "values.xml"))
            Catch ex As IOException
                File.Delete(temporal)
            End Try
        Next
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", carpeta)
    End Sub
End Class

Public Class PlanLealtadTests
    Implements IClassFixture(Of RegistroPlanLealtad)

    ' Cards are numbered from the clock so a run against a stand-in already used finds them free.
    Private Shared Siguiente As Integer = 1500000000 + CInt((DateTime.Now.Ticks \ 10000000) Mod 50000000) * 10
    Private Const Plan As Integer = 15001

    Private Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    Private Function Tarjeta(pMonto As Integer) As String
        Siguiente += 1
        Assert.Equal("", New WCFPlanLealtad().Monedero_Tarjeta_Activacion_Monto(Token(), 1, Plan, Siguiente, Siguiente, pMonto, 1, 0, "Prueba 015"))
        Return CStr(Siguiente)
    End Function

    <Fact>
    Public Sub Socio_SeRegistraConSuTarjeta_EIngresaPorCorreoOTarjeta()
        Dim s = New WCFPlanLealtad()
        Dim numero = Tarjeta(0)
        Dim correo = "socio" & numero & "@prueba.test"
        Assert.Equal("", s.Socio_Frecuente_Registro(numero, "Socio Prueba", "Clave15", correo))
        ' A card belongs to one member only.
        Assert.NotEqual("", s.Socio_Frecuente_Registro(numero, "Otro", "Clave15", "otro" & correo))

        Dim socio = s.Socio_Frecuente_Ingreso(correo, "Clave15")
        Assert.True(socio.Id > 0)
        Assert.Equal("Socio Prueba", socio.Nombre)
        Assert.Equal(socio.Id, s.Socio_Frecuente_Ingreso(numero, "Clave15").Id)
        Assert.Equal(numero, s.Socio_Frecuente_ConsultaPrincipal(Token(), socio.Id).Id)
        Assert.NotEqual("", s.Socio_Frecuente_Ingreso(correo, "Otra").Mensaje)
    End Sub

    <Fact>
    Public Sub Monedero_PagaDelSaldo_NoPasaDelSaldo_YElReversoLoDevuelve()
        Dim s = New WCFPlanLealtad()
        Dim numero = Tarjeta(100)
        Dim pago = s.Monedero_Tarjeta_Pago(Token(), 1, 1, 1, 7001, Plan, numero, "R1", 30, 1)
        Assert.True(String.IsNullOrEmpty(pago.Mensaje), pago.Mensaje)
        Assert.Equal(70.0, pago.Final)
        Assert.Equal("Saldo insuficiente.", s.Monedero_Tarjeta_Pago(Token(), 1, 1, 1, 7002, Plan, numero, "R2", 500, 1).Mensaje)
        ' A card is paid only within its own plan.
        Assert.NotEqual("", s.Monedero_Tarjeta_Pago(Token(), 1, 1, 1, 7003, Plan + 1, numero, "R3", 10, 1).Mensaje)
        ' Only what was paid on the ticket comes back.
        Assert.NotEqual("", s.Monedero_Tarjeta_Reverso_Pago(Token(), 1, 1, 1, 7001, Plan, numero, "R1", 31, 1).Mensaje)
        Assert.Equal(100.0, s.Monedero_Tarjeta_Reverso_Pago(Token(), 1, 1, 1, 7001, Plan, numero, "R1", 30, 1).Final)
        Assert.Equal(100.0, CDbl(s.Monedero_Tarjeta_ListKey(Token(), numero).Saldo))
    End Sub

    <Fact>
    Public Sub Plan_SeListaPorTipo_YAnuladoQuedaInactivo()
        Dim datos As New TRegMonederoPlanLealtad
        datos.Initialize()
        datos.Emp_Id = 1
        datos.Tipo = TTipoPlanMonedero.GiftCard
        datos.Nombre = "Plan Prueba 015"
        datos.Activo = True
        datos.Fecha_Inicio = Today
        datos.Fecha_Final = Today.AddYears(1)
        Dim alta = New WELVAVEX.ControlBussness.TPlanLealtad().MonederoPlan_Insert(Token(), datos)
        Assert.StartsWith("ID:", alta)
        Dim id = CInt(alta.Substring(3))

        Dim s = New WCFPlanLealtad()
        Dim plan = s.MonederoPlan_Lista_x_TipoPlan(Token(), 1, TTipoPlanMonedero.GiftCard, False).Single(Function(p) p.Monedero_Id = id)
        Assert.True(plan.Activo)
        Assert.Equal("", s.MonederoPlan_Anular(Token(), 1, id))
        Assert.False(s.MonederoPlan_Lista(Token(), 1).Single(Function(p) p.Monedero_Id = id).Activo)
        Assert.Empty(s.MonederoPlan_Lista("no-es-una-llave", 1))
    End Sub
End Class
