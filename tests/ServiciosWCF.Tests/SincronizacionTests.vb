' Sets up registry values for seven more systems, then drives the sync, communication, file-upload
' and error-log services against the shared database. The fixture runs once before the tests and,
' through its base class, Maestro's registration too. Most tests clear their own company's rows
' first, call the service, then read the tables back through Escalar. Services that take a key are
' called with a fresh one from Token and again with a bad key, to show the refusal writes nothing.
' The mail and loyalty tests start local servers on ports picked at run time and point the
' services at them.
Imports System.IO
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' The synchronisation, communication and error services reach the façade's SincronizaAdmin,
''' Punto_Venta, Comunicacion, ERP, INVENTARIOS, Otros and LD_ChatBot systems: this fixture adds their registry keys
''' beside Maestro's, as the site's start.sh writes them.
''' </summary>
Public Class RegistroSincronizacion
    Inherits RegistroMaestro

    ''' <summary>
    ''' MyBase.New runs first, so Maestro's entries exist before these are added beside them in the
    ''' same registry folder.
    ''' </summary>
    Public Sub New()
        Dim carpeta = Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH")
        For Each vSistema In {"sincronizaadmin", "punto_venta", "comunicacion", "erp", "inventarios", "otros", "ld_chatbot"}
            ' Mono keeps its registry as folders of values.xml files under MONO_REGISTRY_PATH; one
            ' folder per system, named in lower case.
            Dim llave = Path.Combine(carpeta, "LocalMachine", "software", "cyvodor", "config", vSistema)
            Directory.CreateDirectory(llave)
            ' The connection string is escaped because it goes into XML, where an ampersand or
            ' angle bracket would break the file.
            File.WriteAllText(Path.Combine(llave, "values.xml"),
                "<values><value name=""Conexion"" type=""string"">" & Security.SecurityElement.Escape(Cadena) &
                "</value><value name=""Tipo"" type=""string"">MSSQL</value></values>")
        Next
    End Sub
End Class

''' <summary>
''' WCFSincronizar, WCFSincLocalToServer, WCFSincServertoLocal, WCFComunicacion and ManejoErrores as
''' the site creates them, with a token from the seeded login, over the SQL Server stand-in.
''' Companies 15000-15099 are these tests' own.
''' </summary>
Public Class SincronizacionTests
    Implements IClassFixture(Of RegistroSincronizacion)

    ''' <summary>
    ''' Logs in on each call, so every call receives a newly issued key.
    ''' </summary>
    Private Shared Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    ''' <summary>
    ''' Returns the first column of the first row; for deletes, inserts and updates the result is
    ''' ignored.
    ''' </summary>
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
    Public Sub SesionDeSincronizacion_SeRegistra_YSeConsultaPorSucursal()
        ' The detail rows go before their header, so a re-run starts from an empty session.
        Escalar("Delete From Sincronizacion_Detalle Where Emp_Id = 15001")
        Escalar("Delete From Sincronizacion_Encabezado Where Emp_Id = 15001")
        Dim vSesion As New TRegSincroniza With {.Emp_Id = 15001, .Tipo = "CAT", .Sinc_Id = 1, .Fecha = New Date(2026, 1, 2),
            .Estructura_Ruta = "estructura.xml", .Registros_Ruta = "registros.xml", .Usuarios_Ruta = "usuarios.xml", .Estado = "Sinc"}
        vSesion.Detalle = New DataSet
        Dim vArchivos = vSesion.Detalle.Tables.Add("Archivos")
        vArchivos.Columns.Add("Suc_Id", GetType(Integer))
        vArchivos.Columns.Add("Archivo", GetType(String))
        vArchivos.Rows.Add(7, "suc7.xml")
        Assert.True(New WCFSincronizar().Insert_Sincronizacion(vSesion))

        ' The lookup needs only the session keys plus the branch whose file is wanted.
        Dim vConsulta As New TRegSincroniza With {.Emp_Id = 15001, .Tipo = "CAT", .Sinc_Id = 1, .Suc_Id = 7}
        Assert.Equal("registros.xml", New WCFSincronizar().Ultima_Sincronizacion(vConsulta).Registros_Ruta)
        ' The detail's Archivo for branch 7 comes back in a column named Registros.
        Assert.Equal("suc7.xml", CStr(New WCFSincronizar().Lista_Sincronizacion_Detalle(vConsulta).Rows(0)("Registros")))
    End Sub

    ''' <summary>The currencies of company 15004: Colon unchanged since 2025-01-01, Dolar changed on 2025-07-01.</summary>
    Private Shared Function SesionDeMonedas(ParamArray pColumnas() As String) As TRegSincroniza
        ' Dolar's update date is later than the session date and Colon's is earlier, so only Dolar
        ' counts as changed since then.
        Escalar("Delete From Moneda Where Emp_Id = 15004")
        Escalar("Insert Into Moneda (Emp_Id, Moneda_Id, Moneda_Nombre, Moneda_Fec_Actualizacion) Values (15004, 1, 'Colon', '2025-01-01'), (15004, 2, 'Dolar', '2025-07-01')")
        Dim vSesion As New TRegSincroniza With {.Emp_Id = 15004, .Suc_Id = 1, .Grupo = 1, .Fecha = New Date(2025, 6, 1), .Detalle = New DataSet}
        Dim vTablas = vSesion.Detalle.Tables.Add("tablas")
        ' Each service reads a different description of the table, so the caller names the
        ' columns.
        For Each vColumna In pColumnas
            vTablas.Columns.Add(vColumna)
        Next
        Return vSesion
    End Function

    <Fact>
    Public Sub SesionDeSucursal_ListaLosRegistrosDeSusTablasCambiadosDesdeLaFecha()
        Dim vSesion = SesionDeMonedas("Tabla_Nombre", "Tabla_Grupo", "Tabla_Columnas", "Tabla_Filtros", "Tabla_CampoFiltro_Fecha", "Tabla_Llaves")
        ' One table described: group 1, the columns to send, the company filter, the update-date
        ' field and the key columns.
        vSesion.Detalle.Tables("tablas").Rows.Add("Moneda", 1, "Moneda_Id,Moneda_Nombre", "Emp_Id", "Moneda_Fec_Actualizacion", "Emp_Id,Moneda_Id")

        Dim vRegistros = New WCFSincronizar().Consulta_Detalle_Sucursal(vSesion).Tables("Moneda")

        ' Only the two listed columns come back, not every column of Moneda.
        Assert.Equal(2, vRegistros.Columns.Count)
        Assert.Equal("Dolar", CStr(Assert.Single(vRegistros.Rows.Cast(Of DataRow)())("Moneda_Nombre")))
    End Sub

    <Fact>
    Public Sub TransaccionesDeSucursal_SeListanEnLaEstructuraDeSuTabla()
        Dim vSesion = SesionDeMonedas("Tabla_Nombre", "Tabla_Llaves")
        vSesion.Detalle.Tables("tablas").Rows.Add("Moneda", "Emp_Id,Moneda_Id")

        Dim vDatos = New WCFSincronizar().Consulta_Detalle_Transacciones(vSesion)

        ' The structure and its record joined in that order by the same separator.
        Dim vEstructura = CStr(vDatos.Tables("Estructura").Rows(0)("Cadena")).Split("¤"c)
        ' Each record is one Cadena string; Single asserts that only the changed currency is
        ' listed.
        Dim vRegistro = CStr(Assert.Single(vDatos.Tables("Moneda").Rows.Cast(Of DataRow)())("Cadena")).Split("¤"c)
        Assert.Equal(vEstructura.Length, vRegistro.Length)
        ' The field is located by the structure's column names, compared in lower case.
        Assert.Equal("Dolar", vRegistro(Array.FindIndex(vEstructura, Function(c) c.ToLower = "moneda_nombre")))
    End Sub

    <Fact>
    Public Sub ConteoDeCaja_SeSube_SoloConLlave()
        Escalar("Delete From Bitacora_Conteo_Tablas Where Emp_Id = 15002")
        Dim vConteo As New TRegBitacoraConteoTablas With {.Emp_id = 15002, .Suc_id = 1, .Caja_id = 3, .Tabla = "Moneda",
            .Conteo_Online = 5, .Conteo_Local = 4, .Estado = "DIF"}
        ' An empty answer means the count was stored.
        Assert.Equal("", New WCFSincLocalToServer().Sincr_BitacoraConteos(Token(), vConteo))
        Assert.Equal(4, CInt(Escalar("Select Conteo_Local From Bitacora_Conteo_Tablas Where Emp_Id = 15002 And Tabla = 'Moneda'")))

        ' This service's bad-key message is the accented spelling.
        Assert.Equal("Conexión inválida!", New WCFSincLocalToServer().Sincr_BitacoraConteos("no-es-una-llave", vConteo))
        ' Still one row: the rejected call added nothing, and the first call added exactly one.
        Assert.Equal(1, CInt(Escalar("Select Count(*) From Bitacora_Conteo_Tablas Where Emp_Id = 15002")))
    End Sub

    <Fact>
    Public Sub Monedas_BajanALaCaja_YDespuesSoloLosCambios()
        Escalar("Delete From Moneda Where Emp_Id = 15003")
        Escalar("Delete From PV_Sincroniza_Tablas_Caja Where Emp_id = 15003")
        Escalar("Insert Into Moneda (Emp_Id, Moneda_Id, Moneda_Nombre, Moneda_Fec_Actualizacion) Values (15003, 1, 'Colon', '2025-01-01'), (15003, 2, 'Dolar', '2025-01-01')")
        Dim llave = Token()
        Dim vServicio As New WCFSincServertoLocal

        ' The seeded Moneda is in the register's list, never synced, and among the tables of priority A.
        Dim vLista = vServicio.Sinc_ServerToLocal_Tablas(llave, 15003, 1, 1).Tables(0).Select("Tabla_Nombre = 'Moneda'")
        ' A null sync date marks a table the register has never synced.
        Assert.True(IsDBNull(Assert.Single(vLista)("Tabla_Fec_Sincroniza")))
        Assert.Single(vServicio.Sinc_ServerToLocal_Tablas_Prioridad(llave, "A").Tables(0).Select("Tabla_Nombre = 'Moneda'"))
        ' A bad key gets Nothing rather than an empty set.
        Assert.Null(vServicio.Sinc_ServerToLocal_Tablas_Prioridad("no-es-una-llave", "A"))

        ' First sync: both currencies of the company; asked for the quantity, only their count.
        Assert.Equal(2, vServicio.Sincronizacion_ServerToLocal_Data(llave, "Moneda", 15003, 1, 1, 0, 1, "A.*", False).Tables("Moneda").Rows.Count)
        ' With the last argument True, the table holds one row whose Cantidad is the count.
        Assert.Equal(2, CInt(vServicio.Sincronizacion_ServerToLocal_Data(llave, "Moneda", 15003, 1, 1, 0, 1, "A.*", True).Tables("Moneda").Rows(0)("Cantidad")))

        ' Once the register records its sync, only what changed after it comes down.
        Assert.True(vServicio.Sinc_ServerToLocal_ActualizaFecha(llave, "Moneda", 15003, 1, 1, New Date(2025, 6, 1)))
        ' Moves Dolar past the sync date just recorded, while Colon stays before it.
        Escalar("Update Moneda Set Moneda_Fec_Actualizacion = '2025-07-01' Where Emp_Id = 15003 And Moneda_Id = 2")
        Dim vCambios = vServicio.Sincronizacion_ServerToLocal_Data(llave, "Moneda", 15003, 1, 1, 0, 1, "A.*", False).Tables("Moneda")
        Assert.Equal("Dolar", CStr(Assert.Single(vCambios.Rows.Cast(Of DataRow)())("Moneda_Nombre")))

        ' The initial load of a register takes everything again, whatever it recorded.
        Assert.Equal(2, vServicio.SincronizacionInicial_ServerToLocal_Data(llave, "Moneda", 15003, 1, 1, 0, 1, "A.*").Tables("Moneda").Rows.Count)
    End Sub

    <Fact>
    Public Sub ChatBot_SeSincroniza_SoloConLlave()
        Escalar("Delete From Chat_Sincroniza_Tablas Where Tabla_Origen_Nombre = 'CHAT15007'")
        Escalar("Insert Into Chat_Sincroniza_Tablas (Tabla_Origen_Nombre, Tabla_Orden, Error_Mensaje) Values ('CHAT15007', 1, 'pendiente')")
        ' A sync of the table first clears its message on the server.
        Dim vServicio As New WCFSincServertoLocal
        ' The bad key is rejected before the message is cleared.
        vServicio.Sincronizar_ServerToChatBot_Data("no-es-una-llave", "CHAT15007", 15007, "1", Date.Now)
        Assert.Equal("pendiente", CStr(Escalar("Select Error_Mensaje From Chat_Sincroniza_Tablas Where Tabla_Origen_Nombre = 'CHAT15007'")))
        vServicio.Sincronizar_ServerToChatBot_Data(Token(), "CHAT15007", 15007, "1", Date.Now)
        Assert.NotEqual("pendiente", CStr(Escalar("Select Error_Mensaje From Chat_Sincroniza_Tablas Where Tabla_Origen_Nombre = 'CHAT15007'")))
    End Sub

    <Fact>
    Public Sub Correo_SaleAlServidorDeCorreo()
        ' A folder unique to this run, so only this test's messages are counted.
        Dim vCarpeta = Path.Combine(Path.GetTempPath(), "smtp015-" & Guid.NewGuid().ToString("N"))
        ' Port 0 lets the system choose a free port, read back through Port for the mail settings.
        Dim vServidor As New SmtpStandIn.SmtpReceiver(0, vCarpeta)
        vServidor.Start()
        Try
            Escalar("Delete From Parametro_Generales Where Parametro_Nombre In ('MailServerAddress', 'MailPort')")
            Escalar("Insert Into Parametro_Generales (Parametro_Nombre, Parametro_Valor) Values ('MailServerAddress', '127.0.0.1'), ('MailPort', @p0)", vServidor.Port.ToString)
            Dim vCorreo As New TRegEmail With {.From = "caja@example.com", ._To = "tienda@example.com", .Subject = "Cierre 15004", .Body = "Cierre de caja"}
            Assert.Equal("", New WCFComunicacion().Email_Send(Token(), vCorreo))
            ' Exactly one message was written, and its headers carry the subject.
            Assert.Contains("Subject: Cierre 15004", File.ReadAllText(Assert.Single(Directory.GetFiles(vCarpeta, "*.eml"))))
            ' A message with no recipient: the server refuses it and the caller gets the error.
            vCorreo._To = ""
            Assert.NotEqual("", New WCFComunicacion().Email_Send(Token(), vCorreo))
            ' The refused message left no second file.
            Assert.Single(Directory.GetFiles(vCarpeta, "*.eml"))
        Finally
            ' Stopped in Finally, so the listener is released even when an assertion fails.
            vServidor.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub Archivo_SeGuardaEnLaCarpeta_YNoFueraDeElla()
        ' A folder of the site, named from its root.
        Dim vNombre = "subida015-" & Guid.NewGuid().ToString("N")
        ' The folder sits under the site's base directory, but UploadFile gets only its relative
        ' name.
        Dim vCarpeta = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, vNombre)
        Directory.CreateDirectory(vCarpeta)
        Assert.True(New WCFComunicacion().UploadFile(vNombre, "ventas.txt", New Byte() {104, 111, 108, 97}))
        Assert.Equal("hola", File.ReadAllText(Path.Combine(vCarpeta, "ventas.txt")))

        ' A name that climbs out of the folder is refused, and so is a folder outside the site.
        Assert.False(New WCFComunicacion().UploadFile(vNombre, "../fuera015.txt", New Byte() {1}))
        ' Nothing was written one level up, in the base directory.
        Assert.False(File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "fuera015.txt")))
        Dim vFuera = Path.Combine(Path.GetTempPath(), vNombre)
        Directory.CreateDirectory(vFuera)
        ' An absolute folder outside the base directory is refused even with a plain file name.
        Assert.False(New WCFComunicacion().UploadFile(vFuera, "ventas.txt", New Byte() {1}))
        Assert.False(File.Exists(Path.Combine(vFuera, "ventas.txt")))
    End Sub

    <Fact>
    Public Sub MensajeDeError_SeGuarda()
        Escalar("Delete From Msg_Mensaje Where Emp_Id = 15006")
        ' An empty answer means the message was saved; the full text goes to its own column.
        Assert.Equal("", New ManejoErrores().Msg_Message_Save(15006, 1, 2, 2, New Date(2026, 1, 2), "E15", "Sin conexion", "Sin conexion con el servidor"))
        Assert.Equal("Sin conexion con el servidor", CStr(Escalar("Select Mensaje_Descripcion_Full From Msg_Mensaje Where Emp_Id = 15006 And Mensaje_Codigo = 'E15'")))
    End Sub

    ' Sync of a sale paid with the loyalty e-wallet: the sale goes to the loyalty API with its till's
    ' terminal (the till's host), and the card earns the plan's 5 % of the total. A till and customer of
    ' the seeded company 7015 (its country format lets a till be made).
    <Fact>
    Public Sub SincrFactura_PagadaConMonedero_AcumulaEnLaTarjeta()
        ' Reads the non-public static key of TLealtad by reflection and hands it to the test API
        ' server, so both ends use the same key.
        Dim vClave = CStr(GetType(WELVAVEX.PlanLealtad.TLealtad).GetField("Valor_Llave_AES", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing))
        ' Binding port 0 gets a free port; the listener is stopped so the API server can take that
        ' port next.
        Dim vPuerto As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        vPuerto.Start()
        Dim vUrl = "http://127.0.0.1:" & CType(vPuerto.LocalEndpoint, Net.IPEndPoint).Port
        vPuerto.Stop()
        Using vApi As New LealtadApi.LealtadApiServer(vClave)
            ' Plan 7 pays 5 %; the same 7 and 1 are passed to the card activation below.
            vApi.AgregarPlan(7, 1, 5, "Monedero 5%")
            vApi.Start(vUrl & "/")
            ' The answer is "ID:" and the new till's id, so Substring(3) keeps the number.
            Dim vCaja = CInt(New WCFCatalogoAux().Caja_Insert(Token(), New TRegCaja With {.Emp_Id = 7015, .Suc_Id = 1, .Nombre = "Caja monedero", .Host = "PC-7015"}).Substring(3))
            Dim vCliente As New TRegCliente With {.Emp_Id = 7015, .Nombre = "Ana Monedero", .Tipo_Id = 1}
            ' Every writable, non-indexed String property still Nothing is set to empty text, so
            ' the insert gets no nulls for fields left unset.
            For Each vTexto In GetType(TRegCliente).GetProperties().Where(Function(p) p.PropertyType Is GetType(String) AndAlso p.CanWrite AndAlso p.GetIndexParameters().Length = 0 AndAlso p.GetValue(vCliente) Is Nothing)
                vTexto.SetValue(vCliente, "")
            Next
            Dim vCliente_Id = CLng(New WCFCatalogoAux().Cliente_Insert(Token(), vCliente).Substring(3))
            ' The tick count without its first eight digits makes a card number new on each run.
            Dim vTarjeta = "70" & Date.Now.Ticks.ToString().Substring(8)
            Dim vLealtad As New WELVAVEX.PlanLealtad.TLealtad()
            ' An empty Msg_Error means the card is active and can receive the accumulation.
            Assert.Equal("", vLealtad.Activar_Tarjeta(vUrl & "/Api/Tarjeta/Activar_Tarjeta", "llave", 7015, 1, vCaja, 0, "PC-7015", "5", 7, 1, vTarjeta, False, "", 10).Msg_Error)

            Dim vDatos = FacturaInsertTests.Venta(7015, 501L, 1)
            ' Every table's first row moves to the till just made, so the sale is sent with that
            ' till's host as terminal.
            For Each vTabla As DataTable In vDatos.Tables
                vTabla.Rows(0)("Caja_Id") = vCaja
            Next
            vDatos.Tables("Encabezado").Rows(0)("Cliente_Id") = vCliente_Id
            vDatos.Tables("Encabezado").Rows(0)("MonederoTarj_id") = vTarjeta
            ' Venta has no Preventa_Id column; the sync reads it, so it is added with 0.
            vDatos.Tables("Encabezado").Columns.Add("Preventa_Id", GetType(Integer))
            vDatos.Tables("Encabezado").Rows(0)("Preventa_Id") = 0
            ' The detail line is flagged to accumulate on the card at 5 %.
            vDatos.Tables("Detalle").Columns.Add("AcumMonedero", GetType(Integer))
            vDatos.Tables("Detalle").Columns.Add("PorcMonedero", GetType(Double))
            vDatos.Tables("Detalle").Rows(0)("AcumMonedero") = 1
            vDatos.Tables("Detalle").Rows(0)("PorcMonedero") = 5.0
            ' The payment line is set to type 7 with the card, the e-wallet payment this test is
            ' about.
            vDatos.Tables("FormaPago").Rows(0)("Tipo_Id") = 7
            vDatos.Tables("FormaPago").Rows(0)("MonederoTarj_Id") = vTarjeta

            ' The third argument is the base address of the loyalty API the sync calls.
            Dim vRespuesta = New WCFSincLocalToServer().Sincr_Factura(Token(), vDatos, vUrl)
            Assert.True(vRespuesta = "", vRespuesta)
            ' Precision 2 rounds both values to two decimals before comparing, so float noise in
            ' the balance does not fail the test.
            Assert.Equal(15.65, vLealtad.Consulta_Tarjeta(vUrl & "/Api/Tarjeta/Consulta_Tarjeta", "llave", 7015, 1, vTarjeta, False, 0).Tarjeta_Disponible, 2)
        End Using
    End Sub
End Class
