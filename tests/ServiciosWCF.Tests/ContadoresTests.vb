Imports System.Data.SqlClient
Imports Xunit
Imports ServiciosWCF
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Jobs that take their numbers or rows from the database's own procedures and functions
''' (CU_Contador_Cadena_Control, FN_Tabla_Sucursal), through the services as the site creates them.
''' Company 3300 and salesperson 33001 are these tests' own.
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

    ' Saving a user's branches keeps their salesperson in the listed branches only: branch 2, not listed,
    ' is dropped (and logged), branch 3 is added, branch 1 keeps its row.
    <Fact>
    Public Sub Usuario_Localizaciones_DejanAlVendedorEnLasSucursalesDadas()
        Dim llave = Token()
        Dim usuario As New TRegSegUsuario
        usuario.Initialize()
        usuario.Rol_Id = 1
        usuario.Nombre = "Usuario 3300"
        usuario.Login = "u3300-" & Guid.NewGuid.ToString("N").Substring(0, 8)
        usuario.Password = "Clave3300"
        usuario.Fecha_Exp_Pw = Now.AddYears(1)
        usuario.Horario = 1
        Dim usuarioId = CInt(New WCFSeguridad().Seg_Usuario_Insert(llave, 1, usuario).Substring(3))
        Escalar("Delete From Vendedor_x_Sucursal Where Vendedor_Id = 33001")
        Escalar("Insert Into Vendedor_x_Usuario (Emp_Id, Usuario_Id, Vendedor_Id) Values (@p0, @p1, 33001)", Emp, usuarioId)
        Escalar("Insert Into Vendedor_x_Sucursal (Emp_Id, Suc_Id, Vendedor_Id) Values (@p0, 1, 33001)", Emp)
        Escalar("Insert Into Vendedor_x_Sucursal (Emp_Id, Suc_Id, Vendedor_Id) Values (@p0, 2, 33001)", Emp)
        Dim quitado = Escalar("Select Consecutivo From Vendedor_x_Sucursal Where Vendedor_Id = 33001 And Suc_Id = 2")

        Dim datos As New DataSet
        Dim sucursales = datos.Tables.Add("Sucursales")
        sucursales.Columns.Add("Emp_Id", GetType(Integer))
        sucursales.Columns.Add("Suc_Id", GetType(Integer))
        sucursales.Rows.Add(Emp, 1)
        sucursales.Rows.Add(Emp, 3)
        Assert.Equal("", New WCFSeguridad().Seg_Usuario_Modificar_Localizaciones(llave, datos, usuarioId))

        Assert.Equal(2, CInt(Escalar("Select Count(*) From Vendedor_x_Sucursal Where Vendedor_Id = 33001")))
        Assert.Equal(2, CInt(Escalar("Select Count(*) From Vendedor_x_Sucursal Where Vendedor_Id = 33001 And Suc_Id In (1, 3)")))
        Assert.Equal(1, CInt(Escalar("Select Count(*) From Bit_Tabla_Borrar Where Tabla_Nombre = 'Vendedor_x_Sucursal' And Consecutivo = @p0", quitado)))
    End Sub
End Class
