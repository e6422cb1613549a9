Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Ecommerce
Imports Xunit

''' <summary>Connection to the SQL Server stand-in and the rows the tests prepare (companies 18000-18999).</summary>
Public Module Base
    Public ReadOnly Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")
    ' A random start, then one more a call: no two tests of a run share a company.
    Private _Ultima As Integer = New Random().Next(0, 900)

    Public Function Conexion() As Acceso_Generico
        Return New TTransaction(New Acceso_MSSQLServer(Cadena, TipoBaseDatos.MSSQL)).Conexion
    End Function

    ''' <summary>A company of this run's own, so that reruns and other projects do not share its rows.</summary>
    Public Function Empresa_Nueva() As Integer
        Return 18000 + Threading.Interlocked.Increment(_Ultima)
    End Function

    Public Function Escalar(pSql As String, ParamArray pValores() As Object) As Object
        Using vConexion As New SqlConnection(Cadena)
            vConexion.Open()
            Dim vComando As New SqlCommand(pSql, vConexion)
            For i As Integer = 0 To pValores.Length - 1
                vComando.Parameters.AddWithValue("@p" & i, pValores(i))
            Next
            Return vComando.ExecuteScalar()
        End Using
    End Function
End Module

Public Class MarcaTests

    ''' <summary>The push of the catalogue's brands: listed brands are updated or inserted with the catalogue's id and stay active, the others are made inactive.</summary>
    <Fact>
    Public Sub Marca_InsertaLDCOM_ActualizaInsertaEInactiva()
        Dim vEmpresa = Empresa_Nueva()
        Escalar("Insert Into Eco_Marca (Emp_Id, Marca_Id, Marca_Nombre, Marca_Estado) Values (@p0, 1, 'Vieja', 'A')", vEmpresa)
        Escalar("Insert Into Eco_Marca (Emp_Id, Marca_Id, Marca_Nombre, Marca_Estado) Values (@p0, 2, 'Antes', 'A')", vEmpresa)
        Dim vLista As New List(Of TRegMarca) From {
            New TRegMarca With {.Emp_Id = vEmpresa, .Marca_Id = 2, .Nombre = "Despues"},
            New TRegMarca With {.Emp_Id = vEmpresa, .Marca_Id = 7, .Nombre = "Nueva"}}

        Dim vMarca As New TEcoMarca(Conexion())
        Assert.True(vMarca.Marca_InsertaLDCOM(vEmpresa, vLista), vMarca.MSG_Error)

        Assert.Equal("I", Escalar("Select Marca_Estado From Eco_Marca Where Emp_Id = @p0 And Marca_Id = 1", vEmpresa))
        Assert.Equal("Despues", Escalar("Select Marca_Nombre From Eco_Marca Where Emp_Id = @p0 And Marca_Id = 2", vEmpresa))
        Assert.Equal("A", Escalar("Select Marca_Estado From Eco_Marca Where Emp_Id = @p0 And Marca_Id = 2", vEmpresa))
        Assert.Equal("Nueva", Escalar("Select Marca_Nombre From Eco_Marca Where Emp_Id = @p0 And Marca_Id = 7 And Marca_Estado = 'A'", vEmpresa))
        Assert.Equal(3, CInt(Escalar("Select Count(*) From Eco_Marca Where Emp_Id = @p0", vEmpresa)))
    End Sub
End Class
