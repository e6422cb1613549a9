' Holds one article record as a flat set of private fields, each exposed through a read/write
' property that stores and returns the value unchanged, with no validation, events or derived
' values. Guardar_Serie is the one property whose type differs from its field, so it converts
' between Boolean and Integer on every read and write. Initialize puts the record into a known
' starting state: zeros, empty strings, the same early date in every date field, and a few flags
' and numbers set to True, 1 or 100. Call it after New, because the class has no constructor and
' its fields otherwise start at language defaults. Atributos is the only field Initialize leaves
' alone.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' The class is mutable and passed by reference, so every holder of the same instance sees a
''' setter's change at once. With no constructor, New leaves String fields as Nothing, Date fields
''' as Date.MinValue, numbers at 0 and Boolean flags False until Initialize or the setters fill
''' them.
''' </summary>
Public Class TRegArticuloInfo
    Private _Emp_Id As Integer
    ''' <summary>
    ''' Articulo_Id and Nauca_Id are text, while the other *_Id fields are Integer. Any comparison
    ''' or conversion must treat these two as strings. Before Initialize they are Nothing rather
    ''' than empty.
    ''' </summary>
    Private _Articulo_Id As String
    Private _Casa_Id As Integer
    Private _Categoria_Id As Integer
    Private _SubCategoria_Id As Integer
    Private _Depto_Id As Integer
    Private _Marca_Id As Integer
    Private _Nauca_Id As String
    Private _Unidad_Id As Integer
    Private _TipoArticulo_Id As Integer
    Private _Nombre As String
    Private _Nombre_Corto As String
    Private _Codigo_Principal As String
    ''' <summary>
    ''' Each code is stored apart from its matching name, for the set, parent and child pairs alike.
    ''' Setting Codigo_Padre, for example, leaves Nombre_Padre as it was, so the two can drift apart
    ''' unless the caller sets both.
    ''' </summary>
    Private _Codigo_Conjunto As String
    Private _Nombre_Conjunto As String
    Private _Codigo_Interno As String
    Private _Codigo_Padre As String
    Private _Nombre_Padre As String
    Private _Codigo_Hijo As String
    Private _Nombre_Hijo As String
    ''' <summary>
    ''' The five custom strings have no meaning or format given in this class. They are held and
    ''' returned as given and reset to empty text by Initialize.
    ''' </summary>
    Private _Custom1 As String
    Private _Custom2 As String
    Private _Custom3 As String
    Private _Custom4 As String
    Private _Custom5 As String
    ''' <summary>
    ''' _Factor_Unitario and _Factor_Unidades are separate fields with different reset values.
    ''' Initialize sets this one to 0 and _Factor_Unidades to 1, so mixing them up changes results.
    ''' For example, code that multiplies by the wrong one after a reset gets 0 instead of the
    ''' unchanged amount.
    ''' </summary>
    Private _Factor_Unitario As Integer
    Private _Observacion As String
    Private _Puntaje As Integer
    ''' <summary>
    ''' _ABC and _ABC_Auto are stored apart from each other. Turning ABC_Auto on does not compute or
    ''' clear ABC here; the string keeps whatever was last assigned.
    ''' </summary>
    Private _ABC As String
    Private _ABC_Auto As Boolean
    ''' <summary>
    ''' _Rotacion_Dias is a Boolean flag, while the minimum and maximum next to it are Double. The
    ''' class stores both limits as given without comparing them, so a minimum above the maximum is
    ''' kept as it is.
    ''' </summary>
    Private _Rotacion_Dias As Boolean
    Private _Rotacion_Maximo As Double
    Private _Rotacion_Minimo As Double
    ''' <summary>
    ''' Costo_Actual is a Double, like most money fields here. Costo_Neto, Costo_Bruto and
    ''' Precio_Maximo further down are Decimal, so sums across the two groups cross numeric types.
    ''' </summary>
    Private _Costo_Actual As Double
    ''' <summary>
    ''' Margen1 to Margen6 and Precio1 to Precio6 form parallel six-level sets, but nothing in this
    ''' class derives one from the other. Setting Margen1 to 30 with Costo_Actual at 100 leaves
    ''' Precio1 unchanged; whoever changes a margin must also store the matching price.
    ''' </summary>
    Private _Margen1 As Double
    Private _Margen2 As Double
    Private _Margen3 As Double
    Private _Margen4 As Double
    Private _Margen5 As Double
    Private _Margen6 As Double
    Private _Precio1 As Double
    Private _Precio2 As Double
    Private _Precio3 As Double
    Private _Precio4 As Double
    Private _Precio5 As Double
    Private _Precio6 As Double
    ''' <summary>
    ''' The six Precio_Ext values are a further independent six-level set. Initialize resets them to
    ''' 0 with the other price tiers, and no property reads or updates them from Precio1 to Precio6.
    ''' </summary>
    Private _Precio_Ext1 As Double
    Private _Precio_Ext2 As Double
    Private _Precio_Ext3 As Double
    Private _Precio_Ext4 As Double
    Private _Precio_Ext5 As Double
    Private _Precio_Ext6 As Double
    Private _Cliente_Frecuente As Boolean
    ''' <summary>
    ''' _Compuesto and _Precio_Compuesto are independent. Clearing the flag does not zero the price,
    ''' and setting a price does not turn the flag on.
    ''' </summary>
    Private _Compuesto As Boolean
    Private _Precio_Compuesto As Double
    ''' <summary>
    ''' _Activo starts True after Initialize, unlike most flags, which start False. A freshly
    ''' created object that skips Initialize reads False here instead.
    ''' </summary>
    Private _Activo As Boolean
    Private _Permiso As Boolean
    Private _Precio_Etiqueta As Boolean
    Private _Solicita_Peso As Boolean
    ''' <summary>
    ''' _Precio_Fijo is an Integer, not a Boolean like the flags around it, so it can hold any whole
    ''' number. Initialize sets it to 0.
    ''' </summary>
    Private _Precio_Fijo As Integer
    ''' <summary>
    ''' Date is a value type, so these fields are never Nothing. Before Initialize they hold
    ''' Date.MinValue; afterwards all three, plus _Fecha_Act_UC, hold the same early date. Range
    ''' checks on Vigencia_Inicio and Vigencia_Fin must allow for that reset value.
    ''' </summary>
    Private _Fec_Actualizacion As Date
    Private _Vigencia_Inicio As Date
    Private _Vigencia_Fin As Date
    Private _Datos_Garantia As Boolean
    Private _Tiempo_Garantia As Integer
    ''' <summary>
    ''' _Ultimo_costo and _Fecha_Act_UC are set through separate properties. Assigning a new last
    ''' cost does not stamp the date, so the caller updates both when they must stay in step.
    ''' </summary>
    Private _Ultimo_costo As Double
    Private _Fecha_Act_UC As Date
    Private _Sugerencia As String
    Private _Cantidad_Minima As Double
    ''' <summary>
    ''' The dollar costs and _Tipo_Cambio are stored separately, and no conversion between them
    ''' happens here. Initialize leaves _Tipo_Cambio at 0. If a caller divides by it right after a
    ''' reset, Double arithmetic gives Infinity for 10 / 0 and NaN for 0 / 0 instead of throwing.
    ''' </summary>
    Private _Costo_Actual_Dolar As Double
    Private _Ultimo_Costo_Dolar As Double
    Private _Tipo_Cambio As Double
    Private _Aplicar_Todas_Sucursales As Boolean
    Private _Paga_Impuestos As Boolean
    ''' <summary>
    ''' _Prov_Id is an Integer reference and _Prov_Parte is free text. Both reset to 0 and empty
    ''' text, and neither checks the other.
    ''' </summary>
    Private _Prov_Id As Integer
    Private _Prov_Parte As String
    ''' <summary>
    ''' These fields carry an underscore before the digit (_Margen_Simp_1), but their properties do
    ''' not (Margen_Simp1, Precio_Simp1). Searches by property name must use the form without the
    ''' underscore.
    ''' </summary>
    Private _Margen_Simp_1 As Double
    Private _Margen_Simp_2 As Double
    Private _Margen_Simp_3 As Double
    Private _Margen_Simp_4 As Double
    Private _Margen_Simp_5 As Double
    Private _Margen_Simp_6 As Double
    Private _Precio_Simp_1 As Double
    Private _Precio_Simp_2 As Double
    Private _Precio_Simp_3 As Double
    Private _Precio_Simp_4 As Double
    Private _Precio_Simp_5 As Double
    Private _Precio_Simp_6 As Double
    ''' <summary>
    ''' _Porc_Precio_Sugerido_Cliente is stored as given; no range such as 0 to 100 is checked here.
    ''' </summary>
    Private _Porc_Precio_Sugerido_Cliente As Double
    ''' <summary>
    ''' _Factor_Unidades resets to 1, not 0. Any product computed with it right after Initialize
    ''' therefore keeps the other value unchanged instead of becoming 0.
    ''' </summary>
    Private _Factor_Unidades As Integer
    ''' <summary>
    ''' _Guardar_Serie is an Integer, but its property is a Boolean. Each read converts nonzero to
    ''' True and 0 to False, and each write stores True as -1 and False as 0.
    ''' </summary>
    Private _Guardar_Serie As Integer
    ''' <summary>
    ''' The Unidad_Id_* fields pick a unit for the length, volume, weight and temperature values
    ''' that follow. All reset to 0, and no conversion between units happens in this class.
    ''' </summary>
    Private _Unidad_Id_Longitud As Integer
    Private _Largo_Producto As Double
    Private _Ancho_Producto As Double
    Private _Alto_Producto As Double
    Private _Largo_Empaque As Double
    Private _Ancho_Empaque As Double
    Private _Alto_Empaque As Double
    ''' <summary>
    ''' The cubicaje fields are stored, not computed. A product of 2 by 3 by 4 does not set
    ''' _Cubicaje_Producto to 24 here; the caller must assign it, and changing a dimension later
    ''' leaves the stored volume as it was.
    ''' </summary>
    Private _Cubicaje_Empaque As Double
    Private _Cubicaje_Producto As Double
    Private _Unidad_Id_Volumen As Integer
    Private _Peso_Empaque As Double
    Private _Unidad_Id_Peso As Integer
    ''' <summary>
    ''' The temperature limits are stored without comparing the minimum to the maximum. Both reset
    ''' to 0, which is a possible real limit, so 0 alone does not show that a value was never set.
    ''' </summary>
    Private _Temperatura_Minima As Double
    Private _Temperatura_Maxima As Double
    Private _Unidad_Id_Temperatura As Integer
    ''' <summary>
    ''' _Estiba_Maximo is a whole number with no lower or upper bound checked here.
    ''' </summary>
    Private _Estiba_Maximo As Integer
    Private _Ultimo_Calculo_Poliza As String
    Private _Modelo As String
    Private _Corporativo As Boolean
    Private _Decimales As Boolean
    Private _Proveedor_Precio_Manual As Boolean
    ''' <summary>
    ''' These three are Decimal, unlike the Double costs above. In VB, arithmetic that mixes Decimal
    ''' with Double yields a Double, and storing that result back into one of these fields is a
    ''' narrowing conversion.
    ''' </summary>
    Private _Costo_Neto As Decimal
    Private _Costo_Bruto As Decimal
    Private _Precio_Maximo As Decimal
    ''' <summary>
    ''' The field _AxPA_Imp_Esp is exposed as AxPA_Imp_Espe, with an extra letter. The four AxPA
    ''' values are independent Doubles that reset to 0.
    ''' </summary>
    Private _AxPA_Imp_Esp As Double     '02/may/2022
    Private _AxPA_Monto_Est As Double   '02/may/2022
    Private _AxPA_Costo As Double       '02/may/2022
    Private _AxPA_Monto_Bonificacion As Double  '02/may/2022
    Private _GrupoEspId As Integer
    Private _Venta_Bajo_Costo As Boolean '12/Sep/2022
    Private _Hijo_Hereda_Precio As Boolean '10/Ene/2023
    ''' <summary>
    ''' _ListaImpuestos is one string exposed as Lista_Impuestos. Its content is stored as given, so
    ''' any separator or format inside it is up to the code that builds and reads it.
    ''' </summary>
    Private _ListaImpuestos As String '15/may/2022
    Private _Express As Boolean
    Private _DevuelveProveedor As Boolean
    ''' <summary>
    ''' _LimiteDesc resets to 100, not 0, and is not clamped when set. A caller can store values
    ''' above 100 or below 0.
    ''' </summary>
    Private _LimiteDesc As Double
    Private _Activo_Venta As Boolean '16/Sep/2022
    Private _Unidad_Tipo_Default As Integer
    ''' <summary>
    ''' _Consecutivo is a Long, so it holds 64-bit values beyond the Integer range used by the *_Id
    ''' fields. Copying it into an Integer can overflow.
    ''' </summary>
    Private _Consecutivo As Long
    Private _Solicita_Observacion As Boolean
    Private _GrupoObs_Id As Integer
    Private _Servicio_Externo As Boolean '27/Sep/2022
    Private _Ajuste_Produccion_Post_Venta As Boolean '11/Dic/2023
    Private _Venta_Ecommerce As Boolean '26/Jun/2025
    Private _Nombre_Ecommerce As String '26/Jun/2025
    Private _CategoriaEcommerce_Id As Integer '26/Jun/2025
    Private _Variable As Boolean '26/Jun/2025
    Private _Visibilidad As String '26/Jun/2025
    Private _Descripcion_Completa_Ecommerce As String '26/Jun/2025
    Private _Variable_Conjunto As String '26/Jun/2025
    ''' <summary>
    ''' _Atributos holds a list reference that Initialize never sets. On a new object it stays
    ''' Nothing until a list is assigned, so callers must check it or assign a list before adding
    ''' items.
    ''' </summary>
    Private _Atributos As List(Of TRegArticuloAtributo) '26/Jun/2025
    ''' <summary>
    ''' The field name has no underscore, but its property is Codigo_Equivalente.
    ''' </summary>
    Private _CodigoEquivalente As String '14/ABR/2025

    ''' <summary>
    ''' Every property in this class follows this shape: the getter returns the field and the setter
    ''' overwrites it with no check. Nothing, negative numbers and empty text are all accepted.
    ''' </summary>
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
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
    Public Property Casa_Id() As Integer
        Get
            Return _Casa_Id
        End Get
        Set(ByVal value As Integer)
            _Casa_Id = value
        End Set
    End Property
    'Empieza nueva propiedad de search 21/nov/2022
    Public Property TipoArticulo_Id() As Integer
        Get
            Return _TipoArticulo_Id
        End Get
        Set(ByVal value As Integer)
            _TipoArticulo_Id = value
        End Set
    End Property
    'Termina nueva propiedad de search 21/nov/2022
    Public Property Categoria_Id() As Integer
        Get
            Return _Categoria_Id
        End Get
        Set(ByVal value As Integer)
            _Categoria_Id = value
        End Set
    End Property
    Public Property SubCategoria_Id() As Integer
        Get
            Return _SubCategoria_Id
        End Get
        Set(ByVal value As Integer)
            _SubCategoria_Id = value
        End Set
    End Property
    Public Property Depto_Id() As Integer
        Get
            Return _Depto_Id
        End Get
        Set(ByVal value As Integer)
            _Depto_Id = value
        End Set
    End Property
    Public Property Marca_Id() As Integer
        Get
            Return _Marca_Id
        End Get
        Set(ByVal value As Integer)
            _Marca_Id = value
        End Set
    End Property
    Public Property Nauca_Id() As String
        Get
            Return _Nauca_Id
        End Get
        Set(ByVal value As String)
            _Nauca_Id = value
        End Set
    End Property
    Public Property Unidad_Id() As Integer
        Get
            Return _Unidad_Id
        End Get
        Set(ByVal value As Integer)
            _Unidad_Id = value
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
    Public Property Nombre_Corto() As String
        Get
            Return _Nombre_Corto
        End Get
        Set(ByVal value As String)
            _Nombre_Corto = value
        End Set
    End Property
    Public Property Codigo_Principal() As String
        Get
            Return _Codigo_Principal
        End Get
        Set(ByVal value As String)
            _Codigo_Principal = value
        End Set
    End Property
    Public Property Codigo_Conjunto() As String
        Get
            Return _Codigo_Conjunto
        End Get
        Set(ByVal value As String)
            _Codigo_Conjunto = value
        End Set
    End Property
    Public Property Nombre_Conjunto() As String
        Get
            Return _Nombre_Conjunto
        End Get
        Set(ByVal value As String)
            _Nombre_Conjunto = value
        End Set
    End Property
    Public Property Codigo_Interno() As String
        Get
            Return _Codigo_Interno
        End Get
        Set(ByVal value As String)
            _Codigo_Interno = value
        End Set
    End Property
    'Agregar Codigo_Padre y Codigo_Hijo y Nombre Padre y Nombre_Hijo 17/Oct/2022
    Public Property Codigo_Padre() As String
        Get
            Return _Codigo_Padre
        End Get
        Set(ByVal value As String)
            _Codigo_Padre = value
        End Set
    End Property
    Public Property Nombre_Padre() As String
        Get
            Return _Nombre_Padre
        End Get
        Set(ByVal value As String)
            _Nombre_Padre = value
        End Set
    End Property
    Public Property Codigo_Hijo() As String
        Get
            Return _Codigo_Hijo
        End Get
        Set(ByVal value As String)
            _Codigo_Hijo = value
        End Set
    End Property
    Public Property Nombre_Hijo() As String
        Get
            Return _Nombre_Hijo
        End Get
        Set(ByVal value As String)
            _Nombre_Hijo = value
        End Set
    End Property
    'Termina codigo (** 17/Oct/2022 **)
    Public Property Custom1() As String
        Get
            Return _Custom1
        End Get
        Set(ByVal value As String)
            _Custom1 = value
        End Set
    End Property
    Public Property Custom2() As String
        Get
            Return _Custom2
        End Get
        Set(ByVal value As String)
            _Custom2 = value
        End Set
    End Property
    Public Property Custom3() As String
        Get
            Return _Custom3
        End Get
        Set(ByVal value As String)
            _Custom3 = value
        End Set
    End Property
    Public Property Custom4() As String
        Get
            Return _Custom4
        End Get
        Set(ByVal value As String)
            _Custom4 = value
        End Set
    End Property
    Public Property Custom5() As String
        Get
            Return _Custom5
        End Get
        Set(ByVal value As String)
            _Custom5 = value
        End Set
    End Property
    Public Property Factor_Unitario() As Integer
        Get
            Return _Factor_Unitario
        End Get
        Set(ByVal value As Integer)
            _Factor_Unitario = value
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
    Public Property Puntaje() As Integer
        Get
            Return _Puntaje
        End Get
        Set(ByVal value As Integer)
            _Puntaje = value
        End Set
    End Property
    Public Property ABC() As String
        Get
            Return _ABC
        End Get
        Set(ByVal value As String)
            _ABC = value
        End Set
    End Property
    Public Property ABC_Auto() As Boolean
        Get
            Return _ABC_Auto
        End Get
        Set(ByVal value As Boolean)
            _ABC_Auto = value
        End Set
    End Property
    Public Property Rotacion_Dias() As Boolean
        Get
            Return _Rotacion_Dias
        End Get
        Set(ByVal value As Boolean)
            _Rotacion_Dias = value
        End Set
    End Property
    Public Property Rotacion_Maximo() As Double
        Get
            Return _Rotacion_Maximo
        End Get
        Set(ByVal value As Double)
            _Rotacion_Maximo = value
        End Set
    End Property
    Public Property Rotacion_Minimo() As Double
        Get
            Return _Rotacion_Minimo
        End Get
        Set(ByVal value As Double)
            _Rotacion_Minimo = value
        End Set
    End Property
    Public Property Costo_Actual() As Double
        Get
            Return _Costo_Actual
        End Get
        Set(ByVal value As Double)
            _Costo_Actual = value
        End Set
    End Property
    Public Property Margen1() As Double
        Get
            Return _Margen1
        End Get
        Set(ByVal value As Double)
            _Margen1 = value
        End Set
    End Property
    Public Property Margen2() As Double
        Get
            Return _Margen2
        End Get
        Set(ByVal value As Double)
            _Margen2 = value
        End Set
    End Property
    Public Property Margen3() As Double
        Get
            Return _Margen3
        End Get
        Set(ByVal value As Double)
            _Margen3 = value
        End Set
    End Property
    Public Property Margen4() As Double
        Get
            Return _Margen4
        End Get
        Set(ByVal value As Double)
            _Margen4 = value
        End Set
    End Property
    Public Property Margen5() As Double
        Get
            Return _Margen5
        End Get
        Set(ByVal value As Double)
            _Margen5 = value
        End Set
    End Property
    Public Property Margen6() As Double
        Get
            Return _Margen6
        End Get
        Set(ByVal value As Double)
            _Margen6 = value
        End Set
    End Property
    Public Property Precio1() As Double
        Get
            Return _Precio1
        End Get
        Set(ByVal value As Double)
            _Precio1 = value
        End Set
    End Property
    Public Property Precio2() As Double
        Get
            Return _Precio2
        End Get
        Set(ByVal value As Double)
            _Precio2 = value
        End Set
    End Property
    Public Property Precio3() As Double
        Get
            Return _Precio3
        End Get
        Set(ByVal value As Double)
            _Precio3 = value
        End Set
    End Property
    Public Property Precio4() As Double
        Get
            Return _Precio4
        End Get
        Set(ByVal value As Double)
            _Precio4 = value
        End Set
    End Property
    Public Property Precio5() As Double
        Get
            Return _Precio5
        End Get
        Set(ByVal value As Double)
            _Precio5 = value
        End Set
    End Property
    Public Property Precio6() As Double
        Get
            Return _Precio6
        End Get
        Set(ByVal value As Double)
            _Precio6 = value
        End Set
    End Property
    Public Property Precio_Ext1() As Double
        Get
            Return _Precio_Ext1
        End Get
        Set(ByVal value As Double)
            _Precio_Ext1 = value
        End Set
    End Property
    Public Property Precio_Ext2() As Double
        Get
            Return _Precio_Ext2
        End Get
        Set(ByVal value As Double)
            _Precio_Ext2 = value
        End Set
    End Property
    Public Property Precio_Ext3() As Double
        Get
            Return _Precio_Ext3
        End Get
        Set(ByVal value As Double)
            _Precio_Ext3 = value
        End Set
    End Property
    Public Property Precio_Ext4() As Double
        Get
            Return _Precio_Ext4
        End Get
        Set(ByVal value As Double)
            _Precio_Ext4 = value
        End Set
    End Property
    Public Property Precio_Ext5() As Double
        Get
            Return _Precio_Ext5
        End Get
        Set(ByVal value As Double)
            _Precio_Ext5 = value
        End Set
    End Property
    Public Property Precio_Ext6() As Double
        Get
            Return _Precio_Ext6
        End Get
        Set(ByVal value As Double)
            _Precio_Ext6 = value
        End Set
    End Property
    Public Property Cliente_Frecuente() As Boolean
        Get
            Return _Cliente_Frecuente
        End Get
        Set(ByVal value As Boolean)
            _Cliente_Frecuente = value
        End Set
    End Property
    Public Property Compuesto() As Boolean
        Get
            Return _Compuesto
        End Get
        Set(ByVal value As Boolean)
            _Compuesto = value
        End Set
    End Property
    Public Property Precio_Compuesto() As Double
        Get
            Return _Precio_Compuesto
        End Get
        Set(ByVal value As Double)
            _Precio_Compuesto = value
        End Set
    End Property
    Public Property Activo() As Boolean
        Get
            Return _Activo
        End Get
        Set(ByVal value As Boolean)
            _Activo = value
        End Set
    End Property
    Public Property Permiso() As Boolean
        Get
            Return _Permiso
        End Get
        Set(ByVal value As Boolean)
            _Permiso = value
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
    Public Property Solicita_Peso() As Boolean
        Get
            Return _Solicita_Peso
        End Get
        Set(ByVal value As Boolean)
            _Solicita_Peso = value
        End Set
    End Property
    '12/Sep/2022
    Public Property Venta_Bajo_Costo() As Boolean
        Get
            Return _Venta_Bajo_Costo
        End Get
        Set(ByVal value As Boolean)
            _Venta_Bajo_Costo = value
        End Set
    End Property
    Public Property Precio_Fijo() As Integer
        Get
            Return _Precio_Fijo
        End Get
        Set(ByVal value As Integer)
            _Precio_Fijo = value
        End Set
    End Property
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property
    Public Property Vigencia_Inicio() As Date
        Get
            Return _Vigencia_Inicio
        End Get
        Set(ByVal value As Date)
            _Vigencia_Inicio = value
        End Set
    End Property
    Public Property Vigencia_Fin() As Date
        Get
            Return _Vigencia_Fin
        End Get
        Set(ByVal value As Date)
            _Vigencia_Fin = value
        End Set
    End Property
    Public Property Datos_Garantia() As Boolean
        Get
            Return _Datos_Garantia
        End Get
        Set(ByVal value As Boolean)
            _Datos_Garantia = value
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
    '04/Jul/2024
    Public Property Ultimo_costo() As Double
        Get
            Return _Ultimo_costo
        End Get
        Set(ByVal value As Double)
            _Ultimo_costo = value
        End Set
    End Property
    Public Property Fecha_Act_UC() As Date
        Get
            Return _Fecha_Act_UC
        End Get
        Set(ByVal value As Date)
            _Fecha_Act_UC = value
        End Set
    End Property
    'Termina 04/Jul/2024
    Public Property Sugerencia() As String
        Get
            Return _Sugerencia
        End Get
        Set(ByVal value As String)
            _Sugerencia = value
        End Set
    End Property
    Public Property Cantidad_Minima() As Double
        Get
            Return _Cantidad_Minima
        End Get
        Set(ByVal value As Double)
            _Cantidad_Minima = value
        End Set
    End Property
    Public Property Costo_Actual_Dolar() As Double
        Get
            Return _Costo_Actual_Dolar
        End Get
        Set(ByVal value As Double)
            _Costo_Actual_Dolar = value
        End Set
    End Property
    Public Property Ultimo_Costo_Dolar() As Double
        Get
            Return _Ultimo_Costo_Dolar
        End Get
        Set(ByVal value As Double)
            _Ultimo_Costo_Dolar = value
        End Set
    End Property
    Public Property Tipo_Cambio() As Double
        Get
            Return _Tipo_Cambio
        End Get
        Set(ByVal value As Double)
            _Tipo_Cambio = value
        End Set
    End Property
    Public Property Aplicar_Todas_Sucursales() As Boolean
        Get
            Return _Aplicar_Todas_Sucursales
        End Get
        Set(ByVal value As Boolean)
            _Aplicar_Todas_Sucursales = value
        End Set
    End Property
    Public Property Paga_Impuestos() As Boolean
        Get
            Return _Paga_Impuestos
        End Get
        Set(ByVal value As Boolean)
            _Paga_Impuestos = value
        End Set
    End Property
    Public Property Prov_Id() As Integer
        Get
            Return _Prov_Id
        End Get
        Set(ByVal value As Integer)
            _Prov_Id = value
        End Set
    End Property
    Public Property Prov_Parte() As String
        Get
            Return _Prov_Parte
        End Get
        Set(ByVal value As String)
            _Prov_Parte = value
        End Set
    End Property
    ''' <summary>
    ''' Margen_Simp1 reads and writes _Margen_Simp_1. The other five Margen_Simp and six Precio_Simp
    ''' properties map the same way, dropping the underscore before the digit.
    ''' </summary>
    Public Property Margen_Simp1() As Double
        Get
            Return _Margen_Simp_1
        End Get
        Set(ByVal value As Double)
            _Margen_Simp_1 = value
        End Set
    End Property
    Public Property Margen_Simp2() As Double
        Get
            Return _Margen_Simp_2
        End Get
        Set(ByVal value As Double)
            _Margen_Simp_2 = value
        End Set
    End Property
    Public Property Margen_Simp3() As Double
        Get
            Return _Margen_Simp_3
        End Get
        Set(ByVal value As Double)
            _Margen_Simp_3 = value
        End Set
    End Property
    Public Property Margen_Simp4() As Double
        Get
            Return _Margen_Simp_4
        End Get
        Set(ByVal value As Double)
            _Margen_Simp_4 = value
        End Set
    End Property
    Public Property Margen_Simp5() As Double
        Get
            Return _Margen_Simp_5
        End Get
        Set(ByVal value As Double)
            _Margen_Simp_5 = value
        End Set
    End Property
    Public Property Margen_Simp6() As Double
        Get
            Return _Margen_Simp_6
        End Get
        Set(ByVal value As Double)
            _Margen_Simp_6 = value
        End Set
    End Property
    Public Property Precio_Simp1() As Double
        Get
            Return _Precio_Simp_1
        End Get
        Set(ByVal value As Double)
            _Precio_Simp_1 = value
        End Set
    End Property
    Public Property Precio_Simp2() As Double
        Get
            Return _Precio_Simp_2
        End Get
        Set(ByVal value As Double)
            _Precio_Simp_2 = value
        End Set
    End Property
    Public Property Precio_Simp3() As Double
        Get
            Return _Precio_Simp_3
        End Get
        Set(ByVal value As Double)
            _Precio_Simp_3 = value
        End Set
    End Property
    Public Property Precio_Simp4() As Double
        Get
            Return _Precio_Simp_4
        End Get
        Set(ByVal value As Double)
            _Precio_Simp_4 = value
        End Set
    End Property
    Public Property Precio_Simp5() As Double
        Get
            Return _Precio_Simp_5
        End Get
        Set(ByVal value As Double)
            _Precio_Simp_5 = value
        End Set
    End Property
    Public Property Precio_Simp6() As Double
        Get
            Return _Precio_Simp_6
        End Get
        Set(ByVal value As Double)
            _Precio_Simp_6 = value
        End Set
    End Property
    Public Property Porc_Precio_Sugerido_Cliente() As Double
        Get
            Return _Porc_Precio_Sugerido_Cliente
        End Get
        Set(ByVal value As Double)
            _Porc_Precio_Sugerido_Cliente = value
        End Set
    End Property
    Public Property Factor_Unidades() As Integer
        Get
            Return _Factor_Unidades
        End Get
        Set(ByVal value As Integer)
            _Factor_Unidades = value
        End Set
    End Property
    ''' <summary>
    ''' Reading converts the Integer field to Boolean, and writing converts back. Worked example: a
    ''' stored 1 reads as True, and writing that True back stores -1, so a round trip through this
    ''' property turns 1 into -1 in the field.
    ''' </summary>
    Public Property Guardar_Serie() As Boolean
        Get
            Return _Guardar_Serie
        End Get
        Set(ByVal value As Boolean)
            _Guardar_Serie = value
        End Set
    End Property
    Public Property Unidad_Id_Longitud() As Integer
        Get
            Return _Unidad_Id_Longitud
        End Get
        Set(ByVal value As Integer)
            _Unidad_Id_Longitud = value
        End Set
    End Property
    Public Property Largo_Producto() As Double
        Get
            Return _Largo_Producto
        End Get
        Set(ByVal value As Double)
            _Largo_Producto = value
        End Set
    End Property
    Public Property Ancho_Producto() As Double
        Get
            Return _Ancho_Producto
        End Get
        Set(ByVal value As Double)
            _Ancho_Producto = value
        End Set
    End Property
    Public Property Alto_Producto() As Double
        Get
            Return _Alto_Producto
        End Get
        Set(ByVal value As Double)
            _Alto_Producto = value
        End Set
    End Property
    Public Property Largo_Empaque() As Double
        Get
            Return _Largo_Empaque
        End Get
        Set(ByVal value As Double)
            _Largo_Empaque = value
        End Set
    End Property
    Public Property Ancho_Empaque() As Double
        Get
            Return _Ancho_Empaque
        End Get
        Set(ByVal value As Double)
            _Ancho_Empaque = value
        End Set
    End Property
    Public Property Alto_Empaque() As Double
        Get
            Return _Alto_Empaque
        End Get
        Set(ByVal value As Double)
            _Alto_Empaque = value
        End Set
    End Property
    Public Property Cubicaje_Empaque() As Double
        Get
            Return _Cubicaje_Empaque
        End Get
        Set(ByVal value As Double)
            _Cubicaje_Empaque = value
        End Set
    End Property
    Public Property Cubicaje_Producto() As Double
        Get
            Return _Cubicaje_Producto
        End Get
        Set(ByVal value As Double)
            _Cubicaje_Producto = value
        End Set
    End Property
    Public Property Unidad_Id_Volumen() As Integer
        Get
            Return _Unidad_Id_Volumen
        End Get
        Set(ByVal value As Integer)
            _Unidad_Id_Volumen = value
        End Set
    End Property
    Public Property Peso_Empaque() As Double
        Get
            Return _Peso_Empaque
        End Get
        Set(ByVal value As Double)
            _Peso_Empaque = value
        End Set
    End Property
    Public Property Unidad_Id_Peso() As Integer
        Get
            Return _Unidad_Id_Peso
        End Get
        Set(ByVal value As Integer)
            _Unidad_Id_Peso = value
        End Set
    End Property
    Public Property Temperatura_Minima() As Double
        Get
            Return _Temperatura_Minima
        End Get
        Set(ByVal value As Double)
            _Temperatura_Minima = value
        End Set
    End Property
    Public Property Temperatura_Maxima() As Double
        Get
            Return _Temperatura_Maxima
        End Get
        Set(ByVal value As Double)
            _Temperatura_Maxima = value
        End Set
    End Property
    Public Property Unidad_Id_Temperatura() As Integer
        Get
            Return _Unidad_Id_Temperatura
        End Get
        Set(ByVal value As Integer)
            _Unidad_Id_Temperatura = value
        End Set
    End Property
    Public Property Estiba_Maximo() As Integer
        Get
            Return _Estiba_Maximo
        End Get
        Set(ByVal value As Integer)
            _Estiba_Maximo = value
        End Set
    End Property
    Public Property Ultimo_Calculo_Poliza() As String
        Get
            Return _Ultimo_Calculo_Poliza
        End Get
        Set(ByVal value As String)
            _Ultimo_Calculo_Poliza = value
        End Set
    End Property
    Public Property Modelo() As String
        Get
            Return _Modelo
        End Get
        Set(ByVal value As String)
            _Modelo = value
        End Set
    End Property
    Public Property Corporativo() As Boolean
        Get
            Return _Corporativo
        End Get
        Set(ByVal value As Boolean)
            _Corporativo = value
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
    Public Property Proveedor_Precio_Manual() As Boolean
        Get
            Return _Proveedor_Precio_Manual
        End Get
        Set(ByVal value As Boolean)
            _Proveedor_Precio_Manual = value
        End Set
    End Property
    ''' <summary>
    ''' Costo_Neto, Costo_Bruto and Precio_Maximo take and return Decimal. Assigning a Double cost
    ''' to them needs a conversion under Option Strict On.
    ''' </summary>
    Public Property Costo_Neto() As Decimal
        Get
            Return _Costo_Neto
        End Get
        Set(ByVal value As Decimal)
            _Costo_Neto = value
        End Set
    End Property
    Public Property Costo_Bruto() As Decimal
        Get
            Return _Costo_Bruto
        End Get
        Set(ByVal value As Decimal)
            _Costo_Bruto = value
        End Set
    End Property
    Public Property Precio_Maximo() As Decimal
        Get
            Return _Precio_Maximo
        End Get
        Set(ByVal value As Decimal)
            _Precio_Maximo = value
        End Set
    End Property
    '02/may/2022
    Public Property AxPA_Imp_Espe() As Double
        Get
            ' The property name AxPA_Imp_Espe differs from its field _AxPA_Imp_Esp. Searches by
            ' property name must use the longer form.
            Return _AxPA_Imp_Esp
        End Get
        Set(ByVal value As Double)
            _AxPA_Imp_Esp = value
        End Set
    End Property
    '02/may/2022
    Public Property AxPA_Monto_Est() As Double
        Get
            Return _AxPA_Monto_Est
        End Get
        Set(ByVal value As Double)
            _AxPA_Monto_Est = value
        End Set
    End Property
    '02/may/2022
    Public Property AxPA_Costo() As Double
        Get
            Return _AxPA_Costo
        End Get
        Set(ByVal value As Double)
            _AxPA_Costo = value
        End Set
    End Property
    '02/may/2022
    Public Property AxPA_Monto_Bonificacion() As Double
        Get
            Return _AxPA_Monto_Bonificacion
        End Get
        Set(ByVal value As Double)
            _AxPA_Monto_Bonificacion = value
        End Set
    End Property
    Public Property GrupoEspId() As Integer
        Get
            Return _GrupoEspId
        End Get
        Set(ByVal value As Integer)
            _GrupoEspId = value
        End Set
    End Property
    '10/Ene/2023
    Public Property Hijo_Hereda_Precio() As Boolean
        Get
            Return _Hijo_Hereda_Precio
        End Get
        Set(ByVal value As Boolean)
            _Hijo_Hereda_Precio = value
        End Set
    End Property
    '15/may/2022
    Public Property Lista_Impuestos() As String
        Get
            ' Exposed as Lista_Impuestos, but backed by _ListaImpuestos, which has no underscore
            ' between the words.
            Return _ListaImpuestos
        End Get
        Set(ByVal value As String)
            _ListaImpuestos = value
        End Set
    End Property
    Public Property Express() As Boolean
        Get
            Return _Express
        End Get
        Set(ByVal value As Boolean)
            _Express = value
        End Set
    End Property
    Public Property DevuelveProveedor() As Boolean
        Get
            Return _DevuelveProveedor
        End Get
        Set(ByVal value As Boolean)
            _DevuelveProveedor = value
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
    '16/Sep/2022
    Public Property Activo_Venta() As Boolean
        Get
            Return _Activo_Venta
        End Get
        Set(ByVal value As Boolean)
            _Activo_Venta = value
        End Set
    End Property
    Public Property Unidad_Tipo_Default() As Integer
        Get
            Return _Unidad_Tipo_Default
        End Get
        Set(ByVal value As Integer)
            _Unidad_Tipo_Default = value
        End Set
    End Property
    Public Property Consecutivo() As Long
        Get
            Return _Consecutivo
        End Get
        Set(ByVal value As Long)
            _Consecutivo = value
        End Set
    End Property
    '19/Ago/2022
    Public Property Solicita_Observacion() As Boolean
        Get
            Return _Solicita_Observacion
        End Get
        Set(ByVal value As Boolean)
            _Solicita_Observacion = value
        End Set
    End Property
    Public Property GrupoObs_Id() As Integer
        Get
            Return _GrupoObs_Id
        End Get
        Set(ByVal value As Integer)
            _GrupoObs_Id = value
        End Set
    End Property
    '27/Sep/2022
    Public Property Servicio_Externo() As Boolean
        Get
            Return _Servicio_Externo
        End Get
        Set(ByVal value As Boolean)
            _Servicio_Externo = value
        End Set
    End Property
    '11/Dic/2023
    Public Property Ajuste_Produccion_Post_Venta() As Boolean
        Get
            Return _Ajuste_Produccion_Post_Venta
        End Get
        Set(ByVal value As Boolean)
            _Ajuste_Produccion_Post_Venta = value
        End Set
    End Property
    '26/Jul/2025
    Public Property Venta_Ecommerce() As Boolean
        Get
            Return _Venta_Ecommerce
        End Get
        Set(ByVal value As Boolean)
            _Venta_Ecommerce = value
        End Set
    End Property
    Public Property Nombre_Ecommerce() As String
        Get
            Return _Nombre_Ecommerce
        End Get
        Set(ByVal value As String)
            _Nombre_Ecommerce = value
        End Set
    End Property
    Public Property CategoriaEcommerce_Id() As Integer
        Get
            Return _CategoriaEcommerce_Id
        End Get
        Set(ByVal value As Integer)
            _CategoriaEcommerce_Id = value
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
    Public Property Visibilidad() As String
        Get
            Return _Visibilidad
        End Get
        Set(ByVal value As String)
            _Visibilidad = value
        End Set
    End Property
    Public Property Descripcion_Completa_Ecommerce() As String
        Get
            Return _Descripcion_Completa_Ecommerce
        End Get
        Set(ByVal value As String)
            _Descripcion_Completa_Ecommerce = value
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
    ''' <summary>
    ''' The getter returns the stored list itself, not a copy, so adding to or removing from the
    ''' returned list changes this record. The setter keeps the caller's reference, so later changes
    ''' by the caller show through here too. Before anything is assigned the getter returns Nothing.
    ''' </summary>
    Public Property Atributos() As List(Of TRegArticuloAtributo)
        Get
            Return _Atributos
        End Get
        Set(ByVal value As List(Of TRegArticuloAtributo))
            _Atributos = value
        End Set
    End Property
    '14/ABR/2025
    Public Property Codigo_Equivalente() As String
        Get
            ' Reads and writes _CodigoEquivalente, whose name differs from the property's
            ' underscored form.
            Return _CodigoEquivalente
        End Get
        Set(value As String)
            _CodigoEquivalente = value
        End Set
    End Property

    ''' <summary>
    ''' Resets each field except _Atributos to a fixed default, and can be called again to reuse an
    ''' object. Most values go to 0, False or empty text, so string reads never return Nothing
    ''' afterwards. The exceptions are worth knowing: _Activo, _Corporativo, _Hijo_Hereda_Precio,
    ''' _Express, _DevuelveProveedor and _Activo_Venta become True, _Factor_Unidades becomes 1, and
    ''' _LimiteDesc becomes 100.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        ' Empty text instead of Nothing lets callers use string methods such as Trim or Length on
        ' these fields straight after a reset without a null check.
        _Articulo_Id = ""
        _Casa_Id = 0
        _Categoria_Id = 0
        _SubCategoria_Id = 0
        _Depto_Id = 0
        _Marca_Id = 0
        _Nauca_Id = ""
        _Unidad_Id = 0
        _TipoArticulo_Id = 0
        _Nombre = ""
        _Nombre_Corto = ""
        _Codigo_Principal = ""
        _Codigo_Conjunto = ""
        _Nombre_Conjunto = ""
        _Codigo_Interno = ""
        _Codigo_Padre = ""
        _Nombre_Padre = ""
        _Codigo_Hijo = ""
        _Nombre_Hijo = ""
        _Custom1 = ""
        _Custom2 = ""
        _Custom3 = ""
        _Custom4 = ""
        _Custom5 = ""
        _Factor_Unitario = 0
        _Observacion = ""
        _Puntaje = 0
        _ABC = ""
        _ABC_Auto = False
        _Rotacion_Dias = False
        _Rotacion_Maximo = 0
        _Rotacion_Minimo = 0
        _Costo_Actual = 0
        _Margen1 = 0
        _Margen2 = 0
        _Margen3 = 0
        _Margen4 = 0
        _Margen5 = 0
        _Margen6 = 0
        _Precio1 = 0
        _Precio2 = 0
        _Precio3 = 0
        _Precio4 = 0
        _Precio5 = 0
        _Precio6 = 0
        _Precio_Ext1 = 0
        _Precio_Ext2 = 0
        _Precio_Ext3 = 0
        _Precio_Ext4 = 0
        _Precio_Ext5 = 0
        _Precio_Ext6 = 0
        _Cliente_Frecuente = False
        _Compuesto = False
        _Precio_Compuesto = 0
        ' _Activo is one of the few flags reset to True. A record built only through Initialize
        ' counts as active unless a caller clears it.
        _Activo = True
        _Permiso = False
        _Precio_Etiqueta = False
        _Solicita_Peso = False
        _Venta_Bajo_Costo = False
        _Precio_Fijo = 0
        ' The text value is converted to a Date at run time on each call, using VB's implicit
        ' string-to-date conversion. All four date fields receive the same result.
        _Fec_Actualizacion = "1900/01/01"
        _Vigencia_Inicio = "1900/01/01"
        _Vigencia_Fin = "1900/01/01"
        _Datos_Garantia = False
        _Tiempo_Garantia = 0
        _Ultimo_costo = 0
        _Fecha_Act_UC = "1900/01/01"
        _Sugerencia = ""
        _Cantidad_Minima = 0
        _Costo_Actual_Dolar = 0
        _Ultimo_Costo_Dolar = 0
        ' _Tipo_Cambio resets to 0, so any division by it before a real rate is set gives Infinity
        ' or NaN in Double arithmetic instead of an error.
        _Tipo_Cambio = 0
        _Aplicar_Todas_Sucursales = False
        _Paga_Impuestos = False
        _Prov_Id = 0
        _Prov_Parte = ""
        _Margen_Simp_1 = 0
        _Margen_Simp_2 = 0
        _Margen_Simp_3 = 0
        _Margen_Simp_4 = 0
        _Margen_Simp_5 = 0
        _Margen_Simp_6 = 0
        _Precio_Simp_1 = 0
        _Precio_Simp_2 = 0
        _Precio_Simp_3 = 0
        _Precio_Simp_4 = 0
        _Precio_Simp_5 = 0
        _Precio_Simp_6 = 0
        _Porc_Precio_Sugerido_Cliente = 0
        ' Reset to 1, unlike _Factor_Unitario above, which is reset to 0.
        _Factor_Unidades = 1
        ' Integer 0 here reads back through the Guardar_Serie property as False.
        _Guardar_Serie = 0
        _Unidad_Id_Longitud = 0
        _Largo_Producto = 0
        _Ancho_Producto = 0
        _Alto_Producto = 0
        _Largo_Empaque = 0
        _Ancho_Empaque = 0
        _Alto_Empaque = 0
        _Cubicaje_Empaque = 0
        _Cubicaje_Producto = 0
        _Unidad_Id_Volumen = 0
        _Peso_Empaque = 0
        _Unidad_Id_Peso = 0
        _Temperatura_Minima = 0
        _Temperatura_Maxima = 0
        _Unidad_Id_Temperatura = 0
        _Estiba_Maximo = 0
        _Ultimo_Calculo_Poliza = ""
        _Modelo = ""
        ' _Corporativo resets to True, which differs from the language default of False that a new
        ' object holds before Initialize.
        _Corporativo = True
        _Decimales = False
        _Proveedor_Precio_Manual = False
        _Costo_Neto = 0
        _Costo_Bruto = 0
        _Precio_Maximo = 0
        _AxPA_Imp_Esp = 0
        _AxPA_Monto_Est = 0
        _AxPA_Costo = 0
        _AxPA_Monto_Bonificacion = 0
        _GrupoEspId = 0
        ' _Hijo_Hereda_Precio resets to True, so a freshly initialized record has this flag on
        ' until a caller turns it off.
        _Hijo_Hereda_Precio = True
        _ListaImpuestos = ""
        ' _Express and _DevuelveProveedor both reset to True, again unlike the False they hold on
        ' a new object that skips Initialize.
        _Express = True
        _DevuelveProveedor = True
        ' 100 is the reset value here, so a reset record does not hold a limit of 0. Values
        ' outside 0 to 100 can still be assigned later through the setter.
        _LimiteDesc = 100
        ' _Activo_Venta resets to True alongside _Activo. The two flags are still stored and
        ' changed separately.
        _Activo_Venta = True
        _Unidad_Tipo_Default = 0
        _Consecutivo = 0
        _Solicita_Observacion = False
        _GrupoObs_Id = 0
        _Servicio_Externo = False
        _Ajuste_Produccion_Post_Venta = False
        _Venta_Ecommerce = False
        _Nombre_Ecommerce = ""
        _CategoriaEcommerce_Id = 0
        _Variable = False
        _Visibilidad = ""
        _Descripcion_Completa_Ecommerce = ""
        _Variable_Conjunto = ""
        ' This is the last field reset. _Atributos is not touched, so a reused object keeps its
        ' earlier list and a new one keeps Nothing.
        _CodigoEquivalente = ""
    End Sub

End Class
End Namespace
