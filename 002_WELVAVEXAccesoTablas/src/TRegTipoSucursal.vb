' Keeps one branch-type entry of a company, a numeric identifier and a name, behind properties
' that store values unchanged.
Namespace WELVAVEX.AccesoTablas
Public Class TRegTipoSucursal

    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property

    Private _TipoSucursal_Id As Integer
    Public Property TipoSucursal_Id() As Integer
        Get
            Return Me._TipoSucursal_Id
        End Get
        Set(ByVal Value As Integer)
            Me._TipoSucursal_Id = Value
        End Set
    End Property

    Private _Nombre As String
    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal Value As String)
            Me._Nombre = Value
        End Set
    End Property

    ''' <summary>
    ''' Initialize resets the two identifiers to zero and the name to an empty string. This record
    ''' has no date field to reset.
    ''' </summary>
    Public Sub Initialize()

        _Emp_Id = 0
        _TipoSucursal_Id = 0
        _Nombre = ""

    End Sub

End Class
End Namespace
