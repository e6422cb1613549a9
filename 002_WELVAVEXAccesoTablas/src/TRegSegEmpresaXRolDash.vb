' Pairs a Rol_Id with an Emp_Id plus an update date in one record, using plain get/set properties
' and no validation.
Namespace WELVAVEX.AccesoTablas

Public Class TRegSegEmpresaXRolDash
    Private _Rol_Id As Integer
    Private _Emp_Id As Integer
    Private _Fec_Actualizacion As Date


    Property Rol_Id As Integer
        Get
            Return _Rol_Id
        End Get
        Set
            _Rol_Id = Value
        End Set
    End Property

    Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set
            _Emp_Id = Value
        End Set
    End Property

    Property Fec_Actualizacion As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set
            _Fec_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Both ids go back to 0, and the date is parsed from text to 1900/01/01 instead of the
    ''' 1/1/0001 a new instance starts with.
    ''' </summary>
    Sub Initialize()
        _Rol_Id = 0
        _Emp_Id = 0
        _Fec_Actualizacion = "1900/01/01"
    End Sub

End Class

End Namespace
