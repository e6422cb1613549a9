' Carries three Integer keys, Emp_Id, PF_Id and Suc_Id, through plain pass-through properties.
' Initialize sets all three back to zero, which is also their value on a new instance, so calling
' it matters only when an instance is reused.
Namespace WELVAVEX.AccesoTablas
Public Class TRegArticuloPrecioFuturoSucursal

    Private _Emp_Id As Integer
    Public Property Emp_Id As Integer
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
        Get
            Return _Emp_Id
        End Get
    End Property

    Private _PF_Id As Integer
    Public Property PF_Id As Integer
        Set(ByVal Value As Integer)
            _PF_Id = Value
        End Set
        Get
            Return _PF_Id
        End Get
    End Property

    Private _Suc_Id As Integer
    Public Property Suc_Id As Integer
        Set(ByVal Value As Integer)
            _Suc_Id = Value
        End Set
        Get
            Return _Suc_Id
        End Get
    End Property

    Sub Initialize()
        _Emp_Id = 0
        _PF_Id = 0
        _Suc_Id = 0
    End Sub

End Class
End Namespace
