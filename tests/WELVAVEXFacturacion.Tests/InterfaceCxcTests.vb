' Saves invoices through TFactura under temporarily overridden financial-interface settings and
' checks which table each invoice reaches. RegistroLDCOM, used as a class fixture, points the Mono
' registry at a folder of its own holding the LDCOM connection, which the receivables interface
' reads by system name. Guardar_Factura snapshots three rows of the shared Parametro_Generales,
' overrides them, builds and inserts a header row, waits on a caller-supplied condition, then
' restores the snapshot in Finally. Parallel test execution is disabled for the whole assembly, so
' no two tests overwrite those shared settings at the same time.
Imports System.Data.SqlClient
Imports System.IO
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Facturacion
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The receivables interface opens its own connection by system name (LDCOM), which comes from the
''' registry: the fixture writes HKLM\Software\CyvoDor\Config\LDCOM in a Mono registry folder of its own.
''' </summary>
Public Class RegistroLDCOM
    ''' <summary>
    ''' SQLSTANDIN_CONNECTION wins when set; otherwise the local SQL Server on port 1433 is used.
    ''' </summary>
    Public Shared ReadOnly Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")

    Public Sub New()
        ' The process id in the folder name keeps separate test processes from sharing one
        ' registry folder.
        Dim vCarpeta = Path.Combine(Path.GetTempPath(), "facturacion-tests-" & Process.GetCurrentProcess().Id)
        Dim vLlave = Path.Combine(vCarpeta, "LocalMachine", "software", "cyvodor", "config", "ldcom")
        Directory.CreateDirectory(vLlave)
        ' Escape keeps characters such as & or < in the connection string from breaking the XML of
        ' values.xml.
        File.WriteAllText(Path.Combine(vLlave, "values.xml"),
            "<values><value name=""Conexion"" type=""string"">" & Security.SecurityElement.Escape(Cadena) &
            "</value><value name=""Tipo"" type=""string"">MSSQL</value></values>")
        ' The variable is process-wide, so every later registry read in this process resolves
        ' against vCarpeta.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", vCarpeta)
    End Sub
End Class

''' <summary>
''' An invoice saved by TFactura.Insert while the financial interface is Automatica (with basic FAS
''' maintenance on and automatic CxC transmission off) is passed by TInterface_CXC to
''' PV_Interface_Facturas_CxC. Those shared settings are set for the test only and restored after it.
''' </summary>
Public Class InterfaceCxcTests
    Implements IClassFixture(Of RegistroLDCOM)

    Private Shared Function Escalar(pSql As String, ParamArray pValores() As Object) As Object
        Using vConexion As New SqlConnection(RegistroLDCOM.Cadena)
            vConexion.Open()
            Dim vComando As New SqlCommand(pSql, vConexion)
            For i As Integer = 0 To pValores.Length - 1
                vComando.Parameters.AddWithValue("@p" & i, pValores(i))
            Next
            Return vComando.ExecuteScalar()
        End Using
    End Function

    ' Saves an invoice of company pEmpresa (branch 2, register 3, customer 55, 30 days) with pInterfaz as the
    ' financial interface, waits until pListo holds (the Automatica interface runs on its own thread), restores the settings.
    Private Shared Sub Guardar_Factura(pInterfaz As String, pEmpresa As Integer, pFacturaId As Long, pListo As Func(Of Boolean))
        Dim vParametros As New Dictionary(Of String, String) From {
            {"Interfaz_Financiera", pInterfaz}, {"Mantenimientos_Base_FAS", "SI"}, {"Transmitir_CXC_Auto", "NO"}}
        Dim vAnteriores As New Dictionary(Of String, Object)
        ' A Nothing here means the setting row did not exist; the loop below then inserts it
        ' instead of updating, and the Finally block deletes it instead of restoring a value.
        For Each vNombre In vParametros.Keys
            vAnteriores(vNombre) = Escalar("Select Parametro_Valor From Parametro_Generales Where Parametro_Nombre = @p0", vNombre)
        Next
        Try
            For Each vPar In vParametros
                If vAnteriores(vPar.Key) Is Nothing Then
                    Escalar("Insert Into Parametro_Generales (Parametro_Nombre, Parametro_Valor) Values (@p0, @p1)", vPar.Key, vPar.Value)
                Else
                    Escalar("Update Parametro_Generales Set Parametro_Valor = @p1 Where Parametro_Nombre = @p0", vPar.Key, vPar.Value)
                End If
            Next

            Dim vFactura As New TFactura(New TTransaction(New Acceso_MSSQLServer(RegistroLDCOM.Cadena, TipoBaseDatos.MSSQL)).Conexion, True)
            ' Columns the save reads that the structure leaves to the caller.
            For Each vColumna In {"Factura_Cliente_Telefono", "Cliente_Registro", "Identificacion_Correo"}
                vFactura.Encabezado.Columns.Add(vColumna, GetType(String))
            Next
            vFactura.Encabezado.Columns.Add("Factura_Num_Contingencia", GetType(Long))
            Dim vFila As DataRow = vFactura.Encabezado.NewRow()
            ' Every column gets a value for its type so none is left DBNull; dates become
            ' 2026-01-05, and with the 30-day Cliente_Plazo this yields the 2026-02-04 due date
            ' the tests expect.
            For Each vColumna As DataColumn In vFactura.Encabezado.Columns
                If vColumna.DataType Is GetType(String) Then
                    vFila(vColumna) = ""
                ElseIf vColumna.DataType Is GetType(Boolean) Then
                    vFila(vColumna) = False
                ElseIf vColumna.DataType Is GetType(DateTime) Then
                    vFila(vColumna) = New Date(2026, 1, 5)
                Else
                    vFila(vColumna) = 0
                End If
            Next
            vFila("Emp_Id") = pEmpresa : vFila("TipoDoc_id") = 1 : vFila("Suc_Id") = 2 : vFila("Caja_Id") = 3
            vFila("Factura_Id") = pFacturaId : vFila("Cliente_Id") = 55 : vFila("Cliente_Plazo") = 30
            vFila("Subtotal") = 100 : vFila("Total") = 113
            vFactura.Encabezado.Rows.Add(vFila)
            Assert.True(vFactura.Insert(), vFactura.MSG_Error)

            ' Polls at most 100 times, 100 ms apart (about 10 seconds), and stops as soon as
            ' pListo holds; a timeout does not fail here, so the caller's asserts must catch it.
            ' The settings are restored only after this wait, so the background thread still reads
            ' the overridden values.
            For i As Integer = 1 To 100
                If pListo() Then Exit For
                Threading.Thread.Sleep(100)
            Next
        Finally
            For Each vPar In vAnteriores
                If vPar.Value Is Nothing Then
                    Escalar("Delete From Parametro_Generales Where Parametro_Nombre = @p0", vPar.Key)
                Else
                    Escalar("Update Parametro_Generales Set Parametro_Valor = @p1 Where Parametro_Nombre = @p0", vPar.Key, vPar.Value)
                End If
            Next
        End Try
    End Sub

    <Fact>
    Public Sub Factura_con_interfaz_Automatica_llega_a_CxC_Facturas()
        ' A random company in 21000-21899 and an invoice in 7000-7899 make collisions with rows
        ' left by earlier runs unlikely.
        Dim vEmpresa As Integer = 21000 + New Random().Next(0, 900)
        Dim vFacturaId As Long = 7000 + New Random().Next(0, 900)
        ' The document number is branch-register-invoice; invoice 7123 becomes "2-3-7123".
        Dim vNumero As String = "2-3-" & vFacturaId
        Dim vConsulta As String = "From CxC_Facturas Where Empresa = @p0 And Numero = @p1"
        Guardar_Factura("Automatica", vEmpresa, vFacturaId, Function() CInt(Escalar("Select Count(*) " & vConsulta, vEmpresa, vNumero)) > 0)
        Assert.Equal(1, CInt(Escalar("Select Count(*) " & vConsulta, vEmpresa, vNumero)))
        ' Expected values: customer 55, state 1, amount and balance both equal to the header Total
        ' of 113, and a due date of 2026-01-05 plus 30 days.
        Assert.Equal("55|1|113|113|2026-02-04", CStr(Escalar("Select Cast(Cliente As varchar(10)) + '|' + Cast(Estado As varchar(5)) + '|' + Cast(Monto As varchar(20)) + '|' + " &
            "Cast(Saldo As varchar(20)) + '|' + Convert(varchar(10), Vencimiento, 120) " & vConsulta, vEmpresa, vNumero)))
    End Sub

    ' Any other interface stages the invoice for SAP (PV_Interface_Facturas_SAP) in the invoice's own transaction.
    <Fact>
    Public Sub Factura_con_otra_interfaz_queda_en_SAP_Factura_Encabezado_sin_numero_SAP()
        Dim vEmpresa As Integer = 21000 + New Random().Next(0, 900)
        Dim vFacturaId As Long = 8000 + New Random().Next(0, 900)
        ' The condition is always true, so there is no wait: the SAP staging row is written inside
        ' the insert's own transaction.
        Guardar_Factura("SAP", vEmpresa, vFacturaId, Function() True)
        Assert.Equal("2-3-" & vFacturaId & "|55|0|2026-02-04", CStr(Escalar("Select Documento + '|' + Cast(Cliente_id As varchar(10)) + '|' + Cast(Numero_Factura_SAP As varchar(10)) + '|' + " &
            "Convert(varchar(10), Factura_Vencimiento, 120) From SAP_Factura_Encabezado Where Emp_Id = @p0 And Factura_Id = @p1", vEmpresa, vFacturaId)))
        ' With the SAP interface, nothing is passed to CxC_Facturas.
        Assert.Equal(0, CInt(Escalar("Select Count(*) From CxC_Facturas Where Empresa = @p0 And Numero = @p1", vEmpresa, "2-3-" & vFacturaId)))
    End Sub
End Class
