' Holds one discount record as typed properties, each backed by a private field and stored or
' returned with no checks. Callers fill it property by property and call Initialize to put every
' field into a known state; until then the string fields are Nothing and the numeric and Boolean
' fields hold their type defaults. Amounts use three numeric types: Decimal for Descuento_Monto,
' Double for Descuento_Porcentaje and Descuento_Anterior, and Integer for Descuento_Precio, so a
' caller combining them has to convert between them.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas
Public Class TRegCls_Descuento

    Private _Descuento_Id As Integer
	''' <summary>
	''' Descuento_Id Integer 
	''' </summary>
    Public Property Descuento_Id() As Integer
        Get
            Return _Descuento_Id
        End Get
        Set(ByVal value As Integer)
            _Descuento_Id = value
        End Set
    End Property

    Private _Tipo_Id As Integer
	''' <summary>
	''' Tipo_Id Integer 
	''' </summary>
    Public Property Tipo_Id() As Integer
        Get
            Return _Tipo_Id
        End Get
        Set(ByVal value As Integer)
            _Tipo_Id = value
        End Set
    End Property

    Private _Descuento_Nombre As String
	''' <summary>
	''' Descuento_Nombre String 
	''' </summary>
    Public Property Descuento_Nombre() As String
        Get
            Return _Descuento_Nombre
        End Get
        Set(ByVal value As String)
            _Descuento_Nombre = value
        End Set
    End Property

    ''' <summary>
    ''' Decimal keeps exact base-ten amounts, unlike the Double used for the percentage and previous
    ''' discount.
    ''' </summary>
    Private _Descuento_Monto As Decimal
	''' <summary>
	''' Descuento_Monto Decimal 
	''' </summary>
    Public Property Descuento_Monto() As Decimal
        Get
            Return _Descuento_Monto
        End Get
        Set(ByVal value As Decimal)
            _Descuento_Monto = value
        End Set
    End Property

    ''' <summary>
    ''' The article id is a String, so ids are kept and compared as text, leading zeros included.
    ''' </summary>
    Private _Articulo_Id As String
	''' <summary>
	''' Articulo_Id String 
	''' </summary>
    Public Property Articulo_Id() As String
        Get
            Return _Articulo_Id
        End Get
        Set(ByVal value As String)
            _Articulo_Id = value
        End Set
    End Property

    Private _Descuento_Porcentaje As Double
	''' <summary>
	''' Descuento_Porcentaje Double 
	''' </summary>
    Public Property Descuento_Porcentaje() As Double
        Get
            Return _Descuento_Porcentaje
        End Get
        Set(ByVal value As Double)
            _Descuento_Porcentaje = value
        End Set
    End Property

    ''' <summary>
    ''' Int16 and Short are the same type in Visual Basic, so the field and property match exactly;
    ''' the range is -32768 to 32767.
    ''' </summary>
    Private _Descuento_Origen As Int16
	''' <summary>
	''' Descuento_Origen Short 
	''' </summary>
    Public Property Descuento_Origen() As Short
        Get
            Return _Descuento_Origen
        End Get
        Set(ByVal value As Short)
            _Descuento_Origen = value
        End Set
    End Property

    Private _Descuento_Precio As Integer
	''' <summary>
	''' Descuento_Precio Integer 
	''' </summary>
    Public Property Descuento_Precio() As Integer
        Get
            Return _Descuento_Precio
        End Get
        Set(ByVal value As Integer)
            _Descuento_Precio = value
        End Set
    End Property

    Private _Descuento_Precio_Default As Boolean
	''' <summary>
	''' Descuento_Precio_Default Boolean 
	''' </summary>
    Public Property Descuento_Precio_Default() As Boolean
        Get
            Return _Descuento_Precio_Default
        End Get
        Set(ByVal value As Boolean)
            _Descuento_Precio_Default = value
        End Set
    End Property
    Private _Aplica_Automatico As Boolean
    ''' <summary>
    ''' Aplica_Automatico Boolean 
    ''' </summary>
    Public Property Aplica_Automatico() As Boolean
        Get
            Return _Aplica_Automatico
        End Get
        Set(ByVal value As Boolean)
            _Aplica_Automatico = value
        End Set
    End Property
    Private _Descuento_Anterior As Double
    ''' <summary>
    ''' Descuento_Anterior Double 
    ''' </summary>
    Public Property Descuento_Anterior() As Double
        Get
            Return _Descuento_Anterior
        End Get
        Set(ByVal value As Double)
            _Descuento_Anterior = value
        End Set
    End Property
    Private _Acumula_Monedero As Boolean
    ''' <summary>
    ''' Acumula_Monedero Boolean 
    ''' </summary>
    Public Property Acumula_Monedero() As Boolean
        Get
            Return _Acumula_Monedero
        End Get
        Set(ByVal value As Boolean)
            _Acumula_Monedero = value
        End Set
    End Property
    ''' <summary>
    ''' Resets every field, so one instance can be reused across rows without values from the
    ''' previous record carrying over. Strings become empty rather than Nothing, which lets callers
    ''' compare or concatenate them without a null check; numbers become 0 and the three flags
    ''' False.
    ''' </summary>
    Public Sub Initialize()
        _Descuento_Id = 0
        _Tipo_Id = 0
        _Descuento_Nombre = ""
        _Descuento_Monto = 0
        _Articulo_Id = ""
        _Descuento_Porcentaje = 0
        _Descuento_Origen = 0
        _Descuento_Precio = 0
        _Descuento_Precio_Default = False
        _Aplica_Automatico = False
        _Descuento_Anterior = 0
        _Acumula_Monedero = False
    End Sub
End Class
End Namespace
