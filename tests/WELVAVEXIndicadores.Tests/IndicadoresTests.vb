Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Indicadores
Imports Xunit

''' <summary>Rows of this project carry user 22000 and types ending in 22000.</summary>
Public Class IndicadoresTests
    ' The SQL Server stand-in that stubs/SqlServer/start.sh starts (SQLSTANDIN_CONNECTION overrides it).
    Private Shared ReadOnly _Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")

    Private Shared Function Conexion() As Acceso_Generico
        Return New Acceso_MSSQLServer(_Cadena, TipoBaseDatos.MSSQL)
    End Function

    <Fact>
    Public Sub Indicador_registrado_se_modifica_y_se_lista()
        Dim vIndicador As New TSucursalIndicador(Conexion())
        vIndicador.Col = New TRegSucursalIndicador With {.Nombre = "Venta diaria 22000", .TipoValor = "%", .Valor = 80, .Notificacion_EMail = True, .Usuario_Id = 22000}
        Assert.True(vIndicador.Insert(), vIndicador.MSG_Error)
        Dim vId As Integer = vIndicador.Col.Id

        vIndicador.Col.Valor = 95
        Assert.True(vIndicador.Modify(), vIndicador.MSG_Error)

        Dim vLista = New TSucursalIndicador(Conexion()).Lista(New ParamFilter With {.TipoFiltro = TParam.Codigo, .Id = vId})
        Dim vLeido = Assert.Single(vLista)
        Assert.Equal("Venta diaria 22000", vLeido.Nombre)
        Assert.Equal(95.0, vLeido.Valor)
        Assert.True(vLeido.Notificacion_EMail)
        Assert.False(vLeido.Notificacion_SMS)
    End Sub

    <Fact>
    Public Sub Control_se_lista_por_tipo_y_se_modifica_solo_con_su_tipo()
        Using vConexion As New SqlConnection(_Cadena)
            vConexion.Open()
            For Each vSql In {"DELETE FROM Sucursal_Indicador_Control WHERE Indicador_Tipo LIKE '%22000'",
                              "INSERT INTO Sucursal_Indicador_Control (Indicador_Id, Indicador_Tipo, Fecha_Envio) VALUES (22001, 'SMS22000', '2026-01-01')",
                              "INSERT INTO Sucursal_Indicador_Control (Indicador_Id, Indicador_Tipo, Fecha_Envio) VALUES (22002, 'MAIL22000', '2026-01-01')"}
                Call New SqlCommand(vSql, vConexion).ExecuteNonQuery()
            Next
        End Using

        Dim vControl = Assert.Single(New TSucursalIndicadorControl(Conexion()).Lista("SMS22000"))
        Assert.Equal(22001, vControl.Id)
        Assert.Empty(New TSucursalIndicadorControl(Conexion()).Lista("WHATSAPP22000"))

        ' Another type does not touch the row; its own type sets the new send date.
        Dim vTabla As New TSucursalIndicadorControl(Conexion())
        vTabla.Col = New TRegSucursalIndicadorControl With {.Id = 22001, .Tipo = "MAIL22000", .Fecha_Envio = New Date(2026, 3, 4)}
        Assert.True(vTabla.Modify(), vTabla.MSG_Error)
        Assert.Equal(New Date(2026, 1, 1), Assert.Single(New TSucursalIndicadorControl(Conexion()).Lista("SMS22000")).Fecha_Envio)
        vTabla.Col.Tipo = "SMS22000"
        Assert.True(vTabla.Modify(), vTabla.MSG_Error)
        Assert.Equal(New Date(2026, 3, 4), Assert.Single(New TSucursalIndicadorControl(Conexion()).Lista("SMS22000")).Fecha_Envio)
    End Sub

    <Fact>
    Public Sub Notificacion_se_registra_y_se_borra_solo_con_su_indicador()
        Dim vTipo As String = "N" & Guid.NewGuid().ToString("N").Substring(0, 8) & "22000"
        Dim vNotificacion As New TSucursalIndicadorNotificacion(Conexion())
        vNotificacion.Col = New TRegSucursalIndicadorNotificacion With {.Indicador_Id = 22001, .Tipo = vTipo, .Valor = "gerente@localhost", .Usuario_Id = 22000}
        Assert.True(vNotificacion.Insert(), vNotificacion.MSG_Error)
        Dim vLeida = Assert.Single(New TSucursalIndicadorNotificacion(Conexion()).ListaTipo(vTipo))
        Assert.Equal(vNotificacion.Col.Id, vLeida.Id)
        Assert.Equal("gerente@localhost", vLeida.Valor)

        Dim vBorrar As New TSucursalIndicadorNotificacion(Conexion())
        vBorrar.Col.Id = vLeida.Id
        vBorrar.Col.Indicador_Id = 22002
        Assert.True(vBorrar.Remove(), vBorrar.MSG_Error)
        Assert.Single(New TSucursalIndicadorNotificacion(Conexion()).ListaTipo(vTipo))
        vBorrar.Col.Indicador_Id = 22001
        Assert.True(vBorrar.Remove(), vBorrar.MSG_Error)
        Assert.Empty(New TSucursalIndicadorNotificacion(Conexion()).ListaTipo(vTipo))
    End Sub
End Class
