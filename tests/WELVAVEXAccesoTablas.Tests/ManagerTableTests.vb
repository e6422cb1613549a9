' Checks shared TManagerTable behaviour against a live database: a database error surfaces through
' MSG_Error, the AES helpers round-trip, and Mensajes.Save_Msg writes one row. TTablaInexistente
' sends its insert and query to a table name the test expects not to exist, so both statements
' fail. It stores each failure in MsgError, and the test then finds the table name in MSG_Error.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Xunit

Public Class ManagerTableTests
    ' The SQL Server stand-in that stubs/SqlServer/start.sh starts (it prints this string; SQLSTANDIN_CONNECTION overrides it).
    Private Shared ReadOnly _Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")

    ' A table written as the C# tables are: it reports its error through MsgError; the VB facades read MSG_Error.
    Private Class TTablaInexistente
        Inherits TManagerTable
        Public Sub New(pConexion As Acceso_Generico)
            MyBase.New(pConexion)
        End Sub
        Public Overrides Function Insert() As Boolean
            Dim vInsert As New TInsert(_Transaccion.Conexion)
            vInsert.Table = "Tabla_Inexistente"
            vInsert.Into("Id", New TValue(1))
            ' Assigning to the function name sets the return value; MsgError is written only when
            ' the statement fails.
            Insert = vInsert.Execute()
            If Not Insert Then MsgError = vInsert.MSG_Error
        End Function
        Public Overrides Function ListKey() As Boolean
            Dim vQuery As New TQuery(_Transaccion.Conexion)
            vQuery.Selected(New TField("A", "Id"))
            vQuery.From(New TFrom("Tabla_Inexistente", "A"))
            ListKey = vQuery.Open()
            If Not ListKey Then MsgError = vQuery.MSG_Error
        End Function
    End Class

    <Fact>
    Public Sub Error_de_la_base_vuelve_False_con_el_mensaje()
        Dim vConexion As New Acceso_MSSQLServer(_Cadena, TipoBaseDatos.MSSQL)
        Dim vTabla As New TTablaInexistente(vConexion)
        Assert.False(vTabla.Insert())
        ' The database error text names the missing table; the match ignores case.
        Assert.Contains("Tabla_Inexistente", vTabla.MSG_Error, StringComparison.OrdinalIgnoreCase)
        Assert.False(vTabla.ListKey())
        Assert.Contains("Tabla_Inexistente", vTabla.MSG_Error, StringComparison.OrdinalIgnoreCase)
    End Sub

    <Fact>
    Public Sub Clave_AES_se_recupera()
        Dim vTabla As New TTablaInexistente(New Acceso_MSSQLServer(_Cadena, TipoBaseDatos.MSSQL))
        ' Encryption must change the text and decryption must restore it exactly.
        Dim vCifrada As String = vTabla.EncriptarAES("Welvavex1")
        Assert.NotEqual("Welvavex1", vCifrada)
        Assert.Equal("Welvavex1", vTabla.DesEncriptarStringAES(vCifrada))
    End Sub

    <Fact>
    Public Sub Save_Msg_con_conexion_escribe_la_fila()
        ' A random code of T plus 12 hex digits keys the row, so each run reads back only its own
        ' message.
        Dim vCodigo As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 12)
        ' Arguments in order are Emp_Id, Suc_Id, Caja_Id, Modulo_Id, date, code, short and full
        ' description, as the read-back shows.
        WELVAVEX.Mensajes.Save_Msg(New Acceso_MSSQLServer(_Cadena, TipoBaseDatos.MSSQL), 1, 2, 3, 4, New Date(2026, 1, 2, 13, 4, 5), vCodigo, "Caja sin papel", "Caja sin papel en la impresora")
        Using vConexion As New SqlConnection(_Cadena)
            Dim vComando As New SqlCommand("Select Emp_Id, Suc_Id, Caja_Id, Modulo_Id, Mensaje_Fecha, Mensaje_Descripcion, Mensaje_Descripcion_Full From Msg_Mensaje Where Mensaje_Codigo = @Codigo", vConexion)
            vComando.Parameters.AddWithValue("@Codigo", vCodigo)
            vConexion.Open()
            Using vLector = vComando.ExecuteReader()
                Assert.True(vLector.Read())
                Assert.Equal({1, 2, 3, 4}, {vLector.GetInt32(0), vLector.GetInt32(1), vLector.GetInt32(2), vLector.GetInt32(3)})
                Assert.Equal(New Date(2026, 1, 2, 13, 4, 5), vLector.GetDateTime(4))
                Assert.Equal("Caja sin papel", vLector.GetString(5))
                Assert.Equal("Caja sin papel en la impresora", vLector.GetString(6))
                ' A second Read returning False shows exactly one row has the code.
                Assert.False(vLector.Read())
            End Using
        End Using
    End Sub
End Class
