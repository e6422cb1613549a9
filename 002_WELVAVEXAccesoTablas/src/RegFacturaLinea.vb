' Holds the data for one article line: its identity and names, costs in local and dollar terms,
' stock, seven-slot price and margin arrays, loyalty, discount and promotion objects, alerts and a
' long set of flags. Below it, TRegFacturaPromocion holds one promotion attached to such a line.
' Nothing is computed in either class: every property reads or writes its backing field directly,
' and outside code fills and consumes the values. TRegFacturaLinea has no constructor that sets
' defaults, so Initialize must be called after New and before reuse. Until then most fields hold
' language defaults (Nothing, 0, False), not the starting values Initialize gives them.
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas
Public Class TRegFacturaLinea
    Private _Art_id As String
    Private _Articulo_Codigo_Principal As String
    Private _Nombre As String
    Private _NombreCorto As String
    Private _Ultimo_Costo As Double
    Private _Costo As Double
    Private _Costo_Promedio As Double
    Private _Costo_Promedio_Dolar As Double
    Private _Tipo_Cambio As Double
    Private _Costo_Dolar As Double
    Private _Existencia As Double
    Private _Observacion As String
    Private _ParticipaEnClienteFrecuente As Boolean
    Private _PermisoDeVenta As Boolean
    ''' <summary>
    ''' Declaring _Precio(6) allocates seven slots, indices 0 to 6, when the object is created, so
    ''' the array exists even before Initialize runs.
    ''' </summary>
    Private _Precio(6) As Double
    ''' <summary>
    ''' Same seven-slot layout as _Precio, indices 0 to 6, and handed out by reference through
    ''' Margen in the same way.
    ''' </summary>
    Private _Margen(6) As Double
    Private _Puntaje As Decimal
    Private _Costo_Punto As Double
    Private _Minimo_Punto As Double
    Private _CF_Tipo As Integer
    ''' <summary>
    ''' Exposed through the property Descuentos, not a property named after the field.
    ''' </summary>
    Private _Descuento As TRegFacturaDescuento
    Private _Datos As DataSet
    ''' <summary>
    ''' Exposed through the property Promociones.
    ''' </summary>
    Private _Promocion As TRegFacturaPromocion
    ''' <summary>
    ''' Exposed through the property Sugerencias.
    ''' </summary>
    Private _Sugerido As String
    ''' <summary>
    ''' Initialize sets this to 1, not 0, so a line that skipped Initialize reads 0 here.
    ''' </summary>
    Private _PrecioDefault As Integer
    Private _Solicita_Peso As Boolean
    Private _Venta_Bajo_Costo As Boolean
    Private _Precio_Etiqueta As Boolean
    Private _Art_id_Conjunto As String
    Private _Art_Nombre_Conjunto As String
    Private _Art_id_Suelto As String
    Private _Art_Nombre_Suelto As String
    Private _Porc_Monedero As Double
    Private _Tiene_Precio_Lista As Boolean
    Private _Bonificaciones As DataSet
    Private _Porc_Precio_Sugerido As Double
    Private _Factor_Unidades As Double
    Private _Guardar_Serie As Boolean
    Private _Tiempo_Garantia As Integer
    Private _Decimales As Boolean
    Private _Impuestos As Double
    Private _Msg_Error As String
    Private _EsSuelto As Boolean
    Private _PromPatrocinador As TRegPromocionPatrocinador
    ''' <summary>
    ''' Starts at 100 after Initialize but at 0 on an instance where Initialize was never called.
    ''' </summary>
    Private _LimiteDesc As Double
    Private _Articulo_Id_Etiqueta As String
    ''' <summary>
    ''' Holds "UND" after Initialize and Nothing before it.
    ''' </summary>
    Private _Unidad_Simbolo As String
    ''' <summary>
    ''' Initialize sets -1, so 0 here means Initialize never ran and -1 means no group was assigned
    ''' since the last Initialize.
    ''' </summary>
    Private _GrupoObs_Id As Integer
    Private _Solicita_Observacion As Boolean
    Private _Conversion_Peso As Double
    Private _Marca_Articulo As String
    Private _Departamento_Articulo As String
    Private _Tipo_Articulo As String
    Private _Imagen_Principal As String
    Private _Variable As Boolean
    Private _Variable_Conjunto As String
    Private _Descuento_Laboratorio As TRegFacturaDescuento
    Private _EsCompuesto As Boolean
    Private _Alerta As TRegFacturaAlerta
    ''' <summary>
    ''' Separate from _Alerta: Initialize gives this a new empty list but leaves _Alerta as Nothing,
    ''' so the two are not kept in step by this class.
    ''' </summary>
    Private _Alertas As List(Of TRegFacturaAlerta)
    ''' <summary>
    ''' Backs two properties, Articulo_Aplica_Regalia and Aplica_Regalia, so a write through either
    ''' is seen by both.
    ''' </summary>
    Private _Articulo_Aplica_Regalia As Boolean
    Private _Articulo_Aplica_Lote As Boolean
    Private _Articulo_Vence As Boolean
    Private _Articulo_Dias_Vence As Integer
    Private _Datos_Lealtad As TRegTarjetaLealtadArticulo
    Private _EsServicio As Boolean
    Private _DevuelveIVA As Boolean

    Public Property Tipo_Cambio() As Double
        Get
            Return _Tipo_Cambio
        End Get
        Set(ByVal value As Double)
            _Tipo_Cambio = value
        End Set
    End Property

    Public Property Costo_Dolar() As Double
        Get
            Return _Costo_Dolar
        End Get
        Set(ByVal value As Double)
            _Costo_Dolar = value
        End Set
    End Property

    Public Property Costo_Promedio() As Double
        Get
            Return _Costo_Promedio
        End Get
        Set(ByVal value As Double)
            _Costo_Promedio = value
        End Set
    End Property

    Public Property Costo_Promedio_Dolar() As Double
        Get
            Return _Costo_Promedio_Dolar
        End Get
        Set(ByVal value As Double)
            _Costo_Promedio_Dolar = value
        End Set
    End Property

    Public Property Costo() As Double
        Get
            Return _Costo
        End Get
        Set(ByVal value As Double)
            _Costo = value
        End Set
    End Property

    Public Property Existencia() As Double
        Get
            Return _Existencia
        End Get
        Set(ByVal value As Double)
            _Existencia = value
        End Set
    End Property

    Public Property Art_id() As String
        Get
            Return _Art_id
        End Get
        Set(ByVal value As String)
            _Art_id = value
        End Set
    End Property

    Public Property Articulo_Codigo_Principal() As String
        Get
            Return _Articulo_Codigo_Principal
        End Get
        Set(ByVal value As String)
            _Articulo_Codigo_Principal = value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
        End Set
    End Property

    Public Property NombreCorto() As String
        Get
            Return _NombreCorto
        End Get
        Set(ByVal value As String)
            _NombreCorto = value
        End Set
    End Property

    Public Property Observacion() As String
        Get
            Return _Observacion
        End Get
        Set(ByVal value As String)
            _Observacion = value
        End Set
    End Property

    Public Property ParticipaEnClienteFrecuente() As Boolean
        Get
            Return _ParticipaEnClienteFrecuente
        End Get
        Set(ByVal value As Boolean)
            _ParticipaEnClienteFrecuente = value
        End Set
    End Property

    Public Property PermisoDeVenta() As Boolean
        Get
            Return _PermisoDeVenta
        End Get
        Set(ByVal value As Boolean)
            _PermisoDeVenta = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the live array rather than a copy, because arrays are reference types. A caller that
    ''' sets Precio()(2) changes this line's price directly. The setter swaps in a different array,
    ''' and Initialize later clears whichever array is then held.
    ''' </summary>
    Public Property Precio() As Double()
        Get
            Return _Precio
        End Get
        Set(ByVal value As Double())
            _Precio = value
        End Set
    End Property

    Public Property Margen() As Double()
        Get
            Return _Margen
        End Get
        Set(ByVal value As Double())
            _Margen = value
        End Set
    End Property

    Public Property Puntaje() As Decimal
        Get
            Return _Puntaje
        End Get
        Set(ByVal value As Decimal)
            _Puntaje = value
        End Set
    End Property

    ''' <summary>
    ''' Backed by _Descuento; Initialize leaves it Nothing, so callers must check before reading its
    ''' members.
    ''' </summary>
    Public Property Descuentos() As TRegFacturaDescuento
        Get
            Return _Descuento
        End Get
        Set(ByVal value As TRegFacturaDescuento)
            _Descuento = value
        End Set
    End Property

    ''' <summary>
    ''' After Initialize this is an empty DataSet rather than Nothing, unless a caller assigns
    ''' Nothing afterwards.
    ''' </summary>
    Public Property Datos() As DataSet
        Get
            Return _Datos
        End Get
        Set(ByVal value As DataSet)
            _Datos = value
        End Set
    End Property

    Public Property Promociones() As TRegFacturaPromocion
        Get
            Return _Promocion
        End Get
        Set(ByVal value As TRegFacturaPromocion)
            _Promocion = value
        End Set
    End Property

    Public Property Ultimo_Costo() As Double
        Get
            Return _Ultimo_Costo
        End Get
        Set(ByVal value As Double)
            _Ultimo_Costo = value
        End Set
    End Property

    ''' <summary>
    ''' Backed by _Sugerido, which Initialize sets to an empty string.
    ''' </summary>
    Public Property Sugerencias() As String
        Get
            Return _Sugerido
        End Get
        Set(ByVal value As String)
            _Sugerido = value
        End Set
    End Property

    ''' <summary>
    ''' Backed by an Integer that Initialize sets to 1.
    ''' </summary>
    Public Property PrecioDefault() As Integer
        Get
            Return _PrecioDefault
        End Get
        Set(ByVal value As Integer)
            _PrecioDefault = value
        End Set
    End Property

    Public Property Venta_Bajo_Costo() As Boolean
        Get
            Return _Venta_Bajo_Costo
        End Get
        Set(ByVal value As Boolean)
            _Venta_Bajo_Costo = value
        End Set
    End Property
    Public Property Solicita_Peso() As Boolean
        Get
            Return _Solicita_Peso
        End Get
        Set(ByVal value As Boolean)
            _Solicita_Peso = value
        End Set
    End Property

    Public Property Precio_Etiqueta() As Boolean
        Get
            Return _Precio_Etiqueta
        End Get
        Set(ByVal value As Boolean)
            _Precio_Etiqueta = value
        End Set
    End Property

    Public Property Art_id_Conjunto() As String
        Get
            Return _Art_id_Conjunto
        End Get
        Set(ByVal value As String)
            _Art_id_Conjunto = value
        End Set
    End Property

    Public Property Art_Nombre_Conjunto() As String
        Get
            Return _Art_Nombre_Conjunto
        End Get
        Set(ByVal value As String)
            _Art_Nombre_Conjunto = value
        End Set
    End Property

    Public Property Art_id_Suelto() As String
        Get
            Return _Art_id_Suelto
        End Get
        Set(ByVal value As String)
            _Art_id_Suelto = value
        End Set
    End Property

    Public Property Art_Nombre_Suelto() As String
        Get
            Return _Art_Nombre_Suelto
        End Get
        Set(ByVal value As String)
            _Art_Nombre_Suelto = value
        End Set
    End Property

    Public Property Porc_Monedero() As Double
        Get
            Return _Porc_Monedero
        End Get
        Set(ByVal value As Double)
            _Porc_Monedero = value
        End Set
    End Property

    Public Property Costo_Punto() As Double
        Get
            Return _Costo_Punto
        End Get
        Set(ByVal value As Double)
            _Costo_Punto = value
        End Set
    End Property

    Public Property Minimo_Punto() As Double
        Get
            Return _Minimo_Punto
        End Get
        Set(ByVal value As Double)
            _Minimo_Punto = value
        End Set
    End Property

    Public Property CF_Tipo() As Integer
        Get
            Return _CF_Tipo
        End Get
        Set(ByVal value As Integer)
            _CF_Tipo = value
        End Set
    End Property

    Public Property Tiene_Precio_Lista() As Boolean
        Get
            Return _Tiene_Precio_Lista
        End Get
        Set(ByVal value As Boolean)
            _Tiene_Precio_Lista = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike Datos, Initialize sets this to Nothing, so code reading it must test for Nothing
    ''' before touching its tables.
    ''' </summary>
    Public Property Bonificaciones() As DataSet
        Get
            Return _Bonificaciones
        End Get
        Set(ByVal value As DataSet)
            _Bonificaciones = value
        End Set
    End Property

    Public Property Porc_Precio_Sugerido() As Double
        Get
            Return _Porc_Precio_Sugerido
        End Get
        Set(ByVal value As Double)
            _Porc_Precio_Sugerido = value
        End Set
    End Property

    Public Property Factor_Unidades() As Double
        Get
            Return _Factor_Unidades
        End Get
        Set(ByVal value As Double)
            _Factor_Unidades = value
        End Set
    End Property

    Public Property Guardar_Serie() As Boolean
        Get
            Return _Guardar_Serie
        End Get
        Set(ByVal value As Boolean)
            _Guardar_Serie = value
        End Set
    End Property

    Public Property Tiempo_Garantia() As Integer
        Get
            Return _Tiempo_Garantia
        End Get
        Set(ByVal value As Integer)
            _Tiempo_Garantia = value
        End Set
    End Property

    Public Property Decimales() As Boolean
        Get
            Return _Decimales
        End Get
        Set(ByVal value As Boolean)
            _Decimales = value
        End Set
    End Property

    Public Property Impuestos() As Double
        Get
            Return _Impuestos
        End Get
        Set(ByVal value As Double)
            _Impuestos = value
        End Set
    End Property

    Public Property Msg_Error() As String
        Get
            Return _Msg_Error
        End Get
        Set(ByVal value As String)
            _Msg_Error = value
        End Set
    End Property

    Public Property EsSuelto() As Boolean
        Get
            Return _EsSuelto
        End Get
        Set(ByVal value As Boolean)
            _EsSuelto = value
        End Set
    End Property

    Public Property PromPatrocinador() As TRegPromocionPatrocinador
        Get
            Return _PromPatrocinador
        End Get
        Set(ByVal value As TRegPromocionPatrocinador)
            _PromPatrocinador = value
        End Set
    End Property

    Public Property LimiteDesc() As Double
        Get
            Return _LimiteDesc
        End Get
        Set(ByVal value As Double)
            _LimiteDesc = value
        End Set
    End Property

    Public Property Articulo_Id_Etiqueta() As String
        Get
            Return _Articulo_Id_Etiqueta
        End Get
        Set(ByVal value As String)
            _Articulo_Id_Etiqueta = value
        End Set
    End Property

    Public Property Unidad_Simbolo() As String
        Get
            Return _Unidad_Simbolo
        End Get
        Set(ByVal value As String)
            _Unidad_Simbolo = value
        End Set
    End Property

    ''' <summary>
    ''' Resets every private field of the line to its starting value; call it once after New and
    ''' again before reusing an instance. Objects such as Datos, Alertas and Datos_Lealtad are
    ''' replaced with new instances rather than emptied, so references a caller kept to the old ones
    ''' keep their contents. The three auto-implemented properties declared at the end of the class
    ''' are not touched here.
    ''' </summary>
    Public Sub Initialize()
        _Art_id = ""
        _Articulo_Codigo_Principal = ""
        _Nombre = ""
        _NombreCorto = ""
        _Ultimo_Costo = 0
        _Costo = 0
        _Costo_Promedio = 0
        _Costo_Promedio_Dolar = 0
        _Existencia = 0
        _Observacion = ""
        _ParticipaEnClienteFrecuente = False
        _PermisoDeVenta = False
        ' These writes address indices 0 to 5 directly, so the array held at this moment must have
        ' at least six elements. A shorter array raises IndexOutOfRangeException, and a Nothing
        ' array raises NullReferenceException.
        _Precio(0) = 0.0
        _Precio(1) = 0.0
        _Precio(2) = 0.0
        _Precio(3) = 0.0
        _Precio(4) = 0.0
        _Precio(5) = 0.0
        ' Array.Clear uses the array's real length. For the default allocation it zeroes all seven
        ' slots, 0 to 6; for an array assigned through Precio it zeroes whatever length that array
        ' has.
        Array.Clear(_Precio, 0, _Precio.Length)
        _Margen(0) = 0.0
        _Margen(1) = 0.0
        _Margen(2) = 0.0
        _Margen(3) = 0.0
        _Margen(4) = 0.0
        _Margen(5) = 0.0
        ' Same rule as for _Precio: the clear follows _Margen.Length, seven slots for the default
        ' allocation.
        Array.Clear(_Margen, 0, _Margen.Length)
        _Puntaje = 0
        _Descuento = Nothing
        ' A fresh empty DataSet, so Datos is usable without a Nothing check right after
        ' Initialize.
        _Datos = New DataSet
        _Promocion = Nothing
        _Sugerido = ""
        _PrecioDefault = 1
        _Art_id_Conjunto = ""
        _Art_Nombre_Conjunto = ""
        _Art_id_Suelto = ""
        _Art_Nombre_Suelto = ""
        _Porc_Monedero = 0.0
        _Costo_Punto = 0
        _Minimo_Punto = 0
        _CF_Tipo = 0
        _Costo_Dolar = 0
        _Tipo_Cambio = 0
        _Tiene_Precio_Lista = False
        ' Left as Nothing here, while _Datos just above gets an empty DataSet.
        _Bonificaciones = Nothing
        _Porc_Precio_Sugerido = 0
        _Factor_Unidades = 0
        _Guardar_Serie = False
        _Tiempo_Garantia = 0
        _Decimales = False
        _Impuestos = 0
        _Msg_Error = ""
        _PromPatrocinador = Nothing
        _EsSuelto = False
        _LimiteDesc = 100
        _Articulo_Id_Etiqueta = ""
        _Unidad_Simbolo = "UND"
        _GrupoObs_Id = -1
        _Solicita_Observacion = False
        _Conversion_Peso = 0
        _Marca_Articulo = ""
        _Departamento_Articulo = ""
        _Tipo_Articulo = ""
        _Imagen_Principal = ""
        _Variable = False
        _Variable_Conjunto = ""
        _Descuento_Laboratorio = Nothing
        _EsCompuesto = False
        _Alerta = Nothing
        ' New list each time, so alerts gathered before a reset stay in the old list and not in
        ' the line.
        _Alertas = New List(Of TRegFacturaAlerta)
        _Articulo_Aplica_Regalia = False
        _Articulo_Aplica_Lote = False
        _Articulo_Vence = False
        _Articulo_Dias_Vence = 0
        ' A new loyalty object rather than Nothing, so Datos_Lealtad can be read right after
        ' Initialize.
        _Datos_Lealtad = New TRegTarjetaLealtadArticulo
        _EsServicio = False
        _DevuelveIVA = False
    End Sub

    Public Property GrupoObs_Id() As Integer
        Get
            Return _GrupoObs_Id
        End Get
        Set(ByVal value As Integer)
            _GrupoObs_Id = value
        End Set
    End Property

    Public Property Solicita_Observacion() As Boolean
        Get
            Return _Solicita_Observacion
        End Get
        Set(ByVal value As Boolean)
            _Solicita_Observacion = value
        End Set
    End Property

    Public Property Conversion_Peso() As Double
        Get
            Return _Conversion_Peso
        End Get
        Set(ByVal value As Double)
            _Conversion_Peso = value
        End Set
    End Property

    Public Property Marca_Articulo() As String
        Get
            Return _Marca_Articulo
        End Get
        Set(ByVal value As String)
            _Marca_Articulo = value
        End Set
    End Property

    Public Property Departamento_Articulo() As String
        Get
            Return _Departamento_Articulo
        End Get
        Set(ByVal value As String)
            _Departamento_Articulo = value
        End Set
    End Property

    Public Property Tipo_Articulo() As String
        Get
            Return _Tipo_Articulo
        End Get
        Set(ByVal value As String)
            _Tipo_Articulo = value
        End Set
    End Property

    Public Property Imagen_Principal() As String
        Get
            Return _Imagen_Principal
        End Get
        Set(ByVal value As String)
            _Imagen_Principal = value
        End Set
    End Property

    Public Property Variable() As Boolean
        Get
            Return _Variable
        End Get
        Set(ByVal value As Boolean)
            _Variable = value
        End Set
    End Property

    Public Property Variable_Conjunto() As String
        Get
            Return _Variable_Conjunto
        End Get
        Set(ByVal value As String)
            _Variable_Conjunto = value
        End Set
    End Property

    Public Property Descuento_Laboratorio() As TRegFacturaDescuento
        Get
            Return _Descuento_Laboratorio
        End Get
        Set(ByVal value As TRegFacturaDescuento)
            _Descuento_Laboratorio = value
        End Set
    End Property

    Public Property EsCompuesto() As Boolean
        Get
            Return _EsCompuesto
        End Get
        Set(ByVal value As Boolean)
            _EsCompuesto = value
        End Set
    End Property

    Public Property Alerta() As TRegFacturaAlerta
        Get
            Return _Alerta
        End Get
        Set(ByVal value As TRegFacturaAlerta)
            _Alerta = value
        End Set
    End Property

    Public Property Alertas() As List(Of TRegFacturaAlerta)
        Get
            Return _Alertas
        End Get
        Set(ByVal value As List(Of TRegFacturaAlerta))
            _Alertas = value
        End Set
    End Property

    Public Property Articulo_Aplica_Regalia() As Boolean
        Get
            Return _Articulo_Aplica_Regalia
        End Get
        Set(ByVal value As Boolean)
            _Articulo_Aplica_Regalia = value
        End Set
    End Property

    Public Property Articulo_Aplica_Lote() As Boolean
        Get
            Return _Articulo_Aplica_Lote
        End Get
        Set(ByVal value As Boolean)
            _Articulo_Aplica_Lote = value
        End Set
    End Property

    Public Property Articulo_Vence() As Boolean
        Get
            Return _Articulo_Vence
        End Get
        Set(ByVal value As Boolean)
            _Articulo_Vence = value
        End Set
    End Property

    Public Property Articulo_Dias_Vence() As Integer
        Get
            Return _Articulo_Dias_Vence
        End Get
        Set(ByVal value As Integer)
            _Articulo_Dias_Vence = value
        End Set
    End Property

    Public Property Datos_Lealtad() As TRegTarjetaLealtadArticulo
        Get
            Return _Datos_Lealtad
        End Get
        Set(value As TRegTarjetaLealtadArticulo)
            _Datos_Lealtad = value
        End Set
    End Property

    Public Property EsServicio As Boolean
        Get
            Return _EsServicio
        End Get
        Set(value As Boolean)
            _EsServicio = value
        End Set
    End Property

    Public Property DevuelveIVA As Boolean
        Get
            Return _DevuelveIVA
        End Get
        Set(value As Boolean)
            _DevuelveIVA = value
        End Set
    End Property

    ' Article settings part 020 copies into the line.
    Public Property Articulo_Servicio_Externo As Boolean
    ''' <summary>
    ''' Like the auto-implemented property just above and Descuento_Aseguradora below, this has a
    ''' hidden backing field that Initialize does not reset. It is 0 only on a new instance and
    ''' keeps its last value on a reused line.
    ''' </summary>
    Public Property Precio_Maximo_Publico As Double
    ''' <summary>
    ''' Nothing until assigned, and Initialize does not create it, unlike Datos_Lealtad.
    ''' </summary>
    Public Property Descuento_Aseguradora As TRegAseguradoraArticulo
    ' Another name part 020 uses for Articulo_Aplica_Regalia.
    Public Property Aplica_Regalia() As Boolean
        Get
            ' Reads the same field as Articulo_Aplica_Regalia, so the two properties always agree.
            Return _Articulo_Aplica_Regalia
        End Get
        Set(ByVal value As Boolean)
            _Articulo_Aplica_Regalia = value
        End Set
    End Property
