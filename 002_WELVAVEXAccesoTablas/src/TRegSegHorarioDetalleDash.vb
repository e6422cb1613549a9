' Holds one row keyed by Horario_Id and an integer Dia, with Hora_Entrada, Hora_Salida and an
' update date stored as full Date values. The properties pass values straight through.
Namespace WELVAVEX.AccesoTablas

Public Class TRegSegHorarioDetalleDash
    Private _Horario_Id As Integer
    Private _Dia As Integer
    ''' <summary>
    ''' Being a Date, this field carries a calendar date as well as a time of day. Comparing entry
    ''' and exit values therefore includes the date part.
    ''' </summary>
    Private _Hora_Entrada As Date
    Private _Hora_Salida As Date
    Private _Fec_Actualizacion As Date


    Property Horario_Id As Integer
        Get
            Return _Horario_Id
        End Get
        Set
            _Horario_Id = Value
        End Set
    End Property

    Property Dia As Integer
        Get
            Return _Dia
        End Get
        Set
            _Dia = Value
        End Set
    End Property

    Property Hora_Entrada As Date
        Get
            Return _Hora_Entrada
        End Get
        Set
            _Hora_Entrada = Value
        End Set
    End Property

    Property Hora_Salida As Date
        Get
            Return _Hora_Salida
        End Get
        Set
            _Hora_Salida = Value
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
    ''' Dia resets to 0 with no range check. Both hour fields become 1900/01/01 at 00:00, so an
    ''' initialized entry and exit are equal.
    ''' </summary>
    Sub Initialize()
        _Horario_Id = 0
        _Dia = 0
        _Hora_Entrada = "1900/01/01"
        _Hora_Salida = "1900/01/01"
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
