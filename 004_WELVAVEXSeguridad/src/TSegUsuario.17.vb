' Two-factor sign-in and approval codes for TSegUsuario, working on the shared _Transaccion
' connection and the user record _Cols. LDCODE_Login checks the account, the optional PIN and the
' single registered device before opening a connection, and Doble_Factor_Limpiar_Dispositivo frees
' that device. A code is written to Seg_Codigo_Doble_Factor by LDCODE_Genera_Codigo_Doble_Factor
' and consumed by LDCODE_Validar_Codigo_Doble_Factor; both use Codigo_DF_Vigente to find an
' unused, unexpired row. Doble_Factor_Validar_Codigo_Switch_Autonomo_Tradicional then looks for
' the row that validation marked used. The generation and validation methods have no Try, so a
' failed query throws to their caller; the other methods report through _Cols.Mensaje, _MsgError
' or the result records.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports System.Security.Cryptography

Namespace WELVAVEX.Seguridad
''' <summary>
''' LDCODE: the two-factor app. The user signs in with the password or with a PIN (stored with
''' EncriptarAES in Seg_Usuario.Usuario_PIN_DF) from one registered device; the app asks for a
''' numeric code (Seg_Codigo_Doble_Factor) that is valid for Tiempo_Valido_Codigo_DF seconds and is
''' used once to approve an option of another user.
''' </summary>
Partial Public Class TSegUsuario
    Inherits TManagerTable

    ''' <summary>
    ''' Lifetime of a code in seconds. It is added to the generation time to give DF_Fecha_Expira
    ''' and is returned as Tiempo_Valido, so a code made at 10:00:00 stops matching
    ''' Codigo_DF_Vigente after 10:01:00.
    ''' </summary>
    Private Const Tiempo_Valido_Codigo_DF As Short = 60

    ''' <summary>
    ''' Holds the result of the last generation. Initialize refills it at the start of each call, so
    ''' it never carries values from an earlier code.
    ''' </summary>
    Public Property RegCodigoDobleFactor As New TRegCodigoDobleFactor
    ''' <summary>
    ''' Holds the result of the last validation and is reset the same way before any check runs.
    ''' </summary>
    Public Property RegValidarCDF As New TRegValidacionDobleFactor

    ''' <summary>
    ''' With pEsPIN the PIN replaces the password; the account checks of BuscarUsuario still apply.
    ''' A device given is registered on the user; another device already registered refuses the
    ''' login until Doble_Factor_Limpiar_Dispositivo. True only when a token was issued.
    ''' </summary>
    Public Function LDCODE_Login(ByVal pEsPIN As Boolean, ByVal pPIN As String, Optional ByVal pDispositivo As String = "", Optional ByVal pDispositivo_Nombre As String = "", Optional ByVal pDispositivo_OS As String = "") As Boolean
        Try
            ' Any TipoValidacion other than Password (0) skips the password check in the lookup
            ' below, which lets the PIN compared further down stand in for it. The value stays set
            ' on _Cols after the call.
            If pEsPIN Then _Cols.TipoValidacion = 1
            ' A user who is found but given a Mensaje by the account checks still ends the login
            ' here, and the message stays in _Cols.Mensaje.
            If Not BuscarUsuario(True, True) OrElse _Cols.Mensaje <> "" Then Return False

            Dim Qry As New TQuery(_Transaccion.Conexion)
            With Qry
                .Selected(New TField("A", "Usuario_PIN_DF"))
                .Selected(New TField("A", "Usuario_DF_Dispositivo"))
                .From(New TFrom("Seg_Usuario", "A", True))
                .Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
                If Not .Open() Then Throw New Exception(.MSG_Error)
            End With
            ' Row 0 is read without a count check. If the query returns no row, the index error
            ' lands in the Catch and the login returns False.
            Dim PIN As String = Qry.Data.Rows(0)("Usuario_PIN_DF").ToString
            Dim Dispositivo As String = Qry.Data.Rows(0)("Usuario_DF_Dispositivo").ToString
            ' Set before the PIN check, so the caller learns whether a PIN exists even when this
            ' login is refused.
            _Cols.Tiene_PinDF = (PIN <> "")

            ' The entered PIN is encrypted and compared as text with the stored value, so a match
            ' needs EncriptarAES to give the same text it gave when LDCODE_Actualizar_PIN stored
            ' it. A user with no stored PIN cannot pass by PIN.
            If pEsPIN AndAlso (PIN = "" OrElse PIN <> EncriptarAES(pPIN)) Then
                _Cols.Mensaje = "PIN Incorrecto."
                Return False
            End If

            ' With no device given, the device is neither checked nor recorded.
            If pDispositivo <> "" Then
                ' The same device signing in again passes and refreshes its name, OS and
                ' authentication time. When no device is stored, the one given is recorded.
                If Dispositivo <> "" And Dispositivo <> pDispositivo Then
                    _Cols.Mensaje = "El usuario tiene otro dispositivo registrado."
                    Return False
                End If
                Dim Update As New TUpdate(_Transaccion.Conexion)
                Update.Table = "Seg_Usuario"
                Update.SetValue("Usuario_DF_Dispositivo", New TValue(pDispositivo))
                Update.SetValue("Usuario_DF_Dispositivo_Nombre", New TValue(pDispositivo_Nombre))
                Update.SetValue("Usuario_DF_Dispositivo_OS", New TValue(pDispositivo_OS))
                Update.SetValue("Usuario_DF_Fecha_Autentica", New TValue(Now))
                Update.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
                If Not Update.Execute Then Throw New Exception(Update.MSG_Error)
                _Cols.DF_Dispositivo = pDispositivo
                _Cols.DF_Dispositivo_Nombre = pDispositivo_Nombre
                _Cols.DF_Dispositivo_OS = pDispositivo_OS
                _Cols.DF_Fecha_Autentica = Now
            End If

            ' The device update is already executed, so it stands even when InsertarConexion
            ' returns False.
            Return InsertarConexion()
        Catch ex As Exception
            ' Exceptions are logged with the method name and kept in _MsgError, while the refusals
            ' above use only _Cols.Mensaje.
            Save_Msg(Me, ex.Message, "LDCODE_Login")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>Stores the PIN of the user _Cols.Login, encrypted as the passwords are.</summary>
    Public Function LDCODE_Actualizar_PIN(ByVal pPIN As String) As Boolean
        Try
            ' Text of only spaces is refused, but the untrimmed text is what gets encrypted and
            ' stored.
            If Trim(pPIN) = "" Then Throw New Exception("El PIN no puede estar vacío.")
            Dim Update As New TUpdate(_Transaccion.Conexion)
            Update.Table = "Seg_Usuario"
            Update.SetValue("Usuario_PIN_DF", New TValue(EncriptarAES(pPIN)))
            ' Unlike the other methods here, this matches the user by _Cols.Login rather than by
            ' Usuario_Id.
            Update.Where(New TField("Usuario_Login"), OperadoresFiltros.Igual, New TValue(_Cols.Login))
            If Not Update.Execute Then Throw New Exception(Update.MSG_Error)
            If Update.RowAfected = 0 Then Throw New Exception("Usuario NO Existe")
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Issues a new code for the user pLogin into RegCodigoDobleFactor (Respuesta_Id 1; 0 when
    ''' refused). DF_Id is the code itself, unique among the codes still valid.
    ''' </summary>
    Public Function LDCODE_Genera_Codigo_Doble_Factor(ByVal pLogin As String) As Boolean
        ' Cleared first so that a refusal or an exception leaves nothing from an earlier code in
        ' the record.
        RegCodigoDobleFactor.Initialize()
        Dim Qry As New TQuery(_Transaccion.Conexion)
        With Qry
            .Selected(New TField("A", "Usuario_Id"))
            .From(New TFrom("Seg_Usuario", "A", True))
            .Where(New TField("Usuario_Login"), OperadoresFiltros.Igual, New TValue(pLogin))
            ' A disabled account is answered the same as a missing one.
            .Where(New TField("Usuario_Cuenta_Deshabilitada"), OperadoresFiltros.Igual, New TValue(0))
            If Not .Open() Then Throw New Exception(.MSG_Error)
        End With
        If Qry.Data.Rows.Count = 0 Then
            RegCodigoDobleFactor.Respuesta_Descripcion = "Usuario NO Existe"
            Return False
        End If

        Dim Codigo As Integer
        ' Four random bytes, read below as an unsigned 32-bit number.
        Dim Bytes(3) As Byte
        Using Rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            Do
                Rng.GetBytes(Bytes)
                ' Maps the number into 100000..999999, so the code always has six digits: 1000000
                ' Mod 900000 is 100000, and adding 100000 gives 200000. The loop draws again while
                ' an unused, unexpired code has that value, so the number of an expired or used
                ' code can be issued again.
                Codigo = CInt(BitConverter.ToUInt32(Bytes, 0) Mod 900000UI) + 100000
            Loop While Codigo_DF_Vigente(Codigo) IsNot Nothing
        End Using

        Dim Insert As New TInsert(_Transaccion.Conexion)
        Insert.Table = "Seg_Codigo_Doble_Factor"
        Insert.Into("DF_Id", New TValue(Codigo))
        Insert.Into("Usuario_Id", New TValue(CInt(Qry.Data.Rows(0)("Usuario_Id"))))
        Insert.Into("DF_Fecha_Genera", New TValue(Now))
        Insert.Into("DF_Fecha_Expira", New TValue(Now.AddSeconds(Tiempo_Valido_Codigo_DF)))
        ' Marks the code as unused. Validation sets this to 1, and after that the row no longer
        ' matches Codigo_DF_Vigente.
        Insert.Into("DF_Usado", New TValue(0))
        If Not Insert.Execute Then Throw New Exception(Insert.MSG_Error)

        With RegCodigoDobleFactor
            .DF_Id = Codigo.ToString
            .Respuesta_Id = 1
            .Respuesta_Descripcion = "Código generado"
            .Tiempo_Valido = Tiempo_Valido_Codigo_DF
        End With
        Return True
    End Function

    ''' <summary>
    ''' Uses a valid code once: its owner approves option pOpcion_Id of menu pMenu_Id in module
    ''' pModulo_Id for user pUsuario_Id, when the owner holds that option. The outcome goes to
    ''' RegValidarCDF (Respuesta_Id 1 approved, 0 refused).
    ''' </summary>
    Public Function LDCODE_Validar_Codigo_Doble_Factor(ByVal pCodigoDF As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pUsuario_Id As Integer, ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pOpcion_Id As Integer, ByVal pTipo_Aprobacion_Uso As Integer, ByVal pDocumento_Id As String) As Boolean
        RegValidarCDF.Initialize()
        RegValidarCDF.Aprobacion_Uso = False
        RegValidarCDF.Tipo_Aprobacion_Uso = pTipo_Aprobacion_Uso

        Dim Codigo As Integer
        Dim Fila As DataRow = Nothing
        ' Text that is not an Integer leaves Fila as Nothing, so a malformed code gets the same
        ' answer as an expired one.
        If Integer.TryParse(pCodigoDF, Codigo) Then Fila = Codigo_DF_Vigente(Codigo)
        If Fila Is Nothing Then
            RegValidarCDF.Respuesta_Descripcion = "El código no es válido o ha expirado."
            Return False
        End If
        ' The approver is the owner of the code. The pUsuario_Id passed in is only recorded as the
        ' requester.
        Dim Usuario_Aprueba As Integer = CInt(Fila("Usuario_Id"))

        ' The permission is checked on the approver's own grants for the exact module, menu and
        ' option.
        Dim Qry As New TQuery(_Transaccion.Conexion)
        With Qry
            .Selected(New TField("A", "Opcion_Id"))
            .From(New TFrom("Seg_Menu_Opciones_x_Usuario", "A", True))
            .Where(New TField("Modulo_Id"), OperadoresFiltros.Igual, New TValue(pModulo_Id))
            .Where(New TField("Menu_Id"), OperadoresFiltros.Igual, New TValue(pMenu_Id))
            .Where(New TField("Opcion_Id"), OperadoresFiltros.Igual, New TValue(pOpcion_Id))
            .Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(Usuario_Aprueba))
            If Not .Open() Then Throw New Exception(.MSG_Error)
        End With
        If Qry.Data.Rows.Count = 0 Then
            RegValidarCDF.Respuesta_Descripcion = "El usuario del código no tiene permiso para esta opción."
            Return False
        End If

        ' Consumes the code and records where it was used and for what. The switch check below
        ' finds the row later through Emp_Id, Suc_Id and Usuario_Id_Solicita.
        Dim Update As New TUpdate(_Transaccion.Conexion)
        Update.Table = "Seg_Codigo_Doble_Factor"
        Update.SetValue("DF_Usado", New TValue(1))
        Update.SetValue("DF_Fecha_Uso", New TValue(Now))
        Update.SetValue("Emp_Id", New TValue(pEmp_Id))
        Update.SetValue("Suc_Id", New TValue(pSuc_Id))
        Update.SetValue("Usuario_Id_Solicita", New TValue(pUsuario_Id))
        Update.SetValue("Modulo_Id", New TValue(pModulo_Id))
        Update.SetValue("Menu_Id", New TValue(pMenu_Id))
        Update.SetValue("Opcion_Id", New TValue(pOpcion_Id))
        Update.SetValue("Tipo_Aprobacion_Uso", New TValue(pTipo_Aprobacion_Uso))
        Update.SetValue("Documento_Id", New TValue(pDocumento_Id))
        Update.Where(New TField("DF_Id"), OperadoresFiltros.Igual, New TValue(Codigo))
        ' Only a row that is still unused is marked, so a code already consumed is not
        ' overwritten.
        Update.Where(New TField("DF_Usado"), OperadoresFiltros.Igual, New TValue(0))
        If Not Update.Execute Then Throw New Exception(Update.MSG_Error)

        With RegValidarCDF
            .Respuesta_Id = 1
            .Respuesta_Descripcion = "Código válido"
            .Usuario_Id_Aprueba = Usuario_Aprueba
            .Aprobacion_Uso = True
        End With
        Return True
    End Function

    ''' <summary>The unused, unexpired code row, or Nothing.</summary>
    Private Function Codigo_DF_Vigente(ByVal pCodigo As Integer) As DataRow
        Dim Qry As New TQuery(_Transaccion.Conexion)
        With Qry
            .Selected(New TField("A", "Usuario_Id"))
            .From(New TFrom("Seg_Codigo_Doble_Factor", "A", True))
            .Where(New TField("DF_Id"), OperadoresFiltros.Igual, New TValue(pCodigo))
            .Where(New TField("DF_Usado"), OperadoresFiltros.Igual, New TValue(0))
            ' MayorOIgual keeps a code whose expiry equals the current time.
            .Where(New TField("DF_Fecha_Expira"), OperadoresFiltros.MayorOIgual, New TValue(Now))
            If Not .Open() Then Throw New Exception(.MSG_Error)
        End With
        If Qry.Data.Rows.Count = 0 Then Return Nothing
        ' Only the first matching row is returned. Generation draws again rather than issue a
        ' value that is already valid.
        Return Qry.Data.Rows(0)
    End Function

    ''' <summary>Frees the registered device of _Cols.Usuario_Id so another one can sign in.</summary>
    Public Function Doble_Factor_Limpiar_Dispositivo() As Boolean
        Dim Update As New TUpdate(_Transaccion.Conexion)
        Update.Table = "Seg_Usuario"
        ' Blanks the device fields, which LDCODE_Login reads as no device registered.
        ' Usuario_DF_Fecha_Autentica is left as it is.
        Update.SetValue("Usuario_DF_Dispositivo", New TValue(""))
        Update.SetValue("Usuario_DF_Dispositivo_Nombre", New TValue(""))
        Update.SetValue("Usuario_DF_Dispositivo_OS", New TValue(""))
        Update.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
        If Update.Execute Then Return True
        _MsgError = Update.MSG_Error
        Return False
    End Function

    ''' <summary>
    ''' A register switches between autonomous and traditional mode only with code pDF_Id already
    ''' validated for this cashier at this branch.
    ''' </summary>
    Public Function Doble_Factor_Validar_Codigo_Switch_Autonomo_Tradicional(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pUsuario_Cajero As Integer, ByVal pDF_Id As Integer) As Boolean
        Dim Qry As New TQuery(_Transaccion.Conexion)
        With Qry
            .Selected(New TField("A", "DF_Id"))
            .From(New TFrom("Seg_Codigo_Doble_Factor", "A", True))
            .Where(New TField("DF_Id"), OperadoresFiltros.Igual, New TValue(pDF_Id))
            ' Matches only a used code, with no expiry or option filter. The check therefore
            ' depends only on the code having been validated for this company, branch and cashier.
            .Where(New TField("DF_Usado"), OperadoresFiltros.Igual, New TValue(1))
            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            .Where(New TField("Usuario_Id_Solicita"), OperadoresFiltros.Igual, New TValue(pUsuario_Cajero))
            If Not .Open() Then
                _MsgError = .MSG_Error
                Return False
            End If
        End With
        If Qry.Data.Rows.Count = 0 Then
            _MsgError = "El código de doble factor no ha sido validado para este cajero."
            Return False
        End If
        Return True
    End Function

    ''' <summary>Signs in the owner of a valid token pLlave; Llave keeps that token.</summary>
    Public Function Login_Token(ByVal pModulo_Id As Integer, ByVal pLlave As String) As Boolean
        Try
            ' The key must pass ValidarLlave before its owner is looked up.
            If Not ValidarLlave(pLlave) Then Return False
            Dim Qry As New TQuery(_Transaccion.Conexion)
            With Qry
                .Selected(New TField("U", "Usuario_Login"))
                .From(New TFrom("Seg_Conexiones", "C", True))
                .From(New TFrom("Seg_Usuario", "U", True))
                .Where(New TField("U", "Usuario_Id"), OperadoresFiltros.Igual, New TField("C", "Usuario_ID"))
                ' Only the text before the first "/" is matched against Token: for "abc/xyz" the
                ' lookup uses "abc", while Llave later keeps the whole "abc/xyz".
                .Where(New TField("C", "Token"), OperadoresFiltros.Igual, New TValue(pLlave.Split("/")(0)))
                If Not .Open() Then Throw New Exception(.MSG_Error)
            End With
            If Qry.Data.Rows.Count = 0 Then Return False
            Dim Usuario_Login As String = Qry.Data.Rows(0)("Usuario_Login").ToString
            ' Login is set before BuscarUsuarioTokenTemporal and again after it, so _Cols ends
            ' with the token owner's login whatever that call leaves there.
            _Cols.Login = Usuario_Login
            If Not BuscarUsuarioTokenTemporal() Then Return False
            _Cols.Login = Usuario_Login
            _Cols.Llave = pLlave
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Login_Token")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>The token as the app carries it: the AES pair of TManagerTable.</summary>
    Public Function EncriptarLD_Token(ByVal pLlave As String) As String
        ' MyBase sends the call to TManagerTable's EncriptarAES even if this class overrides or
        ' shadows it.
        Return MyBase.EncriptarAES(pLlave)
    End Function

    ''' <summary>Reverses EncriptarLD_Token; text that is not such a token gives "".</summary>
    Public Function DecryptLD_Token(ByVal pLlave As String) As String
        Try
            Return DesEncriptarStringAES(pLlave)
        Catch ex As Exception
            ' Any decryption exception becomes an empty string with the message in _MsgError, so
            ' callers test for "" rather than catch.
            _MsgError = ex.Message
            Return ""
        End Try
    End Function

End Class
End Namespace
