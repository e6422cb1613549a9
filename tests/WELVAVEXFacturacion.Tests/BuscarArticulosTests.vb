' Test of the web sales agent's article search. It seeds two articles, their branch prices and a
' customer for a random company number directly over ADO.NET. It then runs ListKey_AgenteWeb and
' checks the single row it returns. Rows of that company are deleted first, since a random number
' can repeat across runs.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Facturacion
Imports Xunit

''' <summary>
''' The pre-invoice article search of the web sales agent (TFacturaLinea.ListKey_AgenteWeb) over the SQL Server
''' stand-in, in companies 20900-20999.
''' </summary>
Public Class BuscarArticulosTests

    Private Shared ReadOnly Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")

    Private Shared Sub Ejecutar(pSql As String, ParamArray pValores() As Object)
        Using vConexion As New SqlConnection(Cadena)
            vConexion.Open()
            Dim vComando As New SqlCommand(pSql, vConexion)
            For i As Integer = 0 To pValores.Length - 1
                vComando.Parameters.AddWithValue("@p" & i, pValores(i))
            Next
            vComando.ExecuteNonQuery()
        End Using
    End Sub

    ' The branch's articles whose name holds the text come with the price of the customer's level (level 2 here).
    <Fact>
    Public Sub ListKey_AgenteWeb_DaLosArticulosDelTextoConElPrecioDelCliente()
        ' A company from 20900 to 20998, since Next excludes its upper bound.
        Dim vEmpresa = 20900 + New Random().Next(0, 99)
        For Each vTabla In {"Articulo_Info", "Articulo_x_Sucursal", "Cliente"}
            Ejecutar("Delete From " & vTabla & " Where Emp_Id = @p0", vEmpresa)
        Next
        Ejecutar("Insert Into Articulo_Info (Emp_Id, Articulo_Id, Articulo_Nombre, Categoria_Id) Values (@p0, 'AZ1', 'Azucar 1kg', 3)", vEmpresa)
        Ejecutar("Insert Into Articulo_Info (Emp_Id, Articulo_Id, Articulo_Nombre, Categoria_Id) Values (@p0, 'SA1', 'Sal 1kg', 3)", vEmpresa)
        Ejecutar("Insert Into Articulo_x_Sucursal (Emp_Id, Suc_Id, Articulo_Id, AxS_Precio1, AxS_Precio2) Values (@p0, 1, 'AZ1', 10, 9)", vEmpresa)
        Ejecutar("Insert Into Articulo_x_Sucursal (Emp_Id, Suc_Id, Articulo_Id, AxS_Precio1, AxS_Precio2) Values (@p0, 1, 'SA1', 5, 4)", vEmpresa)
        ' Customer 8 has price level 2, so the expected price for AZ1 is its AxS_Precio2 of 9
        ' rather than the level 1 price of 10.
        Ejecutar("Insert Into Cliente (Emp_Id, Cliente_Id, Cliente_Nombre, Cliente_Precio) Values (@p0, 8, 'Cliente', 2)", vEmpresa)

        Dim vLinea As New TFacturaLinea(New TTransaction(New Acceso_MSSQLServer(Cadena, TipoBaseDatos.MSSQL)).Conexion)
        ' The text Azu matches Azucar 1kg but not Sal 1kg.
        Assert.True(vLinea.ListKey_AgenteWeb(vEmpresa, 1, 1, "Azu", 8, 0), vLinea.MSG_Error)
        ' Single fails if both articles, or none, come back.
        Dim vFila = vLinea.Data.Tables(0).Rows.Cast(Of DataRow)().Single()
        Assert.Equal("AZ1", CStr(vFila("Articulo_Id")))
        Assert.Equal(9.0, CDbl(vFila("Precio")))
    End Sub
End Class
