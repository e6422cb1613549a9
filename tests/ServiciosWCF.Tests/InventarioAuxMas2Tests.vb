Imports System.Data.SqlClient
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' More WCFInventarioAux and WCFHandheld jobs (pre-invoices, returns, distribution to branches,
''' handheld inventory movements), through the services as the site creates them, with a token
''' from the seeded login. Companies 2250-2259.
''' </summary>
Public Class InventarioAuxMas2Tests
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

    ' Pre-invoice locks: a locked pre-invoice is listed with its branch and user; unlocked, it
    ' leaves the list.
    <Fact>
    Public Sub Prefactura_BloqueaYDesbloquea()
        Escalar("Delete From PV_Prefactura_Encabezado Where Emp_Id = 2250")
        Escalar("Delete From Sucursal Where Emp_Id = 2250")
        Escalar("Insert Into Sucursal (Emp_Id, Suc_Id, Suc_Nombre) Values (2250, 1, 'Centro')")
        Escalar("Insert Into PV_Prefactura_Encabezado (Emp_Id, Suc_Id, Prefactura_Id, Prefactura_En_Uso, Prefactura_Usuario_Usa) Values (2250, 1, 8, 0, 0)")
        Dim vLlave = Token()
        Dim vServicio As New WCFInventarioAux()
        Assert.Equal("", vServicio.PrefacProforma_Bloquear(vLlave, 2250, 1, 8, 1))
        Dim vBloqueada = vServicio.PrefacProforma_Lista_Bloqueadas(vLlave, 2250).Tables(0).Rows(0)
        Assert.Equal("Centro", vBloqueada("Sucursal"))
        Assert.Equal("Administrador", vBloqueada("Usuario"))
        Assert.Equal("", vServicio.PrefacProforma_Desbloquear(vLlave, 2250, 1, 8))
        Assert.Equal(0, vServicio.PrefacProforma_Lista_Bloqueadas(vLlave, 2250).Tables(0).Rows.Count)
    End Sub

    ' Supplier returns: an applied return is not deleted.
    <Fact>
    Public Sub DevolucionProveedor_AplicadaNoSeBorra()
        Escalar("Delete From Inv_Dev_Proveedor_Encabezado Where Emp_Id = 2251")
        Escalar("Insert Into Inv_Dev_Proveedor_Encabezado (Emp_Id, Suc_Id, Bodega_Id, Devolucion_Id, Devolucion_Estado) Values (2251, 1, 1, 5, 'AP')")
        Assert.Equal("La Devolución 5 ya fue aplicada por otro usuario.", New WCFInventarioAux().Dev_Proveedor_Delete(Token(), 2251, 1, 1, 5))
        Assert.Equal(1, Escalar("Select Count(*) From Inv_Dev_Proveedor_Encabezado Where Emp_Id = 2251"))
    End Sub

    ' Distribution to branches: an applied distribution is not deleted.
    <Fact>
    Public Sub Distribucion_AplicadaNoSeBorra()
        Escalar("Delete From Inv_Dist_Encabezado Where Emp_Id = 2252")
        Escalar("Insert Into Inv_Dist_Encabezado (Emp_Id, Suc_Id, Dist_Id, Dist_Estado, Boleta_Id) Values (2252, 1, 6, 'AP', 3)")
        Assert.Equal("La Distribución 6 fue aplicada por otro usuario.", New WCFInventarioAux().Distribucion_Delete(Token(), 2252, 1, 6))
        Assert.Equal(1, Escalar("Select Count(*) From Inv_Dist_Encabezado Where Emp_Id = 2252"))
    End Sub

    ' Handheld inventory movements: the handheld cannot delete an applied transfer.
    <Fact>
    Public Sub HandHeld_MovimientoAplicadoNoSeBorra()
        Escalar("Delete From Mov_Inventario_Encabezado Where Emp_Id = 2253")
        Escalar("Insert Into Mov_Inventario_Encabezado (Emp_Id, Suc_Id, Bodega_Id, Mov_Id, Mov_Tipo_Ajuste, Mov_Estado, Orden_Id) Values (2253, 1, 1, 4, 3, 'AP', 0)")
        Assert.Equal("El Traslado 4 ya fue aplicado por otro usuario.", New WCFHandheld().Movimiento_Delete_HandHeld(Token() & "|2253|1|1|4"))
        Assert.Equal(1, Escalar("Select Count(*) From Mov_Inventario_Encabezado Where Emp_Id = 2253"))
    End Sub
End Class
