' Describes one quantity band of a promotion: company, promotion, band id, starting and final
' quantities, the percentage for that band, a consecutive and a last-update date. Values are
' stored exactly as assigned; the class does not check that Rango_Cantidad is at most
' Rango_Cantidad_Final or that the percentage lies in any range, so those rules rest with whoever
' fills it. Initialize zeroes every number, giving a band from 0 to 0 at 0 percent.
Namespace WELVAVEX.AccesoTablas
Public Class TRegPromocionVolumenRango
    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property

    Private _Promocion_Id As Integer
    Public Property Promocion_Id() As Integer
        Get
            Return _Promocion_Id
        End Get
        Set(ByVal Value As Integer)
            _Promocion_Id = Value
        End Set
    End Property

    Private _Rango_Id As Integer
    Public Property Rango_Id() As Integer
        Get
            Return _Rango_Id
        End Get
        Set(ByVal Value As Integer)
            _Rango_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' Integer bounds, so a band such as 10 to 49 covers whole units only; fractional quantities
    ''' cannot be expressed here.
    ''' </summary>
    Private _Rango_Cantidad As Integer
    Public Property Rango_Cantidad() As Integer
        Get
            Return _Rango_Cantidad
        End Get
        Set(ByVal Value As Integer)
            _Rango_Cantidad = Value
        End Set
    End Property

    Private _Rango_Cantidad_Final As Integer
    Public Property Rango_Cantidad_Final() As Integer
        Get
            Return _Rango_Cantidad_Final
        End Get
        Set(ByVal Value As Integer)
            _Rango_Cantidad_Final = Value
        End Set
    End Property

    ''' <summary>
    ''' Double, so a value like 7.5 is stored as given; whether it means 7.5 percent or a fraction
    ''' is up to the caller.
    ''' </summary>
    Private _Rango_Porcentaje As Double
    Public Property Rango_Porcentaje() As Double
        Get
            Return _Rango_Porcentaje
        End Get
        Set(ByVal Value As Double)
            _Rango_Porcentaje = Value
        End Set
    End Property

    Private _Fec_Actualizacion As Date
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            _Fec_Actualizacion = Value
        End Set
    End Property

    Private _Consecutivo As Integer
    Public Property Consecutivo() As Integer
        Get
            Return _Consecutivo
        End Get
        Set(ByVal Value As Integer)
            _Consecutivo = Value
        End Set
    End Property


    ''' <summary>
    ''' Without this call the date is Date.MinValue; after it, the date is the 1900/01/01 literal,
    ''' converted implicitly.
    ''' </summary>
    Public Sub Initialize()

        _Consecutivo = 0
        _Emp_Id = 0
        _Promocion_Id = 0
        _Rango_Id = 0
        _Rango_Cantidad = 0
        _Rango_Cantidad_Final = 0
        _Rango_Porcentaje = 0
        _Fec_Actualizacion = "1900/01/01"

    End Sub
End Class
End Namespace
