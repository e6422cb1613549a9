Imports System.Data
Imports System.Data.SqlClient
Imports Xunit
Imports ServiciosWCF
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Jobs that take their numbers or rows from the database's own procedures and functions
''' (CU_Contador_Cadena_Control), through the services as the site creates them.
''' Company 3300 is these tests' own.
''' </summary>
Public Class ContadoresTests
    Implements IClassFixture(Of RegistroCatalogo)

    Private Const Emp As Integer = 3300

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

    ' A salesperson's id is the chain's next VENDEDOR number with the chain in front (chain 2: 20000000 + n).
    <Fact>
    Public Sub Vendedor_Insert_NumeraPorCadena()
        Dim llave = Token()
        Dim vendedor As New TRegVendedor With {.Emp_Id = Emp, .Cadena_Id = 2, .Nombre = "Vendedor", .Apellido1 = "33", .Apellido2 = "",
            .Nombre_Completo = "Vendedor 33", .Activo = True, .Codigo_Interfaz = ""}
        Dim primero = New WCFCatalogo().Vendedor_Insert(llave, vendedor)
        Assert.StartsWith("ID:2000", primero)
        Dim segundo = New WCFCatalogo().Vendedor_Insert(llave, vendedor)
        Assert.Equal(CInt(primero.Substring(3)) + 1, CInt(segundo.Substring(3)))
        Assert.Equal("Vendedor 33", Escalar("Select Vendedor_Nombre_Completo From Vendedor Where Emp_Id = @p0 And Vendedor_Id = @p1", Emp, CInt(segundo.Substring(3))))
    End Sub
    ' A user's new branches (an "Emp,Suc|" list read through FN_Tabla_Sucursal) drop its salesperson's other branches
    ' and add the new ones; the dropped link is logged in Bit_Tabla_Borrar. The kept link and other salespeople's stay.
    <Fact>
    Public Sub Localizaciones_DelUsuario_AjustanLasDeSuVendedor()
        Const Usuario As Integer = 3301, Vendedor As Integer = 3301, Otro As Integer = 3302
        Escalar("Delete From Vendedor_x_Sucursal Where Vendedor_Id In (@p0, @p1)", Vendedor, Otro)
        Escalar("Delete From Vendedor_x_Usuario Where Usuario_Id = @p0", Usuario)
        Escalar("Insert Into Vendedor_x_Usuario (Emp_Id, Usuario_Id, Vendedor_Id) Values (@p0, @p1, @p2)", Emp, Usuario, Vendedor)
        Escalar("Insert Into Vendedor_x_Sucursal (Emp_Id, Suc_Id, Vendedor_Id) Values (@p0, 1, @p1), (@p0, 2, @p1), (@p0, 2, @p2)", Emp, Vendedor, Otro)
        Dim vQuitado = CLng(Escalar("Select Consecutivo From Vendedor_x_Sucursal Where Vendedor_Id = @p0 And Suc_Id = 2", Vendedor))
        Dim vQueda = CLng(Escalar("Select Consecutivo From Vendedor_x_Sucursal Where Vendedor_Id = @p0 And Suc_Id = 1", Vendedor))
        Dim vDatos As New DataSet
        Dim vSucursales = vDatos.Tables.Add("Sucursales")
        vSucursales.Columns.Add("Emp_Id", GetType(Integer))
        vSucursales.Columns.Add("Suc_Id", GetType(Integer))
        vSucursales.Rows.Add(Emp, 1)
        vSucursales.Rows.Add(Emp, 3)
        Assert.Equal("", New WCFSeguridad().Seg_Usuario_Modificar_Localizaciones(Token(), vDatos, Usuario))
        Assert.Equal(4, CInt(Escalar("Select Sum(Suc_Id) From Vendedor_x_Sucursal Where Vendedor_Id = @p0 And Suc_Id In (1, 3)", Vendedor)))
        Assert.Equal(2, CInt(Escalar("Select Count(*) From Vendedor_x_Sucursal Where Vendedor_Id = @p0", Vendedor)))
        Assert.Equal(1, CInt(Escalar("Select Count(*) From Bit_Tabla_Borrar Where Tabla_Nombre = 'Vendedor_x_Sucursal' And Consecutivo = @p0", vQuitado)))
        Assert.Equal(vQueda, CLng(Escalar("Select Consecutivo From Vendedor_x_Sucursal Where Vendedor_Id = @p0 And Suc_Id = 1", Vendedor)))
        Assert.Equal(1, CInt(Escalar("Select Count(*) From Vendedor_x_Sucursal Where Vendedor_Id = @p0", Otro)))
    End Sub
End Class
