Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Holds one row of a user's password history: history id, user id, stored password text and the
''' date of the change.
''' </summary>
Public Class TRegSegPasswordHistorico
    'Password Historico de usuarios

    'Campos de la tabla

    '001  Historia_Id int(11) Yes
    '002  Usuario_Id int(11) Yes
    '003  Password varchar(255) Yes
    '004  Fecha_Cambio datetime Yes

    Private _Historia_Id As Integer
    Private _Usuario_Id As Integer
    ''' <summary>
    ''' The property is declared as [Password]. The brackets only escape the identifier, and callers
    ''' see it as Password.
    ''' </summary>
    Private _Password As String
    Private _Fecha_Cambio As DateTime

    'Propiedades de la tabla

    ' 001  Historia_Id int(11) Yes
    Public Property Historia_Id() As Integer
        Get
            Return _Historia_Id
        End Get
        Set(ByVal Value As Integer)
            _Historia_Id = Value
        End Set
    End Property
    ' 002  Usuario_Id int(11) Yes
    Public Property Usuario_Id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal Value As Integer)
            _Usuario_Id = Value
        End Set
    End Property
    ' 003  Password varchar(255) Yes
    Public Property [Password]() As String
        Get
            Return _Password
        End Get
        Set(ByVal Value As String)
            _Password = Value
        End Set
    End Property
    ' 004  Fecha_Cambio datetime Yes
    Public Property Fecha_Cambio() As DateTime
        Get
            Return _Fecha_Cambio
        End Get
        Set(ByVal Value As DateTime)
            _Fecha_Cambio = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets Password to an empty string and Fecha_Cambio to 1 January 1900.
    ''' </summary>
    Public Sub Initialize()
        _Historia_Id = 0
        _Usuario_Id = 0
        _Password = ""
        _Fecha_Cambio = "1900/01/01"
    End Sub
End Class
End Namespace
