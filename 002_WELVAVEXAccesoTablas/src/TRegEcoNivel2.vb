' Holds one Nivel2 entry with its own Nivel2_Id, a Nivel1_Id alongside it, an Emp_Id and a Nombre,
' all stored and returned unchanged.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoNivel2
    Private _Emp_Id As Integer
    Private _Nivel2_Id As Integer
    Private _Nivel1_Id As Integer
    Private _Nombre As String

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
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

    ''' <summary>
    ''' The class does not check that this Nivel1_Id matches any Nivel1 entry; the link is just the
    ''' stored number.
    ''' </summary>
    Public Property Nivel1_Id() As Integer
        Get
            Return _Nivel1_Id
        End Get
        Set(ByVal value As Integer)
            _Nivel1_Id = value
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

    Sub Initialize()
        _Emp_Id = 0
        _Nivel2_Id = 0
        _Nivel1_Id = 0
        _Nombre = ""
    End Sub
End Class
End Namespace
