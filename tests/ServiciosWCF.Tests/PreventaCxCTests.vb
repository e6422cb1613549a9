Imports System.Data.SqlClient
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' The presale load for invoicing (WCFPreventa), through the service as the site creates it, with
''' a token from the seeded login. Companies 23600-23699 are these tests' own.
''' </summary>
Public Class PreventaCxCTests
    Implements IClassFixture(Of RegistroFacturacion)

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

    ' Presale load for invoicing: lines with and without serials come back as one "Detalle" table
    ' in line order, costed at the branch's current cost.
    <Fact>
    Public Sub PreventaFacturar_CargaLasLineasConYSinSerie()
        Escalar("Delete From PV_Preventa_Detalle Where Emp_Id = 23600")
        Escalar("Delete From Articulo_Info Where Emp_Id = 23600")
        Escalar("Delete From Articulo_x_Sucursal Where Emp_Id = 23600")
        Escalar("Insert Into Articulo_Info (Emp_Id, Articulo_Id, Articulo_Codigo_Principal, Articulo_Nombre) Values (23600, 'A1', 'C1', 'Tornillo'), (23600, 'A2', 'C2', 'Taladro')")
        Escalar("Insert Into Articulo_x_Sucursal (Emp_Id, Suc_Id, Articulo_Id, AxS_Costo_Actual) Values (23600, 1, 'A1', 40), (23600, 1, 'A2', 900)")
        Escalar("Insert Into PV_Preventa_Detalle (Emp_Id, TipoDoc_id, Suc_Id, Preventa_Id, Detalle_Id, Articulo_Id, Detalle_Cantidad, Detalle_Total, Detalle_Tiene_Serie) " &
                "Values (23600, 1, 1, 9, 2, 'A2', 1, 1500, 1), (23600, 1, 1, 9, 1, 'A1', 10, 60, 0), (23600, 1, 1, 9, 3, 'A1', 5, 30, 0)")

        Dim vFilas = New WCFPreventa().Preventas_Cargar_Detalle_Facturar(Token(), 23600, 1, 1, 9).Tables("Detalle").Rows
        Assert.Equal(3, vFilas.Count)
        Assert.Equal({1, 2, 3}, vFilas.Cast(Of DataRow).Select(Function(f) CInt(f("Detalle_Id"))).ToArray())
        Assert.Equal("Taladro", CStr(vFilas(1)("Articulo_Nombre")))
        Assert.Equal(900.0, CDbl(vFilas(1)("Detalle_Costo_Unitario")))
    End Sub
End Class
