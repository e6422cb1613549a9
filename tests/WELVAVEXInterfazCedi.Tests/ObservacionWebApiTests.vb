' Sends one control row and one order line through TCediInterfaz to the web API that the ApiCedi
' fixture serves. It then lists the control rows back and checks that an accented remark comes
' back unchanged. The class shares a single fixture, and its Url goes into the Oracle credentials
' that the interface is built with.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.InterfazCedi
Imports WELVAVEX.InterfazCedi.Models
Imports Xunit

''' <summary>Remarks sent to the CEDI web API; documents of these tests carry numbers of 86400-86499.</summary>
Public Class ObservacionWebApiTests
    Implements IClassFixture(Of ApiCedi)

    Private ReadOnly _Api As ApiCedi

    Public Sub New(pApi As ApiCedi)
        _Api = pApi
    End Sub

    <Fact>
    Public Sub Observacion_con_acentos_llega_intacta_al_web_api()
        Dim vCredenciales As New CredencialesOracle With {.Url = _Api.Url, .DataSource = "CEDI", .User_LORLEREN = "cedi", .Password_LORLEREN = "cedi"}
        Dim vInterfaz As New TCediInterfaz(New Acceso_MSSQLServer("Data Source=127.0.0.1,1;Connect Timeout=1", TipoBaseDatos.MSSQL), vCredenciales)
        Dim vControl As DataTable = vInterfaz.GenerarTablaControl()
        vControl.Rows.Add("E", "5", "86401", "77", "T", Nothing, 1, 4, "E", "Pedido de Muñoz, recepción", Now, Nothing)
        Dim vPedido As DataTable = vInterfaz.GenerarTablaPedido()
        vPedido.Rows.Add("5", 77, "7400000000017", 0, 4, "PROV1")
        ' Both generated tables go into a fresh Cols DataSet before sending, so
        ' Enviar_Control_Pedido_SELTAVEX works on exactly these two rows.
        vInterfaz.Cols = New DataSet
        vInterfaz.Cols.Tables.Add(vControl)
        vInterfaz.Cols.Tables.Add(vPedido)
        Assert.True(vInterfaz.Enviar_Control_Pedido_SELTAVEX(), vInterfaz.MSG_Error)

        Assert.True(vInterfaz.List_Control_SELTAVEX(), vInterfaz.MSG_Error)
        Dim vLeido As DataRow = vInterfaz.Data.Tables("LORLEREN_SELTAVEX_CONTROL").Rows.Cast(Of DataRow)().First(Function(f) f("Referencia2").ToString() = "86401")
        Assert.Equal("Pedido de Muñoz, recepción", vLeido("Observacion").ToString())
    End Sub
End Class
