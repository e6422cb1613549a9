' Holds one order row as a mutable data holder: private fields, a pass-through property for each,
' and Initialize, which writes a default into every field. No getter or setter validates, converts
' or links values, so any consistency between fields rests with the callers. A fresh instance has
' Nothing in its String fields, False in Articulo_Activo and Date.MinValue in FechaCreacion until
' Initialize runs. Callers that expect empty strings and an active article must therefore call
' Initialize first.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Flat order record. One instance holds the order's customer, delivery location, amounts, status
''' and card fields together with a single article's fields.
''' </summary>
Public Class TRegEcoOrden
    ''' <summary>
    ''' Emp_Id, Suc_Id and Id are plain Integers with no checks; after Initialize all three are 0,
    ''' which the record itself cannot tell apart from an id that really is 0.
    ''' </summary>
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Id As Integer
    ''' <summary>
    ''' Int64, the same width as Socio_Id in the viewed-item history record.
    ''' </summary>
    Private _Socio_Id As Int64
    ''' <summary>
    ''' Ubicacion_Id and Ubicacion_Direccion_Id are stored independently of each other and of the
    ''' Ubicacion_ text fields, so changing an id leaves the name, locality and other text as they
    ''' were.
    ''' </summary>
    Private _Ubicacion_Id As Integer
    Private _Ubicacion_Direccion_Id As Integer
    Private _Ubicacion_Nombre As String
    ''' <summary>
    ''' Four region levels, one more than the shipping-cost records carry.
    ''' </summary>
    Private _Nivel1_Id As Integer
    Private _Nivel2_Id As Integer
    Private _Nivel3_Id As Integer
    Private _Nivel4_Id As Integer
    ''' <summary>
    ''' Locality, neighborhood, side, directions, remarks, company and postal code are free text.
    ''' Initialize sets each to "" so they can be written out without null checks.
    ''' </summary>
    Private _Ubicacion_Localidad As String
    Private _Ubicacion_Num_Localidad As String
    Private _Ubicacion_Barrio As String
    Private _Ubicacion_Lado As String
    Private _Ubicacion_Senas As String
    Private _Ubicacion_Observaciones As String
    Private _Ubicacion_Compania As String
    Private _Ubicacion_Codigo_Postal As String
    Private _SubTotal As Double
    Private _GastosEnvio As Double
    Private _Total As Double
    Private _Forma_Pago_Id As Integer
    Private _Estado As String
    ''' <summary>
    ''' Date is a value type, so FechaCreacion can never be Nothing; before Initialize it holds
    ''' Date.MinValue, and afterwards it holds the value Initialize converts from its literal.
    ''' </summary>
    Private _FechaCreacion As Date
    Private _Articulo_Id As String
    Private _Articulo_Nombre As String
    Private _Articulo_Imagen As String
    Private _Articulo_Activo As Boolean
    Private _Precio As Double
    ''' <summary>
    ''' Cantidad and Cantidad_Despacho are Decimal while Precio is Double; in VB an expression such
    ''' as Precio * Cantidad widens the Decimal to Double, so 2.5 * 3D yields the Double 7.5.
    ''' </summary>
    Private _Cantidad As Decimal
    Private _Cantidad_Despacho As Decimal
    Private _Venta_Id As Int64
    Private _NumTarjeta As String
    Private _TipoTarjeta As String
#Region "Socio"
    ''' <summary>
    ''' Setting Suc_Id or Emp_Id has no side effects; the record does not check that either value,
    ''' or Id, refers to anything that exists.
    ''' </summary>
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    ''' <summary>
    ''' The setter only stores the value; assigning a new Id does not clear the article, amount or
    ''' card fields, so reusing an instance for another order needs Initialize first or every field
    ''' set again.
    ''' </summary>
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value

        End Set
    End Property

    Public Property Socio_Id() As Int64
        Get
            Return _Socio_Id
        End Get
        Set(ByVal value As Int64)
            _Socio_Id = value
        End Set
    End Property
#End Region

