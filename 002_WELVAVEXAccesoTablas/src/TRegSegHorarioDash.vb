' Holds one Horario_Id record with a name and three dates. The properties are direct
' pass-throughs, so no ordering between Fecha_Inicio and Fecha_Final is enforced here.
Namespace WELVAVEX.AccesoTablas

Public Class TRegSegHorarioDash
    Private _Horario_Id As Integer
    Private _Nombre As String
    Private _Fecha_Inicio As Date
    Private _Fecha_Final As Date
    Private _Fec_Actualizacion As Date

    Property Horario_Id As Integer
        Get
            Return _Horario_Id
        End Get
        Set
            _Horario_Id = Value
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

    Property Fecha_Inicio As Date
        Get
            Return _Fecha_Inicio
        End Get
        Set
            _Fecha_Inicio = Value
        End Set
    End Property

    Property Fecha_Final As Date
        Get
            Return _Fecha_Final
        End Get
        Set
            _Fecha_Final = Value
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
    ''' All three dates get the same 1900/01/01 value, so after this call Fecha_Inicio equals
    ''' Fecha_Final. Nombre becomes "" rather than the Nothing a new instance holds.
    ''' </summary>
    Sub Initialize()
        _Horario_Id = 0
        _Nombre = ""
        _Fecha_Inicio = "1900/01/01"
        _Fecha_Final = "1900/01/01"
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class

End Namespace
