' Describes one sales range from Desde to Hasta, with a Utilidad value, the company, an update
' time and a Consecutivo number. The class only stores these values. It does not check that Desde
' is at most Hasta, or that ranges for the same Emp_Id do not overlap, so callers must keep those
' rules.
Namespace WELVAVEX.AccesoTablas
Public Class TRegRedondeoRangosVentas
    ' [ Private Members ]
    Private _Emp_Id As Integer
    ''' <summary>
    ''' Both bounds are Double, so a range can start or end on a fractional amount such as 10.5.
    ''' </summary>
    Private _Desde As Double
    Private _Hasta As Double
    Private _Utilidad As Double
    Private _Fec_Actualizacion As DateTime
    Private _Consecutivo As Integer

    ' [ Constructors ]
    Public Sub New()

    End Sub

    ' [ Properties ]
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Desde() As Double
        Get
            Return _Desde
        End Get
        Set(ByVal value As Double)
            _Desde = value
        End Set
    End Property

    Public Property Hasta() As Double
        Get
            Return _Hasta
        End Get
        Set(ByVal value As Double)
            _Hasta = value
        End Set
    End Property

    Public Property Utilidad() As Double
        Get
            Return _Utilidad
        End Get
        Set(ByVal value As Double)
            _Utilidad = value
        End Set
    End Property

    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal value As DateTime)
            _Fec_Actualizacion = value
        End Set
    End Property

    Public Property Consecutivo() As Integer
        Get
            Return _Consecutivo
        End Get
        Set(ByVal value As Integer)
            _Consecutivo = value
        End Set
    End Property

    ' [ Methods ]

    '  Initialize: Initializes the record object.
    Sub Initialize()
        _Emp_Id = Nothing
        _Desde = Nothing
        _Hasta = Nothing
        _Utilidad = Nothing
        ' Sets the date to a fixed placeholder parsed from a string, while the numeric fields
        ' above become 0 through Nothing. A reset range therefore runs from 0 to 0.
        _Fec_Actualizacion = CType("1900/01/01", Date)
        _Consecutivo = Nothing

    End Sub

End Class
End Namespace
