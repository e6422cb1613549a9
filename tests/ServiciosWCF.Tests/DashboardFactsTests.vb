' Records each kind of dashboard fact through WCFDashboard and reads it back for one company,
' period and user, expecting only branch 1's row. Hecho builds any fact record with the branch
' columns they share, so each test sets just its own measure. Each test then sends a two-row list
' for branches 1 and 2, where an empty reply means the write succeeded. Sales have no read call,
' so Ventas_Registro queries DSB_Venta directly through TQuery. Every service call gets a fresh
' key from Token, and tests share only the database rows keyed by Emp and Periodo.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' The dashboard facts through WCFDashboard as the site creates it, with a token from the seeded
''' login: each kind is recorded (the whole DSB_ table replaced) and read back for company 17500 by
''' user 17500, who sees only branch 1 of it (database/017_Dashboard.sql); branch 2's row stays out.
''' </summary>
Public Class DashboardFactsTests
    Implements IClassFixture(Of RegistroInventario)

    ''' <summary>
    ''' Emp keys both the records and the reads; Usuario goes only to the Consulta calls, which take
    ''' it separately from the company.
    ''' </summary>
    Private Const Emp As Integer = 17500
    Private Const Usuario As Integer = 17500
    ''' <summary>
    ''' Sent on every record and used as the read filter, so writes and reads must carry this exact
    ''' text or the reads find nothing.
    ''' </summary>
    Private Const Periodo As String = "2024-05"

    ''' <summary>
    ''' Logs in anew on each call and keeps only the session key, which every service call below
    ''' takes as its first argument.
    ''' </summary>
    Private Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    ''' <summary>Fills the branch columns every fact record shares (the reads turn no NULL text into a String).</summary>
    Private Function Hecho(Of T As New)(pSuc_Id As Integer, pGravado As Double) As T
        ' Held as Object so the shared property names resolve by late binding across the unrelated
        ' record types; a type lacking one of them fails only at run time, not at compile time.
        Dim vRegistro As Object = New T()
        vRegistro.Emp_Id = Emp : vRegistro.Suc_Id = pSuc_Id : vRegistro.Periodo = Periodo
        vRegistro.Suc_Nombre = "Sucursal " & pSuc_Id : vRegistro.Suc_Direccion = "Centro"
        vRegistro.Tipo_Sucursal_Id = 1 : vRegistro.Tipo_Sucursal_Nombre = "Tienda"
        vRegistro.Zona_Id = 1 : vRegistro.Zona_Nombre = "Norte"
        vRegistro.Nivel1_Nombre = "N1" : vRegistro.Nivel2_Nombre = "N2" : vRegistro.Nivel3_Nombre = "N3"
        ' Gravado tells the rows apart: 100 for branch 1 and 200 for branch 2 in the tests below.
        vRegistro.Gravado = pGravado
        Return vRegistro
    End Function

    <Fact>
    Public Sub Metas_RegistroYConsulta()
        ' Only branch 1's record carries the goal 5000; branch 2's keeps its default, so reading
        ' 5000 back shows the single row is branch 1's.
        Dim vMeta = Hecho(Of TRegMetasDashboard)(1, 100) : vMeta.Meta_Monto = 5000
        Assert.Equal("", New WCFDashboard().RegistroMeta(Token(), New List(Of TRegMetasDashboard) From {vMeta, Hecho(Of TRegMetasDashboard)(2, 200)}))
        ' After the token come period, company, branch 1 and user; Assert.Single then fails if
        ' branch 2's row also came back.
        Dim vLista = New WCFDashboard().ConsultaMetasXML(Token(), Periodo, Emp, 1, Usuario)
        Assert.Equal(5000, Assert.Single(vLista).Meta_Monto)
    End Sub

    <Fact>
    Public Sub Mermas_RegistroYConsulta()
        Dim vMerma = Hecho(Of TRegMermasDashboard)(1, 100) : vMerma.Ajuste_Inv = 12.5
        Assert.Equal("", New WCFDashboard().RegistroMermas(Token(), New List(Of TRegMermasDashboard) From {vMerma, Hecho(Of TRegMermasDashboard)(2, 200)}))
        Dim vLista = New WCFDashboard().ConsultaMermasXML(Token(), Periodo, Emp, 1, Usuario)
        Assert.Equal(12.5, Assert.Single(vLista).Ajuste_Inv)
    End Sub

    <Fact>
    Public Sub TicketPromedio_RegistroYConsulta()
        Dim vTicket = Hecho(Of TRegTicketPromedioDashboard)(1, 100) : vTicket.TicketProm = 37.5 : vTicket.CantidadClientes = 8
        Assert.Equal("", New WCFDashboard().RegistroTicketPromedio(Token(), New List(Of TRegTicketPromedioDashboard) From {vTicket, Hecho(Of TRegTicketPromedioDashboard)(2, 200)}))
        Dim vLeido = Assert.Single(New WCFDashboard().ConsultaTicketPromedioXML(Token(), Periodo, Emp, 1, Usuario))
        ' CantidadClientes is converted with CDbl so both values compare in one Double array,
        ' {37.5, 8.0}.
        Assert.Equal({37.5, 8.0}, {vLeido.TicketProm, CDbl(vLeido.CantidadClientes)})
    End Sub

    <Fact>
    Public Sub Diario_RegistroYConsulta()
        Assert.Equal("", New WCFDashboard().RegistroDiario(Token(), New List(Of TRegDiarioDashboard) From {Hecho(Of TRegDiarioDashboard)(1, 100), Hecho(Of TRegDiarioDashboard)(2, 200)}))
        Dim vLeido = Assert.Single(New WCFDashboard().ConsultaDiarioXML(Token(), Periodo, Emp, 1, Usuario))
        ' With no extra measure set, Gravado 100 is what identifies branch 1's row.
        Assert.Equal(100, vLeido.Gravado)
    End Sub

    ' The service has no sales read: the recorded month stands in DSB_Venta.
    <Fact>
    Public Sub Ventas_Registro()
        ' Only branch 1 is recorded here, so exactly one DSB_Venta row is expected for the company
        ' and period.
        Assert.Equal("", New WCFDashboard().RegistroVentas(Token(), New List(Of TRegVentasDashboard) From {Hecho(Of TRegVentasDashboard)(1, 100)}))
        Dim t As New TTransaction(New Acceso_MSSQLServer(RegistroMaestro.Cadena, TipoBaseDatos.MSSQL))
        Dim q As New TQuery(t.Conexion)
        q.Selected(New TField("A", "Venta_Gravado"))
        q.From(New TFrom("DSB_Venta", "A"))
        q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Emp))
        q.Where(New TField("A", "Venta_Periodo"), OperadoresFiltros.Igual, New TValue(Periodo))
        ' The query's error text becomes the failure message if Open returns False; the connection
        ' is closed before the row is asserted.
        Assert.True(q.Open(), q.MSG_Error)
        t.Conexion.Close()
        Assert.Equal(100.0, CDbl(Assert.Single(q.Data.Rows.Cast(Of DataRow)())("Venta_Gravado")))
    End Sub
End Class
