' Holds one string key paired with one string value through plain get/set properties, and
' Initialize sets both to empty strings rather than Nothing.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCXTablaInsertUpdate

    Private _Key As String
    Private _Value As String
    Public Property Key() As String
        Get
            Return _Key
        End Get
        Set(ByVal value As String)
            _Key = value
        End Set
    End Property
    Public Property Value() As String
        Get
            Return _Value
        End Get
        Set(ByVal value As String)
            _Value = value
        End Set
    End Property
    Public Sub Initialize()
        _Key = ""
        _Value = ""

    End Sub
End Class
End Namespace
