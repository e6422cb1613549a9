' Holds one row of Horario_Id, an integer Dia, entry and exit times stored as Date values and an
' update date. Horario_Id shares its name and type with the field in TRegSegHorario, though no
' code here links the two. Initialize zeroes both integers and sets all three Date fields to
' 1900-01-01.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSegHorarioDetalle

    Private _Horario_Id As Int32
    Public Property Horario_Id() As Int32
        Get
            Return _Horario_Id
        End Get
        Set(value As Int32)
            _Horario_Id = value
        End Set
    End Property

    Private _Dia As Int32
    Public Property Dia() As Int32
        Get
            Return _Dia
        End Get
        Set(value As Int32)
            _Dia = value
        End Set
    End Property

    ''' <summary>
    ''' A full Date, so a time is stored together with a date part; after Initialize both
    ''' Hora_Entrada and Hora_Salida read as 00:00 on 1 January 1900.
    ''' </summary>
    Private _Hora_Entrada As Date
    Public Property Hora_Entrada() As Date
        Get
            Return _Hora_Entrada
        End Get
        Set(value As Date)
            _Hora_Entrada = value
        End Set
    End Property

    Private _Hora_Salida As Date
    Public Property Hora_Salida() As Date
        Get
            Return _Hora_Salida
        End Get
        Set(value As Date)
            _Hora_Salida = value
        End Set
    End Property


    Private _Fec_Actualizacion As Date
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property


    Public Sub Initialize()

        _Horario_Id = 0
        _Dia = 0
        _Hora_Entrada = "1900/01/01"
        _Hora_Salida = "1900/01/01"

        _Fec_Actualizacion = "1900/01/01"

    End Sub


End Class
End Namespace
