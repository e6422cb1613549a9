' Database-backed xUnit tests for call centers, zones, branch-per-zone lists, delivery people and
' the time analysis of an order, run against the SQL Server that Cadena names. The Base module
' gives each test a company number of its own through Empresa_Nueva, so rows never clash between
' tests. Table objects are built over a connection from Conexion, and Escalar seeds rows or reads
' counts back with parameterized SQL. Tests create a call center before the zones, parameters or
' orders that point at it. They then exercise Insert, ListKey, Modify, Remove or the list methods
' and check the effect on the tables. Parallel execution is switched off for the whole assembly,
' so test classes run one after another.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.EXPRESS
Imports Xunit

' Classes run one at a time: under MONO_IOMAP=all, Mono 6.8 can crash loading assemblies for several classes at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Connection to the SQL Server stand-in and the rows the tests prepare (companies 19000-19999).</summary>
Public Module Base
    ''' <summary>
    ''' When the environment variable is set it wins; the literal applies only when it is missing,
    ''' since a two-argument If returns its first operand unless that is Nothing.
    ''' </summary>
    Public ReadOnly Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")
    ' A random start, then one more a call: no two tests of a run share a company.
    Private _Ultima As Integer = New Random().Next(0, 900)

    ''' <summary>
    ''' Each call creates a new Acceso_MSSQLServer, wraps it in a new TTransaction and hands back
    ''' that transaction's Conexion, which is what the table objects are built on.
    ''' </summary>
    Public Function Conexion() As Acceso_Generico
        Return New TTransaction(New Acceso_MSSQLServer(Cadena, TipoBaseDatos.MSSQL)).Conexion
    End Function

    ''' <summary>A company of this run's own, so that reruns and other projects do not share its rows.</summary>
    Public Function Empresa_Nueva() As Integer
        ' Interlocked.Increment gives concurrent callers distinct numbers. With a random start
        ' between 0 and 899, the first call yields 19001 to 19900; for example, a start of 41
        ' gives 19042, then 19043. Separate runs may draw the same start, so uniqueness is only
        ' guaranteed within one run.
        Return 19000 + Threading.Interlocked.Increment(_Ultima)
    End Function

    Public Function Escalar(pSql As String, ParamArray pValores() As Object) As Object
        Using vConexion As New SqlConnection(Cadena)
            vConexion.Open()
            Dim vComando As New SqlCommand(pSql, vConexion)
            For i As Integer = 0 To pValores.Length - 1
                vComando.Parameters.AddWithValue("@p" & i, pValores(i))
            Next
            Return vComando.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Inserts a call center with a fixed mail and phone and fails the test at once if Insert
    ''' returns False, showing MSG_Error. Callers read Col.CC_id afterwards, because Insert leaves
    ''' the assigned id there.
    ''' </summary>
    Public Function CallCenter_Nuevo(pEmpresa As Integer, pNombre As String) As TCallCenter
        Dim vCallCenter As New TCallCenter(Conexion())
        vCallCenter.Col.Emp_id = pEmpresa
        vCallCenter.Col.Nombre = pNombre
        vCallCenter.Col.CC_Mail = "cc@example.com"
        vCallCenter.Col.CC_Telefonos = "2222-2222"
        Assert.True(vCallCenter.Insert(), vCallCenter.MSG_Error)
        Return vCallCenter
    End Function

    ''' <summary>
    ''' Inserts one zone under the given company and call center with an 8:00 to 18:00 window and
    ''' asserts success. Callers then take Col.Zona_id to address the zone.
    ''' </summary>
    Public Function Zona_Nueva(pEmpresa As Integer, pCallCenter As Integer) As TExp_Zona
        Dim vZona As New TExp_Zona(Conexion())
        With vZona.Col
            .Emp_Id = pEmpresa
            .CC_id = pCallCenter
            .Descripcion = "Centro"
            .Detalle = ""
            .HoraInicio = #1/1/2000 8:00:00 AM#
            .HoraFinal = #1/1/2000 6:00:00 PM#
            .Fec_Actualizacion = Now
        End With
        Assert.True(vZona.Insert(), vZona.MSG_Error)
        Return vZona
    End Function
End Module

