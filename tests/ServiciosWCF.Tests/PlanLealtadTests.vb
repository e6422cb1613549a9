' RegistroPlanLealtad makes a registry folder in the temp directory, named after the process id.
' It writes maestro and planlealtad entries pointing at RegistroMaestro.Cadena, then sets
' MONO_REGISTRY_PATH to that folder for the whole process. PlanLealtadTests also takes
' RegistroSistemas, which writes an entry for every GalvoVel name into the folder that variable
' names. Tarjeta activates each card from the shared counter Siguiente. The tests cover member
' sign-up and login, wallet payment and reversal, plan listing and cancellation, and the bonus a
' catalog-made plan gives on a sale.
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
        ' Each process gets its own folder, so separate test processes never share these files,
        ' while fixtures within one process reuse one folder.
        Dim carpeta = Path.Combine(Path.GetTempPath(), "serviciowcf-tests-" & Process.GetCurrentProcess().Id)
        For Each sistema In {"maestro", "planlealtad"}
            Dim llave = Path.Combine(carpeta, "LocalMachine", "software", "cyvodor", "config", sistema)
            Directory.CreateDirectory(llave)
            ' An existing file is kept, so only the first fixture in the process writes each
            ' entry.
            If File.Exists(Path.Combine(llave, "values.xml")) Then Continue For
            ' The content goes to a uniquely named file first and is then moved into place, so
            ' values.xml is never seen half written. If another writer got there first, File.Move
            ' throws IOException because the destination exists, and the spare file is deleted.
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
        ' Set only after both entries exist. Registry reads made afterwards in this process
        ' resolve against this folder.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", carpeta)
    End Sub
End Class

