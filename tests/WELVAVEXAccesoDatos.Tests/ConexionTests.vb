' Runs the data-access builders against a live database. A TTransaction wraps an
' Acceso_MSSQLServer, and its Conexion is shared by the TDelete, TInsert and TQuery objects, each
' of which returns False and fills MSG_Error on failure. User 9101 is deleted before it is
' inserted so the test can repeat. Users 9201 and 9202 are rolled back, leaving nothing behind.
Imports WELVAVEX.AccesoDatos
Imports Xunit

' Against the SQL Server stand-in that stubs/SqlServer/start.sh starts, with database/ applied.
Public Class ConexionTests
    ''' <summary>
    ''' Public and shared so other test classes can read it; the environment variable overrides the
    ''' built-in string.
    ''' </summary>
    Public Shared ReadOnly Property Cadena As String
        Get
            Return If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"), "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")
        End Get
    End Property

    ''' <summary>
    ''' Selects Usuario_Login as Login for one user id, where an omitted operator gives equality;
    ''' asserting Open ensures the caller gets a filled q.Data.
    ''' </summary>
    Private Shared Function Usuario(pConexion As Acceso_Generico, pId As Integer) As TQuery
        Dim q As New TQuery(pConexion)
        q.Selected(New TField("U", "Usuario_Login", "Login"))
        q.From(New TFrom("Seg_Usuario", "U"))
        q.Where(New TField("U", "Usuario_Id"), , New TValue(pId))
        Assert.True(q.Open(), q.MSG_Error)
        Return q
    End Function

    <Fact>
    Public Sub Insert_y_lectura_de_un_usuario()
        Dim t As New TTransaction(New Acceso_MSSQLServer(Cadena, TipoBaseDatos.MSSQL))
        Dim d As New TDelete(t.Conexion)
        d.Table = "Seg_Usuario"
        ' Deleting first avoids a duplicate key on 9101 when the test runs again.
        d.Where(New TField("Usuario_Id"), , New TValue(9101))
        Assert.True(d.Execute(), d.MSG_Error)
        Dim i As New TInsert(t.Conexion)
        i.Table = "Seg_Usuario"
        i.Into("Usuario_Id", New TValue(9101))
        i.Into("Usuario_Login", New TValue("prueba9101"))
        i.Into("Usuario_Expira", New TValue(False))
        i.Into("Usuario_Fec_Creacion", New TValue(Now))
        Assert.True(i.Execute(), i.MSG_Error)
        Assert.Equal(1, i.RowAfected)

        Dim q = Usuario(t.Conexion, 9101)
        Assert.Equal("prueba9101", q.Data.Rows(0)("Login"))
        t.Conexion.Close()
    End Sub

    <Fact>
    Public Sub Rollback_descarta_y_Top_no_limita_lo_siguiente()
        Dim t As New TTransaction(New Acceso_MSSQLServer(Cadena, TipoBaseDatos.MSSQL))
        ' Both inserts run inside the open transaction, so the queries below see them and RollBack
        ' removes them.
        t.BeginTransaction()
        For Each vId In {9201, 9202}
            Dim i As New TInsert(t.Conexion)
            i.Table = "Seg_Usuario"
            i.Into("Usuario_Id", New TValue(vId))
            Assert.True(i.Execute(), i.MSG_Error)
        Next

        Dim q As New TQuery(t.Conexion)
        ' Top 1 is sent as "Set Rowcount 1"; the next query on the same connection must still
        ' return both rows, showing the limit does not carry over.
        q.Top = 1
        q.Selected(New TField("Usuario_Id"))
        q.From(New TFrom("Seg_Usuario", "U"))
        q.Where(New TField("Usuario_Id"), OperadoresFiltros.MayorOIgual, New TValue(9201))
        Assert.True(q.Open(), q.MSG_Error)
        Assert.Equal(1, q.RowCount)

        Dim todos As New TQuery(t.Conexion)
        todos.Selected(New TField("Usuario_Id"))
        todos.From(New TFrom("Seg_Usuario", "U"))
        todos.Where(New TField("Usuario_Id"), OperadoresFiltros.MayorOIgual, New TValue(9201))
        Assert.True(todos.Open(), todos.MSG_Error)
        Assert.Equal(2, todos.RowCount)

        t.RollBack()
        ' After RollBack the lookup of 9201 returns zero rows.
        Assert.Equal(0, Usuario(t.Conexion, 9201).RowCount)
        t.Conexion.Close()
    End Sub

    ' A query's table has a name (WCF serializes no unnamed DataTable), and several go into one DataSet.
    <Fact>
    Public Sub Tablas_de_consultas_se_serializan_y_van_juntas_a_un_DataSet()
        Dim t As New TTransaction(New Acceso_MSSQLServer(Cadena, TipoBaseDatos.MSSQL))
        Dim a = Usuario(t.Conexion, 1).Data
        Dim b = Usuario(t.Conexion, 1).Data
        t.Conexion.Close()
        ' Writing to a throwaway stream is enough to prove the table serializes, which needs a
        ' table name.
        Call New Runtime.Serialization.DataContractSerializer(GetType(DataTable)).WriteObject(New IO.MemoryStream, a)
        Dim ds As New DataSet
        ' Tables.Add throws if a table already belongs to another DataSet or if the names collide,
        ' so two entries prove neither happened.
        ds.Tables.Add(a)
        ds.Tables.Add(b)
        Assert.Equal(2, ds.Tables.Count)
    End Sub
End Class
