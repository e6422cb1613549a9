' Holds kiosk parameters in two shapes at once. The first is a generic name/value pair with its
' update date and sequence number. The second is a set of typed members for colors, a currency
' symbol, an image URL base and two timing values. All members are Protected fields behind get/set
' properties, and there is no Initialize, so strings start as Nothing and the date at
' DateTime.MinValue. Nothing links the pair to the typed members: setting Parametro_Nombre and
' Parametro_Valor does not fill any color or time field.
Namespace WELVAVEX.AccesoTablas

Public Class TRegParamKiosco
#Region "Variables"
    Protected _Kiosco_Id As Integer
    Protected _Parametro_Nombre As String
    Protected _Parametro_Valor As String
    Protected _Parametro_Fec_Actualizacion As Date
    ''' <summary>
    ''' Consecutivo here is an Integer, narrower than the Long Consecutivo of TRegBitPlanLealtad, so
    ''' a value copied from there must fit Integer range or the conversion fails.
    ''' </summary>
    Protected _Consecutivo As Integer
    ''' <summary>
    ''' The color members are plain strings, and this class applies no format check, so an invalid
    ''' color text is stored as given.
    ''' </summary>
    Protected _BackgroundColor As String
    Protected _CurrentPageIndicatorTintColor As String
    Protected _LabelTextColor As String
    Protected _Moneda_Simbolo As String
    Protected _PrimaryColor As String
    Protected _ProductContentLabelColor As String
    Protected _ProductNavBarActiveLabelColor As String
    Protected _ProductNavBarLabelColor As String
    Protected _SecundaryColor As String
    Protected _Url_Imagenes As String
    ''' <summary>
    ''' The two Time_ values are strings, not numbers or TimeSpans. Code that uses them as durations
    ''' must parse them and handle empty or non-numeric text itself.
    ''' </summary>
    Protected _Time_ImageCarrousel As String
    Protected _Time_PriceDetail As String
#End Region

#Region "Propiedades"
    Public Property Kiosco_Id() As Integer
        Get
            Return _Kiosco_Id
        End Get
        Set(ByVal Value As Integer)
            _Kiosco_Id = Value
        End Set
    End Property
    Public Property Parametro_Nombre() As String
        Get
            Return _Parametro_Nombre
        End Get
        Set(ByVal Value As String)
            _Parametro_Nombre = Value
        End Set
    End Property
    Public Property Parametro_Valor() As String
        Get
            Return _Parametro_Valor
        End Get
        Set(ByVal Value As String)
            _Parametro_Valor = Value
        End Set
    End Property
    ''' <summary>
    ''' Reads DateTime.MinValue until a caller assigns it, because the class has no reset routine.
    ''' </summary>
    Public Property Parametro_Fec_Actualizacion() As Date
        Get
            Return _Parametro_Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            _Parametro_Fec_Actualizacion = Value
        End Set
    End Property
    Public Property Consecutivo() As Integer
        Get
            Return _Consecutivo
        End Get
        Set(ByVal Value As Integer)
            _Consecutivo = Value
        End Set
    End Property
    Public Property BackgroundColor() As String
        Get
            Return _BackgroundColor
        End Get
        Set(ByVal Value As String)
            _BackgroundColor = Value
        End Set
    End Property
    Public Property CurrentPageIndicatorTintColor() As String
        Get
            Return _CurrentPageIndicatorTintColor
        End Get
        Set(ByVal Value As String)
            _CurrentPageIndicatorTintColor = Value
        End Set
    End Property
    Public Property LabelTextColor() As String
        Get
            Return _LabelTextColor
        End Get
        Set(ByVal Value As String)
            _LabelTextColor = Value
        End Set
    End Property
    Public Property Moneda_Simbolo() As String
        Get
            Return _Moneda_Simbolo
        End Get
        Set(ByVal Value As String)
            _Moneda_Simbolo = Value
        End Set
    End Property
    Public Property PrimaryColor() As String
        Get
            Return _PrimaryColor
        End Get
        Set(ByVal Value As String)
            _PrimaryColor = Value
        End Set
    End Property
    Public Property ProductContentLabelColor() As String
        Get
            Return _ProductContentLabelColor
        End Get
        Set(ByVal Value As String)
            _ProductContentLabelColor = Value
        End Set
    End Property
    Public Property ProductNavBarActiveLabelColor() As String
        Get
            Return _ProductNavBarActiveLabelColor
        End Get
        Set(ByVal Value As String)
            _ProductNavBarActiveLabelColor = Value
        End Set
    End Property
    Public Property ProductNavBarLabelColor() As String
        Get
            Return _ProductNavBarLabelColor
        End Get
        Set(ByVal Value As String)
            _ProductNavBarLabelColor = Value
        End Set
    End Property
    ''' <summary>
    ''' SecundaryColor keeps this spelling in both the field and the property, so any code that maps
    ''' by name must use it as written.
    ''' </summary>
    Public Property SecundaryColor() As String
        Get
            Return _SecundaryColor
        End Get
        Set(ByVal Value As String)
            _SecundaryColor = Value
        End Set
    End Property
    Public Property Url_Imagenes() As String
        Get
            Return _Url_Imagenes
        End Get
        Set(ByVal Value As String)
            _Url_Imagenes = Value
        End Set
    End Property
    Public Property Time_ImageCarrousel() As String
        Get
            Return _Time_ImageCarrousel
        End Get
        Set(ByVal Value As String)
            _Time_ImageCarrousel = Value
        End Set
    End Property
    Public Property Time_PriceDetail() As String
        Get
            Return _Time_PriceDetail
        End Get
        Set(ByVal Value As String)
            _Time_PriceDetail = Value
        End Set
    End Property

#End Region


End Class
End Namespace