End Class

' ------------------------------------------------------------------
Public Class TRegFacturaPromocion
    Private _ID As Integer
    Private _Tipo As Integer
    Private _Nombre As String
    ''' <summary>
    ''' An Integer distinct from the Double amount in _Precio_Monto. The constructor starts it at 1,
    ''' the same starting value TRegFacturaLinea.Initialize gives PrecioDefault.
    ''' </summary>
    Private _Precio As Integer
    Private _Precio_Monto As Double
    Private _Cantidad As Double

    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property

    Public Property Tipo() As Integer
        Get
            Return _Tipo
        End Get
        Set(ByVal value As Integer)
            _Tipo = value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
        End Set
    End Property

    Public Property Precio() As Integer
        Get
            Return _Precio
        End Get
        Set(ByVal value As Integer)
            _Precio = value
        End Set
    End Property

    Public Property Precio_Monto() As Double
        Get
            Return _Precio_Monto
        End Get
        Set(ByVal value As Double)
            _Precio_Monto = value
        End Set
    End Property

    Public Property Cantidad() As Double
        Get
            Return _Cantidad
        End Get
        Set(ByVal value As Double)
            _Cantidad = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike TRegFacturaLinea, this class sets its defaults in the constructor, so a new promotion
    ''' is ready without a separate Initialize call. Nombre starts as String.Empty rather than
    ''' Nothing.
    ''' </summary>
    Public Sub New()
        _ID = 0
        _Tipo = 0
        _Nombre = String.Empty
        _Precio = 1
        _Precio_Monto = 0
        _Cantidad = 0
    End Sub

    ' The promotion's range and flags part 020 reads.
    Public Property Porcentaje As Double
    ''' <summary>
    ''' These auto-implemented properties are not set in New, so they start at the language
    ''' defaults: 0 for Cantidad_Final, and False for the two flags that follow.
    ''' </summary>
    Public Property Cantidad_Final As Double
    Public Property AplicaMonedero As Boolean
    Public Property AplicaExpress As Boolean
End Class
End Namespace
