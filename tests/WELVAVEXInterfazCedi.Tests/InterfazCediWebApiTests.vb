Imports System.Net
Imports System.Net.Sockets
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.InterfazCedi
Imports WELVAVEX.InterfazCedi.Models
Imports Xunit

''' <summary>Starts the CEDI web API stand-in on a free port of 127.0.0.1; Interfaz_Url points at it.</summary>
Public Class ApiCedi
    Implements IDisposable

    Public ReadOnly Url As String
    Private ReadOnly _Servidor As New CediApi.CediApiServer()

    Public Sub New()
        Dim vLibre As New TcpListener(IPAddress.Loopback, 0)
        vLibre.Start()
        Dim vPuerto As Integer = CType(vLibre.LocalEndpoint, IPEndPoint).Port
        vLibre.Stop()
        Url = "http://127.0.0.1:" & vPuerto & "/"
        _Servidor.Start(Url)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Servidor.Dispose()
    End Sub
End Class

Public Class InterfazCediWebApiTests
    Implements IClassFixture(Of ApiCedi)

    Private ReadOnly _Api As ApiCedi

    Public Sub New(pApi As ApiCedi)
        _Api = pApi
    End Sub

    ' The web API path uses no database: the connection is only handed on, as the program does.
    Private Function Interfaz(pUrl As String) As TCediInterfaz
        Dim vCredenciales As New CredencialesOracle With {.Url = pUrl, .DataSource = "CEDI", .User_LORLEREN = "cedi", .Password_LORLEREN = "cedi"}
        Return New TCediInterfaz(New Acceso_MSSQLServer("Data Source=127.0.0.1,1;Connect Timeout=1", TipoBaseDatos.MSSQL), vCredenciales)
    End Function

    ' A delivery order (control "E") with one order line, as 015 EnviarPedido_SELTAVEX builds it.
    Private Sub CargarPedido(pInterfaz As TCediInterfaz, pNumero As String, Optional pEntrega As Boolean = False)
        Dim vControl As DataTable = pInterfaz.GenerarTablaControl()
        vControl.Rows.Add("E", "5", pNumero, "77", "T", Nothing, 1, 4, "E", "Pedido de prueba", Now, Nothing)
        Dim vPedido As DataTable = pInterfaz.GenerarTablaPedido()
        vPedido.Rows.Add("5", 77, "7400000000017", 0, 4, "PROV1")
        pInterfaz.Cols = New DataSet
        pInterfaz.Cols.Tables.Add(vControl)
        pInterfaz.Cols.Tables.Add(vPedido)
        If pEntrega Then
            ' The warehouse's answer: two lines of the delivery, delivered 3 and 1.
            Dim vEntrega As DataTable = pInterfaz.GenerarTablaEntrega()
            vEntrega.Rows.Add("PROV1", CInt(pNumero), "5", "T", 77, "A1", "N", 2, 3, Nothing)
            vEntrega.Rows.Add("PROV1", CInt(pNumero), "5", "T", 77, "B2", "N", 2, 1, Nothing)
            pInterfaz.Cols.Tables.Add(vEntrega)
        End If
    End Sub

    Private Function ControlPendiente(pInterfaz As TCediInterfaz, pNumero As String) As DataRow
        Assert.True(pInterfaz.List_Control_SELTAVEX(), pInterfaz.MSG_Error)
        ' An empty list comes back as a table with no columns.
        Return pInterfaz.Data.Tables("LORLEREN_SELTAVEX_CONTROL").Rows.Cast(Of DataRow)().FirstOrDefault(Function(f) f("Referencia2").ToString() = pNumero)
    End Function

    <Fact>
    Public Sub Pedido_enviado_se_lista_y_con_mensaje_de_error_ya_no()
        Dim vInterfaz = Interfaz(_Api.Url)
        CargarPedido(vInterfaz, "23001")
        Assert.True(vInterfaz.Enviar_Control_Pedido_SELTAVEX(), vInterfaz.MSG_Error)

        Dim vControl As DataRow = ControlPendiente(vInterfaz, "23001")
        Assert.NotNull(vControl)
        Assert.Equal("5", vControl("Referencia1").ToString())
        Assert.Equal("77", vControl("Referencia3").ToString())

        Assert.True(vInterfaz.Modify_Mensaja_Error_Control_SELTAVEX("Detalle con errores", vControl))
        Assert.Null(ControlPendiente(vInterfaz, "23001"))
    End Sub

    <Fact>
    Public Sub Entrega_se_lee_con_sus_totales_y_se_elimina_con_su_control()
        Dim vInterfaz = Interfaz(_Api.Url)
        CargarPedido(vInterfaz, "23002", pEntrega:=True)
        Assert.True(vInterfaz.Enviar_Control_Pedido_SELTAVEX(), vInterfaz.MSG_Error)
        Dim vControl As DataRow = ControlPendiente(vInterfaz, "23002")

        ' As 015 Proceso_Recepcion_Pedido_SELTAVEX asks for the delivery of a control.
        Dim vFiltro As DataTable = vInterfaz.GenerarTablaEntrega()
        vFiltro.Rows.Add(Nothing, 23002, "5", "T", 77)
        vInterfaz.Cols = New DataSet
        vInterfaz.Cols.Tables.Add(vFiltro)
        Assert.True(vInterfaz.List_Entrega_SELTAVEX(), vInterfaz.MSG_Error)
        Dim vLineas As DataTable = vInterfaz.Data.Tables("LORLEREN_SELTAVEX_ENV_ENTREGA")
        Assert.Equal(2, vLineas.Rows.Count)
        Assert.Equal(2, CInt(vLineas.Rows(0)("Cantidad_Lineas")))
        Assert.Equal(4, CInt(vLineas.Rows(0)("Cantidad_Items")))

        Assert.True(vInterfaz.Remove_Control_Entrega_SELTAVEX(vControl), vInterfaz.MSG_Error)
        Assert.Null(ControlPendiente(vInterfaz, "23002"))
        vInterfaz.Cols = New DataSet
        vInterfaz.Cols.Tables.Add(vFiltro.Copy())
        Assert.False(vInterfaz.List_Entrega_SELTAVEX())
        Assert.Equal("No hay datos de entrega en la base de datos interfaz", vInterfaz.MSG_Error)
    End Sub

    <Fact>
    Public Sub Error_del_web_api_vuelve_False_con_su_mensaje()
        Dim vInterfaz = Interfaz(_Api.Url)
        CargarPedido(vInterfaz, "23003")
        Assert.True(vInterfaz.Enviar_Control_Pedido_SELTAVEX(), vInterfaz.MSG_Error)
        ' The same document again: the API answers with an error, whose message the caller gets.
        Assert.False(vInterfaz.Enviar_Control_Pedido_SELTAVEX())
        Assert.Equal("El documento 23003 ya existe en la interfaz", vInterfaz.MSG_Error)
        Assert.Null(vInterfaz.Data)

        ' No API at the address: the fixed message.
        Dim vSinApi = Interfaz("http://127.0.0.1:1/")
        CargarPedido(vSinApi, "23004")
        Assert.False(vSinApi.Enviar_Control_Pedido_SELTAVEX())
        Assert.Equal("Hubo un problema al conectarse con el web api de interfaz tercero", vSinApi.MSG_Error)
    End Sub
End Class
