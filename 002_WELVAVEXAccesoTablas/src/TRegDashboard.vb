' Wraps a single integer dashboard id; Initialize sets it to 0, the value a new instance already
' holds.
Namespace WELVAVEX.AccesoTablas
Public Class TRegDashboard
    Private _Dashboard_Id As Integer

    Public Property Dashboard_Id() As Integer
        Get
            Return Me._Dashboard_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Dashboard_Id = Value
        End Set
    End Property
    Public Sub Initialize()
        Me._Dashboard_Id = 0
    End Sub
End Class
End Namespace
