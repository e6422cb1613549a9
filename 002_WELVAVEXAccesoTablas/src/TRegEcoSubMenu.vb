' Holds one submenu entry as an ID and a Nombre, with Initialize resetting them to 0 and "".
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoSubMenu

    Private _ID As Integer
    Private _Nombre As String

    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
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

    Public Sub Initialize()
        _ID = 0
        _Nombre = ""
    End Sub

End Class
End Namespace
