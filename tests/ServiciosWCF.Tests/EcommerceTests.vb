' Drives the ecommerce layer against the shared database. RegistroEcommerce first writes the
' registry entry that TEcommerce opens. The tests then push brands, create and pay a web order,
' and move a promotion through its states. Brand pushes go through WCFEcommerce without a key,
' while reads and promotion changes use a fresh login key from Token. Order numbers and branches
' come from the clock's ticks, so reruns are unlikely to meet rows left for company 15018.
Imports System.IO
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.ControlBussness
Imports WELVAVEX.Ecommerce
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' TEcommerce opens the Ecommerce system: beside Maestro the fixture writes its key, as start.sh does.
''' </summary>
Public Class RegistroEcommerce
    Inherits RegistroMaestro

    ''' <summary>
    ''' Runs after RegistroMaestro's constructor, so Cadena is available here; it is XML-escaped
    ''' because it is written as element text.
    ''' </summary>
    Public Sub New()
        Dim llave = Path.Combine(Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH"), "LocalMachine", "software", "cyvodor", "config", "ecommerce")
        Directory.CreateDirectory(llave)
        File.WriteAllText(Path.Combine(llave, "values.xml"),
            "<values><value name=""Conexion"" type=""string"">" & Security.SecurityElement.Escape(Cadena) &
            "</value><value name=""Tipo"" type=""string"">MSSQL</value></values>")
    End Sub
End Class

''' <summary>
''' Ecommerce service (007 WCFEcommerce over 015 TEcommerce and 018): the catalogue push from the
''' back office, the payment of a web sale and the promotions' states. Company 15018 is this file's own.
''' </summary>
Public Class EcommerceTests
    Implements IClassFixture(Of RegistroEcommerce)

    Private Const Empresa As Integer = 15018

    Private Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    <Fact>
    Public Sub Marca_InsertaLDCOM_PublicaLasMarcas_YDesactivaLasQueSalenDeLaLista()
        Dim s = New WCFEcommerce()
        ' The first push publishes brands 1 and 2; the second lists only brand 1, under a new
        ' name.
        Assert.Equal("", s.Marca_InsertaLDCOM(Empresa, New List(Of TRegMarca) From {
            New TRegMarca With {.Marca_Id = 1, .Nombre = "Primera"}, New TRegMarca With {.Marca_Id = 2, .Nombre = "Segunda"}}))
        Assert.Equal("", s.Marca_InsertaLDCOM(Empresa, New List(Of TRegMarca) From {New TRegMarca With {.Marca_Id = 1, .Nombre = "Primera nueva"}}))

        ' Brand 1 reads back renamed and in state A, while brand 2, left out of the latest list,
        ' reads as I.
        Dim primera = New TEcommerce().Marca_ListKey(Token(), Empresa, 1)
        Assert.Equal("Primera nueva", primera.Nombre)
        Assert.Equal("A", primera.Estado)
        Assert.Equal("I", New TEcommerce().Marca_ListKey(Token(), Empresa, 2).Estado)
    End Sub

    <Fact>
    Public Sub Venta_Datos_Pago_DaElPagoDeLaVentaWeb_PorOrdenOPorVenta()
        Dim venta As New TEcoVenta(New TTransaction(New Acceso_MSSQLServer(RegistroMaestro.Cadena, TipoBaseDatos.MSSQL)).Conexion)
        ' Ticks modulo 10^9 keep the order number inside Integer range and make a repeat between
        ' runs unlikely.
        Dim orden = CInt(DateTime.Now.Ticks Mod 1000000000)
        Dim id = venta.Crea_Orden_Compra(New TRegEcoVentaEncabezado With {.Emp_id = Empresa, .Suc_id = 1, .Socio_Id = 7, .CallCenter = 15},
            New List(Of TRegEcoVentaDetalle) From {New TRegEcoVentaDetalle With {.Articulo_Id = "A1", .Articulo_Nombre = "Arroz", .Precio = 1500, .Cantidad = 2}},
            New TRegEcoVentaPago With {.TipoTarjeta = 1, .Forma_Pago_Id = 3, .Monto = 3000, .Referencia1 = "R1", .Referencia2 = "R2", .Hash = "H"})
        Assert.StartsWith("ID:", id)
        ' The order number is stored on the sale just created, and the lookups below find the sale
        ' by it.
        Assert.True(venta.Actualizar_Orden_Compra_Encabezado_Venta(orden))

        Dim s = New WCFEcommerce()
        ' Call centre 15 matches the CallCenter set on the order header; the payment found must be
        ' the one sent with the order.
        Dim pago = s.Venta_Datos_Pago(Token(), Empresa, 15, orden)
        Assert.Equal(CLng(id.Substring(3)), pago.Venta_Id)
        Assert.Equal(3000.0, pago.Monto)
        Assert.Equal("R2", pago.Referencia2)
        Assert.Equal(3, s.Obtener_Venta_Datos_Pago(Token(), pago.Venta_Id).Forma_Pago_Id)
        ' Another call center's order of the same number is not this sale; a bad key gets nothing.
        Assert.Null(s.Venta_Datos_Pago(Token(), Empresa, 16, orden))
        Assert.Null(s.Venta_Datos_Pago("otra", Empresa, 15, orden))
    End Sub

    <Fact>
    Public Sub Promocion_SoloAplicadaYVigenteEsActiva_YSoloPendienteSeBorra()
        Dim f = New TEcommerce()
        ' Ticks plus 1000 give the promotion a branch that earlier runs are unlikely to have used,
        ' so the active list starts empty.
        Dim sucursal = CInt(DateTime.Now.Ticks Mod 1000000) + 1000
        Dim id = f.Promocion_Insert(Token(), New TRegEcoPromocion With {.Emp_Id = Empresa, .Suc_Id = sucursal, .Nombre = "Dos por uno",
            .Fecha_Inicio = Now.AddDays(-1), .Fecha_Final = Now.AddDays(1), .Mensaje = "", .Imagen = "", .Terminos_Condiciones = "", .LinkRuta = ""})
        Assert.StartsWith("ID:", id)
        Dim promocion = CInt(id.Substring(3))
        ' Inserted and within its dates, the promotion is still not listed as active until it is
        ' applied.
        Assert.Empty(New TEcommerce().Promocion_Lista_Activas(Token(), Empresa, sucursal))

        Assert.Equal("", New TEcommerce().Promocion_Aplicar(Token(), Empresa, promocion, 1))
        Assert.Equal(promocion, New TEcommerce().Promocion_Lista_Activas(Token(), Empresa, sucursal).Single().Id)
        ' Once applied, deleting it is refused with a non-empty message.
        Assert.NotEqual("", New TEcommerce().Promocion_Delete(Token(), Empresa, promocion, 1))

        ' Annulling instead takes it off the active list and leaves its state as N.
        Assert.Equal("", New TEcommerce().Promocion_Anular(Token(), Empresa, promocion, 1))
        Assert.Empty(New TEcommerce().Promocion_Lista_Activas(Token(), Empresa, sucursal))
        Assert.Equal("N", New TEcommerce().Promocion_ListKey(Token(), Empresa, promocion).Estado)
    End Sub
End Class
