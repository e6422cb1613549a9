' Holds one Nivel1 entry: its Nivel1_Id, an Emp_Id and a Nombre, with pass-through properties.
' Initialize sets both ids to 0 and Nombre to the empty string instead of Nothing.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoNivel1
    Private _Emp_Id As Integer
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
        _Nivel1_Id = 0
        _Nombre = ""
    End Sub
End Class
End Namespace
