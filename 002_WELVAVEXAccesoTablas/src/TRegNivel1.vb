' Holds two Integer ids, a name and a title behind plain properties. Initialize sets the numbers
' to 0 and the strings to "", where before the call the strings are Nothing.
Namespace WELVAVEX.AccesoTablas
Public Class TRegNivel1
    Private _Emp_id As Integer
    Private _Nivel1_id As Integer
    Private _Nombre As String
    Private _Titulo_Nivel1 As String

    Public Property Emp_id() As Integer
        Get
            ' _Emp_Id resolves to the _Emp_id field declared above, because Visual Basic
            ' identifiers are not case-sensitive.
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Nivel1_id() As Integer
        Get
            Return _Nivel1_id
        End Get
        Set(value As Integer)
            _Nivel1_id = value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            _Nombre = value
        End Set
    End Property

    Public Property Titulo_Nivel1() As String
        Get
            Return _Titulo_Nivel1
        End Get
        Set(value As String)
            _Titulo_Nivel1 = value
        End Set
    End Property

    Public Sub Initialize()
        _Emp_id = 0
        _Nivel1_id = 0
        _Nombre = ""
        _Titulo_Nivel1 = ""
    End Sub
End Class
End Namespace
