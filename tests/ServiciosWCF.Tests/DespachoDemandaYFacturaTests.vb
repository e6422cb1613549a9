Imports System.Data
Imports System.Data.SqlClient
Imports Xunit
Imports ServiciosWCF
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Inventory parts (025) through the façade and services as the site creates
''' them, with a token from the seeded login. Companies 86700-86799 (one at random a run) are these
''' tests' own.
''' </summary>
Public Class DespachoDemandaYFacturaTests
    Implements IClassFixture(Of RegistroInventario)

    Private Shared Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    Private Shared Function Empresa() As Integer
        Return 86700 + New Random().Next(0, 100)
    End Function

    Private Shared Sub Ejecutar(pSql As String, ParamArray pValores() As Object)
        Using vConexion As New SqlConnection(RegistroMaestro.Cadena)
            vConexion.Open()
            Dim vComando As New SqlCommand(pSql, vConexion)
            For i As Integer = 0 To pValores.Length - 1
                vComando.Parameters.AddWithValue("@p" & i, pValores(i))
            Next
            vComando.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function NuevoUsuario(pLlave As String) As Integer
        Dim vUsuario As New TRegSegUsuario
        vUsuario.Initialize()
        vUsuario.Rol_Id = 1
        vUsuario.Nombre = "Despachador 86"
        vUsuario.Login = "d86-" & Guid.NewGuid.ToString("N").Substring(0, 8)
        vUsuario.Password = "ClaveD8600"
        vUsuario.Fecha_Exp_Pw = Now.AddYears(1)
        vUsuario.Horario = 1
        Dim vResp = New WCFSeguridad().Seg_Usuario_Insert(pLlave, 1, vUsuario)
        Assert.StartsWith("ID:", vResp)
        Return CInt(vResp.Substring(3))
    End Function

    ' Two dispatch users, each with a pending sub-order and a timing row of its own: both are
    ' listed, each with the order it works on, not only the user of the latest timing row.
    <Fact>
    Public Sub InvDespachoUsuario_Lista_VariosUsuarios_ListaATodos()
        Dim vLlave = Token()
        Dim vEmp = Empresa()
        Dim vUsuarios = {NuevoUsuario(vLlave), NuevoUsuario(vLlave)}
        Dim vFachada As New WELVAVEX.ControlBussness.TInventario()
        For i As Integer = 0 To 1
            Assert.Equal("ID:" & vUsuarios(i), vFachada.InvDespachoUsuario_Insert(vLlave,
                New TRegInvDespUsuario With {.Emp_Id = vEmp, .CEDI_Id = 1, .Usuario_Id = vUsuarios(i), .Fecha_Ultima_Actualizacion = Now}))
            Ejecutar("Insert Into Inv_Despacho_Encabezado (Emp_Id, CEDI_Id, Suc_Id, Pedido_Id, SubPedido_Id, Desp_Estado, Desp_Original_Lineas, Desp_Original_Cantidad, Desp_Usuario_Conteo) Values (@p0, 1, 1, @p1, 1, 'NO', 2, 5, @p2)",
                     vEmp, i + 1, vUsuarios(i))
            Ejecutar("Insert Into Inv_Despacho_Tiempo (Consecutivo, Emp_Id, CEDI_Id, Suc_Id, Pedido_Id, SubPedido_Id, Detalle_Id, Detalle_Usuario_Id, Detalle_Estado, Detalle_Fecha) Values (@p1, @p0, 1, 1, @p1, 1, 1, @p2, 'IN', getdate())",
                     vEmp, i + 1, vUsuarios(i))
        Next

        Dim vLista = vFachada.InvDespachoUsuario_Lista(vLlave, vEmp, 1)
        Assert.NotNull(vLista)
        Assert.Equal(2, vLista.Count)
        For i As Integer = 0 To 1
            Dim vId = vUsuarios(i)
            Dim vUsuario = vLista.Single(Function(x) x.Usuario_Id = vId)
            Assert.Equal(1, vUsuario.Cant_Ordenes_Pend)
            Assert.Equal(i + 1, vUsuario.Pedido_Actual)
            Assert.Equal("IN", vUsuario.Estado_Tiempo_Actual)
        Next
    End Sub

    ' A demand sent with no table holds nothing to write: the insert succeeds with nothing saved,
    ' as an empty table does, instead of failing on the missing table.
    <Fact>
    Public Sub Inv_Demanda_Insert_SinTablas_NoEsError()
        Assert.Equal("", New WCFInventarioAux().Inv_Demanda_Insert(Token(), Empresa(), 1, New DataSet()))
    End Sub

    ' A sale that no return points at is found by its key: the header is read with its line, not
    ' dropped for want of a return row.
    <Fact>
    Public Sub Factura_ListKey_SinVerficarSaldo_VentaSinDevolucion_SeEncuentra()
        Dim vLlave = Token()
        Dim vEmp = Empresa()
        Dim vFactura = New Random().Next(1, 1000000)
        Assert.Equal("", New WCFCatalogoAux().AXB_Insert(vLlave, New TRegArticuloXBodega With {.Emp_Id = vEmp, .Suc_Id = 1, .Bodega_Id = 3, .Articulo_Id = "A-" & vEmp, .Existencia = 10, .Activo = True}))
        Assert.Equal("", New WCFFacturacion().Factura_Insert(vLlave, FacturaInsertTests.Venta(vEmp, vFactura, 4)))

        Dim vDatos = New WCFInventarioAux().Factura_ListKey_SinVerficarSaldo(vLlave, vEmp, CType(1, TTipoDoc), 1, 2, vFactura)
        Assert.NotNull(vDatos)
        Assert.Equal(1, vDatos.Tables("Encabezado").Rows.Count)
        Assert.Equal(113.0, CDbl(vDatos.Tables("Encabezado").Rows(0)("Factura_Total")))
    End Sub
End Class
