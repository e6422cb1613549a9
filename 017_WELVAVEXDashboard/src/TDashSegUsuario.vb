' Manages dashboard user records in Seg_Usuario and runs the login check against them. Callers
' fill Col, the shared working record, before calling. Usuario_Inserta copies each list entry into
' Col and runs Insert. Login expects Col's Login and Password to be set, then drives
' BuscarUsuario, InsertarConexion and Registrar_Bitacora_Ingresos in that order. BuscarUsuario
' overwrites most of Col with the stored row and reports any refusal through Col.Mensaje rather
' than its return value, so callers of Login must check Mensaje as well as the Boolean. Database
' errors are logged with Save_Msg and kept in _MsgError.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Security.Cryptography
Imports System.IO
Imports System.Xml.XPath
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TDashSegUsuario
    Inherits TManagerTable

    ''' <summary>
    ''' Working record shared by every method: Insert reads it, BuscarUsuario fills it from the
    ''' database, VerificarClave reads its Password, and InsertarConexion writes the session token
    ''' into it.
    ''' </summary>
    Private _Cols As TRegUsuarioDash
    ''' <summary>
    ''' Exposed to callers only through the Usuario property; no method in this class reads it.
    ''' </summary>
    Private _Usuario As TRegSegUsuario

    ''' <summary>
    ''' Its ASCII bytes become the encryption key in EncriptarString. Changing it means
    ''' VerificarClave no longer matches passwords already stored in the old encrypted form.
    ''' </summary>
    Private Const Valor_Llave As String = "12345678"
    ''' <summary>
    ''' Its 16 ASCII characters give the 16-byte initialization vector used together with
    ''' Valor_Llave.
    ''' </summary>
    Private Const Valor_Vector As String = "1234567890123456"

    ''' <summary>
    ''' Passes the connection to the base class and starts with an empty working record, so Col is
    ''' not Nothing right after construction.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegUsuarioDash
    End Sub

    Public Property Col() As TRegUsuarioDash
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegUsuarioDash)
            _Cols = value
        End Set
    End Property

    Public Property Usuario() As TRegSegUsuario
        Get
            Return _Usuario
        End Get
        Set(ByVal value As TRegSegUsuario)
            _Usuario = value
        End Set
    End Property


    ''' <summary>
    ''' Writes one Seg_Usuario row from the current contents of _Cols and stamps
    ''' Usuario_Fec_Actualizacion with the current time. Cuenta_Bloqueada_Hasta and Usuario_Intento
    ''' are not written. On failure the builder's message is logged, copied to _MsgError and False
    ''' is returned, so callers test the result instead of catching.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Insertar As TInsert = New TInsert(_Transaccion.Conexion)
            With Insertar
                .Table = "Seg_Usuario"

                .Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
                .Into("Rol_Id", New TValue(_Cols.Rol_Id))
                .Into("Usuario_Nombre", New TValue(_Cols.Nombre))
                .Into("Usuario_Login", New TValue(_Cols.Login))
                .Into("Usuario_Password", New TValue(_Cols.Password))
                .Into("Usuario_Fecha_Exp_Pw", New TValue(_Cols.Fecha_Exp_Pw))
                .Into("Usuario_Corporativo", New TValue(_Cols.Corporativo))
                .Into("Usuario_Email", New TValue(_Cols.Email))
                .Into("Usuario_Expira", New TValue(_Cols.Expira))
                .Into("Usuario_Forzar_Politica_Pw", New TValue(_Cols.Forzar_Politica_Pw))
                .Into("Usuario_Cambiar_Pw_Siguiente_Ingreso", New TValue(_Cols.Cambiar_Pw_Siguiente_Ingreso))
                .Into("Usuario_Puede_Cambiar_Pw", New TValue(_Cols.Puede_Cambiar_Pw))
                .Into("Usuario_Cuenta_Deshabilitada", New TValue(_Cols.Cuenta_Deshabilitada))
                .Into("Usuario_Cuenta_Bloqueada", New TValue(_Cols.Cuenta_Bloqueada))
                .Into("Usuario_Muestra_Costos", New TValue(_Cols.Muestra_Costos))
                .Into("Usuario_Fec_Actualizacion", New TValue(Now))

                If .Execute = False Then
                    MENSAJES.Save_Msg(Me, Insertar.MSG_Error, "Insert")
                    _MsgError = Insertar.MSG_Error
                    Return False
                End If
            End With
            Return True
        Catch ex As System.Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try

            Dim Modificar As TUpdate = New TUpdate(_Transaccion.Conexion)
            With Modificar

                If .Execute = False Then
                    MENSAJES.Save_Msg(Me, Modificar.MSG_Error, "Modify")
                    _MsgError = Modificar.MSG_Error
                    Return False
                End If

            End With
            Return True
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Runs a delete against Seg_Usuario. Usuario_Inserta calls it first and inserts records only
    ''' when it returns True.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try

            Dim Eliminar As TDelete = New TDelete(_Transaccion.Conexion)
            With Eliminar
                .Table = "Seg_Usuario"

                If .Execute = False Then
                    MENSAJES.Save_Msg(Me, Eliminar.MSG_Error, "Remove")
                    _MsgError = Eliminar.MSG_Error
                    Return False
                End If
            End With
            Return True
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Public Overrides Function ListKey() As Boolean
        Return True
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Replaces user rows from a list by running Remove once and then copying each entry field by
    ''' field into _Cols before calling Insert. An empty list still runs Remove and returns True.
    ''' </summary>
    Public Function Usuario_Inserta(ByVal pListaUsuario As List(Of TRegUsuarioDash)) As Boolean
        Try

            ' If Remove fails, its MSG_Error is rethrown so the catch below logs it and returns
            ' False without inserting anything.
            If Remove() Then
                For Each regUsuario As TRegUsuarioDash In pListaUsuario
                    _Cols.Usuario_Id = regUsuario.Usuario_Id
                    _Cols.Rol_Id = regUsuario.Rol_Id
                    _Cols.Nombre = regUsuario.Nombre
                    _Cols.Login = regUsuario.Login
                    _Cols.Password = regUsuario.Password
                    _Cols.Fecha_Exp_Pw = regUsuario.Fecha_Exp_Pw
                    _Cols.Corporativo = regUsuario.Corporativo
                    _Cols.Email = regUsuario.Email
                    _Cols.Expira = regUsuario.Expira
                    _Cols.Forzar_Politica_Pw = regUsuario.Forzar_Politica_Pw
                    _Cols.Cambiar_Pw_Siguiente_Ingreso = regUsuario.Cambiar_Pw_Siguiente_Ingreso
                    _Cols.Puede_Cambiar_Pw = regUsuario.Puede_Cambiar_Pw

                    _Cols.Cuenta_Deshabilitada = regUsuario.Cuenta_Deshabilitada
                    _Cols.Cuenta_Bloqueada = regUsuario.Cuenta_Bloqueada
                    _Cols.Muestra_Costos = regUsuario.Muestra_Costos

                    ' Rethrowing Insert's MSG_Error stops the loop at the first record that fails.
                    ' Records inserted before it are not undone by this method.
                    If Insert() = False Then
                        Throw New System.Exception(MSG_Error)
                    End If
                Next
            Else
                Throw New System.Exception(MSG_Error)
            End If

            Return True
        Catch ex As System.Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resets the working record through its own Initialize.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
    End Sub

    ''' <summary>
    ''' Computes the next Usuario_Id as MAX(Usuario_Id) + 1. For example, a stored maximum of 41
    ''' gives 42. An empty table yields NULL and gives 1, and a failed query also gives 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim identity As TQuery = New TQuery(_Transaccion.Conexion)
        With identity
            .Selected(New TMax(New TField("A", "Usuario_Id"), "Maximo"))
            .From(New TFrom("Seg_Usuario", "A", True))

            If .Open Then
                If IsDBNull(.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return .Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                Return 1
            End If

        End With
    End Function

    ''' <summary>
    ''' Loads the menu entries one user may see in one module under one role. The result table is
    ''' added to _Data, and True is returned only when the query opened.
    ''' </summary>
    Public Function Genera_Menu_Usuario(ByVal pModuloId As Integer, ByVal pRolId As Integer, ByVal pUsuarioId As Integer) As Boolean
        Try
            Dim tabla As TQuery = New TQuery(_Transaccion.Conexion)
            With tabla
                .Selected(New TField("A", "Modulo_Id", "Modulo_Id"))
                .Selected(New TField("A", "Menu_Id", "Menu_Id"))
                .Selected(New TField("A", "Menu_Padre", "Menu_Padre"))
                .Selected(New TField("A", "Menu_Posicion", "Menu_Posicion"))
                .Selected(New TField("A", "Menu_Nombre", "Menu_Nombre"))
                .Selected(New TField("A", "Menu_Nombre_Corto", "Menu_Nombre_Corto"))
                .Selected(New TField("A", "Menu_Url", "Menu_Url"))
                .Selected(New TField("A", "Menu_Url_Busqueda", "Menu_Url_Busqueda"))
                .Selected(New TField("A", "Menu_Imagen", "Menu_Imagen"))
                .Selected(New TField("A", "Menu_Orden", "Menu_Orden"))
                .Selected(New TField("A", "Menu_Busqueda"))
                .Selected(New TField("A", "Menu_Filtro"))

                .From(New TFrom("Seg_Menu", "A", True))
                .From(New TFrom("Seg_Menu_x_Usuario", "B", True))

                ' Seg_Menu and Seg_Menu_x_Usuario are joined through the two column-to-column
                ' conditions below, so only menus that have a permission row for this module, role
                ' and user are returned.
                .Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModuloId))
                .Where(New TField("B", "Rol_Id"), OperadoresFiltros.Igual, New TValue(pRolId))
                .Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuarioId))
                .Where(New TField("B", "Modulo_Id"), OperadoresFiltros.Igual, New TField("A", "Modulo_Id"))
                .Where(New TField("B", "Menu_Id"), OperadoresFiltros.Igual, New TField("A", "Menu_Id"))


                ' The sort order is position, then parent, then display order, with Menu_Id
                ' breaking ties. Parents and their children therefore come out in a stable
                ' sequence.
                .OrdenBy("A", "Menu_Posicion", TipoOrden.Ascendente)
                .OrdenBy("A", "Menu_Padre", TipoOrden.Ascendente)


                .OrdenBy("A", "Menu_Orden", TipoOrden.Ascendente)
                .OrdenBy("A", "Menu_Id", TipoOrden.Ascendente)

                If .Open Then
                    _Data.Tables.Add(.Data)
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Genera_Menu_Usuario")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As System.Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Locks the account of _Cols.Usuario_Id. It sets the locked flag, resets the failed-attempt
    ''' counter to 0 and stores the unlock time. On failure it returns False with _MsgError set but
    ''' does not log.
    ''' </summary>
    Private Function BloqueoCuentaXIntenoFallido(ByVal pTiempoBloqueo As Integer) As Boolean
        Dim clave As TUpdate = New TUpdate(_Transaccion.Conexion)
        ' For example, a pTiempoBloqueo of 15 at 10:00 stores 10:15. BuscarUsuario refuses the
        ' login only while this time is later than Now.
        Dim FechaHorasBloqueo As DateTime = Now.AddMinutes(pTiempoBloqueo)

        With clave
            .Table = "Seg_Usuario"

            .SetValue("Usuario_Cuenta_Bloqueada", New TValue(1))
            .SetValue("Usuario_Intento", New TValue(0))
            .SetValue("Usuario_Cuenta_Bloqueada_Hasta", New TValue(FechaHorasBloqueo))

            .Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))

            If .Execute = False Then
                _MsgError = clave.MSG_Error
                Return False
            End If
        End With
        Return True
    End Function

    ''' <summary>
    ''' Produces the encrypted form of a password as a string, in the same form VerificarClave
    ''' compares against Usuario_Password.
    ''' </summary>
    Private Function Encriptar(ByVal Datos As String) As String
        Return ByteArrayToString(EncriptarString(Datos))
    End Function

    ''' <summary>
    ''' Maps each byte to the character with the same code. An apostrophe (byte 39) is replaced by
    ''' the next character, so the bytes 65, 39 become "A(". The result never contains a single
    ''' quote.
    ''' </summary>
    Private Function ByteArrayToString(ByVal source As Byte()) As String
        Dim cadena As String = String.Empty
        Dim b As Byte

        For Each b In source
            If ChrW(b) = "'" Then
                cadena += ChrW(b + 1)
            Else
                cadena += ChrW(b)
            End If
        Next

        Return cadena
    End Function

    'Esta funcion encripta un string y lo devuelve como un array de bytes
    Private Function EncriptarString(ByVal Datos As String) As Byte()

        ' Encrypts with the platform's default symmetric algorithm, using the key and IV built
        ' from the two constants. The cipher bytes are passed through ByteArrayToString and back,
        ' so any apostrophe byte comes out one higher.
        Dim algorithm As System.Security.Cryptography.SymmetricAlgorithm = System.Security.Cryptography.SymmetricAlgorithm.Create()
        Dim encryptor As System.Security.Cryptography.ICryptoTransform
        Dim mStream As System.IO.MemoryStream = New System.IO.MemoryStream
        Dim cStream As CryptoStream
        Dim key As Byte()
        Dim iv As Byte()
        Dim Cad_encriptada As String = String.Empty

        Dim Retorno As Byte()

        key = System.Text.ASCIIEncoding.ASCII.GetBytes(Valor_Llave)
        iv = System.Text.ASCIIEncoding.ASCII.GetBytes(Valor_Vector)
        encryptor = algorithm.CreateEncryptor(key, iv)

        cStream = New System.Security.Cryptography.CryptoStream(mStream, encryptor, System.Security.Cryptography.CryptoStreamMode.Write)
        ' Datos.Length is a valid count because StringToByteArray yields exactly one byte per
        ' character.
        cStream.Write(StringToByteArray(Datos), 0, Datos.Length)
        ' FlushFinalBlock writes the padded final block into mStream. Without it, the last cipher
        ' bytes would be missing when the stream is read below.
        cStream.FlushFinalBlock()
        cStream.Flush()
        cStream.Close()

        Cad_encriptada = MemoryStreamToString(mStream)

        mStream.Close()

        ' Converting the string back with StringToByteArray is lossless here because every
        ' character came from a single byte.
        Retorno = StringToByteArray(Cad_encriptada)

        Return Retorno 'La funcion devuelve un arreglo de bytes

    End Function

    Private Function MemoryStreamToString(ByVal source As MemoryStream) As String
        Dim Retorno As String = String.Empty
        Retorno = ByteArrayToString(source.ToArray())
        Return Retorno
    End Function

    ''' <summary>
    ''' Returns one byte per character, keeping only the low 8 bits of each code.
    ''' </summary>
    Private Function StringToByteArray(ByVal s As String) As Byte()
        Dim retorno_encriptado(s.Length - 1) As Byte
        Dim temp As Char
        ' j is Int16, so input longer than 32767 characters overflows the index.
        Dim j As Int16
        Dim c() As Char = s.ToCharArray
        For Each temp In c
            ' For example, "é" (233) stays 233, while a character with code 256 becomes 0.
            retorno_encriptado(j) = CByte(AscW(temp) And &HFF)
            j += 1
        Next

        Return retorno_encriptado

    End Function

    ''' <summary>
    ''' Encrypts the password the caller put in _Cols and looks for a row whose login and stored
    ''' password both match. BuscarUsuario does not overwrite Password, so the typed value is what
    ''' gets tested. A failed query counts as a wrong password.
    ''' </summary>
    Private Function VerificarClave() As Boolean
        Dim Clave_encriptada As String = Encriptar(_Cols.Password)
        'este sql es para comprobar que esten bien el usuario y la clave que me estan mandado. (DESENCRIPTAR) para usar nostros.
        Dim EstaClave As TQuery = New TQuery(_Transaccion.Conexion)
        With EstaClave
            .Selected(New TField("A", "Usuario_Id"))
            .From(New TFrom("Seg_Usuario", "A", True))

            .Where(New TField("Usuario_Login"), OperadoresFiltros.Igual, New TValue(_Cols.Login))
            .Where(New TField("Usuario_Password"), OperadoresFiltros.Igual, New TValue(Clave_encriptada))

            If .Open Then
                If .Data.Rows.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If

        End With
    End Function

    ''' <summary>
    ''' Stores pIntento as the user's failed-attempt count. BuscarUsuario passes the new count after
    ''' a wrong password and 0 after a successful one.
    ''' </summary>
    Private Function AumentaIntento(ByVal pIntento As Integer) As Boolean
        Dim IntentoUpdate As TUpdate = New TUpdate(_Transaccion.Conexion)

        With IntentoUpdate
            .Table = "Seg_Usuario"

            .SetValue("Usuario_Intento", New TValue(pIntento))

            .Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))

            If .Execute = False Then
                _MsgError = IntentoUpdate.MSG_Error
                Return False
            End If
        End With
        Return True
    End Function

    ''' <summary>
    ''' Returns True when the user has a schedule whose date range covers now, with a detail row for
    ''' today's weekday and an entry hour equal to the current hour. A failed query returns False.
    ''' </summary>
    Private Function VerificarHorario() As Boolean
        Dim Permitido As Boolean = False
        Dim horario As TQuery = New TQuery(_Transaccion.Conexion)
        With horario
            .Selected(New TField("U", "Usuario_Id"))
            .From(New TFrom("seg_horario_x_usuario", "U", True))
            .From(New TFrom("seg_horario", "H", True))
            .From(New TFrom("Seg_Horario_Detalle", "D", True))
            .Where(New TField("H", "Horario_id"), OperadoresFiltros.Igual, New TField("U", "Horario_id"))
            .Where(New TField("H", "Horario_id"), OperadoresFiltros.Igual, New TField("D", "Horario_id"))
            .Where(New TField("U", "usuario_id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))

            ' The weekday comes from GETDATE() on the database server, while the hour and date
            ' bounds below use this application's clock.
            .Where(New TField("D", "Horario_dia"), OperadoresFiltros.Igual, New TDatePart(New TField("Getdate()"), PartOfDate.DW, ""))
            ' Only the hour of Horario_Hora_Entrada is compared. A login at 14:35 matches only
            ' detail rows whose entry hour is 14.
            .Where(New TDatePart(New TField("D", "Horario_Hora_Entrada"), PartOfDate.HH, ""), OperadoresFiltros.Igual, New TValue(Now.Hour))
            ' Both bounds are inclusive, so a schedule is valid on its start and end moments.
            .Where(New TField("H", "Horario_Fecha_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Now))
            .Where(New TField("H", "Horario_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Now))

            If .Open Then
                If .Data.Rows.Count > 0 Then
                    Permitido = True
                Else
                    Permitido = False
                End If
            Else
                Permitido = False
            End If
        End With
        Return Permitido
    End Function

    ''' <summary>
    ''' Looks up the user by login and fills _Cols from the row. It returns False only when the
    ''' login does not exist or the query fails; otherwise it returns True, and an empty Mensaje
    ''' means every check passed. The checks run in this order: disabled account, active lock,
    ''' password (only when TipoValidacion is 0), then schedule.
    ''' </summary>
    Private Function BuscarUsuario() As Boolean
        Dim consultaLogin As TQuery = New TQuery(_Transaccion.Conexion)
        With consultaLogin
            .Selected(New TField("A", "Usuario_Id"))
            .Selected(New TField("A", "Rol_Id"))
            .Selected(New TField("A", "Usuario_Nombre"))
            .Selected(New TField("A", "Usuario_Login"))
            .Selected(New TField("A", "Usuario_Password"))
            .Selected(New TField("A", "Usuario_Fecha_Exp_Pw"))
            .Selected(New TField("A", "Usuario_Corporativo"))
            .Selected(New TField("A", "Usuario_Email"))
            .Selected(New TField("A", "Usuario_Expira"))
            .Selected(New TField("A", "Usuario_Forzar_Politica_Pw"))
            .Selected(New TField("A", "Usuario_Cambiar_Pw_Siguiente_Ingreso"))
            .Selected(New TField("A", "Usuario_Puede_Cambiar_Pw"))
            .Selected(New TField("A", "Usuario_Cuenta_Deshabilitada"))
            .Selected(New TField("A", "Usuario_Cuenta_Bloqueada"))
            .Selected(New TField("A", "Usuario_Cuenta_Bloqueada_Hasta"))
            .Selected(New TField("A", "Usuario_Intento"))
            .Selected(New TField("A", "Usuario_Muestra_Costos"))

            .From(New TFrom("Seg_Usuario", "A", True))
            .Where(New TField("Usuario_Login"), OperadoresFiltros.Igual, New TValue(_Cols.Login))

            'Ahora si estoy comprobando si existe el login ..
            'lo cual si no es igual a 0 quiere decir que existe
            If consultaLogin.Open Then
                If consultaLogin.Data.Rows.Count > 0 Then
                    With _Cols
                        ' Row values are assigned directly. A NULL in any of these columns raises
                        ' an exception that is not caught here and goes up to Login's handler.
                        .Usuario_Id = consultaLogin.Data.Rows(0).Item("Usuario_Id")
                        .Rol_Id = consultaLogin.Data.Rows(0).Item("Rol_Id")
                        .Nombre = consultaLogin.Data.Rows(0).Item("Usuario_Nombre")
                        .Fecha_Exp_Pw = consultaLogin.Data.Rows(0).Item("Usuario_Fecha_Exp_Pw")
                        .Corporativo = consultaLogin.Data.Rows(0).Item("Usuario_Corporativo")
                        .Email = consultaLogin.Data.Rows(0).Item("Usuario_Email")
                        .Expira = consultaLogin.Data.Rows(0).Item("Usuario_Expira")
                        .Forzar_Politica_Pw = consultaLogin.Data.Rows(0).Item("Usuario_Forzar_Politica_Pw")
                        .Cambiar_Pw_Siguiente_Ingreso = consultaLogin.Data.Rows(0).Item("Usuario_Cambiar_Pw_Siguiente_Ingreso")
                        .Puede_Cambiar_Pw = consultaLogin.Data.Rows(0).Item("Usuario_Puede_Cambiar_Pw")
                        .Cuenta_Deshabilitada = consultaLogin.Data.Rows(0).Item("Usuario_Cuenta_Deshabilitada")
                        .Cuenta_Bloqueada = consultaLogin.Data.Rows(0).Item("Usuario_Cuenta_Bloqueada")
                        .Cuenta_Bloqueada_Hasta = consultaLogin.Data.Rows(0).Item("Usuario_Cuenta_Bloqueada_Hasta")
                        .Muestra_Costos = consultaLogin.Data.Rows(0).Item("Usuario_Muestra_Costos")
                        .Mensaje = ""

                        ' A disabled account is refused before the lock or password are checked,
                        ' and the attempt counter is left untouched.
                        If .Cuenta_Deshabilitada = True Then
                            _Cols.Mensaje = "Su Cuenta ha sido deshabilitada.  Comuníquese con el administrador del sistema"
                            Return True
                        End If

                        ' A lock whose unlock time has passed is ignored and login continues. The
                        ' flag itself is not cleared here.
                        If .Cuenta_Bloqueada = True And .Cuenta_Bloqueada_Hasta > Now Then
                            _Cols.Mensaje = "Su Cuenta ha sido Bloqueada hasta " + Format(.Cuenta_Bloqueada_Hasta, "dd/MM/yyyy") + ". Comuníquese con el administrador del sistema."
                            Return True
                        End If
                        Dim Clave As String
                        Clave = consultaLogin.Data.Rows(0).Item("Usuario_Password")

                        'Comprobamos que la contraseña este bien
                        If .TipoValidacion = 0 Then
                            If VerificarClave() = False Then
                                Dim ParamSeguridad As TDashParametroSeguridad = New TDashParametroSeguridad(_Transaccion.Conexion)

                                If ParamSeguridad.ListKey Then
                                    ' The stored count plus this failure. For example, a stored
                                    ' Usuario_Intento of 1 gives 2.
                                    Dim pIntentos As Integer = CInt(consultaLogin.Data.Rows(0).Item("Usuario_Intento") + 1)

                                    If ParamSeguridad.Col.Bloquear_Cuenta_Intentos_Fallidos = True Then
                                        ' With a limit of 3, a new count of 2 reports "2 de 3" and
                                        ' stores 2. The next failure reaches 3, which locks the
                                        ' account and resets the count to 0.
                                        If ParamSeguridad.Col.Cantidad_Intentos_Fallidos <= pIntentos Then
                                            BloqueoCuentaXIntenoFallido(ParamSeguridad.Col.Tiempo_Bloqueo)
                                            _Cols.Mensaje = "Ha excedido la cantidad máxima de intentos de logueo.  Su cuenta será bloqueada durante los siguientes " + _
                                                                            ParamSeguridad.Col.Tiempo_Bloqueo.ToString + " minutos."
                                            Return True
                                        Else
                                            _Cols.Mensaje = "El Password indicado es incorrecto, ha utilizado " + pIntentos.ToString + " de " + _
                                                                            ParamSeguridad.Col.Cantidad_Intentos_Fallidos.ToString + " intentos posibles. Si alcanza el total de intentos su cuenta será bloqueada."
                                            AumentaIntento(pIntentos)
                                            Return True
                                        End If
                                    Else
                                        _Cols.Mensaje = "Password Incorrecto."
                                        Return True
                                    End If
                                Else
                                    _Cols.Mensaje = "Problemas al cargar Parametros de Seguridad."
                                    Return True
                                End If

                            Else

                                ' After a correct password the counter is reset to 0 only when the
                                ' schedule allows entry. Otherwise Mensaje refuses the login and
                                ' the count is left as it was.
                                If VerificarHorario() Then
                                    AumentaIntento(0)
                                Else
                                    _Cols.Mensaje = "El usuario no tiene permiso para ingresar a este horario. Comuníquese con el administrador del sistema."
                                End If

                            End If
                        End If

                    End With
                    Return True
                Else
                    Return False
                End If
            Else
                Save_Msg(Me, consultaLogin.MSG_Error, "BuscarUsuario")
                Return False
            End If

        End With
    End Function

    ''' <summary>
    ''' Opens a session row for _Cols.Usuario_Id and returns its token through _Cols.Llave, which is
    ''' set only when the insert succeeds.
    ''' </summary>
    Private Function InsertarConexion() As Boolean
        Dim IngCon As TInsert = New TInsert(_Transaccion.Conexion)
        Dim HorarioUsuario As TDashSegHorarioXUsuario = New TDashSegHorarioXUsuario(_Transaccion.Conexion)

        ' A new GUID with the dashes removed gives a 32-character hexadecimal token.
        Dim strValue As String = Guid.NewGuid.ToString()
        Dim TokenId As String
        TokenId = strValue.Replace("-", "")

        With IngCon
            .Table = "Seg_Conexiones"
            .Into("Token", New TValue(TokenId))
            .Into("Usuario_ID", New TValue(_Cols.Usuario_Id))
            .Into("Ultimo_Acceso", New TValue(Now))
            ' The session is valid for the current calendar day, from midnight to 23:59.
            .Into("Desde", New TValue(New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)))
            .Into("Hasta", New TValue(New Date(Now.Year, Now.Month, Now.Day, 23, 59, 0)))
            If .Execute Then
                _Cols.Llave = TokenId
                Return True
            Else
                Save_Msg(Me, IngCon.MSG_Error, "InsertarConexion")
                _MsgError = IngCon.MSG_Error

                Return False
            End If
        End With
    End Function

    ''' <summary>
    ''' Computes the next Bitacora_Id within one module as that module's MAX + 1, or 1 when the
    ''' module has no rows yet. A failed query throws so that Registrar_Bitacora_Ingresos's catch
    ''' records it.
    ''' </summary>
    Private Function Get_Next_Bitacora_Id(ByVal pModulo_Id As Integer) As Long
        Dim identity As TQuery = New TQuery(_Transaccion.Conexion)
        With identity
            .Selected(New TMax(New TField("A", "Bitacora_id"), "Maximo"))
            .From(New TFrom("Seg_Bitacora_Ingreso_Modulo", "A", True))
            .Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo_Id))


            If .Open Then
                If IsDBNull(.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return .Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function

    ''' <summary>
    ''' Appends one login audit row for the module with the login as typed, the current time and
    ''' whether the attempt succeeded. Any failure, including from the id lookup, returns False with
    ''' _MsgError set.
    ''' </summary>
    Private Function Registrar_Bitacora_Ingresos(ByVal pModulo_Id As Integer, ByVal pIngreso As Boolean) As Boolean
        Try
            Dim ins As TInsert = New TInsert(_Transaccion.Conexion)

            With ins
                .Table = "Seg_Bitacora_Ingreso_Modulo"

                .Into("Modulo_Id", New TValue(pModulo_Id))
                ' The id is read and then inserted as two separate steps, so two logins in the
                ' same module at the same moment can compute the same id.
                .Into("Bitacora_Id", New TValue(Get_Next_Bitacora_Id(pModulo_Id)))
                .Into("Usuario_Login", New TValue(_Cols.Login))
                .Into("Bitacora_Fecha", New TValue(Now))
                .Into("Bitacora_Ingreso", New TValue(pIngreso))

                If .Execute = False Then
                    Save_Msg(Me, .MSG_Error, "Registrar_Bitacora_Ingresos")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
            Return True
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the whole login and records one audit row per call. It returns True both for a
    ''' successful session and for a refusal explained in Col.Mensaje. It returns False when the
    ''' login is unknown, a lookup fails or the session cannot be created. The audit result is not
    ''' checked.
    ''' </summary>
    Public Function Login(ByVal pModulo_Id As Integer) As Boolean
        Try
            If BuscarUsuario() Then
                ' A non-empty Mensaje is a refusal (disabled, locked, wrong password or outside
                ' schedule). It is logged as a failed entry and no session is created.
                If Not String.IsNullOrEmpty(_Cols.Mensaje) Then
                    Registrar_Bitacora_Ingresos(pModulo_Id, False)
                    Return True
                End If
                If InsertarConexion() Then
                    Registrar_Bitacora_Ingresos(pModulo_Id, True)
                    Return True
                End If
                ' Reached only when the user passed every check but the session insert failed, so
                ' _MsgError holds InsertarConexion's message.
                Registrar_Bitacora_Ingresos(pModulo_Id, False)
                Return False
            End If
            Registrar_Bitacora_Ingresos(pModulo_Id, False)
            Return False
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


End Class
