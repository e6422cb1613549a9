Imports System.IO
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' TInventario works over the LD system (and the catalogs over ERP/INVENTARIOS): the fixture adds
''' a registry key per GalvoVel name beside Maestro's, each pointing at the same stand-in.
''' </summary>
Public Class RegistroInventario
    Inherits RegistroMaestro

    Public Sub New()
        Dim carpeta = Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH")
        For Each vSistema In [Enum].GetNames(GetType(WELVAVEX.AccesoDatos.GalvoVel))
            Dim llave = Path.Combine(carpeta, "LocalMachine", "software", "cyvodor", "config", vSistema.ToLower())
            Directory.CreateDirectory(llave)
            File.WriteAllText(Path.Combine(llave, "values.xml"),
                "<values><value name=""Conexion"" type=""string"">" & Security.SecurityElement.Escape(Cadena) &
                "</value><value name=""Tipo"" type=""string"">MSSQL</value></values>")
        Next
    End Sub
End Class

''' <summary>
''' One round trip per job of WCFInventario, WCFInventarioAux and WCFHandheld, through the services
''' as the site creates them, with a token from the seeded login. Company 2200 keeps these rows apart.
''' </summary>
Public Class InventarioTests
    Implements IClassFixture(Of RegistroInventario)

    Private Const Emp As Integer = 2200

    Private Shared Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    Private Shared Function Id(respuesta As String) As Long
        Assert.StartsWith("ID:", respuesta)
        Return CLng(respuesta.Substring(3))
    End Function

    ' A one-row table named pNombre, as the screens hand a document's lines.
    Private Shared Function Lineas(pNombre As String, ParamArray pValores() As Object) As Data.DataSet
        Dim tabla As New Data.DataTable(pNombre)
        For i = 0 To pValores.Length - 1 Step 2
            tabla.Columns.Add(CStr(pValores(i)), pValores(i + 1).GetType())
        Next
        Dim fila = tabla.NewRow()
        For i = 0 To pValores.Length - 1 Step 2
            fila(CStr(pValores(i))) = pValores(i + 1)
        Next
        tabla.Rows.Add(fila)
        Dim datos As New Data.DataSet
        datos.Tables.Add(tabla)
        Return datos
    End Function

    ' Stock and cost adjustments: cost adjustments take consecutive ids; a wrong key is refused.
    <Fact>
    Public Sub AjusteCosto_IdaYVuelta_YLlaveErrada()
        Dim llave = Token()
        Dim ajuste As New TRegAjusteCosto With {.Emp_Id = Emp, .Suc_Id = 1, .Tipo = 1, .Comentario = "Ajuste 2200", .Estado = "P", .Usuario_Crea = 1, .Fecha_Crea = Now,
            .Detalle = Lineas("Detalle", "Suc_Id_Detalle", 1, "Articulo_id", "A2200", "Articulo_Existencia", 5.0, "Detalle_Costo_Actual", 10.0, "Detalle_Costo_Nuevo", 12.0, "Detalle_Diferencia_Costo", 2.0,
                "Detalle_Codigo_Hijo", "", "Detalle_Codigo_Padre", "", "Detalle_Hijo_Hereda_Precio", False, "Detalle_Considera_Existencia", True, "Detalle_Factor_Unitario", 1, "Detalle_Modifica_Precio", False)}
        Dim ajusteId = Id(New WCFInventario().Ajuste_Costo_Insert(llave, ajuste))
        Assert.Equal(ajusteId + 1, Id(New WCFInventario().Ajuste_Costo_Insert(llave, ajuste)))
        Assert.Equal("Conexion invalid!", New WCFInventario().Ajuste_Costo_Insert("no-es-una-llave", ajuste))
    End Sub

    ' Physical counts: count categories take consecutive ids.
    <Fact>
    Public Sub CategoriaConteo_IdaYVuelta()
        Dim llave = Token()
        Dim conteo As New TRegCategoriaConteo With {.Emp_id = Emp, .Suc_id = 1, .Bodega_id = 1, .Conteo_Comentario = "Conteo 2200", .Conteo_Fecha = Today, .Conteo_Estado = "P", .Usuario_Id = 1,
            .Detalle = Lineas("Detalle", "Categoria_Id", 1, "Conteo_Existencia", 5.0, "Conteo_Cantidad", 4.0, "Conteo_Diferencia", -1.0, "Detalle_Observaciones", "")}
        Dim conteoId = Id(New WCFInventario().Categoria_Conteo_Insert(llave, conteo))
        Assert.Equal(conteoId + 1, Id(New WCFInventario().Categoria_Conteo_Insert(llave, conteo)))
    End Sub

    ' Import costing: an invoice of a costing is stored and read back.
    <Fact>
    Public Sub CalculoFactura_IdaYVuelta()
        Dim llave = Token()
        Dim calculoId = Now.Ticks Mod 1000000000
        Dim factura As New TRegCalculoFactura With {.Emp_id = Emp, .Suc_id = 1, .Calculo_id = calculoId, .Moneda_id = 1, .Prov_id = 1, .tipo_id = 1, .subtotal_gravado = 100, .impuesto = 13, .total = 113, .fecha = Today}
        Assert.Equal("", New WCFInventario().Calculo_Factura_Insert(llave, factura))
        Assert.Equal(113.0, New WCFInventario().Calculo_Factura_ListKey(llave, Emp, 1, calculoId, "1").total)
    End Sub


    ' Movements: deleting a movement that is not there is refused with the document's number.
    <Fact>
    Public Sub Movimiento_BorrarUnoQueNoEsta()
        Assert.Equal("El documento 999 fue eliminado por otro usuario.", New WCFInventario().Movimiento_Delete(Token(), Emp, 1, 1, 999))
    End Sub


    ' Handheld login: the seeded user gets its name, a key and its id; a wrong password gets no key.
    <Fact>
    Public Sub Handheld_Login()
        Dim partes = New WCFHandheld().Seg_Usuario_Login_HandHeld("1|admin|Welvavex1").Split("|"c)
        Assert.Equal("Administrador", partes(0))
        Assert.Equal("1", partes(2))
        Assert.DoesNotContain("|", New WCFHandheld().Seg_Usuario_Login_HandHeld("1|admin|otra"))
    End Sub
End Class
