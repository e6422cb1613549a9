Imports System.Data.SqlClient
Imports System.IO
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.Inventario
Imports Xunit

' Classes run one at a time: under MONO_IOMAP=all, Mono 6.8 can crash loading assemblies for several classes at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Connection to the SQL Server stand-in and the rows the tests prepare (companies 25000-25999).</summary>
Public Module Base
    ''' <summary>
    ''' The connection string comes from SQLSTANDIN_CONNECTION when that variable is set, and from
    ''' the local default otherwise.
    ''' </summary>
    Public ReadOnly Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")
    Private ReadOnly _Azar As New Random()

    ''' <summary>
    ''' Every call makes a fresh TTransaction over Acceso_MSSQLServer and returns its Conexion, so
    ''' each object under test gets its own connection.
    ''' </summary>
    Public Function Conexion() As Acceso_Generico
        Return New TTransaction(New Acceso_MSSQLServer(Cadena, TipoBaseDatos.MSSQL)).Conexion
    End Function

    Public Function Empresa_Nueva() As Integer
        SyncLock _Azar
            ' Next(1, 999) yields 1 to 998, so companies fall between 25001 and 25998.
            Return 25000 + _Azar.Next(1, 999)
        End SyncLock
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

Public Class MovimientoTests

    ''' <summary>The DataSet the service hands to TMovimiento.Aplicar: one header row of the movement.</summary>
    Private Function Movimiento(pEmpresa As Integer, pMov As Integer, pTipoAjuste As Integer) As TMovimiento
        ' Clone copies only the columns of Encabezado, so the row below fills the shape Aplicar
        ' expects without carrying over any rows.
        Dim vMov As New TMovimiento(Conexion(), True)
        Dim vEncabezado = vMov.Encabezado.Clone()
        Dim vFila = vEncabezado.NewRow()
        vFila("Emp_Id") = pEmpresa
        vFila("Suc_Id") = 1
        vFila("Bodega_Id") = 1
        vFila("Mov_Id") = pMov
        vFila("Tipo_Id") = 1
        vFila("Suc_Destino") = 1
        vFila("Bodega_Destino") = 1
        vFila("Mov_Tipo_Ajuste") = pTipoAjuste
        vFila("Mov_Usuario_Aplica") = 7
        vEncabezado.Rows.Add(vFila)
        Dim vDatos As New DataSet()
        vDatos.Tables.Add(vEncabezado)
        vMov.Data = vDatos
        Return vMov
    End Function

    ''' <summary>
    ''' Writes a stored header straight to the table with the given kind, state and the comment
    ''' 'prueba', so a test can later check that nothing was rewritten.
    ''' </summary>
    Private Sub Guardar(pEmpresa As Integer, pMov As Integer, pTipoAjuste As Integer, pEstado As String)
        Escalar("Insert Into Mov_Inventario_Encabezado (Emp_Id, Suc_Id, Bodega_Id, Mov_Id, Mov_Tipo_Ajuste, Mov_Estado, Orden_Id, Mov_Comentario) Values (@p0, 1, 1, @p1, @p2, @p3, 0, 'prueba')",
                pEmpresa, pMov, pTipoAjuste, pEstado)
    End Sub

    <Fact>
    Public Sub Aplicar_MovimientoQueOtroYaCerro_VuelveFalse_ConElMotivo_YNoLoToca()
        Dim vEmpresa = Empresa_Nueva()
        ' Applied, voided or received by someone else: the message names the kind of movement
        ' as stored, whatever kind the caller sent.
        Guardar(vEmpresa, 1, TTipoAjusteInventario.Inventario, "AP")
        Guardar(vEmpresa, 2, TTipoAjusteInventario.Traslado, "AN")
        Guardar(vEmpresa, 3, TTipoAjusteInventario.Costo, "RE")

        ' Movement 1 is stored as Inventario but sent as Costo, and the expected text names
        ' Inventario, so the message follows the stored kind.
        Dim vAplicado = Movimiento(vEmpresa, 1, TTipoAjusteInventario.Costo)
        Assert.False(vAplicado.Aplicar())
        Assert.Equal("El Ajuste de Inventario 1 ya fue aplicado por otro usuario.", vAplicado.MSG_Error)

        Dim vAnulado = Movimiento(vEmpresa, 2, TTipoAjusteInventario.Traslado)
        Assert.False(vAnulado.Aplicar())
        Assert.Equal("El Traslado 2 fue anulado por otro usuario.", vAnulado.MSG_Error)

        Dim vRecibido = Movimiento(vEmpresa, 3, TTipoAjusteInventario.Costo)
        Assert.False(vRecibido.Aplicar())
        Assert.Equal("El Ajuste de Costo 3 fue recibido por otro usuario.", vRecibido.MSG_Error)

        ' Nothing of the stored movements changed.
        Assert.Equal("AP", Escalar("Select Mov_Estado From Mov_Inventario_Encabezado Where Emp_Id = @p0 And Mov_Id = 1", vEmpresa))
        Assert.Equal("prueba", Escalar("Select Mov_Comentario From Mov_Inventario_Encabezado Where Emp_Id = @p0 And Mov_Id = 2", vEmpresa))
    End Sub

    <Fact>
    Public Sub Aplicar_MovimientoBorrado_DiceQueFueEliminado()
        Dim vEmpresa = Empresa_Nueva()
        ' Movement 9 was never written for this company, so Aplicar finds no stored header and
        ' reports it as deleted.
        Dim vProduccion = Movimiento(vEmpresa, 9, TTipoAjusteInventario.Produccion)
        Assert.False(vProduccion.Aplicar())
        Assert.Equal("El Ajuste de Producción 9 fue eliminado por otro usuario.", vProduccion.MSG_Error)

        ' A kind of movement none of the four names still gets a message.
        Dim vOtro = Movimiento(vEmpresa, 10, 0)
        Assert.False(vOtro.Aplicar())
        Assert.Equal("El documento 10 fue eliminado por otro usuario.", vOtro.MSG_Error)
    End Sub
End Class

Public Class EmailTests

    Private Function Parametros(pPuerto As Integer) As TRegParamGenerales
        Dim vParam As New TRegParamGenerales()
        vParam.MailServerAddress = "127.0.0.1"
        vParam.MailPort = pPuerto
        vParam.MailUsername = ""
        Return vParam
    End Function

    <Fact>
    Public Sub Send_EntregaElMensaje_AlServidorDeCorreo()
        Dim vCarpeta = Path.Combine(Path.GetTempPath(), "smtp025-" & Guid.NewGuid().ToString("N"))
        ' Port 0 lets the receiver take a free port, which is read back through Port after Start.
        ' Each message received is saved as an .eml file in a new temp folder.
        Dim vServidor As New SmtpStandIn.SmtpReceiver(0, vCarpeta)
        vServidor.Start()
        Try
            Dim vEmail As New TEmail(Parametros(vServidor.Port))
            With vEmail.Col
                .From = "bodega@example.com"
                ' The two recipients are separated by a semicolon, and the envelope check below
                ' expects both, one per angle-bracketed address.
                ._To = "proveedor@example.com; compras@example.com"
                .ReplyTo = "sucursal@example.com"
                .Format = EmailFormat.Html
                .Subject = "Orden de compra 25"
                .Body = "<b>Detalle</b>"
            End With
            Assert.True(vEmail.Send(), vEmail.MsgError)

            Dim vArchivos = Directory.GetFiles(vCarpeta, "*.eml")
            Assert.Single(vArchivos)
            Dim vTexto = File.ReadAllText(vArchivos(0))
            Assert.Contains("X-Envelope-To: <proveedor@example.com> <compras@example.com>", vTexto)
            Assert.Contains("Subject: Orden de compra 25", vTexto)
            Assert.Contains("Reply-To: sucursal@example.com", vTexto)
            Assert.Contains("text/html", vTexto)
        Finally
            ' Stop runs even when an assertion fails, so the listener never stays open after the
            ' test.
            vServidor.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub Send_SinServidor_VuelveFalse_ConElMotivo()
        ' A port nothing listens on: the send fails and the reason stays in MsgError.
        Dim vLibre As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
        ' Binding to port 0 and stopping at once yields a port that was free a moment ago and now
        ' has no listener.
        vLibre.Start()
        Dim vPuerto = CType(vLibre.LocalEndpoint, System.Net.IPEndPoint).Port
        vLibre.Stop()

        Dim vEmail As New TEmail(Parametros(vPuerto))
        vEmail.Col.From = "bodega@example.com"
        vEmail.Col._To = "proveedor@example.com"
        vEmail.Col.Subject = "Orden"
        Assert.False(vEmail.Send())
        Assert.False(String.IsNullOrEmpty(vEmail.MsgError))
    End Sub
End Class
