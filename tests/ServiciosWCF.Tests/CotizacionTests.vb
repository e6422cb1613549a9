' Exercises the Express quotation operations of WCFExpress against the database. Each test logs in
' through WCFSeguridad for a session key and creates a quotation with Insertar. It then checks the
' quotation by querying Exp_Cotizacion_Encabezado and Exp_Cotizacion_Detalle with TQuery, or by
' reading it back through Cotizacion_ListKey. The mail test builds a company, branch, supplier,
' agency and article through the catalogue services, points the shared mail settings at a local
' SMTP receiver and writes a template into EsquemaEmail. Its Finally block puts the saved settings
' back and deletes the template.
Imports System.IO
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' The Express quotation job through WCFExpress as the site creates it. Company 19070 is these tests' own.
''' </summary>
Public Class CotizacionTests
    Implements IClassFixture(Of RegistroCatalogoAux23)

    Private Const Emp As Integer = 19070

    ''' <summary>A quotation of company 19070 with two lines (one without quantity), through WCFExpress; its id.</summary>
    Private Function Insertar(llave As String, Optional empresa As Integer = Emp, Optional cliente As String = "Cliente 19070", Optional agenciaId As Integer = 1) As Integer
        ' Builds the DataSet that Cotizacion_Insert takes: one header row in table Encabezado and
        ' the lines in table Detalle, every column typed Object so each value keeps its own
        ' runtime type.
        Dim datos As New DataSet
        Dim encabezado = datos.Tables.Add("Encabezado")
        For Each columna In {"Emp_Id", "CC_id", "Suc_Id", "Cotizacion_Precio_total", "Cotizacion_Cliente", "Cotizacion_Contacto",
                             "Cotizacion_Direccion", "Cotizacion_Email", "Cotizacion_Telefono", "Cotizacion_Usuario", "Cotizacion_Fec_ingreso", "Agencia_Id"}
            encabezado.Columns.Add(columna, GetType(Object))
        Next
        ' The header total of 300 is the counted line alone, 3 × 100; the second line adds 0 × 50
        ' = 0.
        encabezado.Rows.Add(empresa, 1, 1, 300.0, cliente, "Contacto", "Direccion", "c@x.com", "5555", "admin", Today, agenciaId)
        Dim detalle = datos.Tables.Add("Detalle")
        For Each columna In {"Articulo_Id", "Cotizacion_cantidad", "Cotizacion_Precio"}
            detalle.Columns.Add(columna, GetType(Object))
        Next
        detalle.Rows.Add("CAFE-19070", 3.0, 100.0)
        detalle.Rows.Add("TE-19070", 0.0, 50.0)

        ' Success is the text ID: followed by the new id, so ID:57 gives 57; any other reply fails
        ' the assertion before Substring runs.
        Dim respuesta = New WCFExpress().Cotizacion_Insert(llave, datos)
        Assert.StartsWith("ID:", respuesta)
        Return CInt(respuesta.Substring(3))
    End Function

    <Fact>
    Public Sub Cotizacion_Insert_GuardaEncabezadoYSoloLineasConCantidad()
        ' Only the session key is kept; every service call below takes it as first argument.
        Dim llave = New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
        Dim cotizacionId = Insertar(llave)

        ' Reads back through the data-access layer instead of the service, filtering on company
        ' and quotation id together.
        Dim t As New TTransaction(New Acceso_MSSQLServer(RegistroMaestro.Cadena, TipoBaseDatos.MSSQL))
        Dim q As New TQuery(t.Conexion)
        q.Selected(New TField("A", "Cotizacion_Cliente"))
        q.From(New TFrom("Exp_Cotizacion_Encabezado", "A"))
        q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Emp))
        q.Where(New TField("A", "Cotizacion_Id"), OperadoresFiltros.Igual, New TValue(cotizacionId))
        Assert.True(q.Open(), q.MSG_Error)
        Assert.Equal("Cliente 19070", CStr(q.Data.Rows(0)("Cotizacion_Cliente")))

        Dim lineas As New TQuery(t.Conexion)
        lineas.Selected(New TField("A", "Articulo_Id"))
        lineas.From(New TFrom("Exp_Cotizacion_Detalle", "A"))
        lineas.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Emp))
        lineas.Where(New TField("A", "Cotizacion_Id"), OperadoresFiltros.Igual, New TValue(cotizacionId))
        Assert.True(lineas.Open(), lineas.MSG_Error)
        t.Conexion.Close()
        ' Exactly one stored line, CAFE-19070 with quantity 3; the zero-quantity TE-19070 must be
        ' absent.
        Assert.Equal({"CAFE-19070"}, lineas.Data.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Articulo_Id"))).ToArray())
    End Sub

    <Fact>
    Public Sub Cotizacion_ListKey_DevuelveElEncabezadoGuardado()
        Dim llave = New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
        Dim cotizacionId = Insertar(llave)

        Dim datos = New WCFExpress().Cotizacion_ListKey(llave, Emp, 1, 0, cotizacionId)

        Assert.NotNull(datos)
        Assert.Equal("Cliente 19070", CStr(datos.Tables("Encabezado").Rows(0)("Cotizacion_Cliente")))
    End Sub

    <Fact>
    Public Sub Cotizacion_EnviarCotizacion_VaDeLaSucursalALaAgenciaDelProveedor()
        ' The whole login result is kept because Empresa_Insert and Sucursal_Insert also take the
        ' user object.
        Dim usuario = New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0)
        Dim llave = usuario.Llave
        Dim empresa = New WCFCatalogo().Empresa_Insert(llave, New TRegEmpresa With {.Nombre = "Empresa 19070"}, usuario)
        Assert.StartsWith("ID:", empresa)
        Dim empId = CInt(empresa.Substring(3))
        ' This branch email is one of the two addresses the sent mail must contain; the agency
        ' email below is the other.
        Dim sucursal = New WCFCatalogo().Sucursal_Insert(usuario, New TRegSucursal With {.Emp_Id = empId, .Nombre = "Tienda 19070", .Email = "tienda19070@example.com", .Fec_Apertura = Today})
        Assert.StartsWith("ID:", sucursal)
        Dim proveedor = New WCFCatalogo().Proveedor_Insert(llave, New TRegProveedor With {.Emp_Id = empId, .Nombre = "Proveedor 19070"})
        Assert.StartsWith("ID:", proveedor)
        Dim agencia As New TRegProveedorAgencia With {.Emp_Id = empId, .Prov_Id = CInt(proveedor.Substring(3)), .Nombre = "Agencia 19070", .Email = "agencia19070@example.com"}
        Dim agenciaId = New WCFCatalogoAux3().Sucursal_Proveedor_Insert(llave, agencia)
        Assert.StartsWith("ID:", agenciaId)
        ' The quotation's client is the supplier: its lines are read with the article's price at that supplier's agency.
        Dim articulo As New TRegArticulo
        articulo.Initialize()
        articulo.Emp_Id = empId
        articulo.Articulo_Id = "CAFE-19070"
        articulo.Nombre = "Cafe 19070"
        Assert.Equal("ID:CAFE-19070", New WCFCatalogo().Articulo_Insert(llave, articulo))
        ' Cost 100 for the article at the new agency; an empty reply is success.
        Assert.Equal("", New WCFCatalogoAux3().Articulo_x_Proveedor_Agencia_Insert(llave, New TRegArticuloXProveedorAgencia With {
            .Emp_Id = empId, .Articulo_Id = "CAFE-19070", .Prov_Id = agencia.Prov_Id, .Agencia_Id = CInt(agenciaId.Substring(3)), .Costo = 100}))
        ' Quotation under the new company and agency; Insertar still adds the zero-quantity
        ' TE-19070 line, which must not come back.
        Dim cotizacionId = Insertar(llave, empId, CStr(agencia.Prov_Id), CInt(agenciaId.Substring(3)))
        Dim datos = New WCFExpress().Cotizacion_ListKey(llave, empId, 1, 0, cotizacionId)
        Dim linea = Assert.Single(datos.Tables("Detalle").Rows.Cast(Of DataRow))
        Assert.Equal({"CAFE-19070", "Cafe 19070"}, {CStr(linea("Articulo_Id")), CStr(linea("Articulo_Nombre"))})
        ' 3 and 100 are the quantity and price Insertar gave CAFE-19070.
        Assert.Equal({3.0, 100.0}, {CDbl(linea("Detalle_Cantidad")), CDbl(linea("Detalle_Cotizacion_Precio_total"))})
        ' The caller adds the totals it shows to the header it sends.
        datos.Tables("Encabezado").Columns.Add("Cotizacion_Impuesto", GetType(Double), "39")
        datos.Tables("Encabezado").Columns.Add("Cotizacion_Costo_Neto", GetType(Double), "339")

        ' A fresh folder per run, so GetFiles below sees only this run's message.
        Dim carpeta = Path.Combine(Path.GetTempPath(), "smtp19070-" & Guid.NewGuid().ToString("N"))
        ' The port used is read back from servidor.Port after Start rather than taken from the 0
        ' given here.
        Dim servidor As New SmtpStandIn.SmtpReceiver(0, carpeta)
        servidor.Start()
        Dim t As New TTransaction(New Acceso_MSSQLServer(RegistroMaestro.Cadena, TipoBaseDatos.MSSQL))
        Dim antes As New TQuery(t.Conexion)
        antes.Selected(New TField("A", "Parametro_Nombre"))
        antes.Selected(New TField("A", "Parametro_Valor"))
        antes.From(New TFrom("Parametro_Generales", "A"))
        Assert.True(antes.Open(), antes.MSG_Error)
        ' Saves every general parameter by name, so the Finally block can restore
        ' MailServerAddress and MailPort or leave them absent if they were missing.
        Dim valores = antes.Data.Rows.Cast(Of DataRow).ToDictionary(Function(r) CStr(r("Parametro_Nombre")), Function(r) r("Parametro_Valor"))
        Try
            Correo(t, "127.0.0.1", servidor.Port.ToString)
            ' The second section carries the per-line tags [CODIGO] and [CANTIDAD]; the checks
            ' below expect the quotation id, user admin, the article code and the quantity with
            ' two decimals in their place.
            Plantilla(t, {"<p>Cotizacion [NUMERO_Cotizacion] de [Cotizacion_UsuarioES]</p>", "<p>[CODIGO] [CANTIDAD]</p>"})
            Dim param As New ParamFilter With {.Empresa = empId, .Sucursal = CInt(sucursal.Substring(3)), .Proveedor = CInt(proveedor.Substring(3)),
                                               .Agencia = CInt(agenciaId.Substring(3)), .Id = cotizacionId}
            Assert.Equal("", New WCFExpress().Cotizacion_EnviarCotizacion(llave, param, datos))
            Dim mensaje = File.ReadAllText(Assert.Single(Directory.GetFiles(carpeta, "*.eml")))
            Assert.Contains("tienda19070@example.com", mensaje)
            Assert.Contains("agencia19070@example.com", mensaje)
            Assert.Contains("<p>Cotizacion " & cotizacionId & " de admin</p>", mensaje)
            Assert.Contains("<p>CAFE-19070 3.00</p>", mensaje)
        Finally
            ' Runs even when an assertion fails; a key missing from valores passes Nothing, which
            ' Correo takes as leave absent.
            servidor.Stop()
            Plantilla(t, {})
            Correo(t, If(valores.ContainsKey("MailServerAddress"), valores("MailServerAddress"), Nothing), If(valores.ContainsKey("MailPort"), valores("MailPort"), Nothing))
            t.Conexion.Close()
        End Try
    End Sub

    ''' <summary>The quotation mail's template (EsquemaEmail of type 8, which no operation of the site writes): section n+1 is html(n).</summary>
    Private Shared Sub Plantilla(t As TTransaction, html As String())
        ' Deletes every type 8 section first, so each call replaces the template instead of adding
        ' to it; an empty array leaves no template at all.
        Dim borrar As New TDelete(t.Conexion)
        borrar.Table = "EsquemaEmail"
        borrar.Where(New TField("Email_Tipo"), OperadoresFiltros.Igual, New TValue(8))
        Assert.True(borrar.Execute(), borrar.MSG_Error)
        For i = 0 To html.Length - 1
            Dim poner As New TInsert(t.Conexion)
            poner.Table = "EsquemaEmail"
            ' Sections are numbered from 1, so html(1) becomes section 2. CObj on the first value
            ' makes the tuples' second item Object, so integers and strings share one array.
            For Each par In {("Email_Tipo", CObj(8)), ("Email_Seccion", i + 1), ("Email_Posicion", 1), ("Email_Html", html(i)), ("Email_Etiquetas", "[NUMERO_Cotizacion]|[Cotizacion_UsuarioES]")}
                poner.Into(par.Item1, New TValue(par.Item2))
            Next
            Assert.True(poner.Execute(), poner.MSG_Error)
        Next
    End Sub

    ''' <summary>The shared mail settings of Parametro_Generales (Nothing: none).</summary>
    Private Shared Sub Correo(t As TTransaction, servidor As Object, puerto As Object)
        ' Each of the two settings is deleted, then rewritten only when a value is given, which is
        ' how a setting that was missing before is restored as missing.
        For Each par In {("MailServerAddress", servidor), ("MailPort", puerto)}
            Dim borrar As New TDelete(t.Conexion)
            borrar.Table = "Parametro_Generales"
            borrar.Where(New TField("Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(par.Item1))
            Assert.True(borrar.Execute(), borrar.MSG_Error)
            If par.Item2 Is Nothing OrElse IsDBNull(par.Item2) Then Continue For
            Dim poner As New TInsert(t.Conexion)
            poner.Table = "Parametro_Generales"
            poner.Into("Parametro_Nombre", New TValue(par.Item1))
            poner.Into("Parametro_Valor", New TValue(par.Item2))
            Assert.True(poner.Execute(), poner.MSG_Error)
        Next
    End Sub
End Class
