Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Indicadores
Imports Xunit

''' <summary>Indicator controls and dashboard details; rows of these tests carry ids and types of 86400-86499.</summary>
Public Class ControlYDetalleTests
    Private Shared ReadOnly _Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")

    Private Shared Function Conexion() As Acceso_Generico
        Return New Acceso_MSSQLServer(_Cadena, TipoBaseDatos.MSSQL)
    End Function

    Private Shared Sub Ejecutar(pSql As String)
        Using vConexion As New SqlConnection(_Cadena)
            vConexion.Open()
            Call New SqlCommand(pSql, vConexion).ExecuteNonQuery()
        End Using
    End Sub

    <Fact>
    Public Sub Control_insertado_se_lista_por_su_tipo()
        Dim vTipo As String = "M" & Guid.NewGuid().ToString("N").Substring(0, 8) & "86400"
        Dim vControl As New TSucursalIndicadorControl(Conexion())
        vControl.Col = New TRegSucursalIndicadorControl With {.Tipo = vTipo, .Fecha_Envio = New Date(2026, 2, 3)}
        Assert.True(vControl.Insert(), vControl.MSG_Error)

        Dim vLeido = Assert.Single(New TSucursalIndicadorControl(Conexion()).Lista(vTipo))
        Assert.Equal(vControl.Col.Id, vLeido.Id)
        Assert.Equal(New Date(2026, 2, 3), vLeido.Fecha_Envio)
    End Sub

    <Fact>
    Public Sub Detalle_de_un_dashboard_se_lista()
        ' Insert of TSucursalDashBoardDetalle writes no column, so the line is made here.
        Ejecutar("DELETE FROM Sucursal_DashBoard_Detalle WHERE DashBoard_Id = 86401")
        Ejecutar("INSERT INTO Sucursal_DashBoard_Detalle (DashBoard_Id, Detalle_Descripcion, Detalle_Cantidad, Detalle_Fecha) VALUES (86401, 'Ventas 86401', 3, '2026-01-05')")

        Dim vDetalle As New TSucursalDashBoardDetalle(Conexion())
        Assert.True(vDetalle.List(New ParamFilter With {.Id = 86401}), vDetalle.MSG_Error)
        Assert.Equal("Ventas 86401", Assert.Single(vDetalle.Data.Tables(0).Rows.Cast(Of DataRow)).Item("Descripcion"))
    End Sub
End Class
