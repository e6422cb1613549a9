' Tests of the two queue jobs. Each test makes a fresh company with a chain, a branch and one
' queued message, then runs the job for that message's channel. It then checks the entry's attempt
' count and error text. Both cases fail before anything is sent, one on an invalid address and one
' on a missing server setting, so the outcome is read entirely from the queue row.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Facturacion
Imports Xunit

''' <summary>
''' The send queue PV_Cola_Envio_Correo over the SQL Server stand-in (companies 20000-20999, one
''' per test): TEnvioCorreo.ProcesaColaCorreo takes the cash invoices (FacturaTipo_Id 1),
''' TEnvioWhatsApp.ProcesaColaWhatsApp the others (FacturaTipo_Id 2). Both tests are in one class
''' because both jobs read the whole queue.
''' </summary>
Public Class EnvioColaTests

    Private Shared ReadOnly Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")
    ' A random start, then one more a call: no two tests of a run share a company.
    Private Shared _Ultima As Integer = New Random().Next(0, 900)

    ''' <summary>
    ''' Receipt body whose single line has both Alineacion and Formato; a line without them fails
    ''' while the receipt is being built, before the step each test targets.
    ''' </summary>
    Private Const Recibo As String = "<Factura><Documento><Linea Texto='FACTURA 900' Alineacion='1' Formato='1' /></Documento></Factura>"

    Private Shared Function Escalar(pSql As String, ParamArray pValores() As Object) As Object
        Using vConexion As New SqlConnection(Cadena)
            vConexion.Open()
            Dim vComando As New SqlCommand(pSql, vConexion)
            For i As Integer = 0 To pValores.Length - 1
                vComando.Parameters.AddWithValue("@p" & i, pValores(i))
            Next
            Return vComando.ExecuteScalar()
        End Using
    End Function

    ''' <summary>A company with one queue entry of pFacturaTipo to pCorreo; returns the company.</summary>
    Private Shared Function Entrada_En_Cola(pFacturaTipo As Integer, pCorreo As String) As Integer
        Dim vEmpresa As Integer
        ' Each call takes the next value of the shared counter: with a random start of 5, the
        ' first company is 20006.
        vEmpresa = 20000 + Threading.Interlocked.Increment(_Ultima)
        ' The entry is given the company, chain 1 and branch 1 rows it refers to.
        Escalar("Insert Into Empresa (Emp_Id, Emp_Nombre) Values (@p0, 'Empresa Facturacion')", vEmpresa)
        Escalar("Insert Into Cadena (Emp_Id, Cadena_Id, Cadena_Nombre, Cadena_Imagen_Logo_Path) Values (@p0, 1, 'Cadena', 'logo.png')", vEmpresa)
        Escalar("Insert Into Sucursal (Emp_Id, Suc_Id, Suc_Nombre, Cadena_Id) Values (@p0, 1, 'Sucursal', 1)", vEmpresa)
        ' The entry starts at attempt 0 with an empty error, so the checks below see only what the
        ' job wrote.
        Escalar("Insert Into PV_Cola_Envio_Correo (Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id, Factura_Id, Cola_Monto, Cola_Detalle, Cola_Fecha, Cola_Ultimo_Envio, " &
                "Cola_Correo, Cola_Intento, Cola_MSG_Error, FacturaTipo_Id, Cola_Telefono) " &
                "Values (@p0, 1, 1, 3, 900, 1500, @p1, '2024-03-15', '2024-03-15', @p2, 0, '', @p3, '88887777')", vEmpresa, Recibo, pCorreo, pFacturaTipo)
        Return vEmpresa
    End Function

    Private Shared Function Conexion() As Acceso_Generico
        Return New TTransaction(New Acceso_MSSQLServer(Cadena, TipoBaseDatos.MSSQL)).Conexion
    End Function

    <Fact>
    Public Sub Correo_DireccionInvalida_CuentaElIntentoSinEnviar()
        ' The second address has a space and ends in @, so the address list fails validation.
        Dim vEmpresa = Entrada_En_Cola(1, "ana@correo.cr;ana mora@")

        Dim vEnvio As New TEnvioCorreo(Conexion())
        ' ProcesaColaCorreo still returns True, because a bad address counts against the entry,
        ' not the whole run.
        Assert.True(vEnvio.ProcesaColaCorreo(10, 1, "http://127.0.0.1"), vEnvio.MensajeError)

        Assert.Equal(1, CInt(Escalar("Select Cola_Intento From PV_Cola_Envio_Correo Where Emp_Id = @p0", vEmpresa)))
        Assert.Equal("El correo tiene algún caracter inválido", Escalar("Select Cola_MSG_Error From PV_Cola_Envio_Correo Where Emp_Id = @p0", vEmpresa))
        ' One attempt, the validation message and no history row together show that the entry
        ' stayed queued without being sent.
        Assert.Equal(0, CInt(Escalar("Select Count(*) From PV_Cola_Envio_Correo_Histo Where Emp_Id = @p0", vEmpresa)))
    End Sub

    <Fact>
    Public Sub WhatsApp_SinServidorDeCampana_CuentaElIntentoConSuMensaje()
        ' The address is valid, so any failure has to come from the job's own settings.
        Dim vEmpresa = Entrada_En_Cola(2, "ana@correo.cr")

        Dim vEnvio As New TEnvioWhatsApp(Conexion())
        ' The return value is not checked; the result is read from the queue row.
        vEnvio.ProcesaColaWhatsApp(10, 1, "http://127.0.0.1")

        Assert.Equal(1, CInt(Escalar("Select Cola_Intento From PV_Cola_Envio_Correo Where Emp_Id = @p0", vEmpresa)))
        Assert.Equal("Error: Parametrice el campo 'Wolkvox Server', en la Interfaz WhatsApp.", Escalar("Select Cola_MSG_Error From PV_Cola_Envio_Correo Where Emp_Id = @p0", vEmpresa))
    End Sub
End Class
