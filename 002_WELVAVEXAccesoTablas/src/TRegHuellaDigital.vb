' Carries one result record: an integer result, a message, login names, an id and two values kept
' both as text and as byte arrays, each exposed through a property that stores it unchanged.
' Mensaje starts as ERROR on construction, but Initialize sets it to empty text along with every
' other string, so a caller that reads Mensaje after Initialize without setting it gets no error
' text.
Namespace WELVAVEX.AccesoTablas
Public Class TRegHuellaDigital

    Private _Resultado As Integer
    Private _Login As String
    Private _Huella As String
    Private _Mensaje As String = "ERROR"
    Private _Huella1 As String
    Private _Huella2 As String
    ''' <summary>
    ''' The byte-array fields are held by reference: the getters return the same array that was set,
    ''' so changing its elements through any holder of that array changes the record too.
    ''' </summary>
    Private _Huella1_Varbinary() As Byte
    Private _Huella2_Varbinary() As Byte
    Private _UsuarioLogin As String
    Private _Id As Integer

    Public Property Resultado() As Integer
        Get
            Return Me._Resultado
        End Get
        Set(ByVal value As Integer)
            Me._Resultado = value
        End Set
    End Property

    Public Property Login() As String
        Get
            Return Me._Login
        End Get
        Set(ByVal value As String)
            Me._Login = value
        End Set
    End Property

    Public Property Huella() As String
        Get
            Return Me._Huella
        End Get
        Set(ByVal value As String)
            Me._Huella = value
        End Set
    End Property

    Public Property Mensaje() As String
        Get
            Return Me._Mensaje
        End Get
        Set(ByVal value As String)
            Me._Mensaje = value
        End Set
    End Property

    Public Property UsuarioLogin() As String
        Get
            Return Me._UsuarioLogin
        End Get
        Set(ByVal value As String)
            Me._UsuarioLogin = value
        End Set
    End Property

	Public Property Huella1() As String
		Get
			Return Me._Huella1
		End Get
		Set(ByVal value As String)
			Me._Huella1 = value
		End Set
	End Property

	Public Property Huella2() As String
		Get
			Return Me._Huella2
		End Get
		Set(ByVal value As String)
			Me._Huella2 = value
		End Set
	End Property

	Public Property Huella1_Varbinary() As Byte()
		Get
			Return Me._Huella1_Varbinary
		End Get
		Set(ByVal value() As Byte)
			Me._Huella1_Varbinary = value
		End Set
	End Property


	Public Property Huella2_Varbinary() As Byte()
		Get
			Return Me._Huella2_Varbinary
		End Get
		Set(ByVal value() As Byte)
			Me._Huella2_Varbinary = value
		End Set
	End Property
	Public Property ID() As Integer
		Get
			Return Me._Id
		End Get
		Set(ByVal value As Integer)
			Me._Id = value
		End Set
	End Property

	Public Sub Initialize()
		Me._Resultado = 0
		Me._Login = String.Empty
		Me._Huella = String.Empty
		Me._Mensaje = String.Empty
		Me._Huella1 = String.Empty
		Me._Huella2 = String.Empty
		' The byte arrays go back to Nothing rather than to empty arrays, so readers must check
		' for Nothing before taking Length.
		Me._Huella1_Varbinary = Nothing
		Me._Huella2_Varbinary = Nothing
		Me._UsuarioLogin = String.Empty
		Me._Id = 0
	End Sub

End Class
End Namespace
