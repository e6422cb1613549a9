' Holds four integer keys (Emp_Id, Suc_Id, Orden_Id, Nota_Id) as plain state; each property reads
' or writes one field without checks, and Initialize sets all four to 0.
Namespace WELVAVEX.AccesoTablas
Public Class TRegOrdenExteriorNota
    Dim _Emp_Id As Integer
    Dim _Suc_Id As Integer
    Dim _Orden_Id As Integer
    Dim _Nota_Id As Integer

    Public Property Emp_Id As Integer
        Get
            Emp_Id = _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Public Property Suc_Id As Integer
        Get
            Suc_Id = _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property
    Public Property Orden_Id As Integer
        Get
            Orden_Id = _Orden_Id
        End Get
        Set(ByVal value As Integer)
            _Orden_Id = value
        End Set
    End Property
    Public Property Nota_Id As Integer
        Get
            Nota_Id = _Nota_Id
        End Get
        Set(ByVal value As Integer)
            _Nota_Id = value
        End Set
    End Property
    ''' <summary>
    ''' A new instance already holds zeros, so this call matters when an instance is reused after
    ''' being filled.
    ''' </summary>
    Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Orden_Id = 0
        _Nota_Id = 0
    End Sub
End Class
End Namespace