#Region "Ubicacion"
    Public Property Ubicacion_Direccion_Id() As Integer
        Get
            Return _Ubicacion_Direccion_Id
        End Get
        Set(ByVal value As Integer)
            _Ubicacion_Direccion_Id = value
        End Set
    End Property

    Public Property Ubicacion_Id() As Integer
        Get
            Return _Ubicacion_Id
        End Get
        Set(ByVal value As Integer)
            _Ubicacion_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Holds Nothing on a new instance and "" after Initialize; VB string concatenation with &amp;
    ''' treats both alike, but calling a member such as Length on Nothing throws.
    ''' </summary>
    Public Property Ubicacion_Nombre() As String
        Get
            Return _Ubicacion_Nombre
        End Get
        Set(ByVal value As String)
            _Ubicacion_Nombre = value
        End Set
    End Property

    ''' <summary>
    ''' Nivel1_Id to Nivel4_Id are four independent Integers; nothing enforces that a lower level
    ''' belongs to the higher one or that levels are filled in order, so 0 in Nivel2_Id alongside a
    ''' value in Nivel3_Id is accepted.
    ''' </summary>
    Public Property Nivel1_Id() As Integer
        Get
            Return _Nivel1_Id
        End Get
        Set(ByVal value As Integer)
            _Nivel1_Id = value
        End Set
    End Property

    Public Property Nivel2_Id() As Integer
        Get
            Return _Nivel2_Id
        End Get
        Set(ByVal value As Integer)
            _Nivel2_Id = value
        End Set
    End Property

    Public Property Nivel3_Id() As Integer
        Get
            Return _Nivel3_Id
        End Get
        Set(ByVal value As Integer)
            _Nivel3_Id = value
        End Set
    End Property

    Public Property Nivel4_Id() As Integer
        Get
            Return _Nivel4_Id
        End Get
        Set(ByVal value As Integer)
            _Nivel4_Id = value
        End Set
    End Property

    Public Property Ubicacion_Localidad() As String
        Get
            Return _Ubicacion_Localidad
        End Get
        Set(ByVal value As String)
            _Ubicacion_Localidad = value
        End Set
    End Property

    Public Property Ubicacion_Num_Localidad() As String
        Get
            Return _Ubicacion_Num_Localidad
        End Get
        Set(ByVal value As String)
            _Ubicacion_Num_Localidad = value
        End Set
    End Property

    Public Property Ubicacion_Barrio() As String
        Get
            Return _Ubicacion_Barrio
        End Get
        Set(ByVal value As String)
            _Ubicacion_Barrio = value
        End Set
    End Property

    Public Property Ubicacion_Lado() As String
        Get
            Return _Ubicacion_Lado
        End Get
        Set(ByVal value As String)
            _Ubicacion_Lado = value
        End Set
    End Property

    Public Property Ubicacion_Senas() As String
        Get
            Return _Ubicacion_Senas
        End Get
        Set(ByVal value As String)
            _Ubicacion_Senas = value
        End Set
    End Property

    Public Property Ubicacion_Observaciones() As String
        Get
            Return _Ubicacion_Observaciones
        End Get
        Set(ByVal value As String)
            _Ubicacion_Observaciones = value
        End Set
    End Property

    Public Property Ubicacion_Compania() As String
        Get
            Return _Ubicacion_Compania
        End Get
        Set(ByVal value As String)
            _Ubicacion_Compania = value
        End Set
    End Property

    Public Property Ubicacion_Codigo_Postal() As String
        Get
            Return _Ubicacion_Codigo_Postal
        End Get
        Set(ByVal value As String)
            _Ubicacion_Codigo_Postal = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' SubTotal, GastoEnvio and Total are three stored amounts. Setting one does not recompute the
    ''' others, so callers set each one.
    ''' </summary>
    Public Property SubTotal() As Double
        Get
            Return _SubTotal
        End Get
        Set(ByVal value As Double)
            _SubTotal = value
        End Set
    End Property

    ''' <summary>
    ''' The public name GastoEnvio is backed by the field _GastosEnvio.
    ''' </summary>
    Public Property GastoEnvio() As Double
        Get
            Return _GastosEnvio
        End Get
        Set(ByVal value As Double)
            _GastosEnvio = value
        End Set
    End Property

    ''' <summary>
    ''' Total is not derived: with SubTotal 100 and GastoEnvio 15 it keeps whatever was last stored,
    ''' 0 after Initialize, until a caller sets it to 115 here.
    ''' </summary>
    Public Property Total() As Double
        Get
            Return _Total
        End Get
        Set(ByVal value As Double)
            _Total = value
        End Set
    End Property

    Public Property Forma_Pago_Id() As Integer
        Get
            Return _Forma_Pago_Id
        End Get
        Set(ByVal value As Integer)
            _Forma_Pago_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Status is free text. Nothing in this record restricts its values.
    ''' </summary>
    Public Property Estado() As String
        Get
            Return _Estado
        End Get
        Set(ByVal value As String)
            _Estado = value
        End Set
    End Property

    Public Property FechaCreacion() As Date
        Get
            Return _FechaCreacion
        End Get
        Set(ByVal value As Date)
            _FechaCreacion = value
        End Set
    End Property

#Region "Articulo"
    ''' <summary>
    ''' Articulo_Id is text, not a number, so ids with leading zeros or letters keep their exact
    ''' form, and "" after Initialize is its empty value.
    ''' </summary>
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

    Public Property Articulo_Imagen() As String
        Get
            Return _Articulo_Imagen
        End Get
        Set(ByVal value As String)
            _Articulo_Imagen = value
        End Set
    End Property

    Public Property Articulo_Activo() As Boolean
        Get
            Return _Articulo_Activo
        End Get
        Set(ByVal value As Boolean)
            _Articulo_Activo = value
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

    ''' <summary>
    ''' Decimal rather than Integer, so fractional quantities survive. Cantidad_Despacho is a
    ''' separate field, so the dispatched amount can differ from Cantidad.
    ''' </summary>
    Public Property Cantidad() As Decimal
        Get
            Return _Cantidad
        End Get
        Set(ByVal value As Decimal)
            _Cantidad = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing ties Cantidad_Despacho to Cantidad: a value above Cantidad or below zero is stored
    ''' as given.
    ''' </summary>
    Public Property Cantidad_Despacho() As Decimal
        Get
            Return _Cantidad_Despacho
        End Get
        Set(ByVal value As Decimal)
            _Cantidad_Despacho = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Int64. Initialize resets it to 0.
    ''' </summary>
    Public Property Venta_Id() As Int64
        Get
            Return _Venta_Id
        End Get
        Set(ByVal value As Int64)
            _Venta_Id = value
        End Set
    End Property