Public Class PlanLealtadTests
    Implements IClassFixture(Of RegistroPlanLealtad), IClassFixture(Of RegistroSistemas)

    ' Cards are numbered from the clock so a run against a stand-in already used finds them free.
    Private Shared Siguiente As Integer = 1500000000 + CInt((DateTime.Now.Ticks \ 10000000) Mod 50000000) * 10
    ''' <summary>
    ''' Every card made by Tarjeta is activated in this plan; the payment test uses Plan + 1 to show
    ''' a card is refused outside it.
    ''' </summary>
    Private Const Plan As Integer = 15001

    Private Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    ''' <summary>
    ''' Advances the shared counter before activating, so every call uses a new number. The start is
    ''' at most 1500000000 + 49999999 × 10 = 1999999990, leaving about 147 million increments before
    ''' Integer overflows. The new number is passed in both card positions, and the card is
    ''' activated with pMonto as its amount.
    ''' </summary>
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
        ' Registration takes card number, name, password and email, and an empty answer means
        ' success.
        Assert.Equal("", s.Socio_Frecuente_Registro(numero, "Socio Prueba", "Clave15", correo))
        ' A card belongs to one member only.
        Assert.NotEqual("", s.Socio_Frecuente_Registro(numero, "Otro", "Clave15", "otro" & correo))

        ' A member can log in with either the email or the card number and gets the same Id.
        ' ConsultaPrincipal maps that Id back to the card, and a wrong password answers with a
        ' message.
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
        ' The card starts at 100. Paying 30 on ticket 7001 leaves Final = 70, and a payment of 500
        ' exceeds the 70 left.
        Dim numero = Tarjeta(100)
        Dim pago = s.Monedero_Tarjeta_Pago(Token(), 1, 1, 1, 7001, Plan, numero, "R1", 30, 1)
        Assert.True(String.IsNullOrEmpty(pago.Mensaje), pago.Mensaje)
        Assert.Equal(70.0, pago.Final)
        Assert.Equal("Saldo insuficiente.", s.Monedero_Tarjeta_Pago(Token(), 1, 1, 1, 7002, Plan, numero, "R2", 500, 1).Mensaje)
        ' A card is paid only within its own plan.
        Assert.NotEqual("", s.Monedero_Tarjeta_Pago(Token(), 1, 1, 1, 7003, Plan + 1, numero, "R3", 10, 1).Mensaje)
        ' Only what was paid on the ticket comes back.
        Assert.NotEqual("", s.Monedero_Tarjeta_Reverso_Pago(Token(), 1, 1, 1, 7001, Plan, numero, "R1", 31, 1).Mensaje)
        ' Reversing exactly the 30 paid on ticket 7001, reference R1, restores Final to 100, and
        ' the stored balance read afterwards agrees.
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
        ' The plan is inserted through TPlanLealtad directly rather than a WCF service, and its id
        ' is parsed from the "ID:n" answer.
        Dim alta = New WELVAVEX.ControlBussness.TPlanLealtad().MonederoPlan_Insert(Token(), datos)
        Assert.StartsWith("ID:", alta)
        Dim id = CInt(alta.Substring(3))

        Dim s = New WCFPlanLealtad()
        Dim plan = s.MonederoPlan_Lista_x_TipoPlan(Token(), 1, TTipoPlanMonedero.GiftCard, False).Single(Function(p) p.Monedero_Id = id)
        Assert.True(plan.Activo)
        ' After cancelling, the plan stays in MonederoPlan_Lista but with Activo False; an unknown
        ' key yields an empty list, not an exception.
        Assert.Equal("", s.MonederoPlan_Anular(Token(), 1, id))
        Assert.False(s.MonederoPlan_Lista(Token(), 1).Single(Function(p) p.Monedero_Id = id).Activo)
        Assert.Empty(s.MonederoPlan_Lista("no-es-una-llave", 1))
    End Sub

    ' A plan made through the catalog's e-wallet screen (part 011), as the site makes them.
    Private Function PlanDelSitio() As Integer
        ' The dates run from yesterday to a year ahead, and the hours cover today from midnight to
        ' 23:59:59. The answer "ID:n" is parsed into the plan's id.
        Dim datos As New TRegMonederoPlan
        datos.Initialize()
        datos.Emp_id = 1
        datos.Nombre = "Plan 6060"
        datos.Estado = True
        datos.Desde = Today.AddDays(-1)
        datos.Hasta = Today.AddYears(1)
        datos.Limite_Uso = Today.AddYears(1)
        datos.Hora_Inicio = Today
        datos.Hora_Final = Today.AddDays(1).AddSeconds(-1)
        Dim alta = New WCFCatalogoAux2().Monedero_Insert(Token(), datos)
        Assert.StartsWith("ID:", alta)
        Return CInt(alta.Substring(3))
    End Function

    <Fact>
    Public Sub PlanDelSitio_ConDosArticulosAlDiez_BonificaLaVenta()
        Dim llave = Token()
        Dim plan = PlanDelSitio()
        Dim articulos As New DataTable
        articulos.Columns.Add("Id", GetType(String))
        For Each nombre In {"A", "B"}
            Dim articulo As New TRegArticulo
            articulo.Initialize()
            articulo.Emp_Id = 1
            ' The article ids carry the new plan's id, so each run inserts articles that are not
            ' already there.
            articulo.Articulo_Id = "P6060" & nombre & "-" & plan
            articulo.Nombre = "Articulo 6060 " & nombre
            articulo.Articulo_Nuevo_Eco_FecInicial = Today
            articulo.Articulo_Nuevo_Eco_FecFinal = Today
            Assert.Equal("ID:" & articulo.Articulo_Id, New WCFCatalogo().Articulo_Insert(llave, articulo))
            articulos.Rows.Add(articulo.Articulo_Id)
        Next
        Dim ds As New DataSet
        ds.Tables.Add(articulos)
        ' The Id table links both articles to the plan with the value 10, and a card is then
        ' activated in that plan with no balance.
        Assert.Equal("", New WCFCatalogoAux2().Monedero_Salvar_Articulos(llave, 1, plan, 10, ds))
        Siguiente += 1
        Assert.Equal("", New WCFPlanLealtad().Monedero_Tarjeta_Activacion_Monto(llave, 1, plan, Siguiente, Siguiente, 0, 1, 0, "Prueba 6060"))
        ' Two articles of the plan (100 and 50) and one outside it (40): 10% of 150.
        Dim venta As New List(Of ClsProducto) From {
            New ClsProducto With {.Articulo = "1-P6060A-" & plan, .PrecioTotal = 100},
            New ClsProducto With {.Articulo = "1-P6060B-" & plan, .PrecioTotal = 50},
            New ClsProducto With {.Articulo = "1-OTRO6060", .PrecioTotal = 40}}
        ' Each sale line names its article as "1-" followed by the article id. The bonus on ticket
        ' 6060 is credited to the card just activated and read from Acumula.
        Dim mov = New WCFPlanLealtad().Monedero_Tarjeta_Bonifica(llave, 1, 1, 1, plan, CStr(Siguiente), 6060, venta)
        Assert.Equal(15.0, mov.Acumula)
    End Sub

    <Fact>
    Public Sub PlanDelSitio_SeListaPorSuTipo()
        Dim plan = PlanDelSitio()
        ' A plan made through the catalog service is expected to be listed under
        ' TTipoPlanMonedero.Monedero.
        Assert.Contains(New WCFPlanLealtad().MonederoPlan_Lista_x_TipoPlan(Token(), 1, TTipoPlanMonedero.Monedero, False), Function(p) p.Monedero_Id = plan)
    End Sub
End Class
