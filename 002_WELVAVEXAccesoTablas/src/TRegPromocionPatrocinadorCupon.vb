' Holds one sponsor-coupon promotion header as a set of independent properties: keys, a name, two
' amounts, a policy number, a date and hour window, a last-use date, seven day flags, five Boolean
' options with a factor, an active flag and an update stamp. Each property only stores and returns
' its field, with no checks or cross-field rules, so keeping the values consistent is up to
' callers. Initialize overwrites every field with a fixed baseline. Before it runs, fields hold
' .NET defaults instead, so a record can show two different empty states.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Header of a sponsor-coupon promotion. There is no Initialize, so every flag starts False, every
''' amount starts at 0 and every date starts at 0001-01-01, including Fecha_Final and
''' Fecha_Limite_Uso.
''' </summary>
Public Class TRegPromocionPatrocinadorCupon

#Region "Propiedades"

    Private _Emp_Id As Integer
    ''' <summary>
    ''' Emp_Id and Promocion_Id are stored independently, and nothing here requires them to be
    ''' nonzero or unique; 0 is both their default and their value after Initialize.
    ''' </summary>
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

    Private _Nombre As String
    ''' <summary>
    ''' Holds Nothing until it is assigned or Initialize runs, which sets it to ""; reading
    ''' Nombre.Length before either throws.
    ''' </summary>
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property

    ''' <summary>
    ''' Monto_Cupon and Monto_Genera_Cupon are separate Double amounts. This class sets no relation
    ''' between them.
    ''' </summary>
    Private _Monto_Cupon As Double
    Public Property Monto_Cupon() As Double
        Get
            Return _Monto_Cupon
        End Get
        Set(ByVal Value As Double)
            _Monto_Cupon = Value
        End Set
    End Property

    Private _Monto_Genera_Cupon As Double
    Public Property Monto_Genera_Cupon() As Double
        Get
            Return _Monto_Genera_Cupon
        End Get
        Set(ByVal Value As Double)
            _Monto_Genera_Cupon = Value
        End Set
    End Property

    Private _Politica_Cupon As Integer
    ''' <summary>
    ''' A plain Integer with no range check, so any value is kept; 0 is both the default and the
    ''' reset value, so 0 cannot tell a chosen policy from an unset one.
    ''' </summary>
    Public Property Politica_Cupon() As Integer
        Get
            Return _Politica_Cupon
        End Get
        Set(ByVal Value As Integer)
            _Politica_Cupon = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing here checks that Fecha_Inicio is not after Fecha_Final, or where Fecha_Limite_Uso
    ''' falls relative to either.
    ''' </summary>
    Private _Fecha_Inicio As Date
    Public Property Fecha_Inicio() As Date
        Get
            Return _Fecha_Inicio
        End Get
        Set(ByVal Value As Date)
            _Fecha_Inicio = Value
        End Set
    End Property

    Private _Fecha_Final As Date
    ''' <summary>
    ''' A new instance holds Date.MinValue (0001-01-01) here, while Initialize writes 1900-01-01, so
    ''' a test for "no end date" must accept both values; comparing only to 1900-01-01 misses a
    ''' record that was never initialized.
    ''' </summary>
    Public Property Fecha_Final() As Date
        Get
            Return _Fecha_Final
        End Get
        Set(ByVal Value As Date)
            _Fecha_Final = Value
        End Set
    End Property

    ''' <summary>
    ''' An hour held as Date also carries a date part. Comparing two hours should use TimeOfDay;
    ''' otherwise 09:00 on 1900-01-01 counts as earlier than 08:00 today.
    ''' </summary>
    Private _Hora_Inicio As Date
    Public Property Hora_Inicio() As Date
        Get
            Return _Hora_Inicio
        End Get
        Set(ByVal Value As Date)
            _Hora_Inicio = Value
        End Set
    End Property

    Private _Hora_Final As Date
    ''' <summary>
    ''' After Initialize both hours are 1900-01-01 00:00, so start and end share TimeOfDay 00:00 and
    ''' any window built from them has zero length until they are set.
    ''' </summary>
    Public Property Hora_Final() As Date
        Get
            Return _Hora_Final
        End Get
        Set(ByVal Value As Date)
            _Hora_Final = Value
        End Set
    End Property

    Private _Fecha_Limite_Uso As Date
    ''' <summary>
    ''' Stored apart from Fecha_Final, so setting either one never changes the other.
    ''' </summary>
    Public Property Fecha_Limite_Uso() As Date
        Get
            Return _Fecha_Limite_Uso
        End Get
        Set(ByVal Value As Date)
            _Fecha_Limite_Uso = Value
        End Set
    End Property

    ''' <summary>
    ''' Dia1 to Dia7 are seven independent flags. Nothing here ties a number to a calendar day or
    ''' requires any of them to be True.
    ''' </summary>
    Private _Dia1 As Boolean
    Public Property Dia1() As Boolean
        Get
            Return _Dia1
        End Get
        Set(ByVal Value As Boolean)
            _Dia1 = Value
        End Set
    End Property

    Private _Dia2 As Boolean
    Public Property Dia2() As Boolean
        Get
            Return _Dia2
        End Get
        Set(ByVal Value As Boolean)
            _Dia2 = Value
        End Set
    End Property

    Private _Dia3 As Boolean
    Public Property Dia3() As Boolean
        Get
            Return _Dia3
        End Get
        Set(ByVal Value As Boolean)
            _Dia3 = Value
        End Set
    End Property

    Private _Dia4 As Boolean
    Public Property Dia4() As Boolean
        Get
            Return _Dia4
        End Get
        Set(ByVal Value As Boolean)
            _Dia4 = Value
        End Set
    End Property

    Private _Dia5 As Boolean
    Public Property Dia5() As Boolean
        Get
            Return _Dia5
        End Get
        Set(ByVal Value As Boolean)
            _Dia5 = Value
        End Set
    End Property

    Private _Dia6 As Boolean
    Public Property Dia6() As Boolean
        Get
            Return _Dia6
        End Get
        Set(ByVal Value As Boolean)
            _Dia6 = Value
        End Set
    End Property

    Private _Dia7 As Boolean
    Public Property Dia7() As Boolean
        Get
            Return _Dia7
        End Get
        Set(ByVal Value As Boolean)
            _Dia7 = Value
        End Set
    End Property

    Private _Aplica_Venta_Monedero As Boolean
    ''' <summary>
    ''' This and the next two Aplica_ flags are independent Booleans, each False both by default and
    ''' after Initialize; none of them changes another field.
    ''' </summary>
    Public Property Aplica_Venta_Monedero() As Boolean
        Get
            Return _Aplica_Venta_Monedero
        End Get
        Set(ByVal Value As Boolean)
            _Aplica_Venta_Monedero = Value
        End Set
    End Property

    Private _Aplica_Tipo_Cliente As Boolean
    Public Property Aplica_Tipo_Cliente() As Boolean
        Get
            Return _Aplica_Tipo_Cliente
        End Get
        Set(ByVal Value As Boolean)
            _Aplica_Tipo_Cliente = Value
        End Set
    End Property

    Private _Aplica_Marca_Comercial As Boolean
    Public Property Aplica_Marca_Comercial() As Boolean
        Get
            Return _Aplica_Marca_Comercial
        End Get
        Set(ByVal Value As Boolean)
            _Aplica_Marca_Comercial = Value
        End Set
    End Property

    Private _Acumula_Monedero_Redimir_Cupon As Boolean
    ''' <summary>
    ''' A plain flag, not tied to Monedero_Multiplica_Cupon or Factor_Multiplica_Monedero by
    ''' anything in this class.
    ''' </summary>
    Public Property Acumula_Monedero_Redimir_Cupon() As Boolean
        Get
            Return _Acumula_Monedero_Redimir_Cupon
        End Get
        Set(ByVal Value As Boolean)
            _Acumula_Monedero_Redimir_Cupon = Value
        End Set
    End Property

    Private _Monedero_Multiplica_Cupon As Boolean
    ''' <summary>
    ''' Setting this to True leaves Factor_Multiplica_Monedero unchanged, and that factor is 0 after
    ''' Initialize, so True with a factor of 0 is a combination this class will hold.
    ''' </summary>
    Public Property Monedero_Multiplica_Cupon() As Boolean
        Get
            Return _Monedero_Multiplica_Cupon
        End Get
        Set(ByVal Value As Boolean)
            _Monedero_Multiplica_Cupon = Value
        End Set
    End Property

    ''' <summary>
    ''' Kept even when Monedero_Multiplica_Cupon is False. This class does not link the two.
    ''' </summary>
    Private _Factor_Multiplica_Monedero As Double
    Public Property Factor_Multiplica_Monedero() As Double
        Get
            Return _Factor_Multiplica_Monedero
        End Get
        Set(ByVal Value As Double)
            _Factor_Multiplica_Monedero = Value
        End Set
    End Property

    ''' <summary>
    ''' Activa is False until it is set.
    ''' </summary>
    Private _Activa As Boolean
    Public Property Activa() As Boolean
        Get
            Return _Activa
        End Get
        Set(ByVal Value As Boolean)
            _Activa = Value
        End Set
    End Property

    Private _Fec_Actualizacion As Date
    ''' <summary>
    ''' No other setter touches this stamp; it changes only when assigned directly or reset by
    ''' Initialize.
    ''' </summary>
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            _Fec_Actualizacion = Value
        End Set
    End Property

#End Region

    ' Members part 011 (TPromocionPatrocinadorCupon) reads and writes.
    Public Sub Initialize()
        ' Initialize only assigns, so calling it again gives the same state and it can reset a
        ' reused instance; each CDate("1900/01/01") call produces that date at midnight.
        _Emp_Id = 0
        _Promocion_Id = 0
        ' Set to "" rather than Nothing, so after the reset Nombre.Length returns 0 instead of
        ' throwing.
        _Nombre = ""
        _Monto_Cupon = 0
        _Monto_Genera_Cupon = 0
        _Politica_Cupon = 0
        ' Start and end are reset to the same day, so after Initialize Fecha_Inicio equals
        ' Fecha_Final.
        _Fecha_Inicio = CDate("1900/01/01")
        _Fecha_Final = CDate("1900/01/01")
        _Hora_Inicio = CDate("1900/01/01")
        _Hora_Final = CDate("1900/01/01")
        _Fecha_Limite_Uso = CDate("1900/01/01")
        ' All seven day flags are reset to False, the same as their default, so a reset record has
        ' no day selected.
        _Dia1 = False
        _Dia2 = False
        _Dia3 = False
        _Dia4 = False
        _Dia5 = False
        _Dia6 = False
        _Dia7 = False
        _Aplica_Venta_Monedero = False
        _Aplica_Tipo_Cliente = False
        _Aplica_Marca_Comercial = False
        _Acumula_Monedero_Redimir_Cupon = False
        _Monedero_Multiplica_Cupon = False
        ' Reset to 0 together with Monedero_Multiplica_Cupon = False just above.
        _Factor_Multiplica_Monedero = 0
        _Activa = False
        ' After this line all six Date fields hold 1900-01-01 midnight.
        _Fec_Actualizacion = CDate("1900/01/01")
    End Sub
End Class
End Namespace
