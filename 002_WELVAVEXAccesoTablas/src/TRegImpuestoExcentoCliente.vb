' Marks one tax as exempt for one client within a company, stored as three integer ids. Nothing
' here checks that the ids exist.
Namespace WELVAVEX.AccesoTablas
Public Class TRegImpuestoExcentoCliente
    Private _Emp_ID As Integer
    Private _Cliente_ID As Integer
    Private _Impuesto_ID As Integer

    Public Property Emp_ID() As Integer
        Get
            Return _Emp_ID
        End Get
        Set(ByVal value As Integer)
            _Emp_ID = value
        End Set
    End Property

    Public Property Cliente_ID() As Integer
        Get
            Return _Cliente_ID
        End Get
        Set(ByVal value As Integer)
            _Cliente_ID = value
        End Set
    End Property

    Public Property Impuesto_ID() As Integer
        Get
            Return _Impuesto_ID
        End Get
        Set(ByVal value As Integer)
            _Impuesto_ID = value
        End Set
    End Property

    ''' <summary>
    ''' 0 is also the language default for these fields, so Initialize only changes anything on a
    ''' reused instance.
    ''' </summary>
    Public Sub Initialize()
        _Emp_ID = 0
        _Cliente_ID = 0
        _Impuesto_ID = 0
    End Sub

End Class
End Namespace
