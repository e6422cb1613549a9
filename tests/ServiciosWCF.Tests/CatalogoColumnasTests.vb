Imports Xunit
Imports WELVAVEX.AccesoTablas
Imports ServiciosWCF

''' <summary>
''' Catalog jobs whose values must fit their columns, through the services as the site creates them: company 7015 of the
''' seed (its tills read its Formato_Pais), and a company of its own per run for the sub-documents (besides company 1's seeded one).
''' </summary>
Public Class CatalogoColumnasTests
    Implements IClassFixture(Of RegistroSistemas)

    Private Const Emp As Integer = 7015

    Private Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    ' Tills: the payment forms of layaways and invoicing are kept as the branch parameters give them.
    <Fact>
    Public Sub Caja_FormasDePago_SeGuardanYSeModifican()
        Dim llave = Token()
        Dim caja As New TRegCaja With {.Emp_Id = Emp, .Suc_Id = 1, .Nombre = "Caja formas de pago", .Host = "", .Apartado_Pago = "123", .Facturacion_Pago = "123"}
        Dim respuesta = New WCFCatalogoAux().Caja_Insert(llave, caja)
        Assert.StartsWith("ID:", respuesta)
        caja.Caja_Id = CInt(respuesta.Substring(3))
        caja.Facturacion_Pago = "12"
        Assert.Equal("", New WCFCatalogoAux().Caja_Update(llave, caja))
        Dim leida = New WCFCatalogoAux().Caja_ListKey(llave, Emp, 1, caja.Caja_Id)
        Assert.Equal("123 12", leida.Apartado_Pago & " " & leida.Facturacion_Pago)
    End Sub

    ' Branch prices: an article's prices of a branch are changed (and logged with the company's price and cost flags).
    <Fact>
    Public Sub AXS_UpdatePrecios_CambiaLosPreciosDeLaSucursal()
        Dim llave = Token()
        Dim articulo As New TRegArticulo
        articulo.Initialize()
        articulo.Emp_Id = Emp
        articulo.Articulo_Id = "P7015-" & New Random().Next(100000, 999999)
        articulo.Nombre = "Articulo precios 7015"
        articulo.Articulo_Nuevo_Eco_FecInicial = Today
        articulo.Articulo_Nuevo_Eco_FecFinal = Today
        Assert.Equal("ID:" & articulo.Articulo_Id, New WCFCatalogo().Articulo_Insert(llave, articulo))
        Dim precios As New TRegArticuloXSucursal
        precios.Initialize()
        precios.Emp_Id = Emp : precios.Suc_Id = 1 : precios.Articulo_Id = articulo.Articulo_Id
        precios.Precio1 = 150 : precios.Costo_Bruto = 100 : precios.Activo_Venta = True
        Assert.Equal("", New WCFCatalogoAux().AXS_Insert(llave, precios))
        precios.Precio1 = 175
        Assert.Equal("", New WCFCatalogoAux().AXS_UpdatePrecios(llave, precios))
        Assert.Equal(175.0, New WCFCatalogoAux().AXS_ListKey_Precios(llave, Emp, articulo.Articulo_Id, 1).Precio1)
    End Sub

    ' Sub-documents are numbered per document type: a return sub-document takes the same number as the invoice one.
    <Fact>
    Public Sub SubDocumento_DevolucionJuntoALaFacturaDelMismoNumero()
        Dim llave = Token()
        Dim empresa = New Random().Next(1000000, 2000000)
        Dim factura = New WCFCatalogoAux2().SubDocumento_Insert(llave, New TRegSubDocumento With {.Emp_Id = empresa, .Doc_Id = TipoDocumento.Facturacion_Contado, .Nombre = "Factura", .TipoConsecutivo = "NA"})
        Dim devolucion = New WCFCatalogoAux2().SubDocumento_Insert(llave, New TRegSubDocumento With {.Emp_Id = empresa, .Doc_Id = TipoDocumento.Devolucion, .Nombre = "Devolucion", .TipoConsecutivo = "NA"})
        Assert.Equal("ID:1 ID:1", factura & " " & devolucion)
        Assert.Equal("Devolucion", New WCFCatalogoAux2().SubDocumento_ListKey(llave, empresa, TipoDocumento.Devolucion, 1).Nombre)
        Assert.Equal("Factura", New WCFCatalogoAux2().SubDocumento_ListKey(llave, empresa, TipoDocumento.Facturacion_Contado, 1).Nombre)
    End Sub

    ' The seeded invoice sub-document of company 1 reads back with its behaviour, as a site-made one does.
    <Fact>
    Public Sub SubDocumento_FacturaDeLaSemillaSeLee()
        Dim leido = New WCFCatalogoAux2().SubDocumento_ListKey(Token(), 1, TipoDocumento.Facturacion_Contado, 1)
        Assert.Equal("Factura Ninguno", leido.Nombre & " " & leido.Comportamiento.ToString())
    End Sub
End Class
