' Associates a Usuario_Id with an Emp_Id and Suc_Id pair plus an update date; each property
' directly reads or writes its field.
Namespace WELVAVEX.AccesoTablas

Public Class TRegSegSucursalXUsuarioDash
    Private _Usuario_Id As Integer
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Fec_Actualizacion As Date


    Property Usuario_Id As Integer
        Get
            Return _Usuario_Id
        End Get
        Set
            _Usuario_Id = Value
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
    Property Suc_Id As Integer
        Get
            Return _Suc_Id
        End Get
        Set
            _Suc_Id = Value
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
    ''' Returns the record to 0 ids and the 1900/01/01 date. An instance that has not been through
    ''' this call holds the Date default of 1/1/0001 instead.
    ''' </summary>
    Sub Initialize()
        _Usuario_Id = 0
        _Emp_Id = 0
        _Suc_Id = 0
        _Fec_Actualizacion = "1900/01/01"
    End Sub

End Class

End Namespace
