' Drives the security service end to end against the database named by Cadena. The assembly
' attribute makes test classes run one at a time. RegistroMaestro, the class fixture, writes the
' connection into a registry folder under the temp path and points MONO_REGISTRY_PATH at it, so
' the service's registry read finds it. Each test signs in as admin, then does round trips through
' WCFSeguridad, TSeguridad or WCFCatalogo: insert, read back, compare the reply strings ("" or
' "ID:<n>" for success). Rows the services don't write are set up with TInsert/TDelete/TUpdate;
' fixed ids from 5000 up, GUID-suffixed logins and document keys keep reruns apart, and changed
' parameters are put back.
Imports System.IO
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Xunit
Imports ServiciosWCF

' The fixtures of every class write into the one Mono registry folder: classes run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The service reads the Maestro system's connection from the registry, as the site does: the
''' fixture writes HKLM\Software\CyvoDor\Config\Maestro in a Mono registry folder of its own.
''' </summary>
Public Class RegistroMaestro
    ' The SQL Server stand-in that stubs/SqlServer/start.sh starts (SQLSTANDIN_CONNECTION overrides it).
    Public Shared ReadOnly Cadena As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION"),
        "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5")

    ''' <summary>
    ''' The folder name carries the process id, so every fixture built in one test process writes
    ''' the same values.xml, while another process gets a folder of its own.
    ''' </summary>
    Public Sub New()
        Dim carpeta = Path.Combine(Path.GetTempPath(), "serviciowcf-tests-" & Process.GetCurrentProcess().Id)
        Dim llave = Path.Combine(carpeta, "LocalMachine", "software", "cyvodor", "config", "maestro")
        Directory.CreateDirectory(llave)
        ' SecurityElement.Escape turns XML-special characters of the connection string into
        ' entities (an "&" becomes "&amp;"), so the file stays well-formed whatever the string
        ' holds.
        File.WriteAllText(Path.Combine(llave, "values.xml"),
            "<values><value name=""Conexion"" type=""string"">" & Security.SecurityElement.Escape(Cadena) &
            "</value><value name=""Tipo"" type=""string"">MSSQL</value></values>")
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", carpeta)
    End Sub
End Class

