' Brand record holding a company id, a brand id and a name. Properties are plain pass-throughs,
' and Initialize sets the ids to 0 and the name to an empty string, so Nombre is not Nothing after
' it unless assigned.
Namespace WELVAVEX.AccesoTablas
Public Class TRegMarca
    Private _Emp_Id As Integer
    Private _Marca_Id As Integer
    Private _Nombre As String

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Marca_Id() As Integer
        Get
            Return _Marca_Id
        End Get
        Set(ByVal value As Integer)
            _Marca_Id = value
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
        _Emp_Id = 0
        _Marca_Id = 0
        _Nombre = ""
    End Sub

End Class
End Namespace
