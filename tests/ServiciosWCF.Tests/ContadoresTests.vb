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
End Class
