Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.FacturacionElectronica
Imports Xunit

''' <summary>Cantons of the e-invoicing catalogues; rows of these tests carry ids of 86400-86499.</summary>
Public Class CantonTests
    Private Shared ReadOnly Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")

    Private Shared Function Conexion() As Acceso_Generico
        Return New Acceso_MSSQLServer(Cadena, TipoBaseDatos.MSSQL)
    End Function

    Private Shared Function Escalar(pSql As String) As Object
        Using vConexion As New SqlConnection(Cadena)
            vConexion.Open()
            Return New SqlCommand(pSql, vConexion).ExecuteScalar()
        End Using
    End Function

    <Fact>
    Public Sub Canton_repetido_no_se_inserta()
        Escalar("Delete From Canton Where IdProvincia = 86401")
        Dim vCanton As New TCanton_FE(Conexion())
        vCanton.Col = New TRegCanton With {.IdProvincia = 86401, .IdCanton = 1, .Descripcion = "Canton 86401"}
        Assert.True(vCanton.Insert(), vCanton.MSG_Error)

        Dim vOtro As New TCanton_FE(Conexion())
        vOtro.Col = New TRegCanton With {.IdProvincia = 86401, .IdCanton = 1, .Descripcion = "Otro 86401"}
        Assert.False(vOtro.Insert())
        Assert.Equal(1, CInt(Escalar("Select Count(*) From Canton Where IdProvincia = 86401")))
    End Sub
End Class