Public Class CallCenterTests

    <Fact>
    Public Sub Alta_NumeradaPorEmpresa()
        Dim vEmpresa = Empresa_Nueva()
        ' Ids are numbered per company: the first call center of a fresh company gets 1 and the
        ' second gets 2. This only holds because Empresa_Nueva supplied a company with no earlier
        ' rows.
        Assert.Equal(1, CallCenter_Nuevo(vEmpresa, "Norte").Col.CC_id)
        Assert.Equal(2, CallCenter_Nuevo(vEmpresa, "Sur").Col.CC_id)

        Dim vLectura As New TCallCenter(Conexion())
        vLectura.Col.Emp_id = vEmpresa
        vLectura.Col.CC_id = 2
        ' Only the key fields are set on this object, so the Nombre checked below must come from
        ' the row that ListKey read, not from the object that inserted it.
        Assert.True(vLectura.ListKey(), vLectura.MSG_Error)
        Assert.Equal("Sur", vLectura.Col.Nombre)
    End Sub

    <Fact>
    Public Sub Baja_RechazadaMientrasTengaZonas_YBorraSusParametros()
        Dim vEmpresa = Empresa_Nueva()
        Dim vCallCenter = CallCenter_Nuevo(vEmpresa, "Oeste")
        Dim vCC = vCallCenter.Col.CC_id
        ' Seeds an Exp_Parametros row directly, so the last count can show that a successful
        ' Remove of the call center deletes it as well.
        Escalar("INSERT INTO Exp_Parametros (Emp_id, CC_Id, ParTiempoEspera) VALUES (@p0, @p1, 30)", vEmpresa, vCC)
        Dim vZona = Zona_Nueva(vEmpresa, vCC)

        ' While a zone still hangs under the call center, Remove returns False with a message
        ' containing this text, and the call center row remains.
        Assert.False(vCallCenter.Remove())
        Assert.Contains("no se puede eliminar", vCallCenter.MSG_Error)
        Assert.Equal(1, CInt(Escalar("SELECT COUNT(*) FROM Exp_CallCenter WHERE Emp_id = @p0 AND CC_id = @p1", vEmpresa, vCC)))

        ' Order matters: only after the zone is removed does the call center's Remove succeed,
        ' taking its Exp_Parametros row with it.
        Assert.True(vZona.Remove(), vZona.MSG_Error)
        Assert.True(vCallCenter.Remove(), vCallCenter.MSG_Error)
        Assert.Equal(0, CInt(Escalar("SELECT COUNT(*) FROM Exp_CallCenter WHERE Emp_id = @p0 AND CC_id = @p1", vEmpresa, vCC)))
        Assert.Equal(0, CInt(Escalar("SELECT COUNT(*) FROM Exp_Parametros WHERE Emp_id = @p0 AND CC_Id = @p1", vEmpresa, vCC)))
    End Sub
End Class

