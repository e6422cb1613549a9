' Pairs an Emp_Id with a Usuario_Id and an update date; the properties only store and return their
' backing fields.
Namespace WELVAVEX.AccesoTablas

Public Class TRegSegEmpresaXUsuarioDash
    Private _Emp_Id As Integer
    Private _Usuario_Id As Integer
    Private _Fec_Actualizacion As Date

    Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set
            _Emp_Id = Value
        End Set
    End Property

    Property Usuario_Id As Integer
        Get
            Return _Usuario_Id
        End Get
        Set
            _Usuario_Id = Value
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
    ''' Sets both ids to 0. The date string is converted implicitly, so code comparing against it
    ''' sees midnight on 1 January 1900.
    ''' </summary>
    Sub Initialize()
        _Emp_Id = 0
        _Usuario_Id = 0
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
