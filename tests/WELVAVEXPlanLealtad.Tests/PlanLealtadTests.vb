' Inserts, changes, removes and lists the laboratories linked to a wallet card through
' TMonederoTarjetaXLaboratorio, against the SQL Server database named by SQLSTANDIN_CONNECTION or
' the built-in default. Each call goes through a fresh object on its own connection, built by
' Laboratorio. Key fields are set after Col.Initialize.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.PlanLealtad
Imports Xunit

''' <summary>The laboratories of a wallet card, in companies 27000-27999 of the SQL Server stand-in.</summary>
Public Class PlanLealtadTests
    Private Shared ReadOnly _Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")
    Private Shared ReadOnly _Azar As New Random()

    Private Shared Function Empresa_Nueva() As Integer
        SyncLock _Azar
            ' Random is not safe for concurrent use, hence the lock; the result falls in
            ' 27001-27998.
            Return 27000 + _Azar.Next(1, 999)
        End SyncLock
    End Function

    Private Shared Function Laboratorio(pEmpresa As Integer, pTarjeta As String, pLaboratorio As Integer, pTarjeta_Laboratorio As String) As TMonederoTarjetaXLaboratorio
        ' The connection chain is built anew on each call, so no object shares state with another.
        Dim vLaboratorio As New TMonederoTarjetaXLaboratorio(New TTransaction(New Acceso_MSSQLServer(_Cadena, TipoBaseDatos.MSSQL)).Conexion)
        vLaboratorio.Col.Initialize()
        vLaboratorio.Col.Emp_Id = pEmpresa
        vLaboratorio.Col.MonederoTarj_Id = pTarjeta
        vLaboratorio.Col.Laboratorio_Id = pLaboratorio
        vLaboratorio.Col.MTXL_Tarjeta = pTarjeta_Laboratorio
        Return vLaboratorio
    End Function

    <Fact>
    Public Sub LaboratoriosDeUnaTarjeta_SeListanCambianYBorranSoloEnEsaTarjeta()
        Dim vEmpresa As Integer = Empresa_Nueva()
        Dim vTarjeta As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Assert.True(Laboratorio(vEmpresa, vTarjeta, 1, "L1-100").Insert())
        Assert.True(Laboratorio(vEmpresa, vTarjeta, 2, "L2-200").Insert())
        ' The card id plus X is a second card in the same company; its row must survive the
        ' changes made to the first card.
        Assert.True(Laboratorio(vEmpresa, vTarjeta & "X", 1, "OTRA").Insert())

        Assert.True(Laboratorio(vEmpresa, vTarjeta, 2, "L2-999").Modify())
        ' Remove goes by the key, so the blank laboratory card value does not matter.
        Assert.True(Laboratorio(vEmpresa, vTarjeta, 1, "").Remove())

        Dim vLista As List(Of TRegMonederoTarjetaXLaboratorio) = Laboratorio(vEmpresa, vTarjeta, 0, "").Lista(vEmpresa, vTarjeta)
        Assert.Equal(1, vLista.Count)
        Assert.Equal(2, vLista(0).Laboratorio_Id)
        Assert.Equal("L2-999", vLista(0).MTXL_Tarjeta)
        Assert.Equal("OTRA", Laboratorio(vEmpresa, vTarjeta & "X", 0, "").Lista(vEmpresa, vTarjeta & "X")(0).MTXL_Tarjeta)
    End Sub

    <Fact>
    Public Sub Lista_SinBaseDeDatos_DevuelveNothingConElMensaje()
        ' A failed query gives Nothing and keeps the message.
        Dim vLaboratorio As New TMonederoTarjetaXLaboratorio(New TTransaction(New Acceso_MSSQLServer("Data Source=127.0.0.1,1;Connect Timeout=1", TipoBaseDatos.MSSQL)).Conexion)
        ' Port 1 with a one-second timeout makes the query fail fast, so Lista returns Nothing.
        Assert.Null(vLaboratorio.Lista(Empresa_Nueva(), "T1"))
        Assert.NotEqual("", vLaboratorio.MSG_Error)
    End Sub
End Class
