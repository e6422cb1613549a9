' Runs the WCF CEDI interface service against a local HTTP server and a seeded CEDI branch of
' company 2315. The class fixture first reserves a free loopback port and starts the server there.
' It then deletes the company's queue, history, log, orders, branch parameters and branches, and
' recreates branch 1 with parameters that point the third-party interface at the server's URL. The
' test class gets that single fixture instance from xUnit and shares it across all its tests, so
' rows the tests add stay until the next fixture build wipes them. The helpers publish an order
' control through TCediInterfaz, insert log entries through TBitacoraInterfaz and run scalar SQL
' scoped to the company with the @e parameter, so the tests can seed data and check the outcome of
' the bulk send and receive calls.
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Sockets
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.InterfazCedi
Imports WELVAVEX.InterfazCedi.Models
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' The registry keys of RegistroInventario, the CEDI web API stand-in on a free port of 127.0.0.1,
''' and a CEDI branch (company 2315) whose SELTAVEX interface points at it.
''' </summary>
Public Class RegistroInterfazCedi
    Inherits RegistroInventario
    Implements IDisposable

    Public Const Emp As Integer = 2315
    Public ReadOnly Url As String
    ''' <summary>
    ''' Lives as long as the fixture and is stopped only in Dispose.
    ''' </summary>
    Private ReadOnly _Servidor As New CediApi.CediApiServer()

    Public Sub New()
        ' Port 0 lets the operating system pick any free port. The listener is stopped right away,
        ' so the server can bind that same port.
        Dim vLibre As New TcpListener(IPAddress.Loopback, 0)
        vLibre.Start()
        Url = "http://127.0.0.1:" & CType(vLibre.LocalEndpoint, IPEndPoint).Port & "/"
        vLibre.Stop()
        _Servidor.Start(Url)
        Using vConexion As New SqlConnection(Cadena)
            vConexion.Open()
            ' The statements run in list order: rows that refer to the company are removed before
            ' its Sucursal rows, and the last statement recreates branch 1 as active and marked as
            ' CEDI.
            For Each vSql In {"Delete From CEDI_Interfaz_Bitacora Where Emp_Id = @e", "Delete From CEDI_Interfaz_Cola_Envio Where Emp_Id = @e",
                              "Delete From CEDI_Interfaz_Cola_Envio_Hist Where Emp_Id = @e", "Delete From Pedido_Encabezado Where Emp_Id = @e", "Delete From Parametro_Sucursal Where Emp_Id = @e", "Delete From Sucursal Where Emp_Id = @e",
                              "Insert Into Sucursal (Emp_Id, Suc_Id, Suc_Nombre, Suc_Activo, Suc_Cedi) Values (@e, 1, 'CEDI 2315', 1, 1)"}
                Dim vComando As New SqlCommand(vSql, vConexion)
                ' Each statement gets its own command with @e bound to the company.
                vComando.Parameters.AddWithValue("@e", Emp)
                vComando.ExecuteNonQuery()
            Next
            ' Name/value pairs for branch 1: the interface type, the third-party flag, receiving
            ' warehouse 1, the local server's URL and the database name and login values the
            ' interface reads.
            For Each vParametro In {({"Interfaz_Cedi_Tipo", "SELTAVEX"}), ({"Interfaz_Tercero", "SI"}), ({"Bodega_RecepcionMercaderia", "1"}), ({"Interfaz_Url", Url}),
                                    ({"Interfaz_Tercero_Base_Datos", "CEDI"}), ({"Interfaz_Tercero_Usuario", "cedi"}), ({"Interfaz_Tercero_Contrasena", "cedi"})}
                Dim vComando As New SqlCommand("Insert Into Parametro_Sucursal (Emp_Id, Suc_Id, Parametro_Nombre, Parametro_Valor) Values (@e, 1, @n, @v)", vConexion)
                vComando.Parameters.AddWithValue("@e", Emp)
                vComando.Parameters.AddWithValue("@n", vParametro(0))
                vComando.Parameters.AddWithValue("@v", vParametro(1))
                vComando.ExecuteNonQuery()
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Stops only the server. The seeded rows stay in the database until the next constructor
    ''' deletes them.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _Servidor.Dispose()
    End Sub