Public Class ZonaTests

    ''' <summary>
    ''' Builds the table that SalvarListaSucursalesXZona takes, with one row per branch and a
    ''' 1-based order. For example, branches 1 and 2 give order values 1 and 2. With no branches it
    ''' returns an empty table that still has all five columns.
    ''' </summary>
    Private Function Lista(pEmpresa As Integer, pCC As Integer, pZona As Integer, ParamArray pSucursales() As Integer) As DataTable
        Dim vLista As New DataTable()
        For Each vColumna In {"Emp_Id", "CC_Id", "Zona_Id", "Suc_id", "Suc_Zona_Orden"}
            vLista.Columns.Add(vColumna, GetType(Integer))
        Next
        For i As Integer = 0 To pSucursales.Length - 1
            vLista.Rows.Add(pEmpresa, pCC, pZona, pSucursales(i), i + 1)
        Next
        Return vLista
    End Function

    <Fact>
    Public Sub ListaDeSucursales_SeReemplaza_YBloqueaLaBajaDeLaZona()
        Dim vEmpresa = Empresa_Nueva()
        Dim vCC = CallCenter_Nuevo(vEmpresa, "Este").Col.CC_id
        Dim vZona = Zona_Nueva(vEmpresa, vCC)
        Dim vId = vZona.Col.Zona_id
        Dim vSucursalZona As New TSucursalZona(Conexion())
        Const Cuenta = "SELECT COUNT(*) FROM Exp_Sucursal_x_Zona WHERE Emp_Id = @p0 AND CC_id = @p1 AND Zona_id = @p2"

        ' Saving replaces the zone's branch list instead of adding to it: there are two rows after
        ' the first save and only branch 3's row after the second.
        Assert.True(vSucursalZona.SalvarListaSucursalesXZona(Lista(vEmpresa, vCC, vId, 1, 2), vEmpresa, vCC, vId))
        Assert.Equal(2, CInt(Escalar(Cuenta, vEmpresa, vCC, vId)))
        Assert.False(vZona.Remove())
        Assert.Equal("No se puede eliminar la zona hasta eliminar las sucursales", vZona.MSG_Error)

        Assert.True(vSucursalZona.SalvarListaSucursalesXZona(Lista(vEmpresa, vCC, vId, 3), vEmpresa, vCC, vId))
        Assert.Equal(1, CInt(Escalar(Cuenta, vEmpresa, vCC, vId)))
        Assert.Equal(1, CInt(Escalar(Cuenta & " AND Suc_id = 3", vEmpresa, vCC, vId)))

        ' An empty list clears every branch of the zone, and that is what lets the zone's Remove
        ' succeed afterwards.
        Assert.True(vSucursalZona.SalvarListaSucursalesXZona(Lista(vEmpresa, vCC, vId), vEmpresa, vCC, vId))
        Assert.True(vZona.Remove(), vZona.MSG_Error)
        Assert.Equal(0, CInt(Escalar("SELECT COUNT(*) FROM Exp_Zona WHERE Emp_Id = @p0 AND CC_id = @p1", vEmpresa, vCC)))
    End Sub
End Class

Public Class RepartidorTests

    Private Function Repartidor_Nuevo(pEmpresa As Integer, pCC As Integer, pNombre As String) As TRepartidor
        Dim vRepartidor As New TRepartidor(Conexion())
        vRepartidor.Col.Emp_id = pEmpresa
        vRepartidor.Col.CC_Id = pCC
        vRepartidor.Col.Nombre = pNombre
        vRepartidor.Col.Estatus = "A"
        Assert.True(vRepartidor.Insert(), vRepartidor.MSG_Error)
        Return vRepartidor
    End Function

    ''' <summary>
    ''' Fills a ParamFilter with company, call center and delivery-person id and returns the answer
    ''' of Repartidor_Asignado_Orden from a fresh TRepartidor.
    ''' </summary>
    Private Function Asignado(pEmpresa As Integer, pCC As Integer, pRepartidor As Long) As Boolean
        Dim vParam As New ParamFilter()
        vParam.Empresa = pEmpresa
        vParam.CallCenter_Id = pCC
        vParam.Id = pRepartidor
        Return New TRepartidor(Conexion()).Repartidor_Asignado_Orden(vParam)
    End Function

    <Fact>
    Public Sub Asignado_SoloEnOrdenesAbiertas_YBajaBloqueadaPorCualquierOrden()
        Dim vEmpresa = Empresa_Nueva()
        ' No call center row is created; call center 1 is used as a bare key, which the company
        ' being new keeps apart from other tests.
        Const vCC = 1
        Dim vEnRuta = Repartidor_Nuevo(vEmpresa, vCC, "Ana")
        Dim vHistorico = Repartidor_Nuevo(vEmpresa, vCC, "Luis")
        Dim vLibre = Repartidor_Nuevo(vEmpresa, vCC, "Eva")
        ' Delivery-person ids are numbered from 1 within the company and call center, in insert
        ' order.
        Assert.Equal({1L, 2L, 3L}, {vEnRuta.Col.Repartidor_Id, vHistorico.Col.Repartidor_Id, vLibre.Col.Repartidor_Id})

        ' A finished order (T) in the working table does not count as assigned, but still blocks the removal.
        Escalar("INSERT INTO Exp_Orden_Encabezado_Par (Emp_Id, CC_Id, Orden_Id, Repartidor_Id, Estatus_id) VALUES (@p0, @p1, 1, @p2, 'T')",
                vEmpresa, vCC, vEnRuta.Col.Repartidor_Id)
        Assert.False(Asignado(vEmpresa, vCC, vEnRuta.Col.Repartidor_Id))
        Assert.False(vEnRuta.Remove())
        Assert.Contains("no puede eliminarse", vEnRuta.MSG_Error)

        ' The same order with status R now counts as assigned, so the check depends on the order's
        ' status and not only on the order existing.
        Escalar("UPDATE Exp_Orden_Encabezado_Par SET Estatus_id = 'R' WHERE Emp_Id = @p0 AND CC_Id = @p1 AND Orden_Id = 1", vEmpresa, vCC)
        Assert.True(Asignado(vEmpresa, vCC, vEnRuta.Col.Repartidor_Id))

        ' An order only in the history table blocks the removal too.
        Escalar("INSERT INTO Exp_Orden_Encabezado (Emp_Id, CC_Id, Orden_Id, Repartidor_Id, Estatus_Id) VALUES (@p0, @p1, 2, @p2, 'T')",
                vEmpresa, vCC, vHistorico.Col.Repartidor_Id)
        Assert.False(vHistorico.Remove())

        ' Only the delivery person with no order in either table can be removed, which leaves two
        ' of the three rows.
        Assert.True(vLibre.Remove(), vLibre.MSG_Error)
        Assert.Equal(2, CInt(Escalar("SELECT COUNT(*) FROM Exp_Repartidor WHERE Emp_id = @p0 AND CC_Id = @p1", vEmpresa, vCC)))
    End Sub
End Class

''' <summary>The time analysis of an order (TExpAnalisisTiemposPorOrdenPAR over Exp_Analiza_Tiempo_Ordenes_Par).</summary>
Public Class AnalisisTiemposTests

    <Fact>
    Public Sub El_analisis_da_cada_etapa_de_la_orden_con_su_duracion_y_su_retraso()
        Dim vEmpresa = Empresa_Nueva()
        ' Registration runs from 10:00 to 10:05 and dispatch is at 10:45; invoicing, route and
        ' finish hold the 1900-01-01 value.
        Dim vInicio = New Date(2026, 3, 2, 10, 0, 0)
        ' The stages not reached hold 1900-01-01, as 019 TExpOrden writes them.
        Escalar("INSERT INTO Exp_Orden_Encabezado_Par (Emp_Id, CC_Id, Orden_Id, Orden_Suc_Factura, Orden_Inicio_Registro, Orden_Fin_Registro, " &
                "Orden_Fec_Despacho, Orden_Fec_Factura, Orden_Fec_Ruta, Orden_Fec_Terminada) VALUES (@p0, 1, 8, 2, @p1, @p2, @p3, @p4, @p4, @p4)",
                vEmpresa, vInicio, vInicio.AddMinutes(5), vInicio.AddMinutes(45), New Date(1900, 1, 1))
        ' Ten minutes to take an order, half an hour to dispatch it.
        Escalar("INSERT INTO Exp_Tiempo (Emp_id, Estatus_Id, Tiempo_Maximo, Tiempo_Cambio) VALUES (@p0, 'O', @p1, @p1)", vEmpresa, New Date(1900, 1, 1, 0, 10, 0))
        ' Limits are stored as times on 1900-01-01, and the analysis compares each stage's
        ' duration with its limit: 00:10 for stage O and 00:30 for stage D.
        Escalar("INSERT INTO Exp_Tiempo (Emp_id, Estatus_Id, Tiempo_Maximo, Tiempo_Cambio) VALUES (@p0, 'D', @p1, @p1)", vEmpresa, New Date(1900, 1, 1, 0, 30, 0))

        Dim vAnalisis As New TExpAnalisisTiemposPorOrdenPAR(Conexion())
        ' The analysis record's Emp_Id is converted with CShort, so the company number is narrowed
        ' to a Short here.
        vAnalisis.Col.Emp_Id = CShort(vEmpresa)
        vAnalisis.Col.CC_id = 1
        vAnalisis.Col.Orden_Id = 8
        ' The analysis is run first, and Lista is read only afterwards to get the stage rows it
        ' produced for the order set in Col.
        Assert.True(vAnalisis.Exp_Analiza_Tiempo_Ordenes_Par())
        Dim vEtapas = vAnalisis.Lista()

        Assert.NotNull(vEtapas)
        ' Invoicing has not started: taking the order, dispatch and invoicing (still open) are listed, then the
        ' totals row the order's ListKey joins.
        Assert.Equal({"O", "D", "F", "Totales"}, vEtapas.Select(Function(e) e.Estatus).ToArray())
        ' Taking the order lasts from 10:00 to 10:05, which is 5 minutes against a 10-minute
        ' limit, so the stage is not late.
        Assert.Equal(TimeSpan.FromMinutes(5), vEtapas(0).DuroTS)
        Assert.Equal("NO", vEtapas(0).Retraso)
        ' Dispatch lasts from 10:05 to 10:45, which is 40 minutes against 30, so it is late, and
        ' DiferenciaTS is 40 − 30 = 10 minutes.
        Assert.Equal(TimeSpan.FromMinutes(40), vEtapas(1).DuroTS)
        Assert.Equal("SI", vEtapas(1).Retraso)
        Assert.Equal(TimeSpan.FromMinutes(10), vEtapas(1).DiferenciaTS)
        ' The Totales row is also left stored in Exp_Analisis_Tiempos_PAR for this company and
        ' order, where it can be read straight from the table.
        Assert.Equal("Totales", CStr(Escalar("SELECT Estatus FROM Exp_Analisis_Tiempos_PAR WHERE Emp_Id = @p0 AND Orden_Id = 8", vEmpresa)))
    End Sub
End Class
