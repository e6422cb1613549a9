' Holds one supplier as plain data. Each private field is exposed through a get/set property that
' stores and returns the value unchanged, with no validation or cross-checks. Initialize is the
' only member with logic: it writes each backing field directly, setting strings to empty text,
' numbers to 0, most flags to False and a few fields to non-zero defaults. Creating an instance
' does not run it, so the defaults apply only after an explicit Initialize. Before that, strings
' are Nothing and Corporativo and Activo are False.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Supplier record. Corporativo, Activo and Dias_reposicion reset to non-zero values, so a reset
''' supplier is not an all-empty record.
''' </summary>
Public Class TRegProveedor
    Private _Emp_Id As Integer
    Private _Prov_Id As Integer
    Private _Categoria_Id As Integer
    Private _SubCategoria_Id As Integer
    ''' <summary>
    ''' Moneda_Id and Pais_Id are plain Integer keys with no lookup or range check here, and both
    ''' read 0 after Initialize.
    ''' </summary>
    Private _Moneda_Id As Integer
    Private _Pais_Id As Integer
    ''' <summary>
    ''' Nombre and Razon_Social are separate strings, and nothing here fills one from the other.
    ''' </summary>
    Private _Nombre As String
    Private _Cedula As String
    Private _Direccion As String
    Private _Email As String
    Private _Fax As String
    Private _Telefono As String
    ''' <summary>
    ''' URL, Email, Fax and Telefono are free strings, and no format is checked on any of them.
    ''' </summary>
    Private _URL As String
    Private _Razon_Social As String
    ''' <summary>
    ''' Extranjero is stored independently of Pais_Id, so a foreign flag and a country id can
    ''' disagree without any error from this class.
    ''' </summary>
    Private _Extranjero As Boolean
    ''' <summary>
    ''' Five free-text slots with no fixed meaning in this class.
    ''' </summary>
    Private _Custom1 As String
    Private _Custom2 As String
    Private _Custom3 As String
    Private _Custom4 As String
    Private _Custom5 As String
    Private _Corporativo As Boolean
    Private _GLN As String
    Private _Cadena_Id As Integer
    ''' <summary>
    ''' Cadena_Nombre is stored beside Cadena_Id, and nothing here keeps the two consistent.
    ''' </summary>
    Private _Cadena_Nombre As String

    Private _Distribuye As Boolean
    ''' <summary>
    ''' Descuento_Financiero is a Double, and this class enforces no range or unit on it.
    ''' </summary>
    Private _Descuento_Financiero As Double
    Private _Dias_reposicion As Integer

    ''' <summary>
    ''' Codigo_Interfaz is kept as text with no uniqueness or format rule in this class.
    ''' </summary>
    Private _Codigo_Interfaz As String
    Private _Activo As Boolean
    ''' <summary>
    ''' Clasificacion_Id and Tipo_Compra are plain Integers whose codes are not defined here, and
    ''' both reset to 0.
    ''' </summary>
    Private _Clasificacion_Id As Integer
    Private _Tipo_Compra As Integer
    ''' <summary>
    ''' Dias_VencimientoCompra resets to 0 while Dias_reposicion resets to 1.
    ''' </summary>
    Private _Dias_VencimientoCompra As Integer

    ''' <summary>
    ''' Declared ahead of the other properties, out of field order. Like every setter here, it
    ''' stores whatever it is given, so assigning Nothing brings back Nothing for a String that
    ''' Initialize had set to empty text.
    ''' </summary>
    Public Property Cadena_Nombre As String
        Get
            Return _Cadena_Nombre
        End Get
        Set(value As String)
            _Cadena_Nombre = value
        End Set
    End Property

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Prov_Id As Integer
        Get
            Return _Prov_Id
        End Get
        Set(value As Integer)
            _Prov_Id = value
        End Set
    End Property

    Public Property Categoria_Id As Integer
        Get
            Return _Categoria_Id
        End Get
        Set(value As Integer)
            _Categoria_Id = value
        End Set
    End Property

    Public Property SubCategoria_Id As Integer
        Get
            Return _SubCategoria_Id
        End Get
        Set(value As Integer)
            _SubCategoria_Id = value
        End Set
    End Property

    Public Property Moneda_Id As Integer
        Get
            Return _Moneda_Id
        End Get
        Set(value As Integer)
            _Moneda_Id = value
        End Set
    End Property

    Public Property Pais_Id As Integer
        Get
            Return _Pais_Id
        End Get
        Set(value As Integer)
            _Pais_Id = value
        End Set
    End Property

    Public Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            _Nombre = value
        End Set
    End Property

    Public Property Cedula As String
        Get
            Return _Cedula
        End Get
        Set(value As String)
            _Cedula = value
        End Set
    End Property

    Public Property Direccion As String
        Get
            Return _Direccion
        End Get
        Set(value As String)
            _Direccion = value
        End Set
    End Property

    Public Property Email As String
        Get
            Return _Email
        End Get
        Set(value As String)
            _Email = value
        End Set
    End Property

    Public Property Fax As String
        Get
            Return _Fax
        End Get
        Set(value As String)
            _Fax = value
        End Set
    End Property

    Public Property Telefono As String
        Get
            Return _Telefono
        End Get
        Set(value As String)
            _Telefono = value
        End Set
    End Property

    Public Property URL As String
        Get
            Return _URL
        End Get
        Set(value As String)
            _URL = value
        End Set
    End Property

    Public Property Razon_Social As String
        Get
            Return _Razon_Social
        End Get
        Set(value As String)
            _Razon_Social = value
        End Set
    End Property

    Public Property Extranjero As Boolean
        Get
            Return _Extranjero
        End Get
        Set(value As Boolean)
            _Extranjero = value
        End Set
    End Property

    Public Property Custom1 As String
        Get
            Return _Custom1
        End Get
        Set(value As String)
            _Custom1 = value
        End Set
    End Property

    Public Property Custom2 As String
        Get
            Return _Custom2
        End Get
        Set(value As String)
            _Custom2 = value
        End Set
    End Property

    Public Property Custom3 As String
        Get
            Return _Custom3
        End Get
        Set(value As String)
            _Custom3 = value
        End Set
    End Property

    Public Property Custom4 As String
        Get
            Return _Custom4
        End Get
        Set(value As String)
            _Custom4 = value
        End Set
    End Property

    Public Property Custom5 As String
        Get
            Return _Custom5
        End Get
        Set(value As String)
            _Custom5 = value
        End Set
    End Property

    ''' <summary>
    ''' Example: reading Corporativo right after New TRegProveedor gives False, while New followed
    ''' by Initialize gives True. The same split holds for Activo.
    ''' </summary>
    Public Property Corporativo As Boolean
        Get
            Return _Corporativo
        End Get
        Set(value As Boolean)
            _Corporativo = value
        End Set
    End Property

    ''' <summary>
    ''' GLN is kept as a String, so leading zeros survive. No length or check digit is validated
    ''' here.
    ''' </summary>
    Public Property GLN As String
        Get
            Return _GLN
        End Get
        Set(value As String)
            _GLN = value
        End Set
    End Property

    Public Property Cadena_Id As Integer
        Get
            Return _Cadena_Id
        End Get
        Set(value As Integer)
            _Cadena_Id = value
        End Set
    End Property

    Public Property Distribuye As Boolean
        Get
            Return _Distribuye
        End Get
        Set(value As Boolean)
            _Distribuye = value
        End Set
    End Property

    ''' <summary>
    ''' As a Double, the setter takes fractional values such as 2.5 and stores them without
    ''' rounding.
    ''' </summary>
    Public Property Descuento_Financiero As Double
        Get
            Return _Descuento_Financiero
        End Get
        Set(value As Double)
            _Descuento_Financiero = value
        End Set
    End Property

    ''' <summary>
    ''' The setter accepts 0 or negative day counts as given. Only Initialize applies the default of
    ''' 1.
    ''' </summary>
    Public Property Dias_reposicion As Integer
        Get
            Return _Dias_reposicion
        End Get
        Set(value As Integer)
            _Dias_reposicion = value
        End Set
    End Property

    Public Property Codigo_Interfaz As String
        Get
            Return _Codigo_Interfaz
        End Get
        Set(value As String)
            _Codigo_Interfaz = value
        End Set
    End Property

    ''' <summary>
    ''' Activo is only a stored flag, and nothing in this class filters or refuses work on an
    ''' inactive supplier.
    ''' </summary>
    Public Property Activo As Boolean
        Get
            Return _Activo
        End Get
        Set(value As Boolean)
            _Activo = value
        End Set
    End Property

    Public Property Clasificacion_Id As Integer
        Get
            Return _Clasificacion_Id
        End Get
        Set(value As Integer)
            _Clasificacion_Id = value
        End Set
    End Property

    Public Property Tipo_Compra As Integer
        Get
            Return _Tipo_Compra
        End Get
        Set(value As Integer)
            _Tipo_Compra = value
        End Set
    End Property

    ''' <summary>
    ''' Read and written without reference to Dias_reposicion, so the two day counts are independent
    ''' of each other.
    ''' </summary>
    Public Property Dias_VencimientoCompra As Integer
        Get
            Return _Dias_VencimientoCompra
        End Get
        Set(value As Integer)
            _Dias_VencimientoCompra = value
        End Set
    End Property


    ''' <summary>
    ''' This resets every field. A field added to the class must also be added here. Otherwise it
    ''' keeps Nothing or 0 on a fresh instance and keeps its old value on a reused one.
    ''' </summary>
    Public Sub Initialize()
        ' Writes the backing fields rather than the properties. The setters do nothing extra, so
        ' the result is the same either way.
        Me._Emp_Id = 0
        Me._Prov_Id = 0
        Me._Categoria_Id = 0
        Me._SubCategoria_Id = 0
        Me._Moneda_Id = 0
        Me._Pais_Id = 0
        ' String fields get empty text, so after a reset none of them is Nothing until a caller
        ' assigns Nothing through a setter.
        Me._Nombre = ""
        Me._Cedula = ""
        Me._Direccion = ""
        Me._Email = ""
        Me._Fax = ""
        Me._Telefono = ""
        Me._URL = ""
        Me._Razon_Social = ""
        Me._Extranjero = False
        Me._Custom1 = ""
        Me._Custom2 = ""
        Me._Custom3 = ""
        Me._Custom4 = ""
        Me._Custom5 = ""
        ' Cadena_Nombre is cleared here and Cadena_Id below, so a reset record names no chain in
        ' either field.
        Me._Cadena_Nombre = ""
        ' A reset supplier is corporate by default.
        Me._Corporativo = True
        Me._GLN = ""
        Me._Cadena_Id = 0
        ' Distribuye, like Extranjero, resets to False, unlike Corporativo and Activo.
        Me._Distribuye = False
        Me._Descuento_Financiero = 0.0
        ' Replenishment days default to 1, not 0.
        Me._Dias_reposicion = 1
        Me._Codigo_Interfaz = ""
        ' A reset supplier is active, unlike TRegSucursal, whose Activo resets to False.
        Me._Activo = True
        Me._Clasificacion_Id = 0
        Me._Tipo_Compra = 0
        Me._Dias_VencimientoCompra = 0
    End Sub
End Class
End Namespace
