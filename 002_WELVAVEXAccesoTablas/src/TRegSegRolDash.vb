' Holds a role record with Rol_Id, a name, a Padre id, a Nivel number and an update date, each
' exposed by a plain get/set property.
Namespace WELVAVEX.AccesoTablas

Public Class TRegSegRolDash
    Private _Rol_Id As Integer
    Private _Nombre As String
    ''' <summary>
    ''' Padre and Nivel are stored independently. Nothing here ties one to the other or checks that
    ''' Padre matches an existing Rol_Id.
    ''' </summary>
    Private _Padre As Integer
    Private _Nivel As Integer
    Private _Fec_Actualizacion As Date

    Property Rol_Id As Integer
        Get
            Return _Rol_Id
        End Get
        Set
            _Rol_Id = Value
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

    Property Padre As Integer
        Get
            Return _Padre
        End Get
        Set
            _Padre = Value
        End Set
    End Property

    Property Nivel As Integer
        Get
            Return _Nivel
        End Get
        Set
            _Nivel = Value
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
    ''' Padre resets to 0 like Rol_Id, so an initialized record has the same value in both.
    ''' </summary>
    Sub Initialize()
        _Rol_Id = 0
        _Nombre = ""
        _Padre = 0
        _Nivel = 0
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class

End Namespace
