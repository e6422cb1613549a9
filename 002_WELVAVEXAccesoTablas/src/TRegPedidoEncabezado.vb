' Holds one branch order header as private fields, each behind a property whose getter returns the
' field and whose setter stores the value as given, with no checks and no link between properties.
' A new instance starts with Nothing strings, zero numbers, False flags and Date's default value.
' Initialize replaces that with its own blank state, so callers that want the 1900 dates and the
' "NA" interface state must call it first. An instance can be refilled for another order only
' after Initialize, since setters overwrite just the fields a caller touches.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Header of a branch order. It holds totals, counts and per-step user and date pairs, but computes
''' none of them.
''' </summary>
Public Class TRegPedidoEncabezado
    ''' <summary>
    ''' Identifier fields are plain Integers with no range or uniqueness check; 0 is both the reset
    ''' value and an accepted input, so a zero id cannot be told apart from an unset one.
    ''' </summary>
    Dim _Consecutivo As Integer
    Dim _Emp_Id As Integer
    Dim _Suc_Id As Integer
    Dim _Pedido_Id As Integer
    Dim _CEDI_Id As Integer
    Dim _Bodega_Cedi As Integer
    ''' <summary>
    ''' Enum-typed. Before Initialize it holds whichever TTipo_Pedido member has the value 0, which
    ''' need not be Sucursal.
    ''' </summary>
    Dim _Tipo As TTipo_Pedido
    Dim _Cliente_Id As Integer
    Dim _PreFactura As Integer
    ''' <summary>
    ''' Amounts are binary Doubles, so adding 0.1 ten times gives 0.9999999999999999, not 1; a
    ''' stored total compared for equality with one summed again from the lines can differ in the
    ''' last digits.
    ''' </summary>
    Dim _Costo_Bruto As Double
    Dim _Descuento As Double
    Dim _Impuesto As Double
    Dim _Costo_Neto As Double
    ''' <summary>
    ''' Nothing on a new instance and "" after Initialize; Visual Basic's = operator treats the two
    ''' as equal, but String.Equals and IsNothing do not.
    ''' </summary>
    Dim _Estado As String
    ''' <summary>
    ''' Each step (create, apply, cancel, prepare) is a user id plus a date. After a reset the pair
    ''' reads 0 and 1 January 1900.
    ''' </summary>
    Dim _Usuario_Crea As Integer
    Dim _Fecha_Crea As Date
    Dim _Fecha_Aplica As Date
    Dim _Usuario_Aplica As Integer
    Dim _Fecha_Anula As Date
    Dim _Usuario_Anula As Integer
    Dim _Fecha_Prepara As Date
    Dim _Usuario_Prepara As Integer
    Dim _Lineas As Integer
    ''' <summary>
    ''' Integer here, unlike the Double quantities on line records, so a total summed from
    ''' fractional quantities needs explicit rounding before it is stored.
    ''' </summary>
    Dim _Cantidad As Integer
    ''' <summary>
    ''' The header stores no exchange rate, so nothing here ties this dollar figure to _Costo_Neto,
    ''' and the caller must set both.
    ''' </summary>
    Dim _Costo_Neto_Dolar As Double
    Dim _Tipo_Transito As Integer
    ''' <summary>
    ''' The flag and _Transporte_Fecha are independent: setting False leaves any stored date in
    ''' place.
    ''' </summary>
    Dim _Transporte As Boolean
    Dim _Transporte_Fecha As Date
    Dim _Observacion As String
    Dim _SubPedido_Id As Integer
    Dim _Sugerido As Boolean
    Dim _Tipo_PVD As Integer
    Dim _Saldo_CEDI As Boolean
    ''' <summary>
    ''' Nothing on a new instance but "NA" after Initialize, so code reading this field sees two
    ''' different blank values depending on whether Initialize ran.
    ''' </summary>
    Dim _Estado_Interfaz As String
    ''' <summary>
    ''' The public name is TipoArticulo_Id, without the underscore this field has.
    ''' </summary>
    Dim _Tipo_Articulo_Id As Integer

    Public Property Consecutivo As Integer
        Get
            Consecutivo = _Consecutivo
        End Get
        Set(ByVal value As Integer)
            _Consecutivo = value
        End Set
    End Property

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
    Public Property Pedido_Id As Integer
        Get
            Pedido_Id = _Pedido_Id
        End Get
        Set(ByVal value As Integer)
            _Pedido_Id = value
        End Set
    End Property
    Public Property CEDI_Id As Integer
        Get
            CEDI_Id = _CEDI_Id
        End Get
        Set(ByVal value As Integer)
            _CEDI_Id = value
        End Set
    End Property
    Public Property Cliente_Id As Integer
        Get
            Cliente_Id = _Cliente_Id
        End Get
        Set(ByVal value As Integer)
            _Cliente_Id = value
        End Set
    End Property
    Public Property Bodega_Cedi As Integer
        Get
            Bodega_Cedi = _Bodega_Cedi
        End Get
        Set(ByVal value As Integer)
            _Bodega_Cedi = value
        End Set
    End Property
    ''' <summary>
    ''' The setter accepts any value of the enum's underlying type without checking that it names a
    ''' declared TTipo_Pedido member.
    ''' </summary>
    Public Property Tipo As TTipo_Pedido
        Get
            Tipo = _Tipo
        End Get
        Set(ByVal value As TTipo_Pedido)
            _Tipo = value
        End Set
    End Property
    Public Property PreFactura As Integer
        Get
            PreFactura = _PreFactura
        End Get
        Set(ByVal value As Integer)
            _PreFactura = value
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
    Public Property Descuento As Double
        Get
            Descuento = _Descuento
        End Get
        Set(ByVal value As Double)
            _Descuento = value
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
    Public Property Costo_Neto As Double
        Get
            Costo_Neto = _Costo_Neto
        End Get
        Set(ByVal value As Double)
            _Costo_Neto = value
        End Set
    End Property
    Public Property Estado As String
        Get
            Estado = _Estado
        End Get
        Set(ByVal value As String)
            _Estado = value
        End Set
    End Property
    Public Property Usuario_Crea As Integer
        Get
            Usuario_Crea = _Usuario_Crea
        End Get
        Set(ByVal value As Integer)
            _Usuario_Crea = value
        End Set
    End Property
    Public Property Fecha_Crea As Date
        Get
            Fecha_Crea = _Fecha_Crea
        End Get
        Set(ByVal value As Date)
            _Fecha_Crea = value
        End Set
    End Property
    Public Property Fecha_Aplica As Date
        Get
            Fecha_Aplica = _Fecha_Aplica
        End Get
        Set(ByVal value As Date)
            _Fecha_Aplica = value
        End Set
    End Property
    Public Property Usuario_Aplica As Integer
        Get
            Usuario_Aplica = _Usuario_Aplica
        End Get
        Set(ByVal value As Integer)
            _Usuario_Aplica = value
        End Set
    End Property
    Public Property Fecha_Anula As Date
        Get
            Fecha_Anula = _Fecha_Anula
        End Get
        Set(ByVal value As Date)
            _Fecha_Anula = value
        End Set
    End Property
    Public Property Usuario_Anula As Integer
        Get
            Usuario_Anula = _Usuario_Anula
        End Get
        Set(ByVal value As Integer)
            _Usuario_Anula = value
        End Set
    End Property
    Public Property Fecha_Prepara As Date
        Get
            Fecha_Prepara = _Fecha_Prepara
        End Get
        Set(ByVal value As Date)
            _Fecha_Prepara = value
        End Set
    End Property
    Public Property Usuario_Prepara As Integer
        Get
            Usuario_Prepara = _Usuario_Prepara
        End Get
        Set(ByVal value As Integer)
            _Usuario_Prepara = value
        End Set
    End Property
    Public Property Lineas As Integer
        Get
            Lineas = _Lineas
        End Get
        Set(ByVal value As Integer)
            _Lineas = value
        End Set
    End Property
    ''' <summary>
    ''' The file assigns strings to Date fields, which compiles only with Option Strict Off; under
    ''' that setting a Double passed here is converted implicitly with round-half-to-even, so 2.5
    ''' stores 2 and 3.5 stores 4, and a value beyond the Integer range throws OverflowException.
    ''' </summary>
    Public Property Cantidad As Integer
        Get
            Cantidad = _Cantidad
        End Get
        Set(ByVal value As Integer)
            _Cantidad = value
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
    Public Property Tipo_Transito As Integer
        Get
            Tipo_Transito = _Tipo_Transito
        End Get
        Set(ByVal value As Integer)
            _Tipo_Transito = value
        End Set
    End Property
    Public Property Transporte As Boolean
        Get
            Transporte = _Transporte
        End Get
        Set(ByVal value As Boolean)
            _Transporte = value
        End Set
    End Property
    Public Property Transporte_Fecha As Date
        Get
            Transporte_Fecha = _Transporte_Fecha
        End Get
        Set(ByVal value As Date)
            _Transporte_Fecha = value
        End Set
    End Property
    Public Property Observacion As String
        Get
            Observacion = _Observacion
        End Get
        Set(ByVal value As String)
            _Observacion = value
        End Set
    End Property
    Public Property SubPedido_Id As Integer
        Get
            SubPedido_Id = _SubPedido_Id
        End Get
        Set(ByVal value As Integer)
            _SubPedido_Id = value
        End Set
    End Property
    Public Property Sugerido As Boolean
        Get
            Sugerido = _Sugerido
        End Get
        Set(ByVal value As Boolean)
            _Sugerido = value
        End Set
    End Property

    Public Property Tipo_PVD As Integer
        Get
            Tipo_PVD = _Tipo_PVD
        End Get
        Set(ByVal value As Integer)
            _Tipo_PVD = value
        End Set
    End Property

    Public Property Saldo_CEDI As Boolean
        Get
            Saldo_CEDI = _Saldo_CEDI
        End Get
        Set(ByVal value As Boolean)
            _Saldo_CEDI = value
        End Set
    End Property

    Public Property Estado_Interfaz As String
        Get
            Estado_Interfaz = _Estado_Interfaz
        End Get
        Set(ByVal value As String)
            _Estado_Interfaz = value
        End Set
    End Property

    ''' <summary>
    ''' Name mappings must use TipoArticulo_Id; the backing field is _Tipo_Articulo_Id.
    ''' </summary>
    Public Property TipoArticulo_Id As Integer
        Get
            TipoArticulo_Id = _Tipo_Articulo_Id
        End Get
        Set(ByVal value As Integer)
            _Tipo_Articulo_Id = value
        End Set
    End Property
    ''' <summary>
    ''' Resets every header field; not called on construction.
    ''' </summary>
    Sub Initialize()
        ' Fields are reset one by one; a field added to the class but not here keeps the previous
        ' order's value when the instance is reused.
        _Consecutivo = 0
        _Emp_Id = 0
        _Suc_Id = 0
        _Pedido_Id = 0
        _CEDI_Id = 0
        _Bodega_Cedi = 0
        ' Sucursal is set explicitly as the reset order type instead of relying on the enum
        ' default.
        _Tipo = TTipo_Pedido.Sucursal
        ' Zero here matches a new instance, so these lines matter only when a record is reused for
        ' another order.
        _Cliente_Id = 0
        _PreFactura = 0
        _Costo_Bruto = 0
        _Descuento = 0
        _Impuesto = 0
        _Costo_Neto = 0
        _Estado = ""
        _Usuario_Crea = 0
        ' Every date resets to 1 January 1900 as the "no date" value, not Date.MinValue.
        _Fecha_Crea = "1900/01/01"
        ' Each "1900/01/01" literal becomes a Date through Visual Basic's implicit String-to-Date
        ' conversion when the line runs.
        _Fecha_Aplica = "1900/01/01"
        _Usuario_Aplica = 0
        _Fecha_Anula = "1900/01/01"
        _Usuario_Anula = 0
        _Fecha_Prepara = "1900/01/01"
        _Usuario_Prepara = 0
        ' _Lineas and _Cantidad are not recounted from any line records; after the reset they stay
        ' 0 until the caller stores new counts.
        _Lineas = 0
        _Cantidad = 0
        _Costo_Neto_Dolar = 0
        _Tipo_Transito = 0
        _Transporte = False
        ' The transport date gets the same 1900 value while _Transporte goes False, so a reset
        ' record reads as no transport with no date.
        _Transporte_Fecha = "1900/01/01"
        _Observacion = ""
        _SubPedido_Id = 0
        ' _Sugerido, _Transporte and _Saldo_CEDI already hold False on a new instance; resetting
        ' them matters only on reuse.
        _Sugerido = False
        _Tipo_PVD = 0
        _Saldo_CEDI = False
        ' The one string reset to "NA" instead of "", so a test for an empty value will not
        ' recognise a reset record.
        _Estado_Interfaz = "NA"
        _Tipo_Articulo_Id = 0
    End Sub
End Class
End Namespace