#Region "Tarjeta"
    ''' <summary>
    ''' Card number and card type are held as text, so leading zeros in the number are kept.
    ''' </summary>
    Public Property NumeroTarjeta As String
        Get
            Return _NumTarjeta
        End Get
        Set(ByVal value As String)
            _NumTarjeta = value
        End Set
    End Property

    ''' <summary>
    ''' TipoTarjeta is not derived from NumeroTarjeta; the two strings are set independently and may
    ''' disagree.
    ''' </summary>
    Public Property TipoTarjeta As String
        Get
            Return _TipoTarjeta
        End Get
        Set(ByVal value As String)
            _TipoTarjeta = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Resets the order for reuse. Articulo_Activo comes back True, not False, so a cleared record
    ''' reads as an active article.
    ''' </summary>
    Sub Initialize()
        ' A Sub declared without an access modifier in a class is Public. Each assignment replaces
        ' the old value outright, so calling Initialize twice leaves the same state as calling it
        ' once.
        _Emp_Id = 0
        _Suc_Id = 0
        _Id = 0
        _Socio_Id = 0
        _Ubicacion_Id = 0
        _Ubicacion_Direccion_Id = 0
        ' Strings get "" rather than Nothing, so after this call every String property returns an
        ' empty string until a caller sets it.
        _Ubicacion_Nombre = ""
        _Nivel1_Id = 0
        _Nivel2_Id = 0
        _Nivel3_Id = 0
        _Nivel4_Id = 0
        _Ubicacion_Localidad = ""
        _Ubicacion_Num_Localidad = ""
        _Ubicacion_Barrio = ""
        _Ubicacion_Lado = ""
        _Ubicacion_Senas = ""
        _Ubicacion_Observaciones = ""
        _Ubicacion_Compania = ""
        _Ubicacion_Codigo_Postal = ""
        ' The three amounts are zeroed together, so SubTotal + GastoEnvio = Total (0 + 0 = 0)
        ' holds right after a reset; setting them one by one later does not keep that relation.
        _SubTotal = 0
        _GastosEnvio = 0
        _Total = 0
        _Forma_Pago_Id = 0
        _Estado = ""
        ' The string literal is converted to a Date at run time, which compiles only with Option
        ' Strict Off; its day and month are equal, so reading it day-first or month-first gives
        ' the same Date.
        _FechaCreacion = "01/01/1900"
        _Articulo_Id = ""
        _Articulo_Nombre = ""
        _Articulo_Imagen = ""
        _Articulo_Activo = True
        _Precio = 0
        _Cantidad = 0
        _Cantidad_Despacho = 0
        _Venta_Id = 0
        ' The card strings are cleared too, so a reused instance does not carry the previous
        ' order's card number or type into the next order.
        _NumTarjeta = ""
        _TipoTarjeta = ""
    End Sub
End Class
End Namespace
