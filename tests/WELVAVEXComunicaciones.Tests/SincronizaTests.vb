' Takes TSincroniza through a synchronisation session's whole life. A session is inserted with one
' file per branch and read back; then each branch marks its files done, and the last branch closes
' the session. xUnit builds a new instance for each test, so the constructor deletes company
' 1000's detail and header rows before every test. Sesion returns a new object on each call, so
' nothing carries between calls except the database rows. Its Col keys (type, session 1, branch)
' are what the tests vary.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Comunicaciones
Imports Xunit

''' <summary>A synchronisation session of company 1000 (this project's own) sent to branches 1 and 2.</summary>
Public Class SincronizaTests
    ' The SQL Server stand-in that stubs/SqlServer/start.sh starts (SQLSTANDIN_CONNECTION overrides it).
    Private Shared ReadOnly _Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")
    Private Const _Empresa As Integer = 1000

    Public Sub New()
        Using vConexion As New SqlConnection(_Cadena)
            vConexion.Open()
            ' Both tables are cleared every time, so a test never sees a session left behind by
            ' another.
            For Each vTabla In {"Sincronizacion_Detalle", "Sincronizacion_Encabezado"}
                Using vComando As New SqlCommand("DELETE FROM " & vTabla & " WHERE Emp_Id = @Emp", vConexion)
                    vComando.Parameters.AddWithValue("@Emp", _Empresa)
                    vComando.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Branch 0 is used for the whole-session calls (insert, last session, list), and branches 1
    ''' and 2 for the per-branch detail. Type defaults to 'CAT' and can be changed on the returned
    ''' object.
    ''' </summary>
    Private Shared Function Sesion(pSucursal As Integer) As TSincroniza
        Dim vSincroniza As New TSincroniza(New Acceso_MSSQLServer(_Cadena, TipoBaseDatos.MSSQL))
        vSincroniza.Col.Emp_Id = _Empresa
        vSincroniza.Col.Tipo = "CAT"
        vSincroniza.Col.Sinc_Id = 1
        vSincroniza.Col.Suc_Id = pSucursal
        Return vSincroniza
    End Function

    <Fact>
    Public Sub Sesion_se_registra_se_procesa_por_sucursal_y_se_cierra()
        Dim vNueva = Sesion(0)
        With vNueva.Col
            .Fecha = New Date(2026, 5, 6, 7, 8, 9)
            .Estructura_Ruta = "estructura.xml"
            .Registros_Ruta = "registros.xml"
            .Usuarios_Ruta = "usuarios.xml"
            .Estado = "Sinc"
            .Detalle = New DataSet
            ' The Archivos table gives one row per branch. Each file name later comes back in the
            ' Registros column of that branch's detail.
            Dim vArchivos = .Detalle.Tables.Add("Archivos")
            vArchivos.Columns.Add("Suc_Id", GetType(Integer))
            vArchivos.Columns.Add("Archivo", GetType(String))
            vArchivos.Rows.Add(1, "suc1.xml")
            vArchivos.Rows.Add(2, "suc2.xml")
        End With
        Assert.True(vNueva.Insert_Sincronizacion(), vNueva.MSG_Error)

        Dim vUltima As TRegSincroniza = Sesion(0).Ultima_Sincronizacion()
        ' Sinc_Id comes back as a Long, hence the literal 1L.
        Assert.Equal(1L, vUltima.Sinc_Id)
        Assert.Equal("registros.xml", vUltima.Registros_Ruta)
        Assert.Equal(1, Sesion(0).Lista_Sincronizacion().Rows.Count)

        Dim vDetalle As DataTable = Sesion(2).Sincronizacion_Detalle()
        Assert.Equal("suc2.xml", CStr(Assert.Single(vDetalle.Rows.Cast(Of DataRow)())("Registros")))

        ' The session stays open while a branch has files left; the last one closes it ("Proc").
        Assert.True(Sesion(1).Actualizar_Detalle())
        Assert.Empty(Sesion(1).Sincronizacion_Detalle().Rows)
        Assert.Equal(1, Sesion(0).Lista_Sincronizacion().Rows.Count)
        Assert.True(Sesion(2).Actualizar_Detalle())
        ' With no session open, Lista_Sincronizacion returns Nothing rather than an empty table.
        Assert.Null(Sesion(0).Lista_Sincronizacion())
        Assert.Equal("Proc", Sesion(0).Ultima_Sincronizacion().Estado)
    End Sub

    <Fact>
    Public Sub Sesion_sin_archivos_no_se_registra()
        Dim vNueva = Sesion(0)
        vNueva.Col.Fecha = Now
        vNueva.Col.Estado = "Sinc"
        vNueva.Col.Detalle = New DataSet
        ' The Detalle DataSet has no tables, so no branch rows can be saved. The call fails with
        ' this message and leaves no header either, as the Nothing from Ultima_Sincronizacion
        ' shows.
        Assert.False(vNueva.Insert_Sincronizacion())
        Assert.Equal("No se completo el guardado de sucursales", vNueva.MSG_Error)
        Assert.Null(Sesion(0).Ultima_Sincronizacion())
    End Sub

    <Fact>
    Public Sub Sesiones_de_otro_tipo_con_el_mismo_numero_no_se_tocan()
        ' Two sessions share company and number 1 but have types 'CAT' and 'TRA', each with a file
        ' for branch 1 only.
        For Each vTipo In {"CAT", "TRA"}
            Dim vNueva = Sesion(0)
            With vNueva.Col
                .Tipo = vTipo
                .Fecha = New Date(2026, 5, 6, 7, 8, 9)
                .Estructura_Ruta = "estructura.xml"
                .Registros_Ruta = "registros.xml"
                .Usuarios_Ruta = "usuarios.xml"
                .Estado = "Sinc"
                .Detalle = New DataSet
                Dim vArchivos = .Detalle.Tables.Add("Archivos")
                vArchivos.Columns.Add("Suc_Id", GetType(Integer))
                vArchivos.Columns.Add("Archivo", GetType(String))
                vArchivos.Rows.Add(1, vTipo & "1.xml")
            End With
            Assert.True(vNueva.Insert_Sincronizacion(), vNueva.MSG_Error)
        Next

        ' Sesion(1) carries type 'CAT', so only that session's branch 1 work is marked done. The
        ' 'TRA' file must still be listed, and that session must stay in state 'Sinc'.
        Assert.True(Sesion(1).Actualizar_Detalle())
        Dim vOtra = Sesion(1)
        vOtra.Col.Tipo = "TRA"
        Assert.Equal("TRA1.xml", CStr(Assert.Single(vOtra.Sincronizacion_Detalle().Rows.Cast(Of DataRow)())("Registros")))
        vOtra = Sesion(0)
        vOtra.Col.Tipo = "TRA"
        Assert.Equal("Sinc", vOtra.Ultima_Sincronizacion().Estado)
    End Sub
End Class
