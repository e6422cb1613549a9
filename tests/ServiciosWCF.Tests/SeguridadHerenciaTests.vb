' Checks how role and user grants spread through the security procedures. Each test signs in as
' the seeded admin to get a session token, then creates fresh roles and users so it works only on
' rows of its own. It grants menus, options or branches through WCFSeguridad or
' WELVAVEX.ControlBussness.TSeguridad, and reads them back through the listing calls or a direct
' TQuery. Rows the services don't write are written with TInsert/TDelete over a TTransaction
' connection. Fixed menu ids 5010-5015 are deleted and inserted again first, so reruns start
' clean, and a changed security parameter is put back in a Finally block.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

''' <summary>
''' Role and user grants that the security procedures complete (Seg_Heredar_Permisos_Rol,
''' P_Actualiza_Seg_Menu_Opciones_x_Usuario, Lista_Usuario_x_Rol_Multiple, Seg_Actualiza_Localizaciones_Rol_Usuario).
''' </summary>
Public Class SeguridadHerenciaTests
    Implements IClassFixture(Of RegistroMaestro)

    ''' <summary>
    ''' Each call signs in again; the Llave of the returned user is the token every later service
    ''' call in the test takes.
    ''' </summary>
    Private Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    ''' <summary>
    ''' The reply is "ID:" followed by the new key, and Substring(3) drops that three-character
    ''' prefix ("ID:42" gives 42). Sibling roles get the same name ("Rol H1" for each child of role
    ''' 1), so the insert has to accept repeated names.
    ''' </summary>
    Private Function NuevoRol(llave As String, padre As Integer, nivel As Integer) As Integer
        Dim resp = New WCFSeguridad().Seg_Rol_Insert(llave, New TRegSegRol With {.Nombre = "Rol H" & padre, .Padre = padre, .Nivel = nivel})
        Assert.StartsWith("ID:", resp)
        Return CInt(resp.Substring(3))
    End Function

    ''' <summary>
    ''' The login gets eight hex digits of a new GUID, so reruns never reuse a login; a repeated
    ''' login would be refused with "El login ya existe".
    ''' </summary>
    Private Function NuevoUsuario(llave As String, rolId As Integer) As Integer
        Dim usuario As New TRegSegUsuario
        usuario.Initialize()
        usuario.Rol_Id = rolId
        usuario.Nombre = "Usuario H"
        usuario.Login = "uh-" & Guid.NewGuid.ToString("N").Substring(0, 8)
        usuario.Password = "ClaveH5000"
        usuario.Fecha_Exp_Pw = Now.AddYears(1)
        usuario.Horario = 1
        Dim resp = New WCFSeguridad().Seg_Usuario_Insert(llave, 1, usuario)
        Assert.StartsWith("ID:", resp)
        Return CInt(resp.Substring(3))
    End Function

    ''' <summary>
    ''' Execute returns False on failure, and MSG_Error is passed as the assertion message so the
    ''' database error shows in the test output.
    ''' </summary>
    Private Sub Ejecutar(sql As TModify)
        Assert.True(sql.Execute(), sql.MSG_Error)
    End Sub

    ''' <summary>
    ''' Builds a three-level chain under role 1 (padre level 2, hijo 3, nieto 4) and grants menu
    ''' 5010 to the top role only.
    ''' </summary>
    <Fact>
    Public Sub RolHijo_HeredaLosMenusDelPadre()
        Dim llave = Token()
        Dim padre = NuevoRol(llave, 1, 2)
        Dim hijo = NuevoRol(llave, padre, 3)
        Dim nieto = NuevoRol(llave, hijo, 4)
        ' The result is ignored because the menu may not exist yet; deleting first lets the insert
        ' below return "" on a rerun.
        Call New WCFSeguridad().Seg_Menu_Delete(llave, 1, 5010)
        Assert.Equal("", New WCFSeguridad().Seg_Menu_Insert(llave, New TRegSegMenu With {.Modulo_Id = 1, .Menu_Id = 5010, .Nombre = "Menu 5010", .Nombre_Corto = "M5010", .Url = "", .Url_Busqueda = "", .Imagen = "", .Url_Detalle = ""}))

        ' The grant call reads its first table by these column names: one row per role and menu.
        Dim permisos As New DataTable
        permisos.Columns.Add("Modulo_Id", GetType(Integer))
        permisos.Columns.Add("Menu_Id", GetType(Integer))
        permisos.Columns.Add("Rol_Id", GetType(Integer))
        permisos.Rows.Add(1, 5010, padre)
        Dim ds As New DataSet
        ds.Tables.Add(permisos)
        Assert.Equal("", New WCFSeguridad().Seg_Menu_Insert_Permisos_x_Rol(llave, ds))

        ' The grant reaches the child and the grandchild: the menus list shows it granted to both.
        For Each rol In {hijo, nieto}
            ' Select("Id = 5010").Single() fails if the menu is missing from the list or listed
            ' twice, so the flag read is that of exactly one row.
            Dim menus = New WCFSeguridad().Seg_Menu_List_Con_Permisos_x_Rol(llave, 1, 0, rol).Tables(0)
            Dim fila = menus.Select("Id = 5010").Single()
            Assert.Equal(1, CInt(fila("TienePermiso")))
        Next
        ' A role outside the subtree does not get it.
        Dim otro = NuevoRol(llave, 1, 2)
        ' otro is a sibling of padre under role 1, outside padre's subtree, so its flag for the
        ' same menu must be 0.
        Assert.Equal(0, CInt(New WCFSeguridad().Seg_Menu_List_Con_Permisos_x_Rol(llave, 1, 0, otro).Tables(0).Select("Id = 5010").Single()("TienePermiso")))
    End Sub

    ''' <summary>
    ''' The user's own role is 1, not rol, so option 1 of menu 5011 can only reach the user through
    ''' the membership added below.
    ''' </summary>
    <Fact>
    Public Sub UsuarioEnUnRol_TomaSusOpciones_YLasPierdeAlSalir()
        Dim llave = Token()
        Dim rol = NuevoRol(llave, 1, 2)
        Dim usuario = NuevoUsuario(llave, 1)
        Call New WCFSeguridad().Seg_Menu_Delete(llave, 1, 5011)
        Assert.Equal("", New WCFSeguridad().Seg_Menu_Insert(llave, New TRegSegMenu With {.Modulo_Id = 1, .Menu_Id = 5011, .Nombre = "Menu 5011", .Nombre_Corto = "M5011", .Url = "", .Url_Busqueda = "", .Imagen = "", .Url_Detalle = ""}))
        Dim t As New TTransaction(New Acceso_MSSQLServer(RegistroMaestro.Cadena, TipoBaseDatos.MSSQL))
        ' Clears every option row of menu 5011 so the insert below doesn't meet the row a previous
        ' run left.
        Dim del As New TDelete(t.Conexion)
        del.Table = "Seg_Menu_Opciones"
        del.Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(5011))
        Ejecutar(del)
        Dim ins As New TInsert(t.Conexion)
        ins.Table = "Seg_Menu_Opciones"
        ins.Into("Modulo_Id", New TValue(1))
        ins.Into("Menu_Id", New TValue(5011))
        ins.Into("Opcion_Id", New TValue(1))
        ins.Into("Opcion_Nombre", New TValue("Opcion 5011"))
        Ejecutar(ins)
        ins = New TInsert(t.Conexion)
        ' Grants the option to the new role only; no user row is written, so the user's flag
        ' depends on membership alone.
        ins.Table = "Seg_Menu_Opciones_x_Rol"
        ins.Into("Modulo_Id", New TValue(1))
        ins.Into("Menu_Id", New TValue(5011))
        ins.Into("Opcion_Id", New TValue(1))
        ins.Into("Rol_Id", New TValue(rol))
        Ejecutar(ins)
        ' The connection is closed before the service calls, which open their own.
        t.Conexion.Close()

        Dim seguridad As New WELVAVEX.ControlBussness.TSeguridad()
        Assert.Equal("", seguridad.Seg_Usuario_x_Rol_Insert(llave, New TRegSegUsuarioXRol With {.Usuario_Id = usuario, .Rol_Id = rol}))
        Assert.Contains(New WELVAVEX.ControlBussness.TSeguridad().Seg_Usuario_x_Rol_Lista(llave, usuario), Function(r) r.Rol_Id = rol)
        ' The flag is read for this role and user pair and must be 1 while the user is a member.
        Dim opciones = New WCFSeguridad().Seg_Menu_Opciones_List_Con_Permisos_x_Usuario(llave, 1, rol, usuario).Tables(0)
        Assert.Equal(1, CInt(opciones.Select("Opcion_Id = 1 AND Menu_Id = 5011").Single()("TienePermiso")))

        Assert.Equal("", New WELVAVEX.ControlBussness.TSeguridad().Seg_Usuario_x_Rol_Delete(llave, New TRegSegUsuarioXRol With {.Usuario_Id = usuario, .Rol_Id = rol}))
        Assert.DoesNotContain(New WELVAVEX.ControlBussness.TSeguridad().Seg_Usuario_x_Rol_Lista(llave, usuario), Function(r) r.Rol_Id = rol)
        ' After the membership is deleted, the same listing must show the flag back at 0, so
        ' leaving the role also takes the option away.
        opciones = New WCFSeguridad().Seg_Menu_Opciones_List_Con_Permisos_x_Usuario(llave, 1, rol, usuario).Tables(0)
        Assert.Equal(0, CInt(opciones.Select("Opcion_Id = 1 AND Menu_Id = 5011").Single()("TienePermiso")))
    End Sub

    <Fact>
    Public Sub UsuariosDeVariosRoles_SeListanPorCadaRol()
        Dim llave = Token()
        Dim rolA = NuevoRol(llave, 1, 7)
        Dim rolB = NuevoRol(llave, 1, 7)
        Dim usuario = NuevoUsuario(llave, rolA)
        Assert.Equal("", New WELVAVEX.ControlBussness.TSeguridad().Seg_Usuario_x_Rol_Insert(llave, New TRegSegUsuarioXRol With {.Usuario_Id = usuario, .Rol_Id = rolA}))
        Assert.Equal("", New WELVAVEX.ControlBussness.TSeguridad().Seg_Usuario_x_Rol_Insert(llave, New TRegSegUsuarioXRol With {.Usuario_Id = usuario, .Rol_Id = rolB}))
        ' Roles of level 7 or more whose parent is not role 0: the user once under each role.
        Dim lista = New WELVAVEX.ControlBussness.TSeguridad().Seg_Usuario_Lista_x_Roles(llave, 7, 0)
        ' Other users, left from earlier runs, can sit under level-7 roles too, so the list is
        ' filtered to this user. The role ids are sorted so the list order doesn't matter. A user
        ' listed twice under one role would give three entries and fail.
        Assert.Equal({rolA, rolB}, lista.Where(Function(u) u.Usuario_Id = usuario).Select(Function(u) u.Rol_Id).OrderBy(Function(r) r).ToArray())
    End Sub

    <Fact>
    Public Sub SucursalesDelRol_PasanASusUsuarios()
        Dim llave = Token()
        Dim rol = NuevoRol(llave, 1, 2)
        Dim usuario = NuevoUsuario(llave, rol)
        Assert.Equal("", New WELVAVEX.ControlBussness.TSeguridad().Seg_Usuario_x_Rol_Insert(llave, New TRegSegUsuarioXRol With {.Usuario_Id = usuario, .Rol_Id = rol}))
        ' The call takes a DataSet whose table holds Emp_Id and Suc_Id rows, here company 1,
        ' branch 1.
        Dim sucursales As New DataTable("Sucursales")
        sucursales.Columns.Add("Emp_Id", GetType(Integer))
        sucursales.Columns.Add("Suc_Id", GetType(Integer))
        sucursales.Rows.Add(1, 1)
        Dim ds As New DataSet
        ds.Tables.Add(sucursales)
        Assert.Equal("", New WCFSeguridad().Seg_Rol_Modificar_Localizaciones(llave, ds, rol))

        ' Reads Seg_Sucursal_x_Usuario directly, since the check is that the role's branch was
        ' written for the member user.
        Dim t As New TTransaction(New Acceso_MSSQLServer(RegistroMaestro.Cadena, TipoBaseDatos.MSSQL))
        Dim q As New TQuery(t.Conexion)
        q.Selected(New TField("A", "Suc_Id"))
        q.From(New TFrom("Seg_Sucursal_x_Usuario", "A", True))
        q.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(usuario))
        Assert.True(q.Open(), q.MSG_Error)
        t.Conexion.Close()
        ' Exactly one row: the branch given to the role, and no other branch, is on the user.
        Assert.Equal(1, q.Data.Rows.Count)
        Assert.Equal(1, CInt(q.Data.Rows(0)("Suc_Id")))
    End Sub

    <Fact>
    Public Sub OpcionesDelRol_PasanASusUsuarios_CuandoSeHeredan()
        Dim llave = Token()
        Dim rol = NuevoRol(llave, 1, 2)
        ' As in the options test above, the user's own role is 1, so the option can only come
        ' through the membership with rol.
        Dim usuario = NuevoUsuario(llave, 1)
        Assert.Equal("", New WELVAVEX.ControlBussness.TSeguridad().Seg_Usuario_x_Rol_Insert(llave, New TRegSegUsuarioXRol With {.Usuario_Id = usuario, .Rol_Id = rol}))
        ' The option is removed before its menu, and both results are ignored because neither may
        ' exist on a first run.
        Call New WCFSeguridad().Seg_Menu_Opciones_Delete(llave, 1, 5012, 1)
        Call New WCFSeguridad().Seg_Menu_Delete(llave, 1, 5012)
        Assert.Equal("", New WCFSeguridad().Seg_Menu_Insert(llave, New TRegSegMenu With {.Modulo_Id = 1, .Menu_Id = 5012, .Nombre = "Menu 5012", .Nombre_Corto = "M5012", .Url = "", .Url_Busqueda = "", .Imagen = "", .Url_Detalle = ""}))
        Assert.Equal("", New WCFSeguridad().Seg_Menu_Opciones_Insert(llave, New TRegSegMenuOpciones With {.Modulo_Id = 1, .Menu_Id = 5012, .Opcion_Id = 1, .Nombre = "Opcion 5012", .Url = "", .Imagen = ""}))
        ' The security parameters are shared by every test on the database, so the old flag is
        ' kept in antes and written back in Finally even when an assertion fails.
        Dim parametros = New WCFSeguridad().Parametros_Seguridad_ListKey(llave)
        Dim antes = parametros.Heredar_Permisos_Usuarios_Rol
        parametros.Heredar_Permisos_Usuarios_Rol = True
        Assert.Equal("", New WCFSeguridad().Parametros_Seguridad_Update(llave, parametros))
        Try
            Dim datos As New DataTable
            For Each columna In {"Modulo_Id", "Menu_Id", "Opcion_Id", "Rol_Id"}
                datos.Columns.Add(columna, GetType(Integer))
            Next
            ' Clone copies the columns but no rows, and it runs before the row is added, so the
            ' list of grants to remove stays empty.
            Dim eliminar = datos.Clone()
            datos.Rows.Add(1, 5012, 1, rol)
            Assert.Equal("", New WELVAVEX.ControlBussness.TSeguridad().Seg_Menu_Opciones_Insert_Permisos_x_Rol_Heredado(llave, datos, eliminar, rol))
            ' With inheritance switched on, the grant to rol must show as 1 for the member user.
            Dim opciones = New WCFSeguridad().Seg_Menu_Opciones_List_Con_Permisos_x_Usuario(llave, 1, rol, usuario).Tables(0)
            Assert.Equal(1, CInt(opciones.Select("Opcion_Id = 1 AND Menu_Id = 5012").Single()("TienePermiso")))
        Finally
            parametros.Heredar_Permisos_Usuarios_Rol = antes
            Call New WCFSeguridad().Parametros_Seguridad_Update(llave, parametros)
        End Try
    End Sub

    <Fact>
    Public Sub OpcionesConPermisosDelRol_ListaLasDelPadre()
        Dim llave = Token()
        Dim padre = NuevoRol(llave, 1, 2)
        Dim hijo = NuevoRol(llave, padre, 3)
        ' Option before menu again, so the menu delete and the insert below start from nothing.
        Call New WCFSeguridad().Seg_Menu_Opciones_Delete(llave, 1, 5013, 1)
        Call New WCFSeguridad().Seg_Menu_Delete(llave, 1, 5013)
        Assert.Equal("", New WCFSeguridad().Seg_Menu_Insert(llave, New TRegSegMenu With {.Modulo_Id = 1, .Menu_Id = 5013, .Nombre = "Menu 5013", .Nombre_Corto = "M5013", .Url = "", .Url_Busqueda = "", .Imagen = "", .Url_Detalle = ""}))
        Assert.Equal("", New WCFSeguridad().Seg_Menu_Opciones_Insert(llave, New TRegSegMenuOpciones With {.Modulo_Id = 1, .Menu_Id = 5013, .Opcion_Id = 1, .Nombre = "Opcion 5013", .Url = "", .Imagen = ""}))
        Dim datos As New DataTable
        For Each columna In {"Modulo_Id", "Menu_Id", "Opcion_Id", "Rol_Id"}
            datos.Columns.Add(columna, GetType(Integer))
        Next
        datos.Rows.Add(1, 5013, 1, padre)
        Dim ds As New DataSet
        ds.Tables.Add(datos)
        Assert.Equal("", New WCFSeguridad().Seg_Menu_Opciones_Insert_Permisos_x_Rol(llave, ds))

        ' The child is offered its parent's option, and the grant reached it.
        Dim opciones = New WCFSeguridad().Seg_Menu_Opciones_List_Con_Permisos_x_Rol(llave, 1, hijo).Tables(0)
        ' Single fails if option 1 of menu 5013 is absent from the child's list or listed twice.
        Assert.Equal(1, CInt(opciones.Select("Opcion_Id = 1 AND Menu_Id = 5013").Single()("TienePermiso")))
    End Sub

    <Fact>
    Public Sub ActualizarMenusDelRol_HeredaAlHijoQueYaTeniaUno()
        Dim llave = Token()
        Dim padre = NuevoRol(llave, 1, 2)
        Dim hijo = NuevoRol(llave, padre, 3)
        ' Two menus are reset: the child gets 5014 directly, and 5015 is the one it must inherit.
        For Each menu In {5014, 5015}
            Call New WCFSeguridad().Seg_Menu_Delete(llave, 1, menu)
            Assert.Equal("", New WCFSeguridad().Seg_Menu_Insert(llave, New TRegSegMenu With {.Modulo_Id = 1, .Menu_Id = menu, .Nombre = "Menu " & menu, .Nombre_Corto = "M" & menu, .Url = "", .Url_Busqueda = "", .Imagen = "", .Url_Detalle = ""}))
        Next
        Dim permisos As New DataTable
        permisos.Columns.Add("Modulo_Id", GetType(Integer))
        permisos.Columns.Add("Menu_Id", GetType(Integer))
        permisos.Columns.Add("Rol_Id", GetType(Integer))
        permisos.Rows.Add(1, 5014, hijo)
        Dim ds As New DataSet
        ds.Tables.Add(permisos)
        Assert.Equal("", New WCFSeguridad().Seg_Menu_Insert_Permisos_x_Rol(llave, ds))

        ' The parent gets both menus; the child, which had the first, inherits the second.
        permisos.Rows.Clear()
        permisos.Rows.Add(1, 5014, padre)
        permisos.Rows.Add(1, 5015, padre)
        ' The update call of TSeguridad gets the parent's full menu set, 5014 and 5015.
        Assert.Equal("", New WELVAVEX.ControlBussness.TSeguridad().Seg_Menu_Opciones_Actualizar_Permisos_x_Rol(llave, ds))
        Dim menus = New WCFSeguridad().Seg_Menu_List_Con_Permisos_x_Rol(llave, 1, 0, hijo).Tables(0)
        ' The child already held 5014 on its own, yet it must still receive 5015 from its parent.
        Assert.Equal(1, CInt(menus.Select("Id = 5015").Single()("TienePermiso")))
    End Sub
End Class
