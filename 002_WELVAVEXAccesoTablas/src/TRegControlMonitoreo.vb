' Carries two integer ids and a monitoring value that is stored as an Integer but exposed to
' callers as a String.
Namespace WELVAVEX.AccesoTablas
Public Class TRegControlMonitoreo
    Private _Emp_Id As Integer
    Private _Suc_id As Integer
    Private _Monitoreo As Integer

    Public Sub New()
    End Sub
    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Suc_id As Integer
        Get
            Return _Suc_id
        End Get
        Set(value As Integer)
            _Suc_id = value
        End Set
    End Property

    ''' <summary>
    ''' Converts on every access. Setting "7" stores 7 and reading gives back "7". Text that CInt
    ''' cannot convert, such as "x", throws InvalidCastException, so callers must pass numeric text.
    ''' </summary>
    Public Property Monitoreo As String
        Get
            Return CStr(_Monitoreo)
        End Get
        Set(value As String)
            _Monitoreo = CInt(value)
        End Set
    End Property
    Sub Initialize()
        _Emp_Id = 0
        _Suc_id = 0
        _Monitoreo = 0
    End Sub

End Class
End Namespace
