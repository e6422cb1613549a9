' Holds the settings of one external service as a mutable record that other code fills and then
' reads through properties, with no logic beyond storage and two conversions. Nearly every
' property passes its value straight to a private field with no check, so any number, flag
' combination or Nothing string is kept as given. Autorizador_Id and Servicio_Monto instead
' convert between a number and text on each access, so their reads depend on what text is in the
' field. Initialize is the only method that writes all fields at once, and a caller that wants
' known defaults must call it after New.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' One row of an external payment service for a company and authorizer: amount limits, the tender
''' kinds that may pay it, and receipt and search settings. Properties store values as given, except
''' Autorizador_Id and Servicio_Monto, which keep text fields behind numeric properties.
''' </summary>
Public Class TRegServicioExterno
    ''' <summary>
    ''' Like the other Integer fields it accepts any value, including 0 and negatives, and
    ''' Initialize sets it back to 0.
    ''' </summary>
    Private _Emp_Id As Integer
    ''' <summary>
    ''' Held as text but read and written only as Integer through Autorizador_Id. The setter stores
    ''' CStr of the number, so after a set the text holds only digits and an optional leading minus
    ''' sign.
    ''' </summary>
    Private _Autorizador_Id As String
    ''' <summary>
    ''' Plain Integer key kept separate from _Servicio_Empresa_Servicio_Id further down; the class
    ''' never compares or links the two.
    ''' </summary>
    Private _Servicio_Id As Integer
    Private _Servicio_Tipo As Integer
    Private _Servicio_Nombre As String
    Private _Servicio_Movimiento As String
    Private _Servicio_Codigo_Externo As String
    ''' <summary>
    ''' Integer code stored as given; no list of allowed values is kept in this class.
    ''' </summary>
    Private _Servicio_Moneda As Integer
    Private _Servicio_Proveedor_Servicio_Activo As Boolean
    Private _Servicio_Activo As Boolean
    Private _Servicio_Permite_Reversion As Boolean
    Private _Servicio_Permite_Cobro_Tardio As Boolean
    ''' <summary>
    ''' Integer code stored as given; the minimum, maximum and the two Paga_Montos flags are
    ''' separate fields that the class never checks against it.
    ''' </summary>
    Private _Servicio_Tipo_Monto_Permitido As Integer
    Private _Servicio_Paga_Montos_Mayores As Boolean
    Private _Servicio_Paga_Montos_Menores As Boolean
    ''' <summary>
    ''' Stored as a Double directly, not through text like _Servicio_Monto, so the current culture
    ''' does not affect it; the class never compares it with the maximum or with Servicio_Monto.
    ''' </summary>
    Private _Servicio_Monto_Minimo As Double
    Private _Servicio_Monto_Maximo As Double
    ''' <summary>
    ''' Each tender flag here, and the App and Monedero flags below, is independent, so any
    ''' combination is stored, including all of them False.
    ''' </summary>
    Private _Servicio_Pago_Efectivo As Boolean
    Private _Servicio_Pago_Tarjeta As Boolean
    Private _Servicio_Pago_Extranjera As Boolean
    Private _Servicio_Pago_Cheque As Boolean
    Private _Servicio_Pie_Pagina As String
    ''' <summary>
    ''' Despite the Id in its name this is a String, so it is kept as text and never parsed;
    ''' Initialize sets it to an empty string rather than a number.
    ''' </summary>
    Private _Servicio_Articulo_Id As String
    Private _Imagen_Path As String
    ''' <summary>
    ''' Held as text but exposed as Double through Servicio_Monto. See that property for how the
    ''' conversion works.
    ''' </summary>
    Private _Servicio_Monto As String
    ''' <summary>
    ''' Integer key with a matching name in the next field; the two are set separately and nothing
    ''' keeps them in step.
    ''' </summary>
    Private _Servicio_Empresa_Servicio_Id As Integer
    Private _Servicio_Empresa_Servicio_Nombre As String
    Private _Servicio_Antiguedad_Cobro As Boolean
    Private _Servicio_Nombre_Proveedor As String
    Private _Servicio_Creacion_Manual As Boolean
    ''' <summary>
    ''' An Integer rather than a Boolean, so it can hold more than two states; any value is stored
    ''' and Initialize resets it to 0.
    ''' </summary>
    Private _Servicio_Impresion_Especial As Integer
    Private _Servicio_Pago_App As Boolean
    Private _Servicio_Pago_Monedero As Boolean
    Private _Servicio_Activo_Quiosco As Boolean
    Private _Servicio_Venta_Paquetes As Boolean
    ''' <summary>
    ''' Search format and label are two independent strings; the properties below expose them in the
    ''' opposite order to these declarations, which has no effect on behaviour.
    ''' </summary>
    Private _Servicio_Formato_Busqueda As String
    Private _Servicio_Etiqueta_Busqueda As String

    ''' <summary>
    ''' A new object leaves every string field as Nothing, including the two text-backed numbers.
    ''' Call Initialize to get empty strings, and "0" in those two fields.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Pass-through properties like this one keep field and property equal at all times, so a read
    ''' right after a set returns the same value.
    ''' </summary>
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property
    ''' <summary>
    ''' Converts on every read and write. The setter and Initialize always leave digits in the
    ''' field, so 125 is stored as "125" and read back as 125.
    ''' </summary>
    Public Property Autorizador_Id() As Integer
        Get
            ' Parsed anew on each read, so no number is cached; a value written through the
            ' setter, such as 125, comes back unchanged when read under the same culture.
            Return CInt(_Autorizador_Id)
        End Get
        Set(ByVal value As Integer)
            ' Writing here replaces the text completely, so no earlier content of the field
            ' survives a set.
            _Autorizador_Id = CStr(value)
        End Set
    End Property
    Public Property Servicio_Id() As Integer
        Get
            Return _Servicio_Id
        End Get
        Set(ByVal value As Integer)
            _Servicio_Id = value
        End Set
    End Property
    Public Property Servicio_Tipo() As Integer
        Get
            Return _Servicio_Tipo
        End Get
        Set(ByVal value As Integer)
            _Servicio_Tipo = value
        End Set
    End Property
    Public Property Servicio_Nombre() As String
        Get
            Return _Servicio_Nombre
        End Get
        Set(ByVal value As String)
            _Servicio_Nombre = value
        End Set
    End Property
    Public Property Servicio_Movimiento() As String
        Get
            Return _Servicio_Movimiento
        End Get
        Set(ByVal value As String)
            _Servicio_Movimiento = value
        End Set
    End Property
    Public Property Servicio_Codigo_Externo() As String
        Get
            Return _Servicio_Codigo_Externo
        End Get
        Set(ByVal value As String)
            _Servicio_Codigo_Externo = value
        End Set
    End Property
    Public Property Servicio_Moneda() As Integer
        Get
            Return _Servicio_Moneda
        End Get
        Set(ByVal value As Integer)
            _Servicio_Moneda = value
        End Set
    End Property
    Public Property Servicio_Proveedor_Servicio_Activo() As Boolean
        Get
            Return _Servicio_Proveedor_Servicio_Activo
        End Get
        Set(ByVal value As Boolean)
            _Servicio_Proveedor_Servicio_Activo = value
        End Set
    End Property
    Public Property Servicio_Activo() As Boolean
        Get
            Return _Servicio_Activo
        End Get
        Set(ByVal value As Boolean)
            _Servicio_Activo = value
        End Set
    End Property
    Public Property Servicio_Permite_Reversion() As Boolean
        Get
            Return _Servicio_Permite_Reversion
        End Get
        Set(ByVal value As Boolean)
            _Servicio_Permite_Reversion = value
        End Set
    End Property
    Public Property Servicio_Permite_Cobro_Tardio() As Boolean
        Get
            Return _Servicio_Permite_Cobro_Tardio
        End Get
        Set(ByVal value As Boolean)
            _Servicio_Permite_Cobro_Tardio = value
        End Set
    End Property
    Public Property Servicio_Tipo_Monto_Permitido() As Integer
        Get
            Return _Servicio_Tipo_Monto_Permitido
        End Get
        Set(ByVal value As Integer)
            _Servicio_Tipo_Monto_Permitido = value
        End Set
    End Property
    Public Property Servicio_Paga_Montos_Mayores() As Boolean
        Get
            Return _Servicio_Paga_Montos_Mayores
        End Get
        Set(ByVal value As Boolean)
            _Servicio_Paga_Montos_Mayores = value
        End Set
    End Property
    Public Property Servicio_Paga_Montos_Menores() As Boolean
        Get
            Return _Servicio_Paga_Montos_Menores
        End Get
        Set(ByVal value As Boolean)
            _Servicio_Paga_Montos_Menores = value
        End Set
    End Property
    ''' <summary>
    ''' Minimum and maximum use plain Double fields, unlike Servicio_Monto, so their values never
    ''' pass through text.
    ''' </summary>
    Public Property Servicio_Monto_Minimo() As Double
        Get
            Return _Servicio_Monto_Minimo
        End Get
        Set(ByVal value As Double)
            _Servicio_Monto_Minimo = value
        End Set
    End Property
    Public Property Servicio_Monto_Maximo() As Double
        Get
            Return _Servicio_Monto_Maximo
        End Get
        Set(ByVal value As Double)
            _Servicio_Monto_Maximo = value
        End Set
    End Property
    ''' <summary>
    ''' Tender flags are read and written with no cross-check, so setting one never changes another.
    ''' </summary>
    Public Property Servicio_Pago_Efectivo() As Boolean
        Get
            Return _Servicio_Pago_Efectivo
        End Get
        Set(ByVal value As Boolean)
            _Servicio_Pago_Efectivo = value
        End Set
    End Property
    Public Property Servicio_Pago_Tarjeta() As Boolean
        Get
            Return _Servicio_Pago_Tarjeta
        End Get
        Set(ByVal value As Boolean)
            _Servicio_Pago_Tarjeta = value
        End Set
    End Property
    Public Property Servicio_Pago_Extranjera() As Boolean
        Get
            Return _Servicio_Pago_Extranjera
        End Get
        Set(ByVal value As Boolean)
            _Servicio_Pago_Extranjera = value
        End Set
    End Property
    Public Property Servicio_Pago_Cheque() As Boolean
        Get
            Return _Servicio_Pago_Cheque
        End Get
        Set(ByVal value As Boolean)
            _Servicio_Pago_Cheque = value
        End Set
    End Property
    Public Property Servicio_Pie_Pagina() As String
        Get
            Return _Servicio_Pie_Pagina
        End Get
        Set(ByVal value As String)
            _Servicio_Pie_Pagina = value
        End Set
    End Property
    Public Property Servicio_Articulo_Id() As String
        Get
            Return _Servicio_Articulo_Id
        End Get
        Set(ByVal value As String)
            _Servicio_Articulo_Id = value
        End Set
    End Property
    Public Property Imagen_Path() As String
        Get
            Return _Imagen_Path
        End Get
        Set(ByVal value As String)
            _Imagen_Path = value
        End Set
    End Property
    ''' <summary>
    ''' CStr and CDbl both follow the current culture, so 12.5 may be stored as "12.5" or "12,5".
    ''' Set and read this property under the same culture so the text parses back as a number.
    ''' </summary>
    Public Property Servicio_Monto() As Double
        Get
            ' Each read parses the stored text again; after Initialize the text is "0" and the
            ' result is 0.0.
            Return CDbl(_Servicio_Monto)
        End Get
        Set(ByVal value As Double)
            ' The Double becomes text at once, so later reads depend on that text and on the
            ' culture at read time, not on the value passed in.
            _Servicio_Monto = CStr(value)
        End Set
    End Property
    ''' <summary>
    ''' No link is kept between this key and Servicio_Empresa_Servicio_Nombre; changing one leaves
    ''' the other as it was.
    ''' </summary>
    Public Property Servicio_Empresa_Servicio_Id() As Integer
        Get
            Return _Servicio_Empresa_Servicio_Id
        End Get
        Set(ByVal value As Integer)
            _Servicio_Empresa_Servicio_Id = value
        End Set
    End Property
    Public Property Servicio_Empresa_Servicio_Nombre() As String
        Get
            Return _Servicio_Empresa_Servicio_Nombre
        End Get
        Set(ByVal value As String)
            _Servicio_Empresa_Servicio_Nombre = value
        End Set
    End Property
    Public Property Servicio_Antiguedad_Cobro() As Boolean
        Get
            Return _Servicio_Antiguedad_Cobro
        End Get
        Set(ByVal value As Boolean)
            _Servicio_Antiguedad_Cobro = value
        End Set
    End Property
    Public Property Servicio_Nombre_Proveedor() As String
        Get
            Return _Servicio_Nombre_Proveedor
        End Get
        Set(ByVal value As String)
            _Servicio_Nombre_Proveedor = value
        End Set
    End Property
    Public Property Servicio_Creacion_Manual() As Boolean
        Get
            Return _Servicio_Creacion_Manual
        End Get
        Set(ByVal value As Boolean)
            _Servicio_Creacion_Manual = value
        End Set
    End Property
    ''' <summary>
    ''' Any Integer is accepted; this class gives no meaning to particular values, so callers decide
    ''' what each one means.
    ''' </summary>
    Public Property Servicio_Impresion_Especial() As Integer
        Get
            Return _Servicio_Impresion_Especial
        End Get
        Set(ByVal value As Integer)
            _Servicio_Impresion_Especial = value
        End Set
    End Property
    Public Property Servicio_Pago_App() As Boolean
        Get
            Return _Servicio_Pago_App
        End Get
        Set(ByVal value As Boolean)
            _Servicio_Pago_App = value
        End Set
    End Property
    Public Property Servicio_Pago_Monedero() As Boolean
        Get
            Return _Servicio_Pago_Monedero
        End Get
        Set(ByVal value As Boolean)
            _Servicio_Pago_Monedero = value
        End Set
    End Property
    Public Property Servicio_Activo_Quiosco() As Boolean
        Get
            Return _Servicio_Activo_Quiosco
        End Get
        Set(ByVal value As Boolean)
            _Servicio_Activo_Quiosco = value
        End Set
    End Property
    Public Property Servicio_Venta_Paquetes() As Boolean
        Get
            Return _Servicio_Venta_Paquetes
        End Get
        Set(ByVal value As Boolean)
            _Servicio_Venta_Paquetes = value
        End Set
    End Property
    ''' <summary>
    ''' Strings are stored as given, including Nothing; only Initialize replaces them with
    ''' String.Empty.
    ''' </summary>
    Public Property Servicio_Etiqueta_Busqueda() As String
        Get
            Return _Servicio_Etiqueta_Busqueda
        End Get
        Set(ByVal value As String)
            _Servicio_Etiqueta_Busqueda = value
        End Set
    End Property
    Public Property Servicio_Formato_Busqueda() As String
        Get
            Return _Servicio_Formato_Busqueda
        End Get
        Set(ByVal value As String)
            _Servicio_Formato_Busqueda = value
        End Set
    End Property

    ''' <summary>
    ''' Resets the row to defaults. Assigning Nothing to an Integer, Double or Boolean field stores
    ''' 0, 0.0 or False. Every amount limit becomes 0 and every tender and active flag is turned
    ''' off.
    ''' </summary>
    Sub Initialize()
        ' Fields are written directly rather than through the properties, so no setter conversion
        ' runs here except where Initialize calls CStr itself.
        _Emp_Id = Nothing
        ' Set to "0" rather than an empty string, because CInt and CDbl throw InvalidCastException
        ' on an empty string.
        _Autorizador_Id = CStr(0)
        _Servicio_Id = Nothing
        _Servicio_Tipo = Nothing
        ' Text fields get String.Empty rather than Nothing, so after Initialize a caller can use
        ' members such as Length on them without a null check.
        _Servicio_Nombre = String.Empty
        _Servicio_Movimiento = String.Empty
        _Servicio_Codigo_Externo = String.Empty
        _Servicio_Moneda = Nothing
        ' Booleans are reset one by one rather than in a loop, so a Boolean field added to the
        ' class later keeps its previous value on Initialize unless a line is added here.
        _Servicio_Proveedor_Servicio_Activo = Nothing
        _Servicio_Activo = Nothing
        _Servicio_Permite_Reversion = Nothing
        _Servicio_Permite_Cobro_Tardio = Nothing
        _Servicio_Tipo_Monto_Permitido = Nothing
        _Servicio_Paga_Montos_Mayores = Nothing
        _Servicio_Paga_Montos_Menores = Nothing
        ' Both limits become 0.0, so minimum and maximum are equal right after a reset.
        _Servicio_Monto_Minimo = Nothing
        _Servicio_Monto_Maximo = Nothing
        _Servicio_Pago_Efectivo = Nothing
        _Servicio_Pago_Tarjeta = Nothing
        _Servicio_Pago_Extranjera = Nothing
        _Servicio_Pago_Cheque = Nothing
        _Servicio_Pie_Pagina = String.Empty
        _Servicio_Articulo_Id = String.Empty
        _Imagen_Path = String.Empty
        ' For the same reason, "0" reads back as 0.0 through Servicio_Monto.
        _Servicio_Monto = CStr(0)
        ' The linked key becomes 0 and its name, on the next line, becomes an empty string, so
        ' both halves of the pair reset together.
        _Servicio_Empresa_Servicio_Id = Nothing
        _Servicio_Empresa_Servicio_Nombre = String.Empty
        _Servicio_Antiguedad_Cobro = Nothing
        _Servicio_Nombre_Proveedor = String.Empty
        _Servicio_Creacion_Manual = Nothing
        ' The special-print code becomes 0, the Integer default, not False as for the flags around
        ' it.
        _Servicio_Impresion_Especial = Nothing
        _Servicio_Pago_App = Nothing
        _Servicio_Pago_Monedero = Nothing
        _Servicio_Activo_Quiosco = Nothing
        _Servicio_Venta_Paquetes = Nothing
        ' Both search settings end as empty strings; with these last two lines, every field
        ' declared in the class has been written exactly once in this method.
        _Servicio_Formato_Busqueda = String.Empty
        _Servicio_Etiqueta_Busqueda = String.Empty
    End Sub

End Class
End Namespace