End Class

''' <summary>WCFInterfazCedi as the site creates it, against the stand-in and the CEDI web API stand-in.</summary>
Public Class InterfazCediTests
    Implements IClassFixture(Of RegistroInterfazCedi)

    ''' <summary>
    ''' The one fixture that xUnit creates for this class and injects into each test instance.
    ''' </summary>
    Private ReadOnly _Registro As RegistroInterfazCedi

    Public Sub New(pRegistro As RegistroInterfazCedi)
        _Registro = pRegistro
    End Sub

    ''' <summary>
    ''' Builds a new data-access object on each call, on the master connection string.
    ''' </summary>
    Private Function Conexion() As Acceso_MSSQLServer
        Return New Acceso_MSSQLServer(RegistroMaestro.Cadena, TipoBaseDatos.MSSQL)
    End Function

    ' The warehouse publishes the control of a received order (Referencia1 "0", order 77).
    Private Function PublicarOrden(pEntrega As String) As TCediInterfaz
        ' The credentials carry the fixture's URL, so the send goes to the local server.
        Dim vInterfaz As New TCediInterfaz(Conexion(), New CredencialesOracle With {.Url = _Registro.Url, .DataSource = "CEDI", .User_LORLEREN = "cedi", .Password_LORLEREN = "cedi"})
        Dim vControl As DataTable = vInterfaz.GenerarTablaControl()
        ' The single control row names the delivery pEntrega. The order row below repeats the
        ' reference "0" and order 77, which links the two tables.
        vControl.Rows.Add("E", "0", pEntrega, "77", "T", Nothing, 1, 4, "E", "Orden de prueba", Now, Nothing)
        Dim vPedido As DataTable = vInterfaz.GenerarTablaPedido()
        vPedido.Rows.Add("0", 77, "7400000000017", 0, 4, "PROV1")
        ' The send reads Cols, so Cols is replaced with a new set holding the control table and
        ' then the order table.
        vInterfaz.Cols = New DataSet
        vInterfaz.Cols.Tables.Add(vControl)
        vInterfaz.Cols.Tables.Add(vPedido)
        ' The returned object keeps MSG_Error from the send. Callers expect it to be empty when
        ' the control is accepted, and to hold the "already exists" message while the delivery's
        ' control is still present.
        vInterfaz.Enviar_Control_Pedido_SELTAVEX()
        Return vInterfaz
    End Function

    ''' <summary>
    ''' Writes one LOC log entry for the delivery in the given state, in company 2315, branch 1,
    ''' warehouse 1. The assert shows MSG_Error when Insert returns False.
    ''' </summary>
    Private Sub Bitacora(pEntrega As String, pEstado As String)
        Dim vBitacora As New TBitacoraInterfaz(Conexion())
        With vBitacora.Col
            .Emp_Id = RegistroInterfazCedi.Emp
            .Suc_Id = 1
            .Bodega_Id = 1
            .Documento_Tipo = "LOC"
            .Documento_Id_Referencia = pEntrega
            .Estado = pEstado
        End With
        Assert.True(vBitacora.Insert(), vBitacora.MSG_Error)
        ' Closes the connection the insert used; nothing else in this helper releases it.
        vBitacora.Transaccion_Bitacora.Conexion.Close()
    End Sub

    Private Shared Function Escalar(pSql As String) As Object
        Using vConexion As New SqlConnection(RegistroMaestro.Cadena)
            vConexion.Open()
            Dim vComando As New SqlCommand(pSql, vConexion)
            vComando.Parameters.AddWithValue("@e", RegistroInterfazCedi.Emp)
            Return vComando.ExecuteScalar()
        End Using
    End Function

    ' Sending: a queued order already sent to the warehouse (state EN) leaves the queue for its
    ' history without being sent again.
    <Fact>
    Public Sub Enviar_SacaDeLaColaElPedidoYaEnviado()
        ' Order 1 of branch 1 with Pedido_Estado_Interfaz 'EN', the state the test treats as
        ' already sent.
        Escalar("Insert Into Pedido_Encabezado (Emp_Id, Suc_Id, Pedido_Id, CEDI_Id, Bodega_Cedi, Orden_Id, Pedido_Tipo, Pedido_Prefactura, Pedido_Costo_Bruto, Pedido_Descuento, " &
                "Pedido_Impuesto, Pedido_Costo_Neto, Pedido_Estado, Pedido_Usuario_Crea, Pedido_Fecha_Crea, Pedido_Fecha_Aplica, Pedido_Usuario_Aplica, Pedido_Fecha_Anula, " &
                "Pedido_Usuario_Anula, Pedido_Fecha_Prepara, Pedido_Usuario_Prepara, Pedido_Lineas, Pedido_Cantidad, Pedido_Costo_Neto_Dolar, Pedido_Tipo_Transito, " &
                "Pedido_Observacion, Pedido_Sugerido, Tipo_PVD, Pedido_Saldo_CEDI, Pedido_Estado_Interfaz, Tipo_Articulo_Id, Pedido_Transporte, Cliente_Id, Prov_Id, " &
                "Agencia_Id, Pedido_Factura_Directo) Values (@e, 1, 1, 1, 1, 0, 1, 0, 0, 0, 0, 0, 'AP', 1, '2030-01-01', '2030-01-01', 1, '1900-01-01', 0, '1900-01-01', 0, " &
                "1, 4, 0, 'N', 'Pedido 2315', 0, 0, 0, 'EN', 1, 0, 0, 0, 0, 0)")
        ' Queue entry for document 1 of type PED with zero attempts. Cola_Id is also bound through
        ' @e, so it takes the value 2315.
        Escalar("Insert Into CEDI_Interfaz_Cola_Envio (Cola_Id, Emp_Id, Suc_Id, CEDI_Id, Bodega_Id, Documento_Id, Documento_Tipo, Cola_Fecha, Cola_Intentos_Envio, Cola_Msg_Error) " &
                "Values (@e, @e, 1, 1, 1, 1, 'PED', '2030-01-01', 0, '')")

        ' The bulk send is called with an empty argument and must return an empty string.
        Assert.Equal("", New WCFInterfazCedi().Interfaz_Tercero_Enviar_Documentos_Masivo(""))

        ' Afterwards the company's queue must be empty and its history must hold exactly one PED
        ' row, so the entry was moved rather than copied.
        Assert.Equal(0, CInt(Escalar("Select Count(*) From CEDI_Interfaz_Cola_Envio Where Emp_Id = @e")))
        Assert.Equal(1, CInt(Escalar("Select Count(*) From CEDI_Interfaz_Cola_Envio_Hist Where Emp_Id = @e And Documento_Tipo = 'PED'")))
    End Sub

    ' Receiving: a delivery the log holds as received ("EX") only has its control removed; one
    ' whose only entry failed ("FA") is processed again, and here its missing order marks the control.
    <Fact>
    Public Sub Recibir_QuitaElControlDeLaEntregaYaRecibida_YNoElDeLaQueFallo()
        ' Both deliveries are published before their log entries are written, so the receive pass
        ' finds a control for each.
        PublicarOrden("15901")
        PublicarOrden("15902")
        Bitacora("15901", "EX")
        Bitacora("15902", "FA")

        ' Call is needed to invoke a method on a New expression as a statement. The result is
        ' discarded, and the effect is checked by publishing again.
        Call New WCFInterfazCedi().Interfaz_Tercero_Recibir_Documentos_Masivo("")

        ' A removed control can be published again; a control kept with its error message can't.
        Assert.True(PublicarOrden("15901").MSG_Error = "")
        ' The second delivery's control must still exist, so publishing it again fails with the
        ' duplicate message.
        Dim vOtra = PublicarOrden("15902")
        Assert.Equal("El documento 15902 ya existe en la interfaz", vOtra.MSG_Error)
    End Sub
End Class
