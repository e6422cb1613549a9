' Represents one line of a cart: the article, its name and image, the quantity, a price, an
' available quantity and a sale-active flag. The public names Detalle, Carrito and Articulo map to
' the fields _Detallae_Id, _Carrito_Id and _Articulo_Id. The available quantity is kept in a
' String field behind an Integer property, so it is converted on each access. Call Initialize so
' text fields are empty instead of Nothing.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoCarritoDetalle
    Private _Detallae_Id As Integer
    Private _Carrito_Id As Integer
    Private _Articulo_Id As String
    Private _Articulo_Nombre As String
    Private _Cantidad As Integer
    ''' <summary>
    ''' The price is a Double. A line amount derived from it, such as 3 times 0.1, carries binary
    ''' rounding, giving 0.30000000000000004 rather than 0.3.
    ''' </summary>
    Private _Precio As Double
    Private _Imagen As String
    ''' <summary>
    ''' Stored as text, while the CantidadDisponible property is Integer. Writing 12 stores "12",
    ''' and reading converts it back to 12.
    ''' </summary>
    Private _Cantidad_Disponible As String
    Private _Activo_Venta As Boolean

    Public Property Detalle() As Integer
        Get
            Return Me._Detallae_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Detallae_Id = Value
        End Set
    End Property
    Public Property Carrito() As Integer
        Get
            Return Me._Carrito_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Carrito_Id = Value
        End Set
    End Property
    Public Property Articulo() As String
        Get
            Return Me._Articulo_Id
        End Get
        Set(ByVal Value As String)
            Me._Articulo_Id = Value
        End Set
    End Property

    Public Property ArticuloNombre() As String
        Get
            Return Me._Articulo_Nombre
        End Get
        Set(ByVal Value As String)
            Me._Articulo_Nombre = Value
        End Set
    End Property

    Public Property Cantidad() As Integer
        Get
            Return Me._Cantidad
        End Get
        Set(ByVal Value As Integer)
            Me._Cantidad = Value
        End Set
    End Property

    Public Property Precio() As Double
        Get
            Return Me._Precio
        End Get
        Set(ByVal Value As Double)
            Me._Precio = Value
        End Set
    End Property
    Public Property Imagen() As String
        Get
            Return Me._Imagen
        End Get
        Set(ByVal Value As String)
            Me._Imagen = Value
        End Set
    End Property
    Public Property CantidadDisponible() As Integer
        Get
            Return Me._Cantidad_Disponible
        End Get
        Set(ByVal Value As Integer)
            Me._Cantidad_Disponible = Value
        End Set
    End Property

    ''' <summary>
    ''' A False value is also what Initialize leaves, so a reset line cannot be told apart from an
    ''' inactive one by this flag alone.
    ''' </summary>
    Public Property ActivoVenta() As Boolean
        Get
            Return Me._Activo_Venta
        End Get
        Set(ByVal Value As Boolean)
            Me._Activo_Venta = Value
        End Set
    End Property

    ''' <summary>
    ''' Zeroes the ids, quantity and price, empties the article and image text, and clears the flag.
    ''' Assigning 0 to _Cantidad_Disponible stores the text "0".
    ''' </summary>
    Public Sub Initialize()
        Me._Detallae_Id = 0
        Me._Carrito_Id = 0
        Me._Articulo_Id = ""
        Me._Articulo_Nombre = ""
        Me._Cantidad = 0
        Me._Precio = 0.0
        Me._Imagen = ""
        Me._Cantidad_Disponible = 0
        Me._Activo_Venta = False
    End Sub

End Class
End Namespace
