' Holds one sale line: Emp_Id and Suc_Id, the line's own Id and the Venta_Id it belongs to, the
' article id, name and image, and price, quantity, shipping cost, weight and dispatched quantity.
' Properties pass values through unchanged; no totals are computed here, and nothing keeps
' Cantidad_Despacho within Cantidad.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoVentaDetalle

    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Id As Long
    Private _Venta_Id As Long
    Private _Articulo_Id As String
    Private _Articulo_Nombre As String
    ''' <summary>
    ''' Precio and GastoEnvio are Double, while Cantidad, Peso and Cantidad_Despacho are Decimal. In
    ''' VB, multiplying a Decimal by a Double widens to Double, so Precio * Cantidad for 19.99 and 3
    ''' gives a Double with binary rounding, not an exact Decimal.
    ''' </summary>
    Private _Precio As Double
    Private _Cantidad As Decimal

    Private _GastoEnvio As Double
    Private _Peso As Decimal
    ''' <summary>
    ''' Cantidad_Despacho is stored apart from Cantidad, so a line can be partly dispatched, for
    ''' example Cantidad 5 with Cantidad_Despacho 2.
    ''' </summary>
    Private _Cantidad_Despacho As Decimal

    Private _Imagen As String

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Public Property Id() As Long
        Get
            Return _Id
        End Get
        Set(ByVal value As Long)
            _Id = value
        End Set
    End Property

    Public Property Venta_Id() As Long
        Get
            Return _Venta_Id
        End Get
        Set(ByVal value As Long)
            _Venta_Id = value
        End Set
    End Property

    Public Property Articulo_Id() As String
        Get
            Return _Articulo_Id
        End Get
        Set(ByVal value As String)
            _Articulo_Id = value
        End Set
    End Property

    Public Property Articulo_Nombre() As String
        Get
            Return _Articulo_Nombre
        End Get
        Set(ByVal value As String)
            _Articulo_Nombre = value
        End Set
    End Property

    Public Property Precio() As Double
        Get
            Return _Precio
        End Get
        Set(ByVal value As Double)
            _Precio = value
        End Set
    End Property

    Public Property Cantidad() As Decimal
        Get
            Return _Cantidad
        End Get
        Set(ByVal value As Decimal)
            _Cantidad = value
        End Set

    End Property

    Public Property GastoEnvio() As Double
        Get
            Return _GastoEnvio
        End Get
        Set(ByVal value As Double)
            _GastoEnvio = value
        End Set
    End Property

    Public Property Peso() As Decimal
        Get
            Return _Peso
        End Get
        Set(ByVal value As Decimal)
            _Peso = value
        End Set
    End Property

    Public Property Cantidad_Despacho() As Decimal
        Get
            Return _Cantidad_Despacho
        End Get
        Set(ByVal value As Decimal)
            _Cantidad_Despacho = value
        End Set
    End Property

    Public Property Imagen() As String
        Get
            Return _Imagen
        End Get
        Set(ByVal value As String)
            _Imagen = value
        End Set
    End Property

    ''' <summary>
    ''' Zeroes ids and all amounts, and empties the article id, name and image. Id and Venta_Id are
    ''' Long, so the 0 literal widens without loss.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Id = 0
        _Venta_Id = 0
        _Articulo_Id = ""
        _Articulo_Nombre = ""
        _Precio = 0
        _Cantidad = 0
        _GastoEnvio = 0
        _Peso = 0
        _Cantidad_Despacho = 0
        _Imagen = ""
    End Sub


End Class

End Namespace
