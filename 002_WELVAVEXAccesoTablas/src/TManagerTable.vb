' Base for table classes. Each instance owns a TTransaction built from the connection passed to
' New, a DataSet in Data, an error message and an Eof flag that derived classes fill. Record_Load
' and the insert, remove, modify and listing members are overridable stubs that do nothing until a
' derived class overrides them. GetNext_Identity(pTabla, pCampo) runs a MAX query on the
' transaction's connection to get the next key. Paired AES helpers turn text into Base64
' ciphertext and back with one fixed derived key.
Imports System.Data
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports System.Security.Cryptography
Imports System.Text
Namespace WELVAVEX.AccesoTablas
Public MustInherit Class TManagerTable

    ''' <summary>
    ''' Starts as "" in New. MSG_Error and MsgError both read this one field, but only MsgError can
    ''' set it from outside.
    ''' </summary>
    Protected _MsgError As String
    Protected _Data As DataSet = New DataSet
    ''' <summary>
    ''' Nothing in this class assigns it, so Eof stays False unless a derived class sets it.
    ''' </summary>
    Protected _Eof As Boolean
    Protected _Transaccion As TTransaction
    'Constantes para AES
    Private Const Valor_Llave_AES As String = "<AES_KEY_PLACEHOLDER>"

    ' Overridable, not MustOverride: the C# tables declare only the members they use, without override.
    Protected Overridable Function GetNext_Identity() As Long
    End Function

    ''' <summary>The largest pCampo in pTabla plus one; 1 when the table is empty. A failed query raises its error.</summary>
    Public Function GetNext_Identity(ByVal pTabla As String, ByVal pCampo As String) As Integer
        ' Selects MAX(A.pCampo) AS Maximo from pTabla aliased A, on the same connection as the
        ' table's transaction.
        Dim Qry As New TQuery(_Transaccion.Conexion)
        Qry.Selected(New TMax(New TField("A", pCampo), "Maximo"))
        Qry.From(New TFrom(pTabla, "A"))
        ' A failed open throws a plain Exception carrying the query's MSG_Error, and no value is
        ' returned.
        If Not Qry.Open() Then Throw New Exception(Qry.MSG_Error)
        ' MAX over an empty table yields one row holding NULL, which arrives as DBNull and falls
        ' through to return 1.
        If Not IsDBNull(Qry.Data.Rows(0).Item("Maximo")) Then
            ' For example, a largest value of 41 returns 42. The sum becomes Integer, so a maximum
            ' at Integer.MaxValue raises OverflowException.
            Return Qry.Data.Rows(0).Item("Maximo") + 1
        End If
        Return 1
    End Function

    ''' <summary>
    ''' Record_Load does nothing here, and Insert through List return False, the Boolean default,
    ''' unless overridden.
    ''' </summary>
    Protected Overridable Sub Record_Load()
    End Sub
    Public Overridable Function Insert() As Boolean
    End Function
    Public Overridable Function Remove() As Boolean
    End Function
    Public Overridable Function Modify() As Boolean
    End Function
    Public Overridable Function ListKey() As Boolean
    End Function
    Public Overridable Function List(Param As ParamFilter) As Boolean
    End Function

    Public Sub New(ByVal pConexion As Acceso_Generico)
        _MsgError = ""
        _Transaccion = New TTransaction(pConexion)
    End Sub
    Public ReadOnly Property MSG_Error() As String
        Get
            Return _MsgError
        End Get
    End Property

    ''' <summary>The same message as MSG_Error, under the name the C# tables read and set.</summary>
    Public Property MsgError() As String
        Get
            Return _MsgError
        End Get
        Set(ByVal value As String)
            _MsgError = value
        End Set
    End Property

    ''' <summary>The transaction the table's queries run on, under the name some tables read.</summary>
    Public ReadOnly Property Transaccion() As TTransaction
        Get
            Return _Transaccion
        End Get
    End Property

    Public ReadOnly Property Eof() As Boolean
        Get
            Return _Eof
        End Get
    End Property

    Public Property Data() As DataSet
        Get
            Return _Data
        End Get

        Set(ByVal value As DataSet)
            _Data = value
        End Set
    End Property

    ''' <summary>
    ''' Drops the tables but keeps the same DataSet instance, so references taken from Data stay
    ''' valid and see it empty.
    ''' </summary>
    Public Overridable Sub Clear()
        _Data.Tables.Clear()
    End Sub

    ''' <summary>
    ''' Instance wrapper over the Friend Shared CifrarAES, so it can be reached from outside this
    ''' assembly.
    ''' </summary>
    Public Function EncriptarAES(ByVal Datos As String) As String
        Return CifrarAES(Datos)
    End Function

    ''' <summary>
    ''' With PKCS7 padding, the RijndaelManaged default, a 5-character input gives 16 cipher bytes
    ''' (24 Base64 characters), and a 16-character input gives 32 bytes (44 characters).
    ''' </summary>
    Friend Shared Function CifrarAES(ByVal Datos As String) As String
        Dim _Reijndael As New RijndaelManaged
        Dim _Hash_MD5 As New MD5CryptoServiceProvider
        Dim _Crypto_Tranformado As ICryptoTransform
        Try
            ' The 16-byte MD5 hash is copied to key bytes 0–15 and then to bytes 15–30, so byte 15
            ' ends up as hash byte 0 and byte 31 keeps its zero default. The 32 bytes select
            ' AES-256, and DescifrarAES must build the identical array or decryption fails.
            Dim key(31) As Byte
            Dim Valor_Hash() As Byte = _Hash_MD5.ComputeHash(Encoding.ASCII.GetBytes(Valor_Llave_AES))
            Array.Copy(Valor_Hash, 0, key, 0, 16)
            Array.Copy(Valor_Hash, 0, key, 15, 16)
            _Reijndael.Key = key
            ' ECB uses no IV, so the same input always gives the same Base64 output.
            _Reijndael.Mode = CipherMode.ECB
            _Crypto_Tranformado = _Reijndael.CreateEncryptor
            ' ASCII turns every character above 127 into '?', so "ñ" comes back from a round trip
            ' as "?".
            Dim buffer As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(Datos)
            Dim Buffer_Encriptado As String = Convert.ToBase64String(_Crypto_Tranformado.TransformFinalBlock(buffer, 0, buffer.Length))

            Return Buffer_Encriptado
        Catch ex As Exception
            Throw
        End Try

    End Function

    Public Function DesEncriptarStringAES(ByVal pValor_Desencriptar As String) As String
        Return DescifrarAES(pValor_Desencriptar)
    End Function

    Friend Shared Function DescifrarAES(ByVal pValor_Desencriptar As String) As String
        Dim _Reijndael As New RijndaelManaged
        Dim _Hash_MD5 As New MD5CryptoServiceProvider
        Dim _Crypto_Tranformado As ICryptoTransform
        Try
            Dim key(31) As Byte
            Dim Valor_Hash() As Byte = _Hash_MD5.ComputeHash(Encoding.ASCII.GetBytes(Valor_Llave_AES))

            Array.Copy(Valor_Hash, 0, key, 0, 16)
            Array.Copy(Valor_Hash, 0, key, 15, 16)
            _Reijndael.Key = key
            _Reijndael.Mode = CipherMode.ECB
            _Crypto_Tranformado = _Reijndael.CreateDecryptor

            ' Input that isn't valid Base64 throws FormatException. Ciphertext from another key
            ' usually fails padding removal with CryptographicException. Both are rethrown
            ' unchanged.
            Dim buffer As Byte() = Convert.FromBase64String(pValor_Desencriptar)
            Dim Buffer_Desencriptado As String = _
            System.Text.ASCIIEncoding.ASCII.GetString(_Crypto_Tranformado.TransformFinalBlock(buffer, 0, buffer.Length))

            Return Buffer_Desencriptado
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
End Namespace
