' Holds one rounding range per company as private fields behind pass-through properties: a Desde
' to Hasta interval with Double bounds, plus Nivel, Limite and Factor values. The class applies no
' rounding and does not check that Desde is at most Hasta. Initialize resets every number to zero
' and the date to 1900-01-01.
Namespace WELVAVEX.AccesoTablas
Public Class TRegRedondeoRangos
    Private _Emp_id As Integer
    ''' <summary>
    ''' The bounds are Double, so a value such as 9.995 may be stored a tiny amount above or below
    ''' what was written. Comparisons against Desde and Hasta exactly at the edges can fall on
    ''' either side.
    ''' </summary>
    Private _Desde As Double
    Private _Hasta As Double
    Private _Nivel As Integer
    ''' <summary>
    ''' Limite and Nivel are Integer while Factor is Double. A fractional factor is kept, but a
    ''' Double assigned to Limite is rounded on conversion.
    ''' </summary>
    Private _Limite As Integer
    Private _Factor As Double
    Private _Fec_Actualizacion As Date

    Public Property Emp_id As Integer
        Set(value As Integer)
            _Emp_id = value
        End Set

        Get
            Return _Emp_id
        End Get
    End Property
    Public Property Desde As Double
        Set(value As Double)
            _Desde = value
        End Set

        Get
            Return _Desde
        End Get
    End Property
    Public Property Hasta As Double
        Set(value As Double)
            _Hasta = value
        End Set

        Get
            Return _Hasta
        End Get
    End Property
    Public Property Nivel As Integer
        Set(value As Integer)
            _Nivel = value
        End Set

        Get
            Return _Nivel
        End Get
    End Property
    Public Property Limite As Integer
        Set(value As Integer)
            _Limite = value
        End Set

        Get
            Return _Limite
        End Get
    End Property
    Public Property Factor As Double
        Set(value As Double)
            _Factor = value
        End Set

        Get
            Return _Factor
        End Get
    End Property
    Public Property Fec_Actualizacion As Date
        Set(value As Date)
            _Fec_Actualizacion = value
        End Set

        Get
            Return _Fec_Actualizacion
        End Get
    End Property
    Public Sub Initialize()
        _Emp_id = 0
        _Desde = 0
        _Hasta = 0
        _Nivel = 0
        _Limite = 0
        _Factor = 0
        _Fec_Actualizacion = CDate("1900/01/01")
    End Sub
End Class
End Namespace
