Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' More jobs of WCFInventario, WCFInventarioAux and WCFHandheld, through the services as the site
''' creates them, with a token from the seeded login. Companies 2201-2209 keep these rows apart.
''' </summary>
Public Class InventarioMasTests
    Implements IClassFixture(Of RegistroInventario)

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

    ' Branch operation: opening the business day stores it open and points the branch at it.
    <Fact>
    Public Sub OperacionSucursal_AbreElDia()
        Escalar("Delete From Sucursal_Operacion_Detalle Where Emp_id = 2201")
        Escalar("Delete From Sucursal_Operacion Where Emp_id = 2201")
        Dim vLlave = Token()
        Dim vServicio As New WCFInventario()
        Assert.False(vServicio.OperacionSucursalAbierta(vLlave, 2201, 1))

        Assert.True(vServicio.OperacionSucursalAbrir(vLlave, New TRegOperacionSucursal With {.Emp_id = 2201, .Suc_id = 1, .Usuario_Apertura = 1, .Estado = "ABIE"}))
        Assert.True(vServicio.OperacionSucursalAbierta(vLlave, 2201, 1))
        Assert.Equal(1, vServicio.OperacionSucursal_Abierta(vLlave, 2201, 1).Operacion_id)
        Assert.Equal(2, CInt(Escalar("Select Count(*) From Sucursal_Operacion_Detalle Where Emp_id = 2201 And Operacion_id = 1")))
    End Sub

    ' Store orders to the CEDI: an order already cancelled is not cancelled again.
    <Fact>
    Public Sub PedidoCedi_AnuladoNoSeAnulaOtraVez()
        Escalar("Delete From Pedido_Encabezado Where Emp_Id = 2202")
        Escalar("Insert Into Pedido_Encabezado (Emp_Id, Suc_Id, Pedido_Id, CEDI_Id, Bodega_Cedi, Pedido_Estado) Values (2202, 1, 5, 1, 1, 'AN')")
        Assert.Equal("El Pedido CEDI 5 fue anulado por otro usuario.", New WCFInventario().Pedido_Anular(Token(), 2202, 1, 1, 1, 5, 1))
    End Sub

    ' Transport guides: a guide takes the next number of its company and is read back by it.
    <Fact>
    Public Sub Guia_IdaYVuelta()
        Escalar("Delete From Inv_Guia_Encabezado Where Emp_Id = 2203")
        Dim vLineas As New Data.DataSet
        vLineas.Tables.Add(New Data.DataTable("Detalle"))
        Dim vLlave = Token()
        Dim vServicio As New WCFInventarioAux()
        Assert.Equal("ID:1", vServicio.Guia_Insert(vLlave, New TRegGuia With {.Emp_id = 2203, .Camion_id = 4, .Ruta_id = 2, .Chofer_id = 3, .Suc_id = 1, .Origen = 1,
            .Marchamo = "M-2203", .Observaciones = "", .Estado = "P", .Fec_Crea = New Date(2031, 4, 1), .Usuario_Crea = 1, .Fec_Aplicada = New Date(2031, 4, 1), .Usuario_Aplica = 0, .Detalle = vLineas}))
        Dim vGuia = vServicio.Guia_ListKey(vLlave, 2203, 1)
        Assert.Equal("M-2203", vGuia.Marchamo)
        Assert.Equal(4, vGuia.Camion_id)
    End Sub
End Class