Public Class SeguridadTests
    Implements IClassFixture(Of RegistroMaestro), IClassFixture(Of RegistroSistemas)

    ''' <summary>
    ''' A fresh login per call; the returned Llave is the token the service calls take.
    ''' </summary>
    Private Function Token() As String
        Return New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0).Llave
    End Function

    <Fact>
    Public Sub Login_DaUnaLlave_YRechazaLaClaveErrada()
        ' Success is signalled by Usuario_Id 1, a non-empty Llave and an empty Mensaje, not by an
        ' exception.
        Dim usuario = New WCFSeguridad().Seg_Usuario_Login(1, "admin", "Welvavex1", 0)
        Assert.Equal(1, usuario.Usuario_Id)
        Assert.False(String.IsNullOrEmpty(usuario.Llave))
        Assert.Equal("", usuario.Mensaje)
        ' A wrong password is refused through Mensaje (the login's own rule: Ingreso = Mensaje = "").
        Dim errado = New WCFSeguridad().Seg_Usuario_Login(1, "admin", "otra", 0)
        Assert.NotEqual("", errado.Mensaje)
    End Sub

    <Fact>
    Public Sub LaLlaveAbreLasLlamadas_YUnaLlaveErradaNo()
        ' With a valid token, user 1 is read back with the admin login.
        Assert.Equal("admin", New WCFSeguridad().Seg_Usuario_ListKey(Token(), 1).Login)
        ' A bad token gets the reply string "Conexion invalid!" instead of an exception, and role
        ' 1 is not deleted.
        Assert.Equal("Conexion invalid!", New WCFSeguridad().Seg_Rol_Delete("no-es-una-llave", 1))
    End Sub

    <Fact>
    Public Sub SinLicencia_LaSucursalSeRechaza()
        ' The database holds no license for branch 1 of company 1, so the check returns this exact
        ' message.
        Assert.Equal("No existe la licencia asociada a la sucursal", New WCFSeguridad().Seg_Verificar_Licencia(1, 1))
    End Sub

    <Fact>
    Public Sub SinLicencia_ElPuestoSeRechaza()
        Dim usuario = New WCFSeguridad().Seg_Usuario_Login_Licencia(1, "admin", "Welvavex1", 0, 1, 1, "00-11-22-33-44-55")
        ' Either outcome counts as a refusal: no user at all, or a user without a session token.
        Assert.True(usuario Is Nothing OrElse String.IsNullOrEmpty(usuario.Llave))
    End Sub
    <Fact>
    Public Sub UsuariosYRoles_IdaYVuelta()
        Dim llave = Token()
        Dim rol As New TRegSegRol With {.Nombre = "Rol 5000", .Padre = 1, .Nivel = 2}
        Dim respRol = New WCFSeguridad().Seg_Rol_Insert(llave, rol)
        Assert.StartsWith("ID:", respRol)
        ' Drops the three-character "ID:" prefix, for example "ID:17" gives 17.
        Dim rolId = CInt(respRol.Substring(3))
        ' The new id is set on the record so the update below changes this role and no other.
        rol.Rol_Id = rolId
        rol.Nombre = "Rol 5000 b"
        Assert.Equal("", New WCFSeguridad().Seg_Rol_Update(llave, rol))
        Assert.Equal("Rol 5000 b", New WCFSeguridad().Seg_Rol_ListKey(llave, rolId).Nombre)

        Dim usuario As New TRegSegUsuario
        usuario.Initialize()
        usuario.Rol_Id = rolId
        usuario.Nombre = "Usuario 5000"
        usuario.Login = "u5000-" & Guid.NewGuid.ToString("N").Substring(0, 8)
        usuario.Password = "Clave5000"
        usuario.Fecha_Exp_Pw = Now.AddYears(1)
        usuario.Horario = 1
        Dim respUsuario = New WCFSeguridad().Seg_Usuario_Insert(llave, 1, usuario)
        Assert.StartsWith("ID:", respUsuario)
        ' The same login a second time (a new user: no id) is refused.
        usuario.Usuario_Id = 0
        ' The refusal is this exact message, returned as a string.
        Assert.Equal("El login ya existe, indique un nuevo login", New WCFSeguridad().Seg_Usuario_Insert(llave, 1, usuario))
    End Sub

    <Fact>
    Public Sub MenusYOpciones_IdaYVuelta()
        Dim llave = Token()
        ' Both results are ignored because on a first run there is nothing to delete; the option
        ' goes before its menu.
        Call New WCFSeguridad().Seg_Menu_Opciones_Delete(llave, 1, 5000, 1)
        Call New WCFSeguridad().Seg_Menu_Delete(llave, 1, 5000)
        Dim menu As New TRegSegMenu With {.Modulo_Id = 1, .Menu_Id = 5000, .Nombre = "Menu 5000", .Nombre_Corto = "M5000", .Url = "", .Url_Busqueda = "", .Imagen = "", .Url_Detalle = ""}
        Assert.Equal("", New WCFSeguridad().Seg_Menu_Insert(llave, menu))
        Dim opcion As New TRegSegMenuOpciones With {.Modulo_Id = 1, .Menu_Id = 5000, .Opcion_Id = 1, .Nombre = "Opcion 5000", .Url = "", .Imagen = ""}
        Assert.Equal("", New WCFSeguridad().Seg_Menu_Opciones_Insert(llave, opcion))
        ' A menu is read together with its option 1.
        Assert.Equal("Menu 5000", New WCFSeguridad().Seg_Menu_ListKey(llave, 1, 5000).Nombre)
        Assert.Equal("Opcion 5000", New WCFSeguridad().Seg_Menu_Opciones_ListKey(llave, 1, 5000, 1).Nombre)
    End Sub

    <Fact>
    Public Sub Horarios_IdaYVuelta()
        Dim llave = Token()
        ' The schedule runs from today to a year ahead; the insert replies "ID:<n>" like the other
        ' inserts.
        Dim horario As New TRegSegHorario With {.Nombre = "Horario 5000", .Fecha_Inicio = Today, .Fecha_Final = Today.AddYears(1)}
        Dim resp = New WCFSeguridad().Seg_Horario_Insert(llave, horario)
        Assert.StartsWith("ID:", resp)
        Assert.Equal("Horario 5000", New WCFSeguridad().Seg_Horario_ListKey(llave, CInt(resp.Substring(3))).Nombre)
    End Sub

    <Fact>
    Public Sub ParametrosSeguridad_IdaYVuelta()
        Dim llave = Token()
        Dim parametros = New WCFSeguridad().Parametros_Seguridad_ListKey(llave)
        ' The old value is kept so the last update can put it back.
        Dim antes = parametros.Max_Dia_Autentica_DobleFactor
        parametros.Max_Dia_Autentica_DobleFactor = antes + 1
        Assert.Equal("", New WCFSeguridad().Parametros_Seguridad_Update(llave, parametros))
        ' Reading the parameters again must show the stored value, one above the old one.
        Assert.Equal(antes + 1, New WCFSeguridad().Parametros_Seguridad_ListKey(llave).Max_Dia_Autentica_DobleFactor)
        parametros.Max_Dia_Autentica_DobleFactor = antes
        Assert.Equal("", New WCFSeguridad().Parametros_Seguridad_Update(llave, parametros))
    End Sub

    <Fact>
    Public Sub SucursalOffLine_IdaYVuelta()
        Dim llave = Token()
        ' Insert numbers the branch itself: the next Suc_id of the company, 1 for company 5000.
        Call New WCFSeguridad().Sucursal_OffLine_Delete(llave, 5000, 1)
        Dim sucursal As New TRegSucursalOffLine With {.Emp_id = 5000, .Usuario_id = 1, .Fecha = Today}
        Assert.Equal("", New WCFSeguridad().Sucursal_OffLine_Insert(llave, sucursal))
        ' ConsultaSucursalOffline is true after the insert and false after the delete at the end.
        Assert.True(New WCFSeguridad().ConsultaSucursalOffline(llave, 5000, 1))
        Assert.Equal(1, New WCFSeguridad().Sucursal_OffLine_ListKey(llave, 5000, 1).Usuario_id)
        Assert.Equal("", New WCFSeguridad().Sucursal_OffLine_Delete(llave, 5000, 1))
        Assert.False(New WCFSeguridad().ConsultaSucursalOffline(llave, 5000, 1))
    End Sub

    <Fact>
    Public Sub ModuloDemoVencido_SeRechaza()
        ' Writes module 5000 straight into Seg_Modulo, since no service call is used to set up a
        ' demo module.
        Dim t As New TTransaction(New Acceso_MSSQLServer(RegistroMaestro.Cadena, TipoBaseDatos.MSSQL))
        Dim del As New TDelete(t.Conexion)
        del.Table = "Seg_Modulo"
        del.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(5000))
        ' The result is not checked because the module may not exist yet.
        del.Execute()
        Dim ins As New TInsert(t.Conexion)
        ins.Table = "Seg_Modulo"
        ins.Into("Modulo_Id", New TValue(5000))
        ins.Into("Modulo_Nombre", New TValue("Demo 5000"))
        For Each campo In {"Modulo_Major", "Modulo_Minor", "Modulo_Release", "Modulo_Build", "Modulo_Versiones_Atras"}
            ins.Into(campo, New TValue(0))
        Next
        ins.Into("Modulo_AssemblyName", New TValue("Demo5000"))
        ' A demo module whose demo date was yesterday is expired on the server's check.
        ins.Into("Modulo_Demo", New TValue(1))
        ins.Into("Modulo_Fecha_Demo", New TValue(Today.AddDays(-1)))
        Assert.True(ins.Execute(), ins.MSG_Error)
        t.Conexion.Close()
        ' Module 5000 is refused as an expired demo, while module 1 of the seed must not be.
        Assert.Equal(VersionEstado.ModuloDemoExpirado, New WCFSeguridad().Seg_Control_Version(5000, "PC5000", New DataSet).Operacion)
        Assert.NotEqual(VersionEstado.ModuloDemoExpirado, New WCFSeguridad().Seg_Control_Version(1, "PC5000", New DataSet).Operacion)
    End Sub
    <Fact>
    Public Sub ControlVersion_UnBuildSobre999_SeComparaPorLaVersion()
        ' The client's 1.0.1.1500 is older than the server's 1.0.2.0 (a generated build number).
        Dim t As New TTransaction(New Acceso_MSSQLServer(RegistroMaestro.Cadena, TipoBaseDatos.MSSQL))
        For Each tabla In {"Seg_Modulo", "Seg_Modulo_File"}
            Dim del As New TDelete(t.Conexion)
            del.Table = tabla
            del.Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(5021))
            del.Execute()
            Dim ins As New TInsert(t.Conexion)
            ins.Table = tabla
            ins.Into("Modulo_Id", New TValue(5021))
            ins.Into("Modulo_Nombre", New TValue("App5021.dll"))
            ins.Into("Modulo_Major", New TValue(1))
            ins.Into("Modulo_Minor", New TValue(0))
            ins.Into("Modulo_Release", New TValue(2))
            ins.Into("Modulo_Build", New TValue(0))
            ins.Into("Modulo_Versiones_Atras", New TValue(0))
            ' In a single-line If, both statements after Then run only for Seg_Modulo, so the file
            ' table gets neither demo flag nor assembly name.
            If tabla = "Seg_Modulo" Then ins.Into("Modulo_Demo", New TValue(0)) : ins.Into("Modulo_AssemblyName", New TValue("App5021"))
            Assert.True(ins.Execute(), ins.MSG_Error)
        Next
        t.Conexion.Close()
        ' The table is named "Assembly" with the local and server version parts first, then
        ' Operation and Priority, then the file columns.
        Dim archivos As New DataTable("Assembly")
        For Each columna In {"MajorLocal", "MinorLocal", "ReleaseLocal", "BuildLocal", "MajorServer", "MinorServer",
                             "ReleaseServer", "BuildServer", "Operation", "Priority"}
            archivos.Columns.Add(columna, GetType(Integer))
        Next
        For Each columna In {"File", "Server_Directory", "URL"}
            archivos.Columns.Add(columna)
        Next
        archivos.Rows.Add(1, 0, 1, 1500, 0, 0, 0, 0, 0, 0, "App5021.dll")
        Dim ds As New DataSet
        ds.Tables.Add(archivos)
        Dim resp = New WCFSeguridad().Seg_Control_Version(5021, "PC5021", ds)
        ' The whole reply demands an update, and the file's own row is marked actualizar.
        Assert.Equal(VersionEstado.ObligatorioActualizarVersion, resp.Operacion)
        Assert.Equal(CInt(TipoOperacionFile.actualizar), CInt(resp.Datos.Tables(0).Rows(0)("Operation")))
    End Sub

    <Fact>
    Public Sub HistoricoDeClaves_SeListaPorUsuario()
        Dim llave = Token()
        ' A user of its own, so the history lists only entries this test made, plus any the
        ' service adds.
        Dim usuario = UsuarioDelSitio(llave, "Clave6062a")
        For Each clave In {"Vieja1", "Vieja2"}
            Dim entrada As New TRegSegPasswordHistorico With {.Usuario_Id = usuario.Usuario_Id, .Password = clave, .Fecha_Cambio = Now}
            Assert.Equal("", New WCFSeguridad().Seg_Password_Historico_Insert(llave, entrada))
        Next
        ' ParamFilter.Usuario narrows the list to this user.
        Dim filas = New WCFSeguridad().Seg_Password_Historico_List(llave, New ParamFilter With {.Usuario = usuario.Usuario_Id}).Tables(0).Rows.Cast(Of DataRow)()
        ' At least two, leaving room for other history entries of the same user.
        Assert.True(filas.Count() >= 2)
        Assert.All(filas, Sub(f) Assert.Equal(usuario.Usuario_Id, CInt(f("Usuario_Id"))))
    End Sub

    <Fact>
    Public Sub CodigoDobleFactor_ApruebaUnaVez()
        ' The code's owner (admin) holds option 1 of menu 5001, not option 2.
        Dim t As New TTransaction(New Acceso_MSSQLServer(RegistroMaestro.Cadena, TipoBaseDatos.MSSQL))
        ' Clears every user grant of menu 5001, so admin holds option 1 alone.
        Dim del As New TDelete(t.Conexion)
        del.Table = "Seg_Menu_Opciones_x_Usuario"
        del.Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(5001))
        del.Execute()
        Dim ins As New TInsert(t.Conexion)
        ins.Table = "Seg_Menu_Opciones_x_Usuario"
        ins.Into("Modulo_Id", New TValue(1))
        ins.Into("Menu_Id", New TValue(5001))
        ins.Into("Opcion_Id", New TValue(1))
        ins.Into("Usuario_Id", New TValue(1))
        Assert.True(ins.Execute(), ins.MSG_Error)
        t.Conexion.Close()

        ' The code is generated for the admin login; Respuesta_Id 1 means a code was made.
        Dim codigo = New WELVAVEX.ControlBussness.TSeguridad().LDCODE_Genera_Codigo_Doble_Factor("admin")
        Assert.Equal(1S, codigo.Respuesta_Id)
        ' The same validation asking for option 2, which admin does not hold, is refused with 0.
        Assert.Equal(0S, New WCFSeguridad().LDCODE_Validar_Codigo_Doble_Factor(codigo.DF_Id, 1, 1, 5000, 1, 5001, 2, 1, "D5000").Respuesta_Id)
        ' Asking for option 1 is approved, and the approver is user 1.
        Dim aprobado = New WCFSeguridad().LDCODE_Validar_Codigo_Doble_Factor(codigo.DF_Id, 1, 1, 5000, 1, 5001, 1, 1, "D5000")
        Assert.Equal(1S, aprobado.Respuesta_Id)
        Assert.Equal(1, aprobado.Usuario_Id_Aprueba)
        ' Used once: the switch of cashier 5000 accepts it, a second approval does not.
        Assert.Equal("", New WCFSeguridad().LDCODE_Validar_Codigo_Switch_Autonomo_Tradicional(Token(), 1, 1, 5000, CInt(codigo.DF_Id)))
        ' The code was used once, so validating it again is refused.
        Assert.Equal(0S, New WCFSeguridad().LDCODE_Validar_Codigo_Doble_Factor(codigo.DF_Id, 1, 1, 5000, 1, 5001, 1, 1, "D5000").Respuesta_Id)
    End Sub

    <Fact>
    Public Sub LlaveCifrada_IngresaSinClave()
        ' The app carries the session token encrypted; the façade signs its owner in with it.
        Dim cifrada = New WELVAVEX.ControlBussness.TSeguridad().Seg_Usuario_Encriptar_Llave(Token())
        Assert.Equal("admin", New WELVAVEX.ControlBussness.TSeguridad().Seg_Usuario_Login_App(1, cifrada).Login)
        ' A value that is not an encrypted token gets Nothing back, not a user.
        Assert.Null(New WELVAVEX.ControlBussness.TSeguridad().Seg_Usuario_Login_App(1, "no-es-una-llave"))
    End Sub

    ' A user made through the site, with a password of its own (Rol 0, schedule 1 of the seed).
    Private Function UsuarioDelSitio(llave As String, clave As String) As TRegSegUsuario
        ' Returns the same record with Usuario_Id taken from the "ID:" reply, so callers keep the
        ' login and password they set.
        Dim usuario As New TRegSegUsuario
        usuario.Initialize()
        usuario.Nombre = "Usuario 6060"
        usuario.Login = "u6060-" & Guid.NewGuid.ToString("N").Substring(0, 8)
        usuario.Password = clave
        ' The password test below changes this user's password.
        usuario.Puede_Cambiar_Pw = True
        usuario.Fecha_Exp_Pw = Now.AddYears(1)
        usuario.Horario = 1
        Dim resp = New WCFSeguridad().Seg_Usuario_Insert(llave, 1, usuario)
        Assert.StartsWith("ID:", resp)
        usuario.Usuario_Id = CInt(resp.Substring(3))
        Return usuario
    End Function

    <Fact>
    Public Sub UsuarioDelSitio_Ingresa_SeLee_YCambiaSuClaveConBitacora()
        Dim llave = Token()
        Dim usuario = UsuarioDelSitio(llave, "Clave6060a")
        ' The new user can sign in with its own password and gets a token.
        Dim ingreso = New WCFSeguridad().Seg_Usuario_Login(1, usuario.Login, "Clave6060a", 0)
        Assert.Equal("", ingreso.Mensaje)
        Assert.False(String.IsNullOrEmpty(ingreso.Llave))
        Assert.Equal(usuario.Login, New WCFSeguridad().Seg_Usuario_ListKey(llave, usuario.Usuario_Id).Login)
        ' Changing the password from the first to the second is accepted with an empty reply.
        Assert.Equal("", New WCFSeguridad().Seg_Usuario_Cambiar_Password(usuario.Login, "Clave6060a", "Clave6060b"))
        ' The history rule refuses the password just left; the accepted change is in the log.
        Assert.NotEqual("", New WCFSeguridad().Seg_Usuario_Cambiar_Password(usuario.Login, "Clave6060b", "Clave6060a"))
        ' Single demands exactly one "CLAVE" entry for the user, so only the accepted change is in
        ' the log.
        Dim bitacora = New WELVAVEX.ControlBussness.TSeguridad().Seg_Bitacora_Rol_Usuario_Lista(llave, "U", "CLAVE", usuario.Usuario_Id)
        Assert.Equal(usuario.Usuario_Id, bitacora.Single().Usuario_Id)
    End Sub

    ' Lockout: a user whose stored failures already pass the limit (the limit was lowered) is
    ' locked by the next wrong password.
    <Fact>
    Public Sub ClaveErrada_ConFallosSobreElLimite_BloqueaLaCuenta()
        Dim llave = Token()
        Dim usuario = UsuarioDelSitio(llave, "Clave6061a")
        Dim t As New TTransaction(New Acceso_MSSQLServer(RegistroMaestro.Cadena, TipoBaseDatos.MSSQL))
        ' Sets the stored failure count to 5 directly, which no service call does.
        Dim upd As New TUpdate(t.Conexion)
        upd.Table = "Seg_Usuario"
        upd.SetValue("Usuario_Intento", New TValue(5))
        upd.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(usuario.Usuario_Id))
        Assert.True(upd.Execute(), upd.MSG_Error)
        t.Conexion.Close()
        Dim parametros = New WCFSeguridad().Parametros_Seguridad_ListKey(llave)
        Dim antes = parametros.Bloquear_Cuenta_Intentos_Fallidos
        ' Lockout is switched on for this test only; the Finally block writes back the old value
        ' even when an assertion fails.
        parametros.Bloquear_Cuenta_Intentos_Fallidos = True
        Assert.Equal("", New WCFSeguridad().Parametros_Seguridad_Update(llave, parametros))
        Try
            ' The wrong password reports that attempts were exceeded.
            Assert.StartsWith("Ha excedido", New WCFSeguridad().Seg_Usuario_Login(1, usuario.Login, "Otra6061", 0).Mensaje)
            ' The right password is then refused too: the account stays locked.
            Assert.StartsWith("Su Cuenta ha sido Bloqueada", New WCFSeguridad().Seg_Usuario_Login(1, usuario.Login, "Clave6061a", 0).Mensaje)
        Finally
            parametros.Bloquear_Cuenta_Intentos_Fallidos = antes
            Call New WCFSeguridad().Parametros_Seguridad_Update(llave, parametros)
        End Try
    End Sub

    <Fact>
    Public Sub Agente_IngresaConSuClave_YUnaClaveErradaSeRechaza()
        Dim llave = Token()
        Dim usuario = UsuarioDelSitio(llave, "Agente6060a")
        ' Links the user to seller 1 of company 1 through the catalog service; the agent login
        ' needs that link.
        Assert.Equal("", New WCFCatalogo().Vendedor_x_Usuario_Insert(llave, New TRegVendedorxUsuario With {.Emp_Id = 1, .Usuario_Id = usuario.Usuario_Id, .Vendedor_Id = 1}))
        Assert.Equal("", New WCFSeguridad().Seg_Usuario_Login_Agente(1, 1, usuario.Login, "Agente6060a").Mensaje)
        Assert.NotEqual("", New WCFSeguridad().Seg_Usuario_Login_Agente(1, 1, usuario.Login, "Otra6060").Mensaje)
    End Sub

    <Fact>
    Public Sub MenusDeUnRol_SeListan()
        Dim llave = Token()
        ' The "ID:" prefix is dropped without being checked first; a failed insert would fail the
        ' CInt instead.
        Dim rol = CInt(New WCFSeguridad().Seg_Rol_Insert(llave, New TRegSegRol With {.Nombre = "Rol 6060", .Padre = 1, .Nivel = 2}).Substring(3))
        Call New WCFSeguridad().Seg_Menu_Delete(llave, 1, 5060)
        Assert.Equal("", New WCFSeguridad().Seg_Menu_Insert(llave, New TRegSegMenu With {.Modulo_Id = 1, .Menu_Id = 5060, .Nombre = "Menu 5060", .Nombre_Corto = "M5060", .Url = "", .Url_Busqueda = "", .Imagen = "", .Url_Detalle = ""}))
        Dim permisos As New DataTable
        permisos.Columns.Add("Modulo_Id", GetType(Integer))
        permisos.Columns.Add("Menu_Id", GetType(Integer))
        permisos.Columns.Add("Rol_Id", GetType(Integer))
        permisos.Rows.Add(1, 5060, rol)
        Dim ds As New DataSet
        ds.Tables.Add(permisos)
        Assert.Equal("", New WCFSeguridad().Seg_Menu_Insert_Permisos_x_Rol(llave, ds))
        ' The filter by module, menu and role must return exactly one row, of this role.
        Dim filas = New WCFSeguridad().Seg_Menu_x_Rol_List(llave, New ParamFilter With {.Modulo = 1, .Menu = 5060, .Rol = rol}).Tables(0)
        Assert.Equal(rol, CInt(filas.Rows.Cast(Of DataRow)().Single()("Rol_Id")))
    End Sub

    ' A pending request (state PE) of user 1 for a document of its own.
    Private Function NuevaSolicitud(tabla As String) As String
        ' A new GUID as the document key lets a test find its own request among others still
        ' pending.
        Dim documento = Guid.NewGuid.ToString("N")
        Dim t As New TTransaction(New Acceso_MSSQLServer(RegistroMaestro.Cadena, TipoBaseDatos.MSSQL))
        Dim ins As New TInsert(t.Conexion)
        ins.Table = tabla
        ' Module, menu, option and user are all 1.
        For Each col In {"Modulo_Id", "Menu_Id", "Opcion_Id", "Usuario_Id"}
            ins.Into(col, New TValue(1))
        Next
        ins.Into("Opcion_Estado", New TValue("PE"))
        ins.Into("Opcion_Documento_Llave", New TValue(documento))
        ins.Into("Opcion_Documento_Referencia", New TValue("Ref"))
        ins.Into("Opcion_Fec_Solicita", New TValue(Now))
        Assert.True(ins.Execute(), ins.MSG_Error)
        t.Conexion.Close()
        Return documento
    End Function

    <Fact>
    Public Sub SolicitudDePermiso_SeAutoriza()
        Dim llave = Token()
        Dim seguridad As New WELVAVEX.ControlBussness.TSeguridad()
        Dim documento = NuevaSolicitud("Seg_Menu_Opciones_x_Usuario_Permiso")
        ' Single picks this test's request by its key; the state is set to "AU" and user 1 is set
        ' as authorizer.
        Dim solicitud = seguridad.Seg_Menu_Opciones_X_Usuario_Permiso_Lista(llave, New ParamFilter).Single(Function(r) r.Opcion_Documento_Llave = documento)
        solicitud.Opcion_Estado = "AU"
        solicitud.Usuario_Autoriza = 1
        Assert.Equal("", seguridad.Seg_Menu_Opciones_X_Usuario_Permiso_Update(llave, solicitud))
        ' Authorized, it is no longer pending.
        Assert.DoesNotContain(seguridad.Seg_Menu_Opciones_X_Usuario_Permiso_Lista(llave, New ParamFilter), Function(r) r.Opcion_Documento_Llave = documento)
    End Sub

    <Fact>
    Public Sub OpcionTemporal_SeAutoriza()
        Dim llave = Token()
        Dim seguridad As New WELVAVEX.ControlBussness.TSeguridad()
        Dim documento = NuevaSolicitud("Seg_Menu_Opciones_x_Usuario_Temporal")
        ' Same steps as the permission request, on the temporary options table.
        Dim solicitud = seguridad.Seg_Menu_Opciones_X_Usuario_Temporal_Lista(llave, New ParamFilter).Single(Function(r) r.Opcion_Documento_Llave = documento)
        solicitud.Opcion_Estado = "AU"
        solicitud.Usuario_Autoriza = 1
        Assert.Equal("", seguridad.Seg_Menu_Opciones_X_Usuario_Temporal_Update(llave, solicitud))
        ' Authorized, it is no longer pending.
        Assert.DoesNotContain(seguridad.Seg_Menu_Opciones_X_Usuario_Temporal_Lista(llave, New ParamFilter), Function(r) r.Opcion_Documento_Llave = documento)
    End Sub
End Class
