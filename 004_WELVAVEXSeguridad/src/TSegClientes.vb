' Reads and writes licensing clients in the Lic_Cliente table through the TManagerTable base, with
' one TRegLicCliente record (_Cols, exposed as Col) serving as both the input and the output of
' every operation. Callers fill Col, then call Insert, Modify, Remove, ListKey or List. Lookups
' either load the first row back into Col through Record_Load or leave the result table in the
' base's _Data. Every public method reports failure through a False return and _MsgError instead
' of throwing. VerificarClienteTieneLicencia runs three link-table checks inside one transaction.
' Insert stores the password through a private chain of helpers that encrypts it and maps the
' bytes to text.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports System.Text
Imports System.Security.Cryptography
Imports System.IO

Imports WELVAVEX.MENSAJES

Namespace WELVAVEX.Seguridad
Public Class TSegClientes
    Inherits TManagerTable

#Region "Costructor"
    ''' <summary>
    ''' Starts with an empty TRegLicCliente, so Col is never Nothing unless a caller assigns Nothing
    ''' through the setter.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegLicCliente()
    End Sub
#End Region

#Region "Propiedades"

    ''' <summary>
    ''' Shared state for every method: filter values (id, login, password) are read from it, and
    ''' ListKey and ObtenerCliente_x_Usuario_Password overwrite it with the row they find.
    ''' </summary>
    Private _Cols As TRegLicCliente
    Public Property Col() As TRegLicCliente
        Set(ByVal value As TRegLicCliente)
            _Cols = value
        End Set
        Get
            Return _Cols
        End Get
    End Property

#End Region

#Region "Metodos"
    Private Const Valor_Llave As String = "12345678"
    Private Const Valor_Vector As String = "1234567890123456"

    ''' <summary>
    ''' The duplicate-login check runs before a new id is assigned, so it excludes whatever
    ''' Cliente_Id Col holds at call time. The id then comes from GetNext_Identity. If that call
    ''' throws, the Catch turns it into a False return with the message in _MsgError.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            If ExisteLogin() Then
                _MsgError = "El login es invalido, indique un nuevo login."
                Return False
            End If
            Dim slq As New TInsert(_Transaccion.Conexion)
            _Cols._Cliente_id = CInt(GetNext_Identity())
            With slq
                .Table = "Lic_Cliente"
                .Into("Cliente_Id", New TValue(_Cols._Cliente_id))
                .Into("Cliente_Nombre", New TValue(_Cols._Cliente_nombre))
                .Into("Cliente_Descripcion", New TValue(_Cols._Cliente_descripcion))
                .Into("Cliente_Login", New TValue(_Cols._Cliente_login))
                ' Only this column goes through Encriptar. Every other value is written as Col
                ' holds it, and the last-update stamp is the current local time.
                .Into("Cliente_Password", New TValue(Encriptar(_Cols._Cliente_password)))
                .Into("Cliente_Correo", New TValue(_Cols._Cliente_correo))
                .Into("Tipo_Activacion", New TValue(_Cols._Cliente_tipo_act))
                .Into("Cliente_Fecha_Activacion", New TValue(_Cols._Cliente_fecha_act))
                .Into("Cliente_Fecha_Ult_Actualizacion", New TValue(Now))
                .Into("Usuario_id_Actualiza", New TValue(_Cols._Cliente_usuario_id_actualiza))
                If .Execute Then
                    Return True
                Else
                    Metodos.Save_Msg(Me, slq.MSG_Error, "Insert")
                    _MsgError = slq.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the row whose Cliente_Id equals Col's id. Login and password are not in the SET
    ''' list, so this method never changes them.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim sql As New TUpdate(_Transaccion.Conexion)
            With sql
                .Table = "Lic_Cliente"
                .SetValue("Cliente_Nombre", New TValue(_Cols._Cliente_nombre))
                .SetValue("Cliente_Descripcion", New TValue(_Cols._Cliente_descripcion))
                .SetValue("Cliente_Correo", New TValue(_Cols._Cliente_correo))
                .SetValue("Tipo_Activacion", New TValue(_Cols._Cliente_tipo_act))
                .SetValue("Cliente_Fecha_Activacion", New TValue(_Cols._Cliente_fecha_act))
                .SetValue("Cliente_Fecha_Ult_Actualizacion", New TValue(Now))
                .SetValue("Usuario_id_Actualiza", New TValue(_Cols._Cliente_usuario_id_actualiza))
                .Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols._Cliente_id))
                If .Execute Then
                    Return True
                Else
                    Metodos.Save_Msg(Me, sql.MSG_Error, "Modify")
                    _MsgError = sql.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A failed Execute is turned into an exception so it goes through the same
    ''' log-and-return-False path as any other error.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim sql As New TDelete(_Transaccion.Conexion)
            With sql
                .Table = "Lic_Cliente"
                .Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols._Cliente_id))
                If .Execute = False Then
                    Throw New Exception(sql.MSG_Error)
                End If
            End With
            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one client by Col's id. Clear runs before the new table is added, because Record_Load
    ''' always reads Tables(0).Rows(0).
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim sql As New TQuery(_Transaccion.Conexion)
            With sql
                .Selected(New TField("A", "Cliente_Id"))
                .Selected(New TField("A", "Cliente_Nombre"))
                .Selected(New TField("A", "Cliente_Descripcion"))
                .Selected(New TField("A", "Cliente_Login"))
                .Selected(New TField("A", "Cliente_Password"))
                .Selected(New TField("A", "Cliente_Correo"))
                .Selected(New TField("A", "Tipo_Activacion"))
                .Selected(New TField("A", "Cliente_Fecha_Activacion"))
                .From(New TFrom("Lic_Cliente", "A", True))
                .Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols._Cliente_id))
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        ' On no match, Col is reset, so callers must not rely on the id they set
                        ' still being there.
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Metodos.Save_Msg(Me, sql.MSG_Error, "ListKey")
                    _MsgError = sql.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Data with matching clients ordered by name, and leaves Col reset rather than loaded.
    ''' The result columns are aliased (Nombre, Login, Tipo_Act...), which do not match the names
    ''' Record_Load reads.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim sql As New TQuery(_Transaccion.Conexion)
            With sql
                .Selected(New TField("A", "Cliente_Id", "Cliente_Id"))
                .Selected(New TField("A", "Cliente_Nombre", "Nombre"))
                .Selected(New TField("A", "Cliente_Descripcion", "Descripcion"))
                .Selected(New TField("A", "Cliente_Login", "Login"))
                .Selected(New TField("A", "Cliente_Password", "Password"))
                .Selected(New TField("A", "Cliente_Correo", "Correo"))
                .Selected(New TField("A", "Tipo_Activacion", "Tipo_Act"))
                .Selected(New TField("A", "Cliente_Fecha_Activacion", "Fecha_Act"))
                .From(New TFrom("Lic_Cliente", "A", True))
                ' This Cliente_Id > 0 condition is always applied. The filter chosen by
                ' Param.TipoFiltro is added on top of it, and any other TipoFiltro value leaves
                ' only this condition.
                .Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Mayor, New TValue(0))
                If Param.TipoFiltro = TParam.Codigo Then
                    .Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                ElseIf Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("A", "Cliente_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If
                .OrdenBy(New TField("A", "Cliente_Nombre"), TipoOrden.Ascendente)
                If .Open Then
                    ' Zero rows still returns True. Callers tell an empty result apart through
                    ' _Eof.
                    _Eof = .RowCount <= 0
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Metodos.Save_Msg(Me, sql.MSG_Error, "List")
                    _MsgError = sql.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the three checks in order inside one transaction and commits only when all of them
    ''' return True. The first False re-raises the MSG_Error value so the Catch rolls back and keeps
    ''' that text in _MsgError. Each check catches its own exceptions, so a database error also
    ''' surfaces here as a False from that check.
    ''' </summary>
    Public Function VerificarClienteTieneLicencia() As Boolean
        Try
            _Transaccion.BeginTransaction()
            If VerificarCliente_x_Sistema() = False Then
                Throw New Exception(MSG_Error)
            End If
            If VerificarCliente_x_Grupo() = False Then
                Throw New Exception(MSG_Error)
            End If
            If VerificarCliente_x_Modulo() = False Then
                Throw New Exception(MSG_Error)
            End If
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when Lic_Cliente_x_Sistema has no row for Col's id. A found row, a failed
    ''' query and an exception all return False. A found row also resets Col, so later checks in the
    ''' same call see the reset id.
    ''' </summary>
    Public Function VerificarCliente_x_Sistema() As Boolean
        Try
            Dim sql As New TQuery(_Transaccion.Conexion)
            With sql
                .Selected(New TField("A", "Cliente_Id"))
                .From(New TFrom("Lic_Cliente_x_Sistema", "A", True))
                .Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols._Cliente_id))
                If .Open Then
                    If .RowCount < 1 Then
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "Si hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Metodos.Save_Msg(Me, sql.MSG_Error, "VerificarClientexSistema")
                    _MsgError = sql.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same rule against Lic_Cliente_x_Grupo: True only when the client id has no row there. It
    ''' logs failures under the same tag as the Sistema check.
    ''' </summary>
    Public Function VerificarCliente_x_Grupo() As Boolean
        Try
            Dim sql As New TQuery(_Transaccion.Conexion)
            With sql
                .Selected(New TField("A", "Cliente_Id"))
                .From(New TFrom("Lic_Cliente_x_Grupo", "A", True))
                .Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols._Cliente_id))
                If .Open Then
                    If .RowCount < 1 Then
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "Si hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Metodos.Save_Msg(Me, sql.MSG_Error, "VerificarClientexSistema")
                    _MsgError = sql.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same rule against Lic_Cliente_x_Modulo: True only when no row references Col's id, and a
    ''' found row resets Col.
    ''' </summary>
    Public Function VerificarCliente_x_Modulo() As Boolean
        Try
            Dim sql As New TQuery(_Transaccion.Conexion)
            With sql
                .Selected(New TField("A", "Cliente_Id"))
                .From(New TFrom("Lic_Cliente_x_Modulo", "A", True))
                .Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols._Cliente_id))
                If .Open Then
                    If .RowCount < 1 Then
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "Si hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Metodos.Save_Msg(Me, sql.MSG_Error, "VerificarClientexSistema")
                    _MsgError = sql.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks a client up by login and password, both compared with Col's values exactly as they are
    ''' held, then loads the first match into Col like ListKey does.
    ''' </summary>
    Public Function ObtenerCliente_x_Usuario_Password() As Boolean
        Try
            Dim sql As New TQuery(_Transaccion.Conexion)
            With sql
                .Selected(New TField("A", "Cliente_Id"))
                .Selected(New TField("A", "Cliente_Nombre"))
                .Selected(New TField("A", "Cliente_Descripcion"))
                .Selected(New TField("A", "Cliente_Login"))
                .Selected(New TField("A", "Cliente_Password"))
                .Selected(New TField("A", "Cliente_Correo"))
                .Selected(New TField("A", "Tipo_Activacion"))
                .Selected(New TField("A", "Cliente_Fecha_Activacion"))
                .From(New TFrom("Lic_Cliente", "A", True))
                .Where(New TField("A", "Cliente_Login"), OperadoresFiltros.Igual, New TValue(_Cols._Cliente_login))
                .Where(New TField("A", "Cliente_Password"), OperadoresFiltros.Igual, New TValue(_Cols._Cliente_password))
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Metodos.Save_Msg(Me, sql.MSG_Error, "ObtenerCliente_x_Usuario_Password")
                    _MsgError = sql.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the first table into Col. CStr and CDate throw InvalidCastException
    ''' on a DBNull column, and callers' Catch blocks turn that into a False return.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols._Cliente_id = CInt(.Item("Cliente_Id"))
            _Cols._Cliente_nombre = CStr(.Item("Cliente_Nombre"))
            _Cols._Cliente_descripcion = CStr(.Item("Cliente_Descripcion"))
            _Cols._Cliente_login = CStr(.Item("Cliente_Login"))
            _Cols._Cliente_password = CStr(.Item("Cliente_Password"))
            _Cols._Cliente_correo = CStr(.Item("Cliente_Correo"))
            _Cols._Cliente_tipo_act = CInt(.Item("Tipo_Activacion"))
            _Cols._Cliente_fecha_act = CDate(.Item("Cliente_Fecha_Activacion"))
        End With
    End Sub

    ''' <summary>
    ''' The next id is MAX(Cliente_Id) + 1, for example 41 gives 42. An empty table gives DBNull, so
    ''' the first id is 1. A failed query throws, unlike the other methods, so callers must catch.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim sql As New TQuery(_Transaccion.Conexion)
        With sql
            .Selected(New TMax(New TField("A", "Cliente_Id"), "Maximo"))
            .From(New TFrom("Lic_Cliente", "A", True))
            If .Open Then
                If IsDBNull(.Data.Rows(0)("Maximo")) Then Return 1
                Return CLng(.Data.Rows(0)("Maximo") + 1)
            Else
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function

    ''' <summary>
    ''' True when another client (a different Cliente_Id) already uses Col's login. A failed query
    ''' or an exception returns False, which Insert treats as "login free".
    ''' </summary>
    Private Function ExisteLogin() As Boolean
        Try
            Dim sql As New TQuery(_Transaccion.Conexion)
            With sql
                .Selected(New TField("Cliente_Id"))
                .From(New TFrom("Lic_Cliente", True))
                .Where(New TField("Cliente_Login"), OperadoresFiltros.Igual, New TValue(_Cols._Cliente_login))
                .Where(New TField("Cliente_Id"), OperadoresFiltros.Diferente, New TValue(_Cols._Cliente_id))
                If .Open Then
                    Return .RowCount > 0
                Else
                    Return False
                End If
            End With
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The returned string has one character per byte of the encrypted output.
    ''' </summary>
    Private Function Encriptar(ByVal Datos As String) As String
        Return ByteArrayToString(EncriptarString(Datos))
    End Function

    ''' <summary>
    ''' Maps each byte to the character with the same code (0–255), except byte 39, the apostrophe,
    ''' which becomes byte 40, '('. Bytes 39 and 40 therefore both yield '('. An empty array gives
    ''' an empty string.
    ''' </summary>
    Private Function ByteArrayToString(ByVal source As Byte()) As String
        Dim sc As String = String.Empty
        For Each b As Byte In source
            If ChrW(b) = "'" Then sc += ChrW(b + 1) Else sc += ChrW(b)
        Next
        Return sc
    End Function

    ''' <summary>
    ''' Key and IV are the ASCII bytes of the two constants. The data is encrypted with the
    ''' framework's default symmetric algorithm, and FlushFinalBlock writes the final padded block
    ''' before the stream is read. The ciphertext then goes through ByteArrayToString and back
    ''' through StringToByteArray, so the returned bytes are the ciphertext with every 39 replaced
    ''' by 40. For that reason the second ByteArrayToString pass in Encriptar changes nothing.
    ''' </summary>
    Private Function EncriptarString(ByVal Datos As String) As Byte()
        Dim Resultado As String = String.Empty
        Dim algoritmo As SymmetricAlgorithm = SymmetricAlgorithm.Create()
        Dim Buffer As Byte()
        Dim Key As Byte()
        Dim IV As Byte()
        Dim ms As New MemoryStream()
        Key = Encoding.ASCII.GetBytes(Valor_Llave)
        IV = Encoding.ASCII.GetBytes(Valor_Vector)
        Dim ScyStream As New CryptoStream(ms, algoritmo.CreateEncryptor(Key, IV), CryptoStreamMode.Write)
        ' The count is Datos.Length, which matches the array length because StringToByteArray
        ' produces exactly one byte per character.
        ScyStream.Write(StringToByteArray(Datos), 0, Datos.Length)
        ScyStream.FlushFinalBlock()
        ScyStream.Flush()
        ScyStream.Close()
        Resultado = MemoryStreamToString(ms)
        ms.Close()
        Buffer = StringToByteArray(Resultado)
        Return Buffer
    End Function

    ''' <summary>
    ''' Each character must have a code of 255 or less, or CByte throws OverflowException. The Int16
    ''' index limits the input to 32,767 characters before it overflows.
    ''' </summary>
    Private Function StringToByteArray(ByVal s As String) As Byte()
        Dim ba(s.Length - 1) As Byte
        Dim i As Int16
        For Each c As Char In s.ToCharArray()
            ba(i) = CByte(AscW(c))
            i += 1
        Next
        Return ba
    End Function

    ''' <summary>
    ''' Uses ToArray, which returns the whole buffer no matter where the stream is positioned, and
    ''' applies the same apostrophe substitution.
    ''' </summary>
    Private Function MemoryStreamToString(ByVal source As MemoryStream) As String
        Dim Cadena As String = String.Empty
        Cadena = ByteArrayToString(source.ToArray)
        Return Cadena
    End Function
#End Region

End Class
End Namespace
