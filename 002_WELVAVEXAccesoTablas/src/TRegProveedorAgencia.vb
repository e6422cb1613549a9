' Holds one record of sixteen values: integer ids, eight text values, a date, two Boolean flags, a
' Double and an Integer count. Each property stores and returns its field with no validation or
' trimming, so nothing here checks the form of Email, GLN or the other text values. Initialize
' sets a baseline in which every value is zero, False or empty, except Dias_reposicion, which
' starts at 1.
Namespace WELVAVEX.AccesoTablas
Public Class TRegProveedorAgencia

    Private _Emp_Id As Integer
    Private _Prov_Id As Integer
    Private _Agencia_Id As Integer
    Private _Nombre As String
    Private _Cedula As String
    Private _Direccion As String
    ''' <summary>
    ''' Plain string; no format is checked when it is set, and empty text is accepted.
    ''' </summary>
    Private _Email As String
    Private _Fax As String
    Private _Telefono As String
    Private _Administrador As String
    ''' <summary>
    ''' Kept as a string, so leading zeros survive; no length or digit check is applied here.
    ''' </summary>
    Private _GLN As String
    Private _Fec_Actualizacion As Date
    Private _Distribuye As Boolean
    ''' <summary>
    ''' Double with no range check; this class does not fix whether the value is a fraction or a
    ''' percentage.
    ''' </summary>
    Private _Descuento_Financiero As Double
    Private _Dias_reposicion As Integer
    Private _Agencia_Factura_Manual As Boolean

    ''' <summary>
    ''' Initialize sets this flag to False together with Distribuye, so both flags start off.
    ''' </summary>
    Public Property Agencia_Factura_Manual() As Boolean
        Get
            Return _Agencia_Factura_Manual
        End Get
        Set(ByVal Value As Boolean)
            _Agencia_Factura_Manual = Value
        End Set
    End Property
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property
    Public Property Prov_Id() As Integer
        Get
            Return _Prov_Id
        End Get
        Set(ByVal Value As Integer)
            _Prov_Id = Value
        End Set
    End Property

    Public Property Agencia_Id() As Integer
        Get
            Return _Agencia_Id
        End Get
        Set(ByVal Value As Integer)
            _Agencia_Id = Value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property
    Public Property Cedula() As String
        Get
            Return _Cedula
        End Get
        Set(ByVal Value As String)
            _Cedula = Value
        End Set
    End Property
    Public Property Direccion() As String
        Get
            Return _Direccion
        End Get
        Set(ByVal Value As String)
            _Direccion = Value
        End Set
    End Property
    Public Property Email() As String
        Get
            Return _Email
        End Get
        Set(ByVal Value As String)
            _Email = Value
        End Set
    End Property
    Public Property Fax() As String
        Get
            Return _Fax
        End Get
        Set(ByVal Value As String)
            _Fax = Value
        End Set
    End Property
    Public Property Telefono() As String
        Get
            Return _Telefono
        End Get
        Set(ByVal Value As String)
            _Telefono = Value
        End Set
    End Property
    Public Property Administrador() As String
        Get
            Return _Administrador
        End Get
        Set(ByVal Value As String)
            _Administrador = Value
        End Set
    End Property
    Public Property GLN() As String
        Get
            Return _GLN
        End Get
        Set(ByVal Value As String)
            _GLN = Value
        End Set
    End Property
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            _Fec_Actualizacion = Value
        End Set
    End Property
    Public Property Distribuye() As Boolean
        Get
            Return _Distribuye
        End Get
        Set(ByVal Value As Boolean)
            _Distribuye = Value
        End Set
    End Property

    Public Property Descuento_Financiero() As Double
        Get
            Return _Descuento_Financiero
        End Get
        Set(ByVal Value As Double)
            _Descuento_Financiero = Value
        End Set
    End Property

    Public Property Dias_reposicion() As Integer
        Get
            Return _Dias_reposicion
        End Get
        Set(ByVal Value As Integer)
            _Dias_reposicion = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets the fields in a different order from their declaration, but covers all sixteen, so a
    ''' reused instance keeps none of its previous values.
    ''' </summary>
    Sub Initialize()
        _Emp_Id = 0
        _Prov_Id = 0
        _Agencia_Id = 0
        _Nombre = ""
        _Cedula = ""
        _Direccion = ""
        _Email = ""
        _Fax = ""
        _Telefono = ""
        _Administrador = ""
        _GLN = ""
        ' CDate turns the year-first text into 1 January 1900, the placeholder date used by the
        ' reset.
        _Fec_Actualizacion = CDate("1900/01/01")
        _Distribuye = False
        _Agencia_Factura_Manual = False
        _Descuento_Financiero = 0

        ' The only non-zero default: a reset record has Dias_reposicion equal to 1, so code that
        ' treats 0 as unset will not see this field of a reset record as unset.
        _Dias_reposicion = 1
    End Sub
End Class
End Namespace
