' Adds users in bulk and keeps the links between users and roles. Insertar_Alta_Masiva_Usuario
' checks the login, takes a new id, and writes the row, storing the password through EncriptarAES.
' A second cipher chain runs Encriptar, EncriptarString, MemoryStreamToString, ByteArrayToString
' and StringToByteArray, moving bytes and strings back and forth one byte per character.
' TSegUsuarioXRol holds one link record in _Cols, exposed as Col. Its Insert and Remove pass that
' record to a stored procedure with an action word, while its list methods query
' Seg_Usuario_X_Rol. Every statement runs on the shared _Transaccion connection.
Option Explicit On
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES.Metodos
Imports System.IO
Imports System.Security.Cryptography

Namespace WELVAVEX.Seguridad

    Partial Public Class TSegUsuario
        Inherits TManagerTable


        ''' <summary>
        ''' Returns False with _MsgError set when the login exists, the insert fails or anything
        ''' throws, so a caller looping over many users can record the message and carry on.
        ''' </summary>
        Private Function Insertar_Alta_Masiva_Usuario() As Boolean

            Try

                Dim _Exis As Boolean = ExisteLogin()
                If _Exis = False Then
                    ' The id is taken only after the login check passes, so a rejected login does
                    ' not consume an identity value.
                    _Cols.Usuario_Id = GetNext_Identity()
                    Dim qUsuario As New TInsert(_Transaccion.Conexion)
                    qUsuario.Table = "Seg_Usuario"
                    qUsuario.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
                    qUsuario.Into("Rol_Id", New TValue(Col.Rol_Id))
                    qUsuario.Into("Usuario_Nombre", New TValue(_Cols.Nombre))
                    qUsuario.Into("Usuario_Login", New TValue(_Cols.Login))
                    ' The password goes through EncriptarAES, and the Usuario_Password_AES value
                    ' of 1 below marks the row as holding that form.
                    qUsuario.Into("Usuario_Password", New TValue(EncriptarAES(_Cols.Password)))  ' nuevo AES
                    qUsuario.Into("Usuario_Fecha_Exp_Pw", New TValue(_Cols.Fecha_Exp_Pw))
                    qUsuario.Into("Usuario_Corporativo", New TValue(_Cols.Corporativo))
                    qUsuario.Into("Usuario_Email", New TValue(_Cols.Email))
                    qUsuario.Into("Usuario_Forzar_Politica_Pw", New TValue(_Cols.Forzar_Politica_Pw))
                    qUsuario.Into("Usuario_Cambiar_Pw_Siguiente_Ingreso", New TValue(_Cols.Cambiar_Pw_Siguiente_Ingreso))
                    qUsuario.Into("Usuario_Puede_Cambiar_Pw", New TValue(_Cols.Puede_Cambiar_Pw))
                    qUsuario.Into("Usuario_Cuenta_Deshabilitada", New TValue(_Cols.Cuenta_Deshabilitada))
                    qUsuario.Into("Usuario_Cuenta_Bloqueada", New TValue(_Cols.Cuenta_Bloqueada))
                    qUsuario.Into("Usuario_Cuenta_Bloqueada_Hasta", New TValue(_Cols.Cuenta_Bloqueada_Hasta))
                    qUsuario.Into("Usuario_Muestra_Costos", New TValue(_Cols.Muestra_Costos))
                    qUsuario.Into("Usuario_Password_AES", New TValue(1))
                    qUsuario.Into("Usuario_Fec_Creacion", New TValue(Now))
                    qUsuario.Into("Usuario_Id_Crea", New TValue(_Cols.Usuario_Id_Crea))
                    If qUsuario.Execute() Then
                        Return True
                    Else
                        _MsgError = qUsuario.MSG_Error
                        Return False
                    End If
                Else
                    _MsgError = "El login ya existe, indique un nuevo login"
                    Return False
                End If

            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Runs the bytes from EncriptarString through ByteArrayToString a second time, after no
        ''' byte 39 is left in them, so the text maps byte for byte onto those bytes.
        ''' </summary>
        Private Function Encriptar(Datos As String) As String
            Return ByteArrayToString(EncriptarString(Datos))
        End Function
        'Modifica los apostrofes del password por un caracter distinto. Si viene con apostrofes en el string no graba el registro, porque lo toma como fin de comando
        Private Function ByteArrayToString(source As Byte()) As String
            Dim retorno As String = String.Empty
            For Each item As Byte In source
                ' Byte 39 is the apostrophe and becomes 40, "(". For example, the bytes 65, 39
                ' give "A(".
                If ChrW(item) = "'" Then
                    retorno &= ChrW(item + 1)   'Cambiar el comillas por otro caracter
                Else
                    retorno &= ChrW(item)
                End If
            Next
            Return retorno
        End Function

        ''' <summary>
        ''' Encrypts with the default SymmetricAlgorithm, using key and IV bytes from the ASCII form
        ''' of Valor_Llave and Valor_Vector. Their lengths must be ones the algorithm accepts, or
        ''' CreateEncryptor throws.
        ''' </summary>
        Private Function EncriptarString(Datos As String) As Byte()
            Dim Retorno As String = String.Empty
            Dim alg As System.Security.Cryptography.SymmetricAlgorithm = SymmetricAlgorithm.Create
            Dim ms As System.IO.MemoryStream = New System.IO.MemoryStream
            Dim key() As Byte
            Dim IV() As Byte
            key = System.Text.Encoding.ASCII.GetBytes(Valor_Llave)
            IV = System.Text.Encoding.ASCII.GetBytes(Valor_Vector)

            Dim cryptoStream As CryptoStream = New System.Security.Cryptography.CryptoStream(ms, alg.CreateEncryptor(key, IV), System.Security.Cryptography.CryptoStreamMode.Write)
            ' StringToByteArray gives exactly one byte per character, so Datos.Length is the right
            ' count. Characters above 255 keep only their low byte.
            cryptoStream.Write(StringToByteArray(Datos), 0, Datos.Length)
            ' FlushFinalBlock writes the padded last block. The stream must be closed before the
            ' memory stream is read, or the output comes up short.
            cryptoStream.FlushFinalBlock()
            cryptoStream.Flush()
            cryptoStream.Close()
            ' Passing the ciphertext through a string applies the apostrophe replacement, so the
            ' returned bytes already have 39 turned into 40.
            Retorno = MemoryStreamToString(ms)
            ms.Close()
            Return StringToByteArray(Retorno)
        End Function

        ''' <summary>
        ''' Exceptions are rethrown unchanged, so the caller sees them. Insertar_Alta_Masiva_Usuario
        ''' catches them into _MsgError.
        ''' </summary>
        Private Function EncriptarAES(ByVal Datos As String) As String

            ' Por razones de seguridad esta llave solo debe ser conocida por los programadores
            ' Nunca se debe escribir tal cual aquí, sino ofuscada para que no pueda ser compilada 
            Dim Rijndael As New System.Security.Cryptography.RijndaelManaged
            Dim MD5 As New System.Security.Cryptography.MD5CryptoServiceProvider
            Dim RetValue As String = ""
            Try
                Dim Key(31) As Byte
                Dim Temp() As Byte
                ' MD5 gives 16 bytes. They are copied into the 32-byte key at offset 0 and again
                ' at offset 15, so the second copy overwrites byte 15 and byte 31 stays zero.
                Temp = MD5.ComputeHash(System.Text.Encoding.ASCII.GetBytes(Valor_Llave_AES))
                Array.Copy(Temp, 0, Key, 0, 16)
                Array.Copy(Temp, 0, Key, 15, 16)
                Rijndael.Key = Key
                ' ECB mode uses no IV, so the same password and key always give the same Base64
                ' text.
                Rijndael.Mode = System.Security.Cryptography.CipherMode.ECB
                Dim Encryptor As System.Security.Cryptography.ICryptoTransform = Rijndael.CreateEncryptor()
                ' The password is read as ASCII, so any character outside ASCII is stored as "?"
                ' before encryption.
                Dim Buffer() As Byte = System.Text.Encoding.ASCII.GetBytes(Datos)
                RetValue = System.Convert.ToBase64String(Encryptor.TransformFinalBlock(Buffer, 0, Buffer.Length))

                Return RetValue
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Keeps only the low 8 bits of each character, which is the inverse of the ChrW mapping in
        ''' ByteArrayToString for values 0 to 255. The index is a Short.
        ''' </summary>
        Private Function StringToByteArray(s As String) As Byte()
            Dim retorno As Byte() = New Byte(s.Length - 1) {}
            Dim i As Short
            For Each c As Char In s.ToCharArray()
                retorno(i) = CByte(AscW(c) And &HFF)
                i += 1S
            Next
            Return retorno
        End Function

        Private Function MemoryStreamToString(ms As System.IO.MemoryStream) As String
            Dim Retorno As String = String.Empty
            Retorno = ByteArrayToString(ms.ToArray())
            Return Retorno
        End Function

    End Class

    ''' <summary>
    ''' Manages rows linking one user to one role. All work goes through the connection of the
    ''' inherited _Transaccion.
    ''' </summary>
    Public Class TSegUsuarioXRol
        Inherits TManagerTable

        Private _Cols As TRegSegUsuarioXRol

        ''' <summary>
        ''' Starts with an empty record, so Col is never Nothing unless a caller assigns Nothing to
        ''' it.
        ''' </summary>
        Public Sub New(pConexion As Acceso_Generico)
            MyBase.New(pConexion)
            _Cols = New TRegSegUsuarioXRol
        End Sub

        Public Property Col As TRegSegUsuarioXRol
            Get
                Return _Cols
            End Get
            Set(value As TRegSegUsuarioXRol)
                _Cols = value
            End Set
        End Property

        ''' <summary>
        ''' Calls the procedure with user, role, three zero parameters and the action "Insertar". A
        ''' failed call is turned into an exception and then caught into _MsgError.
        ''' </summary>
        Public Overrides Function Insert() As Boolean
            Try

                Dim Cmd As New TStoreProcedure(_Transaccion.Conexion)
                Cmd.ResultData = False
                Cmd.SpName = "P_Actualiza_Seg_Menu_Opciones_x_Usuario"
                Cmd.Param(New TValue(Col.Usuario_Id), TTipoParamSP.Input)
                Cmd.Param(New TValue(Col.Rol_Id), TTipoParamSP.Input)
                Cmd.Param(New TValue(0), TTipoParamSP.Input)
                Cmd.Param(New TValue(0), TTipoParamSP.Input)
                Cmd.Param(New TValue(0), TTipoParamSP.Input)
                Cmd.Param(New TValue("Insertar"), TTipoParamSP.Input)
                If Not Cmd.Execute Then
                    Throw New Exception(Cmd.MSG_Error)
                End If
                ' Both branches return True, so success depends only on Execute and never on the
                ' affected-row count.
                If Cmd.RowAfected > 0 Then
                    Return True
                Else
                    Return True
                End If

            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Links are not edited in place: Modify, ListKey and List all report False.
        ''' </summary>
        Public Overrides Function Modify() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Sends the action "BORRARXUSUARIO" to the same procedure that Insert uses. Unlike Insert,
        ''' a failure here rolls back the shared transaction before returning False.
        ''' </summary>
        Public Overrides Function Remove() As Boolean

            Try
                Dim Cmd As New TStoreProcedure(_Transaccion.Conexion)
                Cmd.ResultData = False
                Cmd.SpName = "P_Actualiza_Seg_Menu_Opciones_x_Usuario"
                Cmd.Param(New TValue(Col.Usuario_Id), TTipoParamSP.Input)
                Cmd.Param(New TValue(Col.Rol_Id), TTipoParamSP.Input)
                Cmd.Param(New TValue(0), TTipoParamSP.Input)
                Cmd.Param(New TValue(0), TTipoParamSP.Input)
                Cmd.Param(New TValue(0), TTipoParamSP.Input)
                Cmd.Param(New TValue("BORRARXUSUARIO"), TTipoParamSP.Input)
                If Not Cmd.Execute Then
                    Throw New Exception(Cmd.MSG_Error)
                End If
                If Cmd.RowAfected > 0 Then
                    Return True
                Else
                    Return True
                End If

            Catch ex As Exception
                _MsgError = ex.Message
                _Transaccion.RollBack()
                Return False
            End Try


        End Function

        Public Overrides Function ListKey() As Boolean
            Return False
        End Function

        Public Overrides Function List(Param As ParamFilter) As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Returns an empty list when the user has no roles, and Nothing on a query failure or
        ''' exception, with the error saved through Save_Msg and _MsgError. Callers must tell the
        ''' two apart.
        ''' </summary>
        Public Function ListaXUsuario(Usuario_Id As Integer) As List(Of TRegSegUsuarioXRol)
            Dim Lista As New List(Of TRegSegUsuarioXRol)
            Try
                Dim Cmd As New TQuery(_Transaccion.Conexion)
                Cmd.Selected(New TField("A", "Rol_Id", "Rol_Id"))
                Cmd.Selected(New TField("A", "Usuario_Id", "Usuario_Id"))
                Cmd.From(New TFrom("Seg_Usuario_X_Rol", "A", True))
                Cmd.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(Usuario_Id))
                If Cmd.Open Then
                    For Each R As Data.DataRow In Cmd.Data.Rows
                        Dim reg As New TRegSegUsuarioXRol
                        ' Column lookups on a DataRow ignore case, so "rol_id" matches the
                        ' selected alias Rol_Id.
                        reg.Rol_Id = R("rol_id")
                        reg.Usuario_Id = R("Usuario_Id")
                        Lista.Add(reg)
                    Next
                Else
                    Save_Msg(Me, Cmd.MSG_Error, "List")
                    _MsgError = Cmd.MSG_Error
                    Return Nothing
                End If

            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return Nothing
            End Try
            Return Lista
        End Function

        ''' <summary>
        ''' Works like ListaXUsuario but filters on the role, so it returns every user holding that
        ''' role.
        ''' </summary>
        Public Function ListaXRol(Rol_Id As Integer) As List(Of TRegSegUsuarioXRol)
            Dim Lista As New List(Of TRegSegUsuarioXRol)
            Try
                Dim Cmd As New TQuery(_Transaccion.Conexion)
                Cmd.Selected(New TField("A", "Rol_Id", "Rol_Id"))
                Cmd.Selected(New TField("A", "Usuario_Id", "Usuario_Id"))
                Cmd.From(New TFrom("seg_usuario_X_Rol", "A", True))
                Cmd.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(Rol_Id))
                If Cmd.Open Then
                    For Each R As Data.DataRow In Cmd.Data.Rows
                        Dim reg As New TRegSegUsuarioXRol
                        reg.Rol_Id = R("rol_id")
                        reg.Usuario_Id = R("Usuario_Id")
                        Lista.Add(reg)
                    Next
                Else
                    Save_Msg(Me, Cmd.MSG_Error, "List")
                    _MsgError = Cmd.MSG_Error
                    Return Nothing
                End If

            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return Nothing
            End Try
            Return Lista
        End Function

        ''' <summary>
        ''' Needs _Data to hold at least one row in its first table. Only row 0 is read, and a
        ''' DBNull in any column makes the assignment fail.
        ''' </summary>
        Protected Overrides Sub Record_Load()
            _Cols.Initialize()
            With _Data.Tables(0).Rows(0)
                _Cols.Rol_Id = .Item("Rol_Id")
                _Cols.Usuario_Id = .Item("Usuario_Id")
                _Cols.Fec_Actualizacion = .Item("Fec_Actualizacion")
            End With
        End Sub

        ''' <summary>
        ''' Returns 0 because the link row is identified by its user and role pair, not by a
        ''' generated id.
        ''' </summary>
        Protected Overrides Function GetNext_Identity() As Long
            Return 0
        End Function

        ''' <summary>
        ''' Writes straight into the table, skipping the stored procedure, and stamps the row with
        ''' _Cols.Fec_Actualizacion. It has no Try, so exceptions reach the caller, and only an
        ''' Execute failure is reported through _MsgError.
        ''' </summary>
        Public Function Insertar_Usuario_X_Rol() As Boolean
            Dim qRoles As New TInsert(_Transaccion.Conexion)
            qRoles.Table = "seg_usuario_X_Rol"
            qRoles.Into("Rol_Id", New TValue(_Cols.Rol_Id))
            qRoles.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            qRoles.Into("Fec_Actualizacion", New TValue(_Cols.Fec_Actualizacion))
            If qRoles.Execute() Then
                Return True
            Else
                _MsgError = qRoles.MSG_Error
                Return False
            End If
        End Function

    End Class
End Namespace
