' Associates a Modulo_Id and Menu_Id pair with both a Rol_Id and a Usuario_Id, plus an update
' date. The properties store and return their fields, and no link between the role and user ids is
' enforced.
Namespace WELVAVEX.AccesoTablas

Public Class TRegSegMenuXUsuarioDash
    Private _Modulo_Id As Integer
    Private _Menu_Id As Integer
    Private _Rol_Id As Integer
    Private _Usuario_Id As Integer
    Private _Fec_Actualizacion As Date

    Property Modulo_Id As Integer
        Get
            Return _Modulo_Id
        End Get
        Set(value As Integer)
            _Modulo_Id = value
        End Set
    End Property

    Property Menu_Id As Integer
        Get
            Return _Menu_Id
        End Get
        Set(value As Integer)
            _Menu_Id = value
        End Set
    End Property

    Property Rol_Id As Integer
        Get
            Return _Rol_Id
        End Get
        Set(value As Integer)
            _Rol_Id = value
        End Set
    End Property

    Property Usuario_Id As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(value As Integer)
            _Usuario_Id = value
        End Set
    End Property

    Property Fec_Actualizacion As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property


    ''' <summary>
    ''' After this call all four ids read 0 and Fec_Actualizacion reads 1900/01/01 at midnight.
    ''' Without it, the date would read 1/1/0001, the default for an unset Date.
    ''' </summary>
    Sub Initialize()
        _Modulo_Id = 0
        _Menu_Id = 0
        _Rol_Id = 0
        _Usuario_Id = 0
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class

End Namespace
