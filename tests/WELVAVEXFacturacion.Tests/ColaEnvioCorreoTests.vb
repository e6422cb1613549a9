Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Facturacion
Imports Xunit

''' <summary>
''' The send queue PV_Cola_Envio_Correo. The jobs carry the company as
''' a Short, which the range 86100-86199 overflows, so they use its tenth,
''' companies 8610-8619. The jobs read the whole queue, so each test takes its entry out again when it ends.
''' </summary>
Public Class ColaEnvioCorreoTests

    Private Shared ReadOnly Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")

    Private Shared _Ultima As Integer = New Random().Next(0, 10)

    Private Shared Function Empresa() As Integer
        Return 8610 + Threading.Interlocked.Increment(_Ultima) Mod 10
    End Function

    Private Shared Function Conexion() As Acceso_Generico
        Return New TTransaction(New Acceso_MSSQLServer(Cadena, TipoBaseDatos.MSSQL)).Conexion
    End Function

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

    ''' <summary>Queues, through the queue's own insert, the receipt pRecibo of invoice 900 of pEmpresa to pCorreo; returns its number.</summary>
    Private Shared Function Encolar(pEmpresa As Integer, pFacturaTipo As Integer, pCorreo As String, pRecibo As String) As Long
        Dim vCola As New TColaEnviaCorreo(Conexion())
        vCola.Col = New TRegColaEnvioCorreo With {.Emp_Id = pEmpresa, .TipoDoc_Id = 1, .Suc_Id = 1, .Caja_Id = 3, .Factura_Id = 900, .Cola_Monto = 1500,
            .Cola_Detalle = pRecibo, .Cola_Fecha = New Date(2024, 3, 15), .Cola_Ultimo_Envio = New Date(2024, 3, 15), .Cola_Correo = pCorreo,
            .Cola_Intento = 0, .Cola_MSG_Error = "", .FacturaTipo_Id = pFacturaTipo, .Cola_Telefono = "88887777"}
        Assert.True(vCola.Insert(), vCola.MSG_Error)
        Return CLng(Escalar("Select Max(Consecutivo) From PV_Cola_Envio_Correo Where Emp_Id = @p0", pEmpresa))
    End Function

    ' A receipt whose line lacks its alignment and format counts a failed attempt of its own; the run goes on.
    <Fact>
    Public Sub WhatsApp_ReciboIncompleto_CuentaElIntento()
        Dim vEmpresa = Empresa()
        ' The branch and chain the job joins, as EnvioColaTests makes them; kept from an earlier run.
        If CInt(Escalar("Select Count(*) From Empresa Where Emp_Id = @p0", vEmpresa)) = 0 Then
            Escalar("Insert Into Empresa (Emp_Id, Emp_Nombre) Values (@p0, 'Empresa 86')", vEmpresa)
            Escalar("Insert Into Cadena (Emp_Id, Cadena_Id, Cadena_Nombre, Cadena_Imagen_Logo_Path) Values (@p0, 1, 'Cadena', 'logo.png')", vEmpresa)
            Escalar("Insert Into Sucursal (Emp_Id, Suc_Id, Suc_Nombre, Cadena_Id) Values (@p0, 1, 'Sucursal', 1)", vEmpresa)
        End If
        Dim vConsecutivo = Encolar(vEmpresa, 2, "ana@correo.cr", "<Factura><Documento><Linea Texto='FACTURA 900' /></Documento></Factura>")
        Try
            Dim vEnvio As New TEnvioWhatsApp(Conexion())
            vEnvio.ProcesaColaWhatsApp(1000, 1, "http://127.0.0.1")

            Assert.Equal(1, CInt(Escalar("Select Cola_Intento From PV_Cola_Envio_Correo Where Consecutivo = @p0", vConsecutivo)))
            Assert.StartsWith("Genera_HTML->", CStr(Escalar("Select Cola_MSG_Error From PV_Cola_Envio_Correo Where Consecutivo = @p0", vConsecutivo)))
        Finally
            Escalar("Delete From PV_Cola_Envio_Correo Where Consecutivo = @p0", vConsecutivo)
        End Try
    End Sub
End Class
