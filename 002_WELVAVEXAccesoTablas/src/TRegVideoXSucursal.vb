' Holds one assignment of a video to a branch, with a date range, a daily time window and seven
' per-day flags. Each property just stores its value. Nothing checks that a start comes before its
' end or that at least one day flag is set. Initialize sets every date and time to 1 January 1900
' at 00:00 and clears all seven day flags.
Namespace WELVAVEX.AccesoTablas
Public Class TRegVideoXSucursal
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Video_Id As Integer
    ''' <summary>
    ''' Dates and hours are kept in separate DateTime fields, so the date range and the time window
    ''' are held independently. Each field still carries both a date part and a time part.
    ''' </summary>
    Private _Fecha_Inicio As DateTime
    Private _Fecha_Final As DateTime
    Private _Hora_Inicio As DateTime
    Private _Hora_Final As DateTime
    ''' <summary>
    ''' _Dia1 to _Dia7 are seven independent flags. This class does not define which day each one
    ''' stands for.
    ''' </summary>
    Private _Dia1 As Boolean
    Private _Dia2 As Boolean
    Private _Dia3 As Boolean
    Private _Dia4 As Boolean
    Private _Dia5 As Boolean
    Private _Dia6 As Boolean
    Private _Dia7 As Boolean

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property

    Public Property Suc_Id As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal Value As Integer)
            _Suc_Id = Value
        End Set
    End Property

    Public Property Video_Id As Integer
        Get
            Return _Video_Id
        End Get
        Set(ByVal Value As Integer)
            _Video_Id = Value
        End Set
    End Property

    Public Property Fecha_Inicio As DateTime
        Get
            Return _Fecha_Inicio
        End Get
        Set(ByVal Value As DateTime)
            _Fecha_Inicio = Value
        End Set
    End Property

    Public Property Fecha_Final As DateTime
        Get
            Return _Fecha_Final
        End Get
        Set(ByVal Value As DateTime)
            _Fecha_Final = Value
        End Set
    End Property

    ''' <summary>
    ''' Hora_Inicio and Hora_Final accept any DateTime, including one whose date part differs from
    ''' Fecha_Inicio or Fecha_Final.
    ''' </summary>
    Public Property Hora_Inicio As DateTime
        Get
            Return _Hora_Inicio
        End Get
        Set(ByVal Value As DateTime)
            _Hora_Inicio = Value
        End Set
    End Property

    Public Property Hora_Final As DateTime
        Get
            Return _Hora_Final
        End Get
        Set(ByVal Value As DateTime)
            _Hora_Final = Value
        End Set
    End Property

    Public Property Dia1 As Boolean
        Get
            Return _Dia1
        End Get
        Set(ByVal Value As Boolean)
            _Dia1 = Value
        End Set
    End Property

    Public Property Dia2 As Boolean
        Get
            Return _Dia2
        End Get
        Set(ByVal Value As Boolean)
            _Dia2 = Value
        End Set
    End Property

    Public Property Dia3 As Boolean
        Get
            Return _Dia3
        End Get
        Set(ByVal Value As Boolean)
            _Dia3 = Value
        End Set
    End Property

    Public Property Dia4 As Boolean
        Get
            Return _Dia4
        End Get
        Set(ByVal Value As Boolean)
            _Dia4 = Value
        End Set
    End Property

    Public Property Dia5 As Boolean
        Get
            Return _Dia5
        End Get
        Set(ByVal Value As Boolean)
            _Dia5 = Value
        End Set
    End Property

    Public Property Dia6 As Boolean
        Get
            Return _Dia6
        End Get
        Set(ByVal Value As Boolean)
            _Dia6 = Value
        End Set
    End Property

    Public Property Dia7 As Boolean
        Get
            Return _Dia7
        End Get
        Set(ByVal Value As Boolean)
            _Dia7 = Value
        End Set
    End Property

    ''' <summary>
    ''' After this call every day flag is False, so a reset record selects no day until a caller
    ''' sets at least one.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Video_Id = 0
        _Fecha_Inicio = CDate("1900/01/01")
        _Fecha_Final = CDate("1900/01/01")
        _Hora_Inicio = CDate("1900/01/01")
        _Hora_Final = CDate("1900/01/01")
        _Dia1 = False
        _Dia2 = False
        _Dia3 = False
        _Dia4 = False
        _Dia5 = False
        _Dia6 = False
        _Dia7 = False
    End Sub
End Class
End Namespace
