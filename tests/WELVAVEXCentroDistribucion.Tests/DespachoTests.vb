' Checks that TDespacho.Enviar_Factura_Email sends the invoice mail through a local SMTP receiver,
' which saves each message it gets as an .eml file in a temporary folder. The test first builds a
' company, its CEDI branch and that branch's parameters, including the billing manager's address.
' It then replaces the type-7 rows of EsquemaEmail and points MailServerAddress and MailPort in
' Parametro_Generales at the receiver. Plantilla and Correo always delete before they insert, so
' calling either one again replaces its earlier state. The Finally block relies on this to remove
' the template and to write back the mail settings read before Correo changed them.
Imports System.IO
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.CentroDistribucion
Imports Xunit

''' <summary>The invoice e-mail of a CEDI pre-invoice (TDespacho.Enviar_Factura_Email, as 015 TInventario calls it).</summary>
Public Class DespachoCorreoTests

    ''' <summary>The invoice mail's template (EsquemaEmail of type 7, which no operation of the site writes): one row per section.</summary>
    Private Shared Sub Plantilla(pFilas As (Seccion As Integer, Html As String, Etiquetas As String)())
        ' Deleting every type-7 row first makes this a full replace, so Plantilla({}) in cleanup
        ' leaves the table with no template rows at all.
        Dim vBorrar As New TDelete(Conexion())
        vBorrar.Table = "EsquemaEmail"
        vBorrar.Where(New TField("Email_Tipo"), OperadoresFiltros.Igual, New TValue(7))
        Assert.True(vBorrar.Execute(), vBorrar.MSG_Error)
        For Each vFila In pFilas
            Dim vPoner As New TInsert(Conexion())
            vPoner.Table = "EsquemaEmail"
            ' CObj on the first pair makes the array's element type (String, Object), so the
            ' integer and string values fit in one tuple type; every row gets position 1, and rows
            ' differ only by Email_Seccion.
            For Each vPar In {("Email_Tipo", CObj(7)), ("Email_Seccion", vFila.Seccion), ("Email_Posicion", 1), ("Email_Html", vFila.Html), ("Email_Etiquetas", vFila.Etiquetas)}
                vPoner.Into(vPar.Item1, New TValue(vPar.Item2))
            Next
            Assert.True(vPoner.Execute(), vPoner.MSG_Error)
        Next
    End Sub

    ''' <summary>The shared mail settings of Parametro_Generales (Nothing: none).</summary>
    Private Shared Sub Correo(pServidor As Object, pPuerto As Object)
        ' Each setting is deleted whether or not a new value follows, so passing Nothing leaves
        ' the setting absent, the same as if it never existed.
        For Each vPar In {("MailServerAddress", pServidor), ("MailPort", pPuerto)}
            Dim vBorrar As New TDelete(Conexion())
            vBorrar.Table = "Parametro_Generales"
            vBorrar.Where(New TField("Parametro_Nombre"), OperadoresFiltros.Igual, New TValue(vPar.Item1))
            Assert.True(vBorrar.Execute(), vBorrar.MSG_Error)
            ' Both Nothing and DBNull mean "no row": cleanup passes Nothing for names the snapshot
            ' lacked, and a stored null value comes back as DBNull.
            If vPar.Item2 Is Nothing OrElse IsDBNull(vPar.Item2) Then Continue For
            Dim vPoner As New TInsert(Conexion())
            vPoner.Table = "Parametro_Generales"
            vPoner.Into("Parametro_Nombre", New TValue(vPar.Item1))
            vPoner.Into("Parametro_Valor", New TValue(vPar.Item2))
            Assert.True(vPoner.Execute(), vPoner.MSG_Error)
        Next
    End Sub

    ''' <summary>
    ''' The assertions cover the recipient, the title tag filled from invoice 41 and pre-invoice 9,
    ''' the detail row, and the footer total.
    ''' </summary>
    <Fact>
    Public Sub El_correo_de_la_factura_se_envia_con_el_total_en_el_pie()
        ' A company and its CEDI branch, whose address sends the mail, and its billing manager, who gets it.
        Dim vUsuario As New TRegSegUsuario With {.Usuario_Id = 1, .Rol_Id = 1}
        Dim vNueva As New WELVAVEX.Catalogos.TEmpresa(Conexion())
        vNueva.Usuario = vUsuario
        vNueva.Col = New TRegEmpresa With {.Nombre = "Empresa CEDI"}
        Assert.True(vNueva.Insert(), vNueva.MSG_Error)
        Dim vEmpresa = vNueva.Col.Emp_Id
        Dim vSucursal As New WELVAVEX.Catalogos.TSucursal(Conexion())
        vSucursal.Usuario = vUsuario
        vSucursal.Col = New TRegSucursal With {.Emp_Id = vEmpresa, .Nombre = "CEDI", .Email = "cedi@example.com", .Fec_Apertura = Today}
        Assert.True(vSucursal.Insert(), vSucursal.MSG_Error)
        Dim vParametros As New Welvavex.Parametros.TParametrosSucursal(Conexion())
        Assert.True(vParametros.Load(vEmpresa, vSucursal.Col.Suc_Id), vParametros.MSG_Error)
        ' Any writable String setting that Load left as Nothing is set to "", so Save writes empty
        ' text rather than null for every setting the new branch has no value for.
        For Each vTexto In GetType(TRegParamSucursal).GetProperties().Where(Function(p) p.PropertyType Is GetType(String) AndAlso p.CanWrite AndAlso p.GetValue(vParametros.Param) Is Nothing)
            vTexto.SetValue(vParametros.Param, "")
        Next
        ' Company and branch are set explicitly so that Save writes to the new branch's
        ' parameters.
        vParametros.Param.Empresa = vEmpresa
        vParametros.Param.Sucursal = vSucursal.Col.Suc_Id
        vParametros.Param.Email_Encargado_Facturacion = "facturacion@example.com"
        Assert.True(vParametros.Save(), vParametros.MSG_Error)

        ' One invoice of the pre-invoice, one line.
        Dim vLineas As New DataTable()
        For Each vColumna In {"Articulo_Id", "Articulo_Nombre", "Detalle_Cantidad", "Detalle_Precio_Unitario", "Detalle_Descuento_Monto", "Detalle_Gasto_Monto", "Detalle_Impuesto_Monto", "Detalle_Total"}
            vLineas.Columns.Add(vColumna, GetType(Object))
        Next
        ' The assertions expect the quantity 2.0 to appear as "2.00" next to the article name.
        vLineas.Rows.Add("A1", "Arroz", 2.0, 100.0, 0.0, 0.0, 25.0, 250.0)
        Dim vFactura As New TRegFactura With {.Factura_Id = 41, .Cliente = "Cliente 41", .Subtotal = 200, .Impuesto = 50, .Total = 250, .Detalle = New DataSet()}
        vFactura.Detalle.Tables.Add(vLineas)
        Dim vFacturas As New TRegArrayFacturas With {.Lista = {vFactura}}

        ' A GUID-named folder per run keeps earlier messages out, so Assert.Single sees only this
        ' test's mail.
        Dim vCarpeta = Path.Combine(Path.GetTempPath(), "smtp012-" & Guid.NewGuid().ToString("N"))
        ' The receiver is created with port 0, and Correo later writes whatever vServidor.Port
        ' reports, so the settings always match the receiver.
        Dim vServidor As New SmtpStandIn.SmtpReceiver(0, vCarpeta)
        vServidor.Start()
        ' Snapshot of every general parameter, taken before Correo overwrites the mail settings,
        ' so Finally can write back what was there.
        Dim vAntes As New TQuery(Conexion())
        vAntes.Selected(New TField("A", "Parametro_Nombre"))
        vAntes.Selected(New TField("A", "Parametro_Valor"))
        vAntes.From(New TFrom("Parametro_Generales", "A"))
        Assert.True(vAntes.Open(), vAntes.MSG_Error)
        Dim vValores = vAntes.Data.Rows.Cast(Of DataRow).ToDictionary(Function(r) CStr(r("Parametro_Nombre")), Function(r) r("Parametro_Valor"))
        Try
            ' The port goes in as text because the settings table stores values under
            ' Parametro_Valor.
            Correo("127.0.0.1", vServidor.Port.ToString)
            ' A footer row that holds a single tag, with no "|" in its list.
            Plantilla({(1, "<p>[TITULO]</p>", "[TITULO]"), (2, "<p>[Descripcion] [Cantidad]</p>", ""), (3, "<p>Total [TOTAL]</p>", "[TOTAL]")})

            Dim vDespacho As New TDespacho(Conexion())
            vDespacho.Col.Emp_Id = vEmpresa
            vDespacho.Col.Suc_Id = vSucursal.Col.Suc_Id
            Dim vParam As New ParamFilter With {.Empresa = vEmpresa, .Sucursal = vSucursal.Col.Suc_Id}
            ' The third argument, 9, is the pre-invoice number that the title expects to carry
            ' alongside invoice id 41.
            Assert.True(vDespacho.Enviar_Factura_Email(vFacturas, vParam, 9), vDespacho.MSG_Error)

            ' Assert.Single fails if the receiver saved no mail or more than one.
            Dim vMensaje = File.ReadAllText(Assert.Single(Directory.GetFiles(vCarpeta, "*.eml")))
            Assert.Contains("facturacion@example.com", vMensaje)
            Assert.Contains("<p>Factura 41 de la prefactura 9</p>", vMensaje)
            Assert.Contains("<p>Arroz 2.00</p>", vMensaje)
            ' The invoice Total of 250 must appear formatted with two decimals in the single-tag
            ' footer row.
            Assert.Contains("<p>Total 250.00</p>", vMensaje)
        Finally
            ' Finally runs even when an assertion fails, so the receiver stops and the template
            ' and mail settings never leak into other tests.
            vServidor.Stop()
            Plantilla({})
            Correo(If(vValores.ContainsKey("MailServerAddress"), vValores("MailServerAddress"), Nothing), If(vValores.ContainsKey("MailPort"), vValores("MailPort"), Nothing))
        End Try
    End Sub
End Class
