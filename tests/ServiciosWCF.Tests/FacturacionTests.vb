' Holds a fixture that points the services' connection settings at the database the tests use, and
' a test class that relies on it to reach the reports, receivables, billing and presale services.
' The fixture runs before the class's tests and writes one registry folder per system name, each
' holding the connection string and its type. The tests create the services directly, log in for a
' token, seed rows with Escalar, and check both the service replies and the stored rows. Several
' tests also check that a key which is not a login token gets Nothing or the "Conexion invalid!"
' reply instead of data.
Imports System.IO
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' The façade classes of these services open their own systems (TFacturacion LD_Facturacion,
''' TPreventas Prevendedor, TReport LDPartner, TCuentasXCobrar CuentasXCobrar and Facturacion, the
''' e-invoicing queue LD, the reports LDOPERACION), read from the registry as the site's start.sh
''' writes them: this fixture adds their keys beside Maestro's.
''' </summary>
Public Class RegistroFacturacion
    Inherits RegistroMaestro

    ''' <summary>
    ''' Runs after the base constructor and, for each of the seven names, creates a folder under the
    ''' path in MONO_REGISTRY_PATH. Into each folder it writes values.xml with two string values:
    ''' Conexion, holding the base fixture's Cadena escaped for XML, and Tipo, set to MSSQL. The
    ''' escaping keeps characters such as &amp; or &lt; in the connection string from breaking the
    ''' XML. An existing file is overwritten. If the variable is not set, Path.Combine throws.
    ''' </summary>
    Public Sub New()
        For Each vSistema In {"ld", "ld_facturacion", "prevendedor", "ldpartner", "cuentasxcobrar", "facturacion", "ldoperacion"}
            Dim llave = Path.Combine(Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH"), "LocalMachine", "software", "cyvodor", "config", vSistema)
            Directory.CreateDirectory(llave)
            File.WriteAllText(Path.Combine(llave, "values.xml"),
                "<values><value name=""Conexion"" type=""string"">" & Security.SecurityElement.Escape(Cadena) &
                "</value><value name=""Tipo"" type=""string"">MSSQL</value></values>")
        Next
    End Sub
End Class

''' <summary>
''' The Facturacion, Preventa, Reportes and CuentasXCobrar services as the site creates them, with
''' a token from the seeded login, over the SQL Server stand-in. Companies 15000-15999 are these
''' tests' own.
''' </summary>
Public Class FacturacionTests
    Implements IClassFixture(Of RegistroFacturacion)

    ''' <summary>
    ''' Logs in again on every call and returns the key of the result.
    ''' </summary>
    Private Shared Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    Private Shared Function Escalar(pSql As String, ParamArray pValores() As Object) As Object
        Using vConexion As New SqlConnection(RegistroMaestro.Cadena)
            vConexion.Open()
            Dim vComando As New SqlCommand(pSql, vConexion)
            For i As Integer = 0 To pValores.Length - 1
                vComando.Parameters.AddWithValue("@p" & i, pValores(i))
            Next
            Return vComando.ExecuteScalar()
        End Using
    End Function

    <Fact>
    Public Sub Reportes_GeneraElReportePorTipo_YSinLlaveNada()
        ' Branch 1 of the seeded company 1, on a day no other test uses.
        Escalar("Delete From Estadistica_Vta_Dia_Sucursal Where Emp_Id = 1 And Fecha_Id = '2031-05-02'")
        ' One daily row for branch 1. The expected net sale of 280 equals gravado 200 plus exento
        ' 100 minus descuento 20.
        Escalar("Insert Into Estadistica_Vta_Dia_Sucursal (Emp_Id, Suc_Id, Fecha_Id, Estadistica_Precio_Gravado, Estadistica_Precio_Exento, Estadistica_Descuento, " &
                "Estadistica_Gasto, Estadistica_Servicio, Estadistica_Impuesto, Estadistica_Clientes, Estadistica_Articulos) Values (1, 1, '2031-05-02', 200, 100, 20, 10, 5, 28, 3, 7)")
        Dim vParametros As New TParamRep With {.Tipo = TTipoReporte.VentasXSucursalResDia, .Empresa = 1, .Sucursales = "1",
            .Fecha_Inicio = New Date(2031, 5, 2), .Fecha_Fin = New Date(2031, 5, 2)}

        Dim vDatos = New WCFReportes().Generar_Reporte(Token(), vParametros)
        Dim vFila As DataRow = vDatos.Tables("VentasXSucursalRes").Rows(0)
        Assert.Equal(280.0, CDbl(vFila("Venta_Neta")))
        ' The same parameters with a key that is not a login token produce no dataset.
        Assert.Null(New WCFReportes().Generar_Reporte("no-es-una-llave", vParametros))
    End Sub

    <Fact>
    Public Sub Reportes_Descripciones_IdaYVuelta()
        Dim vLlave = Token()
        Dim vServicio As New WCFReportes()
        Assert.Equal("", vServicio.Report_Descripciones_Insert(vLlave, New TRegDescripciones With {.Desc = "Ventas 15000", .Imagen = "ventas.png"}))
        ' The insert replies only with an empty string, so the new id is taken as the highest id
        ' carrying this description.
        Dim vId = CLng(Escalar("Select Max(Report_ID) From Report_Descripciones Where Report_Desc = 'Ventas 15000'"))

        Dim vDescripcion = vServicio.Report_Descripciones_ListKey(vLlave, vId)
        Assert.Equal("ventas.png", vDescripcion.Imagen)
        vDescripcion.Desc = "Ventas 15000 b"
        Assert.Equal("", vServicio.Report_Descripciones_Update(vLlave, vDescripcion))
        Assert.Equal("Ventas 15000 b", vServicio.Report_Descripciones_ListKey(vLlave, vId).Desc)
        Assert.Equal("", vServicio.Report_Descripciones_Delete(vLlave, vId))
        ' After the delete, looking up the same id returns Nothing.
        Assert.Null(vServicio.Report_Descripciones_ListKey(vLlave, vId))
        Assert.Equal("Conexion invalid!", vServicio.Report_Descripciones_Delete("no-es-una-llave", vId))
    End Sub

    <Fact>
    Public Sub CuentasXCobrar_Recibo_TomaElNumeroDelContador_YSeBorra()
        ' The counters and receipts of company 15002 are cleared, and Numero is left empty. The
        ' receipt should therefore get number "1" from a fresh counter, which the Select below
        ' looks for.
        Escalar("Delete From cxc_Contadores Where Empresa = 15002")
        Escalar("Delete From cxc_Recibos Where Empresa = 15002")
        Dim vRecibo As New TRegRecibo()
        vRecibo.Initialize()
        vRecibo.Empresa = 15002 : vRecibo.Tipo = 6 : vRecibo.Numero = ""
        vRecibo.Cliente = 15001 : vRecibo.Cobrador = 1 : vRecibo.Sucursal = 1 : vRecibo.Caja_ID = 2
        vRecibo.Fecha = New Date(2031, 1, 5) : vRecibo.Monto = 80 : vRecibo.Saldo = 80 : vRecibo.Concepto = "Abono"
        vRecibo.Cierre_Id = 9 : vRecibo.Moneda = 1

        Dim vLlave = Token()
        Assert.Equal("", New WCFCuentasXCobrar().cxc_Recibos_Insert(vLlave, vRecibo))
        Assert.Equal("Abono", Escalar("Select Concepto From cxc_Recibos Where Empresa = 15002 And Tipo = 6 And Numero = '1'"))
        ' Delete works on the billing transaction the façade hands to the receipt.
        Assert.Equal("", New WCFCuentasXCobrar().cxc_Recibos_Delete(vLlave, 15002, 6, "1"))
        Assert.Equal(0, CInt(Escalar("Select Count(*) From cxc_Recibos Where Empresa = 15002")))
        ' A key that is not a login token is refused before any insert.
        Assert.Equal("Conexion invalid!", New WCFCuentasXCobrar().cxc_Recibos_Insert("no-es-una-llave", vRecibo))
    End Sub

    <Fact>
    Public Sub Facturacion_HoraDelServidor_YBarrasDeBotones()
        Dim vLlave = Token()
        Dim vServicio As New WCFFacturacion()
        ' The server time only has to fall within five minutes either side of the test machine's
        ' clock.
        Assert.InRange(vServicio.Obtiene_FechaServer(vLlave), Now.AddMinutes(-5), Now.AddMinutes(5))

        ' Inserts a bar option bound to F5, then checks the stored FX column directly.
        Assert.Equal("", vServicio.PV_Barra_Opcion_Insert(vLlave, New TRegBarra_Opcion With {.Nombre = "Cobrar15", .FX = "F5", .Barra = "Principal", .Texto = "Cobrar", .ImageIndex = "3", .ToolTip = "Cobrar la venta"}))
        Assert.Equal("F5", Escalar("Select FX From PV_Barra_Opcion Where Nombre = 'Cobrar15'"))
        Assert.Equal("", vServicio.PV_Barra_Opcion_Delete(vLlave, "Cobrar15"))
        Assert.Equal(0, CInt(Escalar("Select Count(*) From PV_Barra_Opcion Where Nombre = 'Cobrar15'")))
    End Sub

    <Fact>
    Public Sub Preventa_SeAnulaUnaVez_YSeDesbloquea()
        Escalar("Delete From PV_Preventa_Encabezado Where Emp_Id = 15005")
        ' Presales 7 and 8 both start in state 1. Seven is cancelled below and eight is unlocked
        ' below.
        Escalar("Insert Into PV_Preventa_Encabezado (Emp_Id, TipoDoc_Id, Suc_Id, Preventa_Id, Estado, Preventa_Tipo) Values (15005, 1, 1, 7, 1, 0)")
        Escalar("Insert Into PV_Preventa_Encabezado (Emp_Id, TipoDoc_Id, Suc_Id, Preventa_Id, Estado, Preventa_Tipo) Values (15005, 1, 1, 8, 1, 0)")
        Dim vLlave = Token()
        Dim vServicio As New WCFPreventa()

        Assert.Equal(1, vServicio.Preventa_Consultar_Estado(vLlave, 15005, 1, 1, 7))
        Assert.Equal("", vServicio.Preventa_Anula(vLlave, 15005, 1, 1, 7))
        ' Cancelling moves presale 7 from state 1 to state 3.
        Assert.Equal(3, vServicio.Preventa_Consultar_Estado(vLlave, 15005, 1, 1, 7))
        ' A cancelled presale is not cancelled again.
        Assert.Contains("anulada", vServicio.Preventa_Anula(vLlave, 15005, 1, 1, 7))
        Assert.Equal("", vServicio.Preventa_Desbloquear(vLlave, 15005, 1, 1, 8))
        ' Unlocking moves presale 8 from state 1 to state 0.
        Assert.Equal(0, vServicio.Preventa_Consultar_Estado(vLlave, 15005, 1, 1, 8))
    End Sub

    <Fact>
    Public Sub ColaDeContingencia_SinServicio_CuentaElIntento()
        ' 015 processes the queue of every company that has one; this company has no branch, so the
        ' row stays queued with one attempt more.
        Escalar("Delete From FE_Cola_Contingencia Where Emp_Id = 15003 And Factura_Id = 15003")
        ' The queued row starts with zero attempts and an empty error message.
        Escalar("Insert Into FE_Cola_Contingencia (Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id, Factura_Id, Cola_Origen, Cola_Intento, Cola_Fecha, Cola_MSG_ERROR, Cola_Ultima_Envio) " &
                "Values (15003, 1, 1, 3, 15003, 'PV', 0, '2031-03-15', '', '2031-03-15')")

        ' Processing returns False here; the row's attempt count rises from 0 to 1 and an error
        ' message is recorded.
        Assert.False(New WELVAVEX.ControlBussness.TFacturaElectronica().Procesa_Cola_Contingencia())
        Assert.Equal(1, CInt(Escalar("Select Cola_Intento From FE_Cola_Contingencia Where Emp_Id = 15003 And Factura_Id = 15003")))
        Assert.NotEqual("", CStr(Escalar("Select Cola_MSG_ERROR From FE_Cola_Contingencia Where Emp_Id = 15003 And Factura_Id = 15003")))
    End Sub
End Class
