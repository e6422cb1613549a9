' Associates a Modulo_Id and Menu_Id pair with a Rol_Id and an update date. The setters name their
' parameter explicitly, which behaves like the implicit Value used in the other records: each
' stores the argument unchanged.
Namespace WELVAVEX.AccesoTablas

Public Class TRegSegMenuXRolDash
    Private _Modulo_Id As Integer
    Private _Menu_Id As Integer
    Private _Rol_Id As Integer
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

    Property Fec_Actualizacion As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property


    ''' <summary>
    ''' Clears the three ids to 0 and sets the date to 1900/01/01 through implicit String-to-Date
    ''' conversion.
    ''' </summary>
    Sub Initialize()
        _Modulo_Id = 0
        _Menu_Id = 0
        _Rol_Id = 0
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class

End Namespace
