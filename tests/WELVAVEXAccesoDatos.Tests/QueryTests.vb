' Checks the SQL text that the TQuery, TInsert, TUpdate, TDelete, TExecute and TCase builders
' produce, and checks that a connection failure reaches the caller. Each builder is filled through
' its methods, then Genere_Query writes the statement into SQL. Plano normalises that text before
' it is compared with the expected string. The error case uses Open and Execute against a server
' that does not answer, then reads MSG_Error on the builder and HuboError and ErrorDB on the
' shared _Conexion.
Imports System.Text.RegularExpressions
Imports WELVAVEX.AccesoDatos
Imports Xunit

Public Class QueryTests
    ' Nothing listens on port 1: statements are only generated, or fail to connect.
    Private ReadOnly _Conexion As New Acceso_MSSQLServer("Data Source=127.0.0.1,1;Initial Catalog=X;User ID=sa;Password=x;Connect Timeout=1;Pooling=false", TipoBaseDatos.MSSQL)

    ''' <summary>
    ''' Every run of whitespace becomes one space and the ends are trimmed, so line breaks and
    ''' indentation in the generated SQL do not matter; "Select\n   A.Rol_Id " compares as "Select
    ''' A.Rol_Id".
    ''' </summary>
    Private Shared Function Plano(pSql As String) As String
        Return Regex.Replace(pSql, "\s+", " ").Trim()
    End Function

    <Fact>
    Public Sub Select_con_join_where_group_order_y_top()
        Dim q As New TQuery(_Conexion)
        ' Top is rendered as a leading "Set Rowcount 5", not as a TOP clause.
        q.Top = 5
        q.Selected(New TField("U", "Rol_Id"))
        ' Because a Count sits beside the plain field U.Rol_Id, the expected text carries "Group
        ' by U.Rol_Id" although GroupBy is never called.
        q.Selected(New TCount(New TField("U", "Usuario_Id"), "Cantidad"))
        q.From(New TFrom("Seg_Usuario", "U"))
        Dim j As New TJoin(TTipoJoin.Left, "Seg_Rol", "R")
        j.Where(New TField("R", "Rol_Id"), New TField("U", "Rol_Id"))
        q.From(j)
        ' With the operator argument left out, the expected text uses "=", so equality is the
        ' default comparison.
        q.Where(New TField("U", "Usuario_Login"), , New TValue("admin"))
        q.Where(New TField("U", "Usuario_Intento"), OperadoresFiltros.Menor, New TValue(3))
        q.OrdenBy("U", "Rol_Id", TipoOrden.Descendente)
        q.Genere_Query()
        ' Tables in From and Join get the "dbo." prefix and WITH(NOLOCK), and the two Where calls
        ' are joined with AND.
        Assert.Equal("Set Rowcount 5 Select U.Rol_Id , Count(U.Usuario_Id) Cantidad From dbo.Seg_Usuario U WITH(NOLOCK) Left Join dbo.Seg_Rol R WITH(NOLOCK) ON R.Rol_Id = U.Rol_Id WHERE U.Usuario_Login = 'admin' AND U.Usuario_Intento < 3 Group by U.Rol_Id Order by U.Rol_Id Desc", Plano(q.SQL))
    End Sub

    <Fact>
    Public Sub Insert_update_delete_y_execute()
        Dim i As New TInsert(_Conexion)
        i.Table = "Seg_Rol"
        i.Into("Rol_Id", New TValue(7))
        i.Into("Rol_Nombre", New TValue("O'Brien"))
        i.Into("Rol_Fec_Creacion", New TValue(New Date(2026, 1, 2, 13, 4, 5)))
        i.Genere_Query()
        ' The quote in O'Brien is doubled, the date is written as 'yyyyMMdd HH:mm:ss', and the
        ' Insert table, unlike Update and Delete, has no "dbo." prefix.
        Assert.Equal("Insert into Seg_Rol ( Rol_Id, Rol_Nombre, Rol_Fec_Creacion ) Values ( 7,'O''Brien','20260102 13:04:05' )", Plano(i.SQL))

        Dim u As New TUpdate(_Conexion)
        u.Table = "Seg_Rol"
        u.SetValue("Rol_Nombre", New TValue("Cajero"))
        ' A Boolean True is written as the number 1.
        u.SetValue("Rol_Ver_Todas_Sucursal_Rep", New TValue(True))
        u.Where(New TField("Rol_Id"), , New TValue(7))
        u.Genere_Query()
        Assert.Equal("Update dbo.Seg_Rol Set Rol_Nombre = 'Cajero', Rol_Ver_Todas_Sucursal_Rep = 1 WHERE Rol_Id = 7", Plano(u.SQL))

        Dim d As New TDelete(_Conexion)
        d.Table = "Seg_Rol"
        d.Where(New TField("Rol_Id"), OperadoresFiltros.Mayor, New TValue(7))
        d.Genere_Query()
        Assert.Equal("Delete dbo.Seg_Rol WHERE Rol_Id > 7", Plano(d.SQL))

        Dim e As New TExecute(_Conexion)
        e.StringSql = "Select 1"
        e.Genere_Query()
        ' TExecute returns StringSql unchanged, so the comparison needs no Plano.
        Assert.Equal("Select 1", e.SQL)
    End Sub

    <Fact>
    Public Sub Error_de_la_conexion_llega_al_llamador()
        Dim q As New TQuery(_Conexion)
        q.Selected(New TField("A", "Rol_Id"))
        q.From(New TFrom("Seg_Rol", "A"))
        ' Open returns False instead of throwing, and it leaves the message on the builder and the
        ' error flag on the connection.
        Assert.False(q.Open())
        Assert.NotEqual("", q.MSG_Error)
        Assert.True(_Conexion.HuboError)

        Dim i As New TInsert(_Conexion)
        i.Table = "Seg_Rol"
        i.Into("Rol_Id", New TValue(1))
        ' Execute is called without Genere_Query first, and it still reaches the connection and
        ' fails. The builder's message is the connection's ErrorDB, and the affected-row count
        ' stays 0.
        Assert.False(i.Execute())
        Assert.Equal(_Conexion.ErrorDB, i.MSG_Error)
        Assert.Equal(0, i.RowAfected)
    End Sub

    <Fact>
    Public Sub Or_agrupado_sin_and_abre_el_where_y_Clear_lo_quita()
        Dim q As New TQuery(_Conexion)
        q.Selected(New TField("A", "Rol_Id"))
        q.From(New TFrom("Seg_Rol", "A"))
        ' With no earlier Where, WhereOR opens the WHERE itself. With True as the last argument,
        ' the expected text puts both conditions in one parenthesised group joined by AND.
        q.WhereOR(New TWhere(New TField("A", "Rol_Nivel"), , New TValue(1)), New TWhere(New TField("A", "Rol_Padre"), , New TValue(2)), True)
        q.Genere_Query()
        Assert.Equal("Select A.Rol_Id From dbo.Seg_Rol A WITH(NOLOCK) WHERE ( ( A.Rol_Nivel = 1 AND A.Rol_Padre = 2) )", Plano(q.SQL))

        ' Clear also drops selections and From, so they are added again, and the regenerated text
        ' has no WHERE left.
        q.Clear()
        q.Selected(New TField("A", "Rol_Id"))
        q.From(New TFrom("Seg_Rol", "A"))
        q.Genere_Query()
        Assert.Equal("Select A.Rol_Id From dbo.Seg_Rol A WITH(NOLOCK)", Plano(q.SQL))
    End Sub

    <Fact>
    Public Sub Case_sin_expresion_base_para_Oracle()
        ' With Nothing as the base expression, the output is the searched form "Case When ... Then
        ' ...". The second argument becomes the Else value and the third argument becomes the
        ' alias.
        Dim c As New TCase(Nothing, New TValue(0), "Signo")
        c.AddWhen(New TField("A", "Monto"), OperadoresFiltros.Mayor, New TValue(0), New TValue(1))
        c.AddWhen(New TField("A", "Monto"), OperadoresFiltros.Menor, New TValue(0), New TValue(-1))
        Assert.Equal("Case When A.Monto > 0 Then 1 When A.Monto < 0 Then -1 Else 0 End Signo", Plano(c.Value(TipoBaseDatos.ORACLE)))
    End Sub
End Class
