Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' Security tables of 004 reached through the façade, or on one instance as a screen keeps it.
''' User and menu ids 9894 to 9896 are these cases' alone.
''' </summary>
Public Class SeguridadTablasTests
    Implements IClassFixture(Of RegistroMaestro)

    Private Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    Private Function Conexion() As Acceso_Generico
        Return New TTransaction(New Acceso_MSSQLServer(RegistroMaestro.Cadena, TipoBaseDatos.MSSQL)).Conexion
    End Function

    ' A save whose second row repeats the first fails, and the user keeps the favourites held before it.
    <Fact>
    Public Sub GuardarFavoritos_ConUnaFilaQueFalla_ConservaLosAnteriores()
        Dim llave = Token()
        Dim borrar As New TDelete(Conexion()) With {.Table = "Seg_Menu_Favoritos"}
        borrar.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(9894))
        Assert.True(borrar.Execute(), borrar.MSG_Error)
        Dim previo As New WELVAVEX.Seguridad.TSegMenuFavoritos(Conexion())
        previo.Col = New TRegSegMenuFavoritos With {.Modulo_Id = 1, .Menu_Id = 9894, .Usuario_Id = 9894, .Grupo_Id = 1, .Grupo_Nombre = "G", .Nombre = "Previo", .Url = "", .Imagen = ""}
        Assert.True(previo.Insert(), previo.MSG_Error)

        Dim datos As New DataTable
        For Each columna In {"Modulo_Id", "Menu_Id", "Usuario_Id", "Menu_Grupo"}
            datos.Columns.Add(columna, GetType(Integer))
        Next
        For Each columna In {"Menu_Grupo_Nombre", "Menu_Nombre", "Menu_Url", "Menu_Imagen"}
            datos.Columns.Add(columna, GetType(String))
        Next
        datos.Rows.Add(1, 9895, 9894, 1, "G", "Nuevo", "", "")
        datos.Rows.Add(1, 9895, 9894, 1, "G", "Nuevo", "", "")
        Dim ds As New DataSet
        ds.Tables.Add(datos)
        Assert.NotEqual("", New WELVAVEX.ControlBussness.TSeguridad().Seg_Menu_Favoritos_Guardar(llave, ds))

        Dim q As New TQuery(Conexion())
        q.Selected(New TField("A", "Menu_Id"))
        q.From(New TFrom("Seg_Menu_Favoritos", "A", True))
        q.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(9894))
        Assert.True(q.Open(), q.MSG_Error)
        Assert.Equal({9894}, q.Data.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("Menu_Id"))).ToArray())
    End Sub

    ' A filter by option and user lists each of that user's entries, not only the one Col points at.
    <Fact>
    Public Sub BitacoraValidacionOpcion_List_DevuelveLasEntradasDelFiltro()
        Dim borrar As New TDelete(Conexion()) With {.Table = "Seg_Bitacora_Validacion_Opcion"}
        borrar.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(9895))
        Assert.True(borrar.Execute(), borrar.MSG_Error)
        Dim bitacora As New WELVAVEX.Seguridad.TSegBitacoraValidacionOpcion(Conexion())
        For Each documento In {1L, 2L}
            Dim entrada As New TRegSegBitacoraValidacionOpcion
            entrada.Initialize()
            entrada.Modulo_Id = 1
            entrada.Menu_Id = 9895
            entrada.Opcion_Id = 1
            entrada.Usuario_Id = 9895
            entrada.Documento = documento
            bitacora.Col = entrada
            Assert.True(bitacora.Insert(), bitacora.MSG_Error)
        Next

        Dim lista As New WELVAVEX.Seguridad.TSegBitacoraValidacionOpcion(Conexion())
        Dim filtro As New ParamFilter With {.Modulo = 1, .Menu = 9895, .Opcion_id = 1, .Usuario = 9895, .FechaDesde = Today.AddDays(-1), .FechaHasta = Now.AddDays(1)}
        Assert.True(lista.List(filtro), lista.MSG_Error)
        Assert.Equal(2, lista.Data.Tables(0).Rows.Count)
    End Sub

    ' Listing the users of the roles twice on one instance gives the list both times.
    <Fact>
    Public Sub UsuarioListaXRoles_DosVecesEnUnaInstancia_DevuelveLaLista()
        Dim usuario As New WELVAVEX.Seguridad.TSegUsuario(Conexion())
        Assert.NotNull(usuario.Lista_x_Roles(7, 0))
        Assert.NotNull(usuario.Lista_x_Roles(7, 0))
    End Sub
End Class
