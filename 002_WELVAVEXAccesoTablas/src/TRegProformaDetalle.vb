' Holds one sales-quote line: stored amounts behind pass-through properties, plus working data
' kept beside them, namely six price levels, Existencia, discount and promotion objects, a
' DataSet, Conjunto and Suelto article codes and names, and a dollar cost with exchange rate. No
' property computes anything, so Total, Descuento_Monto and Impuesto_Monto stay as stored when
' Cantidad or a price changes, and the caller must recompute them. Initialize resets the scalars,
' zeroes the price array in place, sets the discount and promotion references to Nothing and
' installs a new empty DataSet.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' One line of a sales quote. It carries price levels, stock, discount and promotion objects and a
''' DataSet alongside the stored amounts.
''' </summary>
Public Class TRegProformaDetalle
    Dim _Emp_Id As Integer
    Dim _Suc_Id As Integer
    Dim _Proforma_Id As Long
    ''' <summary>
    ''' No uniqueness is enforced; two lines with the same Detalle_Id can both exist under one
    ''' Proforma_Id.
    ''' </summary>
    Dim _Detalle_Id As Integer
    Dim _Articulo_Id As String
    Dim _Articulo_Nombre As String
    ''' <summary>
    ''' A Double, so 1.5 is kept as given; zero and negative quantities are not rejected.
    ''' </summary>
    Dim _Cantidad As Double
    Dim _Costo_Unitario As Double
    Dim _Precio_Unitario As Double
    Dim _Descuento_Monto As Double
    ''' <summary>
    ''' Amount and percentage are separate values: storing 10 as the percentage on a 200 line leaves
    ''' the amount at whatever was stored before, not 20.
    ''' </summary>
    Dim _Descuento_Porc As Double
    Dim _Impuesto_Monto As Double
    ''' <summary>
    ''' Tax is split the same way: a percentage of 13 does not fill in _Impuesto_Monto.
    ''' </summary>
    Dim _Impuesto_Porc As Double
    ''' <summary>
    ''' Not tied to Cantidad times Precio_Unitario; 3 units at 10 with Total left at 0 is stored as
    ''' is.
    ''' </summary>
    Dim _Total As Double
    ''' <summary>
    ''' String here, exposed as Sugerencias; the similar field on TRegOrdenExteriorDetalle is a
    ''' Double.
    ''' </summary>
    Dim _Sugerido As String
    Dim _PermisoDeVenta As Boolean
    ''' <summary>
    ''' Upper bound 5 gives six elements, indexes 0 to 5.
    ''' </summary>
    Dim _Precio(5) As Double
    Dim _Existencia As Double
    ''' <summary>
    ''' An object reference, separate from _Descuento_Monto and _Descuento_Porc; assigning it
    ''' changes neither number.
    ''' </summary>
    Dim _Descuento As TRegFacturaDescuento
    ''' <summary>
    ''' Holds a reference, so tables added through the caller's variable after assignment also
    ''' appear here.
    ''' </summary>
    Dim _Datos As DataSet
    Dim _Promocion As TRegFacturaPromocion
    ''' <summary>
    ''' Field names spell "id" in lowercase while the properties use "Id"; mappings that match names
    ''' case-sensitively must use the property spelling.
    ''' </summary>
    Dim _Art_id_Conjunto As String
    Dim _Art_Nombre_Conjunto As String
    Dim _Art_id_Suelto As String
    Dim _Art_Nombre_Suelto As String
    Dim _Costo_Unitario_Dolar As Double
    ''' <summary>
    ''' Nothing multiplies _Costo_Unitario_Dolar by _Tipo_Cambio, so _Costo_Unitario is stored on
    ''' its own and may disagree with their product.
    ''' </summary>
    Dim _Tipo_Cambio As Double
    Dim _Tipo_Linea As Integer
    Dim _Articulo_Principal As String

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

    Public Property Proforma_Id As Long
        Get
            Proforma_Id = _Proforma_Id
        End Get
        Set(ByVal value As Long)
            _Proforma_Id = value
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

    Public Property Cantidad As Double
        Get
            Cantidad = _Cantidad
        End Get
        Set(ByVal value As Double)
            _Cantidad = value
        End Set
    End Property

    Public Property Costo_Unitario As Double
        Get
            Costo_Unitario = _Costo_Unitario
        End Get
        Set(ByVal value As Double)
            _Costo_Unitario = value
        End Set
    End Property

    Public Property Precio_Unitario As Double
        Get
            Precio_Unitario = _Precio_Unitario
        End Get
        Set(ByVal value As Double)
            _Precio_Unitario = value
        End Set
    End Property

    Public Property Descuento_Monto As Double
        Get
            Descuento_Monto = _Descuento_Monto
        End Get
        Set(ByVal value As Double)
            _Descuento_Monto = value
        End Set
    End Property

    Public Property Descuento_Porc As Double
        Get
            Descuento_Porc = _Descuento_Porc
        End Get
        Set(ByVal value As Double)
            _Descuento_Porc = value
        End Set
    End Property

    Public Property Impuesto_Monto As Double
        Get
            Impuesto_Monto = _Impuesto_Monto
        End Get
        Set(ByVal value As Double)
            _Impuesto_Monto = value
        End Set
    End Property

    Public Property Impuesto_Porc As Double
        Get
            Impuesto_Porc = _Impuesto_Porc
        End Get
        Set(ByVal value As Double)
            _Impuesto_Porc = value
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
    ''' Public name Sugerencias, backing field _Sugerido.
    ''' </summary>
    Public Property Sugerencias As String
        Get
            Sugerencias = _Sugerido
        End Get
        Set(ByVal value As String)
            _Sugerido = value
        End Set
    End Property

    Public Property PermisoDeVenta As Boolean
        Get
            PermisoDeVenta = _PermisoDeVenta
        End Get
        Set(ByVal value As Boolean)
            _PermisoDeVenta = value
        End Set
    End Property

    ''' <summary>
    ''' The getter hands out the array itself, so writes through it change this record. The setter
    ''' replaces the array, and Initialize later needs it to have at least six elements: Nothing or
    ''' a shorter array makes the reset throw.
    ''' </summary>
    Public Property Precio() As Double()
        Get
            Precio = _Precio
        End Get
        Set(ByVal Value() As Double)
            ' Stores the caller's array reference, so later edits the caller makes to that array
            ' also change this record's prices.
            _Precio = Value
        End Set
    End Property

    Public Property Existencia As Double
        Get
            Existencia = _Existencia
        End Get
        Set(ByVal value As Double)
            _Existencia = value
        End Set
    End Property

    ''' <summary>
    ''' Public names Descuentos and Promociones are plural; the fields are singular.
    ''' </summary>
    Public Property Descuentos As TRegFacturaDescuento
        Get
            Descuentos = _Descuento
        End Get
        Set(ByVal Value As TRegFacturaDescuento)
            _Descuento = Value
        End Set
    End Property

    Public Property Datos As DataSet
        Get
            ' Returns the live DataSet, so clearing it through the result empties this record's
            ' data.
            Datos = _Datos
        End Get
        Set(ByVal Value As DataSet)
            _Datos = Value
        End Set
    End Property

    Public Property Promociones As TRegFacturaPromocion
        Get
            Promociones = _Promocion
        End Get
        Set(ByVal Value As TRegFacturaPromocion)
            _Promocion = Value
        End Set
    End Property

    Public Property Art_Id_Conjunto As String
        Get
            Art_Id_Conjunto = _Art_id_Conjunto
        End Get
        Set(ByVal value As String)
            _Art_id_Conjunto = value
        End Set
    End Property

    Public Property Art_Nombre_Conjunto As String
        Get
            Art_Nombre_Conjunto = _Art_Nombre_Conjunto
        End Get
        Set(ByVal value As String)
            _Art_Nombre_Conjunto = value
        End Set
    End Property

    Public Property Art_Id_Suelto As String
        Get
            Art_Id_Suelto = _Art_id_Suelto
        End Get
        Set(ByVal value As String)
            _Art_id_Suelto = value
        End Set
    End Property

    Public Property Art_Nombre_Suelto As String
        Get
            Art_Nombre_Suelto = _Art_Nombre_Suelto
        End Get
        Set(ByVal value As String)
            _Art_Nombre_Suelto = value
        End Set
    End Property

    Public Property Costo_Unitario_Dolar As Double
        Get
            Costo_Unitario_Dolar = _Costo_Unitario_Dolar
        End Get
        Set(ByVal value As Double)
            _Costo_Unitario_Dolar = value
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

    Public Property Tipo_Linea As Integer
        Get
            Tipo_Linea = _Tipo_Linea
        End Get
        Set(ByVal value As Integer)
            _Tipo_Linea = value
        End Set
    End Property

    Public Property Articulo_Principal As String
        Get
            Articulo_Principal = _Articulo_Principal
        End Get
        Set(ByVal value As String)
            _Articulo_Principal = value
        End Set
    End Property

    ''' <summary>
    ''' Resets every field. Afterwards Datos is never Nothing, while Descuentos and Promociones
    ''' always are; _Precio keeps its identity and length, with its first six elements at 0.
    ''' </summary>
    Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Proforma_Id = 0
        _Detalle_Id = 0
        ' Strings become "" here, whereas on a new instance they are Nothing.
        _Articulo_Id = ""
        _Articulo_Nombre = ""
        _Cantidad = 0
        _Costo_Unitario = 0
        _Precio_Unitario = 0
        _Descuento_Monto = 0
        _Descuento_Porc = 0
        _Impuesto_Monto = 0
        _Impuesto_Porc = 0
        _Total = 0
        _Sugerido = ""
        _PermisoDeVenta = False
        ' Zeroes the existing array in place rather than allocating one, so any caller still
        ' holding it sees the zeros.
        _Precio(0) = 0
        _Precio(1) = 0
        _Precio(2) = 0
        _Precio(3) = 0
        _Precio(4) = 0
        _Precio(5) = 0
        _Existencia = 0
        ' Discount and promotion become Nothing, so readers must test for Nothing before use.
        _Descuento = Nothing
        ' A fresh empty DataSet on each reset. The previous one is not cleared, and anyone still
        ' holding it keeps its tables.
        _Datos = New DataSet
        _Promocion = Nothing
        ' The Conjunto and Suelto codes and names reset in pairs; nothing here keeps a code and
        ' its name consistent when only one is set.
        _Art_id_Conjunto = ""
        _Art_Nombre_Conjunto = ""
        _Art_id_Suelto = ""
        _Art_Nombre_Suelto = ""
        _Costo_Unitario_Dolar = 0
        ' _Tipo_Cambio resets to 0, so a caller dividing by it after a reset gets Infinity or NaN
        ' from Double arithmetic rather than an exception.
        _Tipo_Cambio = 0
        _Tipo_Linea = 0
        ' _Articulo_Principal clears like the other codes and is not linked to _Articulo_Id.
        _Articulo_Principal = ""

    End Sub

End Class
End Namespace
