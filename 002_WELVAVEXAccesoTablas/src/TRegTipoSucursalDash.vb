' Holds a TipoSucursal_Id with its Emp_Id and Nombre, through properties that pass values straight
' through. Unlike the related records, it has no update date.
Namespace WELVAVEX.AccesoTablas

Public Class TRegTipoSucursalDash
    Private _Emp_Id As Integer
    Private _TipoSucursal_Id As Integer
    Private _Nombre As String

    Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set
            _Emp_Id = Value
        End Set
    End Property

    Property TipoSucursal_Id As Integer
        Get
            Return _TipoSucursal_Id
        End Get
        Set
            _TipoSucursal_Id = Value
        End Set
    End Property

    Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set
            _Nombre = Value
        End Set
    End Property

    ''' <summary>
    ''' Nombre becomes "" rather than Nothing, so string methods can be called on it after a reset.
    ''' </summary>
    Sub Initialize()
        _Emp_Id = 0
        _TipoSucursal_Id = 0
        _Nombre = ""
    End Sub

End Class

End Namespace
