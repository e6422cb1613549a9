' Tests TSolicitudArticulo.List, the article search, against SQL Server on company 13000. xUnit
' creates a new instance for each test, so the constructor deletes and reseeds the company's five
' articles before every test. Because of this, the renames made in the name-search test never
' reach the other tests. Ejecutar adds @Emp to every command it runs, and Buscar runs a search by
' code with an empty name.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.ChatBot
Imports Xunit

Public Class SolicitudArticuloTests
    ' The SQL Server stand-in that stubs/SqlServer/start.sh starts (SQLSTANDIN_CONNECTION overrides it).
    Private Shared ReadOnly _Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")
    ' Company 13000 is this project's own.
    Private Const _Empresa As Integer = 13000

    Public Sub New()
        Using vConexion As New SqlConnection(_Cadena)
            vConexion.Open()
            ' Branch rows are removed before the articles they refer to.
            Ejecutar(vConexion, "DELETE FROM Articulo_x_Sucursal WHERE Emp_Id = @Emp")
            Ejecutar(vConexion, "DELETE FROM Articulo WHERE Emp_Id = @Emp")
            ' Code, parent code, external service, sells under cost, active for sale at branch 1.
            For Each vArticulo In {("CB-1", "", False, True, True), ("CB-2", "CB-1", False, True, True),
                                   ("CB-3", "", False, True, False), ("CB-4", "", True, True, True), ("CB-5", "", False, False, True)}
                ' Every article starts out named after its own code, with a unit factor of 1.
                Ejecutar(vConexion, "INSERT INTO Articulo (Emp_Id, Articulo_Id, Articulo_Nombre, Articulo_Factor_Unidades, Articulo_Codigo_Padre, Articulo_Servicio_Externo, Articulo_Venta_Bajo_Costo) " &
                                    "VALUES (@Emp, @Id, @Id, 1, @Padre, @Servicio, @BajoCosto)",
                         New SqlParameter("@Id", vArticulo.Item1), New SqlParameter("@Padre", vArticulo.Item2),
                         New SqlParameter("@Servicio", vArticulo.Item3), New SqlParameter("@BajoCosto", vArticulo.Item4))
                ' Each article sells at 150 over a cost of 100 at branch 1; only the active flag
                ' differs between them.
                Ejecutar(vConexion, "INSERT INTO Articulo_x_Sucursal (Emp_Id, Suc_Id, Articulo_Id, AxS_Precio1, AxS_Costo_Actual, AxS_Activo_Venta) VALUES (@Emp, 1, @Id, 150, 100, @Activo)",
                         New SqlParameter("@Id", vArticulo.Item1), New SqlParameter("@Activo", vArticulo.Item5))
            Next
        End Using
    End Sub

    Private Shared Sub Ejecutar(pConexion As SqlConnection, pSql As String, ParamArray pParametros() As SqlParameter)
        Using vComando As New SqlCommand(pSql, pConexion)
            ' @Emp is always the project's company, so no statement can touch rows of another
            ' company.
            vComando.Parameters.AddWithValue("@Emp", _Empresa)
            vComando.Parameters.AddRange(pParametros)
            vComando.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Buscar(pArticulo As String) As TSolicitudArticulo
        Dim vSolicitud As New TSolicitudArticulo(New Acceso_MSSQLServer(_Cadena, TipoBaseDatos.MSSQL))
        Assert.True(vSolicitud.List(New ParamFilter With {.Empresa = _Empresa, .Sucursal = 1, .Articulo = pArticulo, .Nombre = ""}), vSolicitud.MSG_Error)
        Return vSolicitud
    End Function

    <Fact>
    Public Sub Busqueda_da_los_articulos_a_la_venta_de_la_sucursal_con_Es_Suelto()
        Dim vArticulos As DataTable = Buscar("").Data.Tables("Articulos")
        ' ToDictionary throws on a repeated key, so the test also checks that each article comes
        ' back only once.
        Dim vSuelto = vArticulos.Rows.Cast(Of DataRow)().ToDictionary(Function(f) CStr(f("Articulo_Id")), Function(f) CInt(f("Es_Suelto")))
        ' CB-3 is not active for sale, CB-4 is an external service, CB-5 may not sell under cost.
        Assert.Equal({"CB-1", "CB-2"}, vSuelto.Keys.OrderBy(Function(k) k).ToArray())
        ' CB-1 has no parent code and gets 0; CB-2 has parent CB-1 and gets 1.
        Assert.Equal(0, vSuelto("CB-1"))
        Assert.Equal(1, vSuelto("CB-2"))
    End Sub

    <Fact>
    Public Sub Busqueda_por_codigo_da_ese_articulo_o_ninguno()
        Dim vSolicitud = Buscar("CB-2")
        Assert.False(vSolicitud.Eof)
        Assert.Equal("CB-2", CStr(vSolicitud.Data.Tables("Articulos").Rows.Cast(Of DataRow)().Single()("Articulo_Id")))

        ' CB-3 exists but is not active for sale, so the search by its code returns no rows, sets
        ' Eof and fills MSG_Error.
        Dim vNinguno = Buscar("CB-3")
        Assert.True(vNinguno.Eof)
        Assert.Equal("No se encontraron artículos relacionados", vNinguno.MSG_Error)
    End Sub

    <Fact>
    Public Sub Busqueda_por_nombre_puntua_el_nombre_mas_parecido_primero()
        Using vConexion As New SqlConnection(_Cadena)
            vConexion.Open()
            ' The two names share the prefix "Silla ro" and differ only after it.
            For Each vNombre In {("CB-1", "Silla roja"), ("CB-2", "Silla rosada")}
                Ejecutar(vConexion, "UPDATE Articulo SET Articulo_Nombre = @Nombre WHERE Emp_Id = @Emp AND Articulo_Id = @Id",
                         New SqlParameter("@Nombre", vNombre.Item2), New SqlParameter("@Id", vNombre.Item1))
            Next
        End Using
        Dim vSolicitud As New TSolicitudArticulo(New Acceso_MSSQLServer(_Cadena, TipoBaseDatos.MSSQL))
        Assert.True(vSolicitud.List(New ParamFilter With {.Empresa = _Empresa, .Sucursal = 1, .Articulo = "", .Nombre = "silla roja"}), vSolicitud.MSG_Error)
        ' FuzzyMatchString counts the searched letters the name holds in order; names under 70% are left out.
        Dim vPuntos = vSolicitud.Data.Tables("Articulos").Rows.Cast(Of DataRow)().OrderByDescending(Function(f) CInt(f("Score"))).
            Select(Function(f) (CStr(f("Articulo_Id")), CInt(f("Score")))).ToArray()
        ' "silla roja" has 10 letters, and "Silla roja" holds all of them in order despite the
        ' capital S, giving 10. "Silla rosada" matches "silla ro", then has no j but a later "a",
        ' giving 9, which is 90% and above the cut.
        Assert.Equal({("CB-1", 10), ("CB-2", 9)}, vPuntos)
    End Sub
End Class
