Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Links one user id to one schedule id, plus the date the link was last updated.
''' </summary>
Public Class TRegSegHorarioXUsuario
    'Horarios de los usuarios de la plataforma Relación con el usuario

    'Campos de la tabla

    '001  Usuario_Id int(11) Yes
    '002  Horario_Id int(11) Yes
    '003  Fec_Actualizacion datetime Yes

    Private _Usuario_Id As Integer
    Private _Horario_Id As Integer
    Private _Fec_Actualizacion As DateTime

    'Propiedades de la tabla

    ' 001  Usuario_Id int(11) Yes
    Public Property Usuario_Id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal Value As Integer)
            _Usuario_Id = Value
        End Set
    End Property
    ' 002  Horario_Id int(11) Yes
    Public Property Horario_Id() As Integer
        Get
            Return _Horario_Id
        End Get
        Set(ByVal Value As Integer)
            _Horario_Id = Value
        End Set
    End Property
    ' 003  Fec_Actualizacion datetime Yes
    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets both ids to 0 and the date to 1 January 1900. The date string is converted to
    ''' DateTime on assignment.
    ''' </summary>
    Public Sub Initialize()
        _Usuario_Id = 0
        _Horario_Id = 0
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
