' Pairs an integer id with a name. Initialize sets them to zero and an empty string, and
' TRegListaFiltro collects instances of this class in its five lists.
Namespace WELVAVEX.AccesoTablas
Public Class TRegFiltro
    Private _Id As Integer
    Private _Nombre As String
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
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
        _Id = 0
        _Nombre = ""
    End Sub
End Class
End Namespace
