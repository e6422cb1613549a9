' Holds one detail line of an exterior order as plain in-memory state: four integer keys (Emp_Id,
' Suc_Id, Orden_Id, Detalle_Id), article data, quantities, cost and tax amounts, an exchange rate
' and a status text. Each public property reads or writes exactly one private field. No member
' computes, validates or links one value to another, so an amount such as Total is only what a
' caller last stored. Initialize is the single method and writes a fixed default into every field.
' A new instance instead starts with .NET defaults (Nothing for strings, Date.MinValue for Fecha)
' until Initialize is called.
Namespace WELVAVEX.AccesoTablas
Public Class TRegOrdenExteriorDetalle
    ''' <summary>
    ''' The four integer keys identify the line only by convention; nothing here enforces
    ''' uniqueness, so two instances may carry identical keys.
    ''' </summary>
    Dim _Emp_Id As Integer
    Dim _Suc_Id As Integer
    Dim _Orden_Id As Integer
    Dim _Detalle_Id As Integer
    ''' <summary>
    ''' The article code is held as text, so a value such as "007" keeps its leading zeros, unlike
    ''' the integer keys above.
    ''' </summary>
    Dim _Articulo_Id As String
    Dim _Articulo_Nombre As String
    ''' <summary>
    ''' Stored as String like the Nauca_Id property, so the code is kept exactly as given.
    ''' </summary>
    Dim _Nauca_Id As String
    Dim _Transito As Boolean
    ''' <summary>
    ''' Fecha reads Date.MinValue on a new instance and 1900/01/01 only after Initialize, so code
    ''' that tests for an unset date must know which of the two resets was applied.
    ''' </summary>
    Dim _Fecha As Date
    ''' <summary>
    ''' The quantity fields are Double and keep fractions exactly as assigned; Articulo_Decimales is
    ''' a separate flag, and nothing here rounds Cantidad when that flag is False.
    ''' </summary>
    Dim _Bulto As Double
    Dim _Cantidad As Double
    Dim _Cancelado As Double
    Dim _Recibido As Double
    Dim _Desalmacenado As Double
    Dim _Sugerido As Double
    Dim _Bonifica As Double
    Dim _Factor_Unitario As Integer
    Dim _Costo_Bruto As Double
    ''' <summary>
    ''' Each percentage and its amount (Porc_Descuento and Descuento, Porc_ProntoPago and
    ''' ProntoPago, Porc_Impuesto and Impuesto) are independent fields; changing a percentage leaves
    ''' its amount and Costo_Neto untouched, so callers must keep the pairs consistent.
    ''' </summary>
    Dim _Porc_Descuento As Double
    Dim _Descuento As Double
    Dim _Porc_ProntoPago As Double
    Dim _ProntoPago As Double
    Dim _Costo_Neto As Double
    Dim _Porc_Impuesto As Double
    Dim _Impuesto As Double
    ''' <summary>
    ''' The subtotals and Total are stored rather than derived; for example, setting Cantidad to 10
    ''' and Costo_Neto to 5 leaves SubTotal_Neto at whatever was last assigned, not 50.
    ''' </summary>
    Dim _SubTotal_Bruto As Double
    Dim _SubTotal_Neto As Double
    Dim _Total As Double
    Dim _Estado As String
    ''' <summary>
    ''' No conversion between Costo_Neto and Costo_Neto_Dolar happens here, and Tipo_Cambio is 0
    ''' after Initialize, so a caller dividing by it gets Infinity or NaN rather than an exception.
    ''' </summary>
    Dim _Costo_Neto_Dolar As Double
    Dim _Tipo_Cambio As Double
    Dim _Pedido_Especial As Double
    Dim _Almacen_Fiscal As Double
    Dim _Cubicaje As Double
    Dim _Articulo_Decimales As Boolean


    ''' <summary>
    ''' Each getter returns its value by assigning to the property name, the older VB alternative to
    ''' Return; each setter stores the value unchanged, with no range or null checks.
    ''' </summary>
    Public Property Emp_Id As Integer
        Get
            Emp_Id = _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Public Property Suc_Id As Integer
        Get
            Suc_Id = _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property
    Public Property Orden_Id As Integer
        Get
            Orden_Id = _Orden_Id
        End Get
        Set(ByVal value As Integer)
            _Orden_Id = value
        End Set
    End Property
    Public Property Detalle_Id As Integer
        Get
            Detalle_Id = _Detalle_Id
        End Get
        Set(ByVal value As Integer)
            _Detalle_Id = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing is accepted and stored as is, so after such a set the property returns Nothing
    ''' rather than the empty string that Initialize writes.
    ''' </summary>
    Public Property Articulo_Id As String
        Get
            Articulo_Id = _Articulo_Id
        End Get
        Set(ByVal value As String)
            _Articulo_Id = value
        End Set
    End Property
    Public Property Articulo_Nombre As String
        Get
            Articulo_Nombre = _Articulo_Nombre
        End Get
        Set(ByVal value As String)
            _Articulo_Nombre = value
        End Set
    End Property
    ''' <summary>
    ''' The string is kept as given, so "0123" reads back as "0123" and separators are preserved.
    ''' After Initialize this returns "0", not an empty string.
    ''' </summary>
    Public Property Nauca_Id As String
        Get

            Nauca_Id = _Nauca_Id
        End Get
        Set(ByVal value As String)
            _Nauca_Id = value
        End Set
    End Property
    Public Property Transito As Boolean
        Get
            Transito = _Transito
        End Get
        Set(ByVal value As Boolean)
            _Transito = value
        End Set
    End Property
    Public Property Fecha As Date
        Get
            Fecha = _Fecha
        End Get
        Set(ByVal value As Date)
            _Fecha = value
        End Set
    End Property
    Public Property Bulto As Double
        Get
            Bulto = _Bulto
        End Get
        Set(ByVal value As Double)
            _Bulto = value
        End Set
    End Property
    Public Property Cantidad As Double
        Get
            Cantidad = _Cantidad
        End Get
        Set(ByVal value As Double)
            _Cantidad = value
        End Set
    End Property
    Public Property Cancelado As Double
        Get
            Cancelado = _Cancelado
        End Get
        Set(ByVal value As Double)
            _Cancelado = value
        End Set
    End Property
    Public Property Recibido As Double
        Get
            Recibido = _Recibido
        End Get
        Set(ByVal value As Double)
            _Recibido = value
        End Set
    End Property
    Public Property Desalmacenado As Double
        Get
            Desalmacenado = _Desalmacenado
        End Get
        Set(ByVal value As Double)
            _Desalmacenado = value
        End Set
    End Property
    Public Property Sugerido As Double
        Get
            Sugerido = _Sugerido
        End Get
        Set(ByVal value As Double)
            _Sugerido = value
        End Set
    End Property
    Public Property Bonifica As Double
        Get
            Bonifica = _Bonifica
        End Get
        Set(ByVal value As Double)
            _Bonifica = value
        End Set
    End Property
    ''' <summary>
    ''' Because quantities elsewhere are Double, a caller may assign a fractional value here;
    ''' implicit conversion to Integer uses banker's rounding, so 2.5 becomes 2 and 3.5 becomes 4.
    ''' </summary>
    Public Property Factor_Unitario As Integer
        Get
            Factor_Unitario = _Factor_Unitario
        End Get
        Set(ByVal value As Integer)
            _Factor_Unitario = value
        End Set
    End Property
    Public Property Costo_Bruto As Double
        Get
            Costo_Bruto = _Costo_Bruto
        End Get
        Set(ByVal value As Double)
            _Costo_Bruto = value
        End Set
    End Property
    Public Property Porc_Descuento As Double
        Get
            Porc_Descuento = _Porc_Descuento
        End Get
        Set(ByVal value As Double)
            _Porc_Descuento = value
        End Set
    End Property
    Public Property Descuento As Double
        Get
            Descuento = _Descuento
        End Get
        Set(ByVal value As Double)
            _Descuento = value
        End Set
    End Property
    Public Property Porc_ProntoPago As Double
        Get
            Porc_ProntoPago = _Porc_ProntoPago
        End Get
        Set(ByVal value As Double)
            _Porc_ProntoPago = value
        End Set
    End Property
    Public Property ProntoPago As Double
        Get
            ProntoPago = _ProntoPago
        End Get
        Set(ByVal value As Double)
            _ProntoPago = value
        End Set
    End Property
    Public Property Costo_Neto As Double
        Get
            Costo_Neto = _Costo_Neto
        End Get
        Set(ByVal value As Double)
            _Costo_Neto = value
        End Set
    End Property
    Public Property Porc_Impuesto As Double
        Get
            Porc_Impuesto = _Porc_Impuesto
        End Get
        Set(ByVal value As Double)
            _Porc_Impuesto = value
        End Set
    End Property
    Public Property Impuesto As Double
        Get
            Impuesto = _Impuesto
        End Get
        Set(ByVal value As Double)
            _Impuesto = value
        End Set
    End Property
    Public Property SubTotal_Bruto As Double
        Get
            SubTotal_Bruto = _SubTotal_Bruto
        End Get
        Set(ByVal value As Double)
            _SubTotal_Bruto = value
        End Set
    End Property
    Public Property SubTotal_Neto As Double
        Get
            SubTotal_Neto = _SubTotal_Neto
        End Get
        Set(ByVal value As Double)
            _SubTotal_Neto = value
        End Set
    End Property
    Public Property Total As Double
        Get
            Total = _Total
        End Get
        Set(ByVal value As Double)
            _Total = value
        End Set
    End Property
    ''' <summary>
    ''' Estado is free text; no list of allowed values is checked, and Initialize clears it to the
    ''' empty string.
    ''' </summary>
    Public Property Estado As String
        Get
            Estado = _Estado
        End Get
        Set(ByVal value As String)
            _Estado = value
        End Set
    End Property
    Public Property Costo_Neto_Dolar As Double
        Get
            Costo_Neto_Dolar = _Costo_Neto_Dolar
        End Get
        Set(ByVal value As Double)
            _Costo_Neto_Dolar = value
        End Set
    End Property
    Public Property Tipo_Cambio As Double
        Get
            Tipo_Cambio = _Tipo_Cambio
        End Get
        Set(ByVal value As Double)
            _Tipo_Cambio = value
        End Set
    End Property
    ''' <summary>
    ''' The public name Pedido_Esp is shorter than its backing field _Pedido_Especial, and callers
    ''' or any code binding by property name see only Pedido_Esp.
    ''' </summary>
    Public Property Pedido_Esp As Double
        Get
            Pedido_Esp = _Pedido_Especial
        End Get
        Set(ByVal value As Double)
            _Pedido_Especial = value
        End Set
    End Property
    Public Property Almacen_Fiscal As Double
        Get
            Almacen_Fiscal = _Almacen_Fiscal
        End Get
        Set(ByVal value As Double)
            _Almacen_Fiscal = value
        End Set
    End Property

    Public Property Cubicaje As Double
        Get
            Cubicaje = _Cubicaje
        End Get
        Set(ByVal value As Double)
            _Cubicaje = value
        End Set
    End Property

    ''' <summary>
    ''' Stored flag only; no member of this class reads it when handling Cantidad or the other
    ''' quantities.
    ''' </summary>
    Public Property Articulo_Decimales As Boolean
        Get
            Articulo_Decimales = _Articulo_Decimales
        End Get
        Set(ByVal value As Boolean)
            _Articulo_Decimales = value
        End Set
    End Property


    ''' <summary>
    ''' Every field is overwritten, keys included, so calling this on a filled instance discards the
    ''' whole line and returns Emp_Id through Detalle_Id to 0.
    ''' </summary>
    Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Orden_Id = 0
        _Detalle_Id = 0
        _Articulo_Id = ""
        _Articulo_Nombre = ""
        ' Text zero, so the String property reads "0" after a reset.
        _Nauca_Id = "0"
        _Transito = False
        ' The text is converted to a Date on assignment, which relies on implicit conversions
        ' being allowed; the year-first layout is read as 1 January 1900.
        _Fecha = "1900/01/01"
        _Bulto = 0
        _Cantidad = 0
        _Cancelado = 0
        _Recibido = 0
        _Desalmacenado = 0
        _Sugerido = 0
        _Bonifica = 0
        _Factor_Unitario = 0
        _Costo_Bruto = 0
        _Porc_Descuento = 0
        _Descuento = 0
        _Porc_ProntoPago = 0
        _ProntoPago = 0
        _Costo_Neto = 0
        _Porc_Impuesto = 0
        _Impuesto = 0
        _SubTotal_Bruto = 0
        _SubTotal_Neto = 0
        _Total = 0
        ' Strings are reset to the empty string, not Nothing, so length and comparison calls on
        ' them work after Initialize.
        _Estado = ""
        _Costo_Neto_Dolar = 0
        _Tipo_Cambio = 0
        _Pedido_Especial = 0
        _Almacen_Fiscal = 0
        _Cubicaje = 0
        _Articulo_Decimales = False
    End Sub

End Class
End Namespace
