' Runs xUnit tests for resources against a SQL Server database: creating and numbering them,
' looking them up, editing, deleting, and the request and approval flow. All tests share one
' company number, drawn at random when the class loads. Recurso_Nuevo inserts through TRecurso and
' then reads the new id back with raw SQL, because later steps need it. Escalar grants approval
' rights and reads columns back on a connection of its own.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.RECURSOS
Imports Xunit

''' <summary>
''' Resources and their request workflow, in companies 9000-9999 of the SQL Server stand-in. One
''' class: Recurso ids are MAX + 1 over the whole table, so these tests do not run side by side.
''' </summary>
Public Class RecursoTests
    Private Shared ReadOnly _Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")
    ''' <summary>
    ''' Next(1, 999) gives 1 to 998, so the company lies between 9001 and 9998 and stays fixed for
    ''' every test in the class.
    ''' </summary>
    Private Shared ReadOnly _Empresa As Integer = 9000 + New Random().Next(1, 999)

    Private Shared Function Conexion() As Acceso_Generico
        Return New TTransaction(New Acceso_MSSQLServer(_Cadena, TipoBaseDatos.MSSQL)).Conexion
    End Function

    Private Shared Function Escalar(pSql As String, ParamArray pValores() As Object) As Object
        Using vConexion As New SqlConnection(_Cadena)
            vConexion.Open()
            Dim vComando As New SqlCommand(pSql, vConexion)
            For i As Integer = 0 To pValores.Length - 1
                vComando.Parameters.AddWithValue("@p" & i, pValores(i))
            Next
            Return vComando.ExecuteScalar()
        End Using
    End Function

    Private Shared Function Recurso_Nuevo(pNombre As String) As Integer
        Dim vRecurso As New TRecurso(Conexion())
        vRecurso.Col.Initialize()
        vRecurso.Col.Emp_id = _Empresa
        vRecurso.Col.Nombre = pNombre
        vRecurso.Col.Usuario_id_Administrador = 1
        Assert.True(vRecurso.Insert(), vRecurso.MSG_Error)
        ' The highest Recurso_id with this company and name is the row just inserted as long as
        ' names do not repeat, which is why callers add a Guid suffix.
        Return CInt(Escalar("Select Max(Recurso_id) From Recurso Where Emp_id = @p0 And Recurso_Nombre = @p1", _Empresa, pNombre))
    End Function

    <Fact>
    Public Sub Alta_TomaElSiguienteNumero_YSeConsulta()
        Dim vNombre = "Proyector " & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim vPrimero = Recurso_Nuevo(vNombre)
        Dim vSegundo = Recurso_Nuevo(vNombre & " B")
        Assert.Equal(vPrimero + 1, vSegundo)

        Dim vConsulta As New TRecurso(Conexion())
        vConsulta.Col.Emp_id = _Empresa
        vConsulta.Col.Recurso_id = vPrimero
        Assert.True(vConsulta.Consultar_Recurso(), vConsulta.MSG_Error)
        Assert.Equal(vNombre, vConsulta.Col.Nombre)
        ' Consultar_Recurso also fills Col_Consulta, where a newly created resource shows the
        ' state Liberado.
        Assert.Equal("Liberado", vConsulta.Col_Consulta.Estado)
        ' An id 1000 above the newest one is expected not to exist, so ListKey must fail with No
        ' hay datos.
        vConsulta.Col.Recurso_id = vSegundo + 1000
        Assert.False(vConsulta.ListKey())
        Assert.Equal("No hay datos", vConsulta.MSG_Error)
    End Sub

    ''' <summary>
    ''' Requesting sets state 1 and writes a log row. Approval with state 3 succeeds only after the
    ''' approver is listed in Recurso_Usuario_Aprueba, and the log row then records that user as the
    ''' one who authorized.
    ''' </summary>
    <Fact>
    Public Sub Solicitud_SoloLaAutorizaQuienPuedeAprobar()
        Dim vId = Recurso_Nuevo("Laptop " & Guid.NewGuid().ToString("N").Substring(0, 8))
        Dim vRecurso As New TRecurso(Conexion())
        vRecurso.Col.Emp_id = _Empresa
        vRecurso.Col.Recurso_id = vId
        Assert.True(vRecurso.ListKey())
        vRecurso.Col.Estado = 1
        vRecurso.Col.Usuario_id_Actual = 7
        vRecurso.Col.Uso_id_Actual = 2
        vRecurso.Col.Fec_Ultimo_Uso = #3/2/2026#
        Assert.True(vRecurso.Recurso_Solicitar(), vRecurso.MSG_Error)
        Assert.Equal(1, CInt(Escalar("Select Recurso_Estado From Recurso Where Emp_id = @p0 And Recurso_id = @p1", _Empresa, vId)))
        ' Recurso_Autorizar takes this log row's Consecutivo_id to know which request it approves.
        Dim vBitacora = CInt(Escalar("Select Consecutivo_id From Recurso_Bitacora Where Emp_id = @p0 And Recurso_id = @p1 And Usuario_id_Solicitado = 7 And Recurso_Estado = 1", _Empresa, vId))

        ' User 8 may not approve this resource: nothing changes.
        vRecurso.Col.Estado = 3
        vRecurso.Col.Usuario_id_Actual = 8
        Assert.False(vRecurso.Recurso_Autorizar(vBitacora))
        Assert.Equal("El Usuario no está autorizado a efectuar esta acción", vRecurso.MSG_Error)
        Assert.Equal(1, CInt(Escalar("Select Recurso_Estado From Recurso Where Emp_id = @p0 And Recurso_id = @p1", _Empresa, vId)))

        ' Granting user 8 approval rights over this resource is the only change before the second
        ' call, so it alone decides the new result.
        Escalar("Insert Into Recurso_Usuario_Aprueba (Emp_Id, Recurso_Id, Usuario_Id) Values (@p0, @p1, 8)", _Empresa, vId)
        Assert.True(vRecurso.Recurso_Autorizar(vBitacora), vRecurso.MSG_Error)
        Assert.Equal(3, CInt(Escalar("Select Recurso_Estado From Recurso Where Emp_id = @p0 And Recurso_id = @p1", _Empresa, vId)))
        Assert.Equal(8, CInt(Escalar("Select Usuario_id_Autorizado From Recurso_Bitacora Where Consecutivo_id = @p0 And Recurso_Estado = 3", vBitacora)))
    End Sub

    <Fact>
    Public Sub Modificar_Y_Borrar_SoloTocanEseRecurso()
        Dim vNombre = "Impresora " & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim vId = Recurso_Nuevo(vNombre)
        Dim vOtro = Recurso_Nuevo(vNombre & " B")
        Dim vRecurso As New TRecurso(Conexion())
        vRecurso.Col.Emp_id = _Empresa
        vRecurso.Col.Recurso_id = vId
        Assert.True(vRecurso.ListKey())
        vRecurso.Col.Nombre = vNombre & " C"
        Assert.True(vRecurso.Modify(), vRecurso.MSG_Error)
        Assert.Equal(vNombre & " C", Escalar("Select Recurso_Nombre From Recurso Where Emp_id = @p0 And Recurso_id = @p1", _Empresa, vId))
        Assert.Equal(vNombre & " B", Escalar("Select Recurso_Nombre From Recurso Where Emp_id = @p0 And Recurso_id = @p1", _Empresa, vOtro))
        ' Remove deletes by the key loaded above, so the other resource must still be there
        ' afterwards.
        Assert.True(vRecurso.Remove(), vRecurso.MSG_Error)
        Assert.Equal(0, CInt(Escalar("Select Count(*) From Recurso Where Emp_id = @p0 And Recurso_id = @p1", _Empresa, vId)))
        Assert.Equal(1, CInt(Escalar("Select Count(*) From Recurso Where Emp_id = @p0 And Recurso_id = @p1", _Empresa, vOtro)))
    End Sub
End Class
