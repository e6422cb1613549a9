Imports System.Data.SqlClient
Imports System.IO
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' The purchase suggestion through WCFCompras as the site runs it: generated from its filters, then
''' calculated. Company 2261; each run has an article of its own.
''' </summary>
Public Class ComprasSugeridoTests
    Implements IClassFixture(Of RegistroInventario)

    Private Const Emp As Integer = 2261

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

    ' Branch 1 holds 3 of an article of its own whose maximum is 20 units, bought from supplier 7 in packs of 6
    ' at 5; a suggestion for supplier 7 and branch 1 is generated; gives its number and the article.
    Private Shared Function Sugerido_Generado(pLlave As String, ByRef pArticulo As String) As Integer
        pArticulo = "SG" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Escalar("Insert Into Articulo (Emp_Id, Articulo_Id, Articulo_Codigo_Principal, Articulo_Nombre, Articulo_Activo, Articulo_Rotacion_Dias, " &
                "Articulo_Rotacion_Minimo, Articulo_Rotacion_Maximo, Articulo_ABC) Values (@p0, @p1, @p1, 'Tornillo', 1, 0, 5, 20, 'A')", Emp, pArticulo)
        Escalar("Insert Into Articulo_x_Sucursal (Emp_Id, Suc_Id, Articulo_Id, AxS_Costo_Actual, AxS_Precio1, AxS_Activo, AxS_Activo_Venta) Values (@p0, 1, @p1, 4, 9, 1, 1)", Emp, pArticulo)
        Escalar("Insert Into Articulo_X_Bodega (Emp_Id, Suc_Id, Bodega_Id, Articulo_Id, AxB_Existencia, AxB_Comprometido) Values (@p0, 1, 2, @p1, 3, 0)", Emp, pArticulo)
        Escalar("Insert Into Articulo_x_Proveedor (Emp_Id, Articulo_Id, Prov_Id, Prov_Principal, Prov_costo, Prov_Factor_Empaque) Values (@p0, @p1, 7, 1, 5, 6)", Emp, pArticulo)
        Dim vRespuesta = New WCFCompras().Sugerido_Insert(pLlave, New TRegSugeridoEncabezado With {
            .Emp_ID = Emp, .Centro_Compras = 1, .Usuario_Crea = 1,
            .Parametros = "<?xml version=""1.0""?><Sugerido><Empresa Id=""2261""/><CentroCompra Id=""1""/><Sucursales><Sucursal Id=""1""/></Sucursales>" &
                          "<TipoProveedor Id=""2""><Proveedor Id=""7""/></TipoProveedor></Sugerido>"})
        Assert.StartsWith("ID:", vRespuesta)
        Return CInt(vRespuesta.Substring(3))
    End Function

    ' The generated suggestion has the article's line with the branch's stock and supplier; calculating it
    ' suggests the 17 missing rounded up to 3 packs, 18, and leaves the suggestion calculated with its total.
    <Fact>
    Public Sub Sugerido_GeneradoYCalculado_SugiereLoQueFaltaEnPaquetes()
        Dim vLlave = New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
        Dim vArticulo As String = Nothing
        Dim vSugeridoId = Sugerido_Generado(vLlave, vArticulo)
        Dim vLinea = "From Sugerido_Detalle Where Emp_ID = @p0 And Sugerido_ID = @p1 And Articulo_ID = @p2"
        Assert.Equal(3.0, CDbl(Escalar("Select Existencia " & vLinea, Emp, vSugeridoId, vArticulo)))
        Assert.Equal(7, CInt(Escalar("Select Proveedor_ID " & vLinea, Emp, vSugeridoId, vArticulo)))

        Dim vServicio As New WCFCompras()
        Dim vSugerido = vServicio.Sugerido_ListKey(vLlave, Emp, vSugeridoId)
        vSugerido.Usuario_Aplica = 1
        Assert.Equal("", vServicio.Sugerido_Calcular(vLlave, vSugerido))
        Assert.Equal(18.0, CDbl(Escalar("Select Cantidad " & vLinea, Emp, vSugeridoId, vArticulo)))
        Dim vEncabezado = vServicio.Sugerido_ListKey(vLlave, Emp, vSugeridoId)
        Assert.Equal("CA", vEncabezado.Estado)
        Assert.True(vEncabezado.Total >= 18 * 5)
    End Sub

    ' Applying a calculated suggestion leaves, for the local supplier, a saved purchase order of the branch
    ' with the article's quantity, recorded as the suggestion's document; the suggestion is applied.
    <Fact>
    Public Sub Sugerido_Aplicado_CreaLaOrdenLocalDelProveedor()
        Dim vLlave = New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
        Dim vArticulo As String = Nothing
        Dim vSugeridoId = Sugerido_Generado(vLlave, vArticulo)
        Dim vServicio As New WCFCompras()
        Dim vSugerido = vServicio.Sugerido_ListKey(vLlave, Emp, vSugeridoId)
        vSugerido.Usuario_Aplica = 1
        Assert.Equal("", vServicio.Sugerido_Calcular(vLlave, vSugerido))
        Assert.Equal("", vServicio.Sugerido_Aplicar(vLlave, vServicio.Sugerido_ListKey(vLlave, Emp, vSugeridoId), 0, 0, 0, New Date(2031, 1, 1), 0))

        Dim vOrden = CLng(Escalar("Select Documento_ID From Sugerido_Pedido_Orden_Detalle Where Emp_Id = @p0 And Sugerido_Id = @p1 And Tipo_Doc = 'LOC'", Emp, vSugeridoId))
        Assert.Equal(18.0, CDbl(Escalar("Select Detalle_Cantidad From Orden_Local_Detalle Where Emp_Id = @p0 And Suc_Id = 1 And Orden_Id = @p1 And Articulo_Id = @p2", Emp, vOrden, vArticulo)))
        Assert.Equal(7, CInt(Escalar("Select Prov_Id From Orden_Local_Encabezado Where Emp_Id = @p0 And Suc_Id = 1 And Orden_Id = @p1", Emp, vOrden)))
        Assert.Equal("AP", vServicio.Sugerido_ListKey(vLlave, Emp, vSugeridoId).Estado)
    End Sub
    ' The calculated suggestion's stats by branch: the branch's row sums the cost of its lines, 18 units at 5.
    <Fact>
    Public Sub Sugerido_EstadisticasPorSucursal_SumanElCostoDeSusLineas()
        Dim vLlave = New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
        Dim vArticulo As String = Nothing
        Dim vSugeridoId = Sugerido_Generado(vLlave, vArticulo)
        Dim vServicio As New WCFCompras()
        Dim vSugerido = vServicio.Sugerido_ListKey(vLlave, Emp, vSugeridoId)
        vSugerido.Usuario_Aplica = 1
        Assert.Equal("", vServicio.Sugerido_Calcular(vLlave, vSugerido))
        ' The branch the stats name (a company's first branch is number 1).
        If CInt(Escalar("Select Count(*) From Sucursal Where Emp_Id = @p0 And Suc_Id = 1", Emp)) = 0 Then
            Assert.Equal("ID:1", New WCFCatalogo().Sucursal_Insert(New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0), New TRegSucursal With {.Emp_Id = Emp, .Nombre = "Tienda 2261", .Fec_Apertura = Today}))
        End If
        Dim vDatos = vServicio.SugeridoDetalle_Estadisticas(vLlave, New TRegSugeridoDetalle With {.Emp_ID = Emp, .Sugerido_ID = vSugeridoId}, "2", False)
        Dim vFila = Assert.Single(vDatos.Tables(0).Rows.Cast(Of DataRow))
        Assert.Equal(CDbl(Escalar("Select Sum(Cantidad * Costo) From Sugerido_Detalle Where Emp_ID = @p0 And Sugerido_ID = @p1", Emp, vSugeridoId)), CDbl(vFila("Costo")))
    End Sub

    ' The applied suggestion's orders are mailed to the supplier's agency at the SMTP receiver.
    <Fact>
    Public Sub Sugerido_Aplicado_EnviaLaOrdenAlProveedor()
        Dim vLlave = New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
        Dim vArticulo As String = Nothing
        Dim vSugeridoId = Sugerido_Generado(vLlave, vArticulo)
        Dim vServicio As New WCFCompras()
        Dim vSugerido = vServicio.Sugerido_ListKey(vLlave, Emp, vSugeridoId)
        vSugerido.Usuario_Aplica = 1
        Assert.Equal("", vServicio.Sugerido_Calcular(vLlave, vSugerido))
        ' The order goes to the branch's warehouse and the supplier's agency.
        If CInt(Escalar("Select Count(*) From Bodega Where Emp_Id = @p0 And Suc_Id = 1", Emp)) = 0 Then
            Assert.StartsWith("ID:", New WCFCatalogo().Bodega_Insert(vLlave, New TRegBodega With {.Emp_Id = Emp, .Suc_Id = 1, .Nombre = "Bodega 2261"}))
        End If
        Escalar("Delete From Proveedor Where Emp_Id = @p0 And Prov_Id = 7", Emp)
        Escalar("Insert Into Proveedor (Emp_Id, Prov_Id, Prov_Nombre, Proveedor_Activo) Values (@p0, 7, 'Ferreteria', 1)", Emp)
        Escalar("Delete From Proveedor_Agencia Where Emp_Id = @p0 And Prov_Id = 7", Emp)
        Assert.StartsWith("ID:", New WCFCatalogoAux3().Sucursal_Proveedor_Insert(vLlave, New TRegProveedorAgencia With {.Emp_Id = Emp, .Prov_Id = 7, .Nombre = "Agencia 2261", .Email = "proveedor2261@example.com"}))
        Assert.Equal("", vServicio.Sugerido_Aplicar(vLlave, vServicio.Sugerido_ListKey(vLlave, Emp, vSugeridoId), 0, 0, 0, New Date(2031, 1, 1), 0))

        Dim vCarpeta = Path.Combine(Path.GetTempPath(), "smtp2261-" & Guid.NewGuid().ToString("N"))
        Dim vServidor As New SmtpStandIn.SmtpReceiver(0, vCarpeta)
        vServidor.Start()
        Try
            Escalar("Delete From Parametro_Generales Where Parametro_Nombre In ('MailServerAddress', 'MailPort', 'MailUsername')")
            Escalar("Insert Into Parametro_Generales (Parametro_Nombre, Parametro_Valor) Values ('MailServerAddress', '127.0.0.1'), ('MailPort', @p0), ('MailUsername', 'compras2261@example.com')", vServidor.Port.ToString)
            Assert.Equal("", vServicio.Sugerido_EnviarEmailProveedor(vLlave, "Entregar en la mañana", Emp, vSugeridoId, Nothing))
            Dim vMensaje = File.ReadAllText(Assert.Single(Directory.GetFiles(vCarpeta, "*.eml")))
            Assert.Contains("proveedor2261@example.com", vMensaje)
            Assert.Contains("Subject: Orden de Compra Local", vMensaje)
        Finally
            vServidor.Stop()
        End Try
    End Sub
End Class
