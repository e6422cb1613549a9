Imports Xunit
Imports ServiciosWCF

''' <summary>
''' Errors of the inventory façade (TInventario) through WCFInventario as the site creates
''' it, with a token from the seeded login. Companies 84200-84299 (one at random a run) hold no orders.
''' </summary>
Public Class InventarioErroresTests
    Implements IClassFixture(Of RegistroInventario)

    Private Shared Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    ' An order that was never saved cannot be marked as not dispatched: the answer is the lookup's
    ' message, not the empty text of success.
    <Fact>
    Public Sub Pedido_NoDespachar_PedidoInexistente_DevuelveError()
        Dim vEmp = 84200 + New Random().Next(0, 100)
        Assert.Equal("No hay datos", New WCFInventario().Pedido_NoDespachar(Token(), vEmp, 1, 1, 1))
    End Sub

    ' Without a valid session key the check of a counted article is not made and says so, instead
    ' of answering the empty text of an article that passed.
    <Fact>
    Public Sub ConteoProductos_Verifica_Articulo_Hijo_LlaveDesconocida_DevuelveError()
        Assert.Equal("Conexión inválida!", New WCFInventario().ConteoProductos_Verifica_Articulo_Hijo("no-es-una-llave", 84200, "A1"))
    End Sub
End Class
