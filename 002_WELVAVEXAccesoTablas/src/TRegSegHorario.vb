' Holds one record of an integer Horario_Id, a Nombre string, start and end dates and an update
' date, as read-write properties with no checks between them. Initialize sets the id to 0, the
' name to empty and all three dates to 1900-01-01.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSegHorario

    Private _Horario_Id As Int32
    Public Property Horario_Id() As Int32
        Get
            Return _Horario_Id
        End Get
        Set(value As Int32)
            _Horario_Id = value
        End Set
    End Property

    Private _Nombre As String
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            _Nombre = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing here keeps Fecha_Inicio on or before Fecha_Final; right after Initialize the two are
    ''' equal.
    ''' </summary>
    Private _Fecha_Inicio As Date
    Public Property Fecha_Inicio() As Date
        Get
            Return _Fecha_Inicio
        End Get
        Set(value As Date)
            _Fecha_Inicio = value
        End Set
    End Property

    Private _Fecha_Final As Date
    Public Property Fecha_Final() As Date
        Get
            Return _Fecha_Final
        End Get
        Set(value As Date)
            _Fecha_Final = value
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
        _Nombre = ""
        ' Each literal is converted implicitly to a Date at midnight.
        _Fecha_Inicio = "1900/01/01"
        _Fecha_Final = "1900/01/01"
        _Fec_Actualizacion = "1900/01/01"
    End Sub


End Class
End Namespace
