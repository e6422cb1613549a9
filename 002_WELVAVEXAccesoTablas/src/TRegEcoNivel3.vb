' Holds one Nivel3 entry carrying Nivel1_Id, Nivel2_Id and Nivel3_Id together with Emp_Id and a
' Nombre, so a single record holds the full chain of three level ids.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoNivel3
    Private _Emp_Id As Integer
    Private _Nivel1_Id As Integer
    Private _Nivel2_Id As Integer
    Private _Nivel3_Id As Integer
    Private _Nombre As String

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Nivel1_Id() As Integer
        Get
            Return _Nivel1_Id
        End Get
        Set(ByVal value As Integer)
            _Nivel1_Id = value
        End Set
    End Property

    Public Property Nivel2_Id() As Integer
        Get
            Return _Nivel2_Id
        End Get
        Set(ByVal value As Integer)
            _Nivel2_Id = value
        End Set
    End Property

    Public Property Nivel3_Id() As Integer
        Get
            Return _Nivel3_Id
        End Get
        Set(ByVal value As Integer)
            _Nivel3_Id = value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
        End Set
    End Property

    ''' <summary>
    ''' Zeroes all three level ids at once. A caller filling a new entry must set each one, since
    ''' none is derived from another.
    ''' </summary>
    Sub Initialize()
        _Emp_Id = 0
        _Nivel1_Id = 0
        _Nivel2_Id = 0
        _Nivel3_Id = 0
        _Nombre = ""
    End Sub
End Class
End Namespace
