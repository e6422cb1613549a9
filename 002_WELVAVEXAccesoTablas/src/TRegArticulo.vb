' Models one article as a flat set of private fields, each behind a Public get/set property that
' stores or returns its value, converting only where property and field types differ. The only
' behavior is Initialize, which overwrites most fields with fixed defaults so an instance can be
' filled in from scratch or reused for another article. No property reads or writes any field but
' its own. Related values such as cost, margin and price, a date range, or dimensions and volume
' stay consistent only if callers keep them so. Initialize sets every field it touches from a
' constant, so its result does not depend on the record's earlier contents, apart from the fields
' it skips.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Holds one article as plain fields behind get/set properties. No setter validates or converts, so
''' negative prices, an end date before its start, or a minimum above a maximum are all stored as
''' given. The class has no constructor that calls Initialize. A new instance therefore starts with
''' Nothing in every string, zero in every number, False in every flag and 0001-01-01 in every date
''' until Initialize runs.
''' </summary>
Partial Public Class TRegArticulo

    ''' <summary>
    ''' Identifier fields like this one, and the Int32 ids below, are plain numbers. Nothing here
    ''' checks that they match any stored row. Initialize sets each to 0, so 0 is what a caller
    ''' reads for any id left unfilled after a reset.
    ''' </summary>
    Private _Emp_Id As Int32
    ''' <summary>
    ''' Held as a String, not a number, so "007" and "7" are different values here and are never
    ''' normalized. It is Nothing on a new instance and "" after Initialize.
    ''' </summary>
    Private _Articulo_Id As String
    Private _Casa_Id As Int32
    Private _Categoria_Id As Int32
    ''' <summary>
    ''' _SubCategoria_Id to _SubCategoria4_Id are four separate Int32 levels under _Categoria_Id.
    ''' Setting one level neither checks nor clears the others, so a record can hold a level-3 id
    ''' while level 2 is still 0.
    ''' </summary>
    Private _SubCategoria_Id As Int32
    Private _SubCategoria2_Id As Int32
    Private _SubCategoria3_Id As Int32
    Private _SubCategoria4_Id As Int32
    Private _Depto_Id As Int32
    Private _Marca_Id As Int32
    ''' <summary>
    ''' Unlike the Int32 ids around it, this id is a String. Initialize sets it to "", not 0.
    ''' </summary>
    Private _Nauca_Id As String
    Private _Unidad_Id As Int32
    Private _TipoArticulo_Id As Int32
    ''' <summary>
    ''' _Nombre through _Nombre_Hijo are ten independent strings. No code or name is looked up from
    ''' another, so a parent or child code and its name agree only if the caller sets both.
    ''' </summary>
    Private _Nombre As String
    Private _Nombre_Corto As String
    Private _Codigo_Principal As String
    Private _Codigo_Conjunto As String
    Private _Nombre_Conjunto As String
    Private _Codigo_Interno As String
    Private _Codigo_Padre As String
    Private _Nombre_Padre As String
    Private _Codigo_Hijo As String
    Private _Nombre_Hijo As String
    ''' <summary>
    ''' Five free-form strings with no meaning given to them in this class. Each setter stores
    ''' whatever it receives, including Nothing, and Nothing then replaces the "" that Initialize
    ''' left.
    ''' </summary>
    Private _Custom1 As String
    Private _Custom2 As String
    Private _Custom3 As String
    Private _Custom4 As String
    Private _Custom5 As String
    ''' <summary>
    ''' Unlike _Factor_Unidades, which Initialize sets to 1, this factor resets to 0. Any product
    ''' with it right after a reset is 0, for example 5 × 0 = 0.
    ''' </summary>
    Private _Factor_Unitario As Int32
    Private _Observacion As String
    Private _Puntaje As Int32
    ''' <summary>
    ''' _ABC_Auto is only a stored flag. Nothing in this class fills _ABC when the flag is True, and
    ''' Initialize resets the pair to "" and False.
    ''' </summary>
    Private _ABC As String
    Private _ABC_Auto As Boolean
    ''' <summary>
    ''' The flag is a Boolean, while the two rotation limits that follow are Doubles. Nothing here
    ''' uses the flag to interpret or scale those limits.
    ''' </summary>
    Private _Rotacion_Dias As Boolean
    Private _Rotacion_Maximo As Double
    Private _Rotacion_Minimo As Double
    ''' <summary>
    ''' Held as a Double, so a cost is the nearest binary value to what was assigned. An equality
    ''' test after arithmetic can therefore fail: 0.1 + 0.2 = 0.3 evaluates to False for Doubles.
    ''' </summary>
    Private _Costo_Actual As Double
    ''' <summary>
    ''' Margins and prices are stored independently. Nothing in this class recomputes Precio1 when
    ''' Margen1 or Costo_Actual changes, or the other way round, so callers must keep each pair
    ''' consistent.
    ''' </summary>
    Private _Margen1 As Double
    Private _Margen2 As Double
    Private _Margen3 As Double
    Private _Margen4 As Double
    Private _Margen5 As Double
    Private _Margen6 As Double
    ''' <summary>
    ''' _Precio1 to _Precio6 sit beside _Margen1 to _Margen6 by number, and _Precio_Ext1 to
    ''' _Precio_Ext6 form a third set of six. Initialize resets all eighteen to 0, and none is
    ''' derived from another here.
    ''' </summary>
    Private _Precio1 As Double
    Private _Precio2 As Double
    Private _Precio3 As Double
    Private _Precio4 As Double
    Private _Precio5 As Double
    Private _Precio6 As Double
    Private _Precio_Ext1 As Double
    Private _Precio_Ext2 As Double
    Private _Precio_Ext3 As Double
    Private _Precio_Ext4 As Double
    Private _Precio_Ext5 As Double
    Private _Precio_Ext6 As Double
    ''' <summary>
    ''' A stored flag only. No price or margin in this class changes when it is set.
    ''' </summary>
    Private _Cliente_Frecuente As Boolean
    ''' <summary>
    ''' _Compuesto and _Precio_Compuesto are independent. A caller can store a composite price while
    ''' the flag is False, or set the flag while the price stays at the 0 that Initialize gives it.
    ''' </summary>
    Private _Compuesto As Boolean
    Private _Precio_Compuesto As Double
    Private _Activo As Boolean
    Private _Permiso As Boolean
    Private _Precio_Etiqueta As Boolean
    Private _Solicita_Peso As Boolean
    ''' <summary>
    ''' An Int32, not a Boolean like the flags around it, so it can hold values other than 0 and 1.
    ''' Initialize sets it to 0.
    ''' </summary>
    Private _Precio_Fijo As Int32
    ''' <summary>
    ''' No setter stamps this date. It changes only when a caller assigns it or Initialize sets it
    ''' to 1900-01-01.
    ''' </summary>
    Private _Fec_Actualizacion As DateTime
    Private _Vigencia_Inicio As DateTime
    Private _Vigencia_Fin As DateTime
    ''' <summary>
    ''' The warranty flag and the warranty time are stored separately. A time can be kept while the
    ''' flag is False, and Initialize resets them to False and 0.
    ''' </summary>
    Private _Datos_Garantia As Boolean
    Private _Tiempo_Garantia As Int32
    ''' <summary>
    ''' The lowercase "c" in this name is only spelling. Setting it does not copy into
    ''' _Costo_Actual, and it does not stamp _Fecha_Act_UC.
    ''' </summary>
    Private _Ultimo_costo As Double
    Private _Fecha_Act_UC As DateTime
    Private _Sugerencia As String
    ''' <summary>
    ''' A String, so it may be Nothing, "" or any text. Initialize never assigns it, so on a new
    ''' instance it stays Nothing even after a reset.
    ''' </summary>
    Private _Es_Suelto As String
    Private _Cantidad_Minima As Double
    ''' <summary>
    ''' The dollar costs are not computed from _Costo_Actual and _Tipo_Cambio. A cost of 100 at a
    ''' rate of 20 does not put 5 here, so a caller must store the dollar value itself.
    ''' </summary>
    Private _Costo_Actual_Dolar As Double
    Private _Ultimo_Costo_Dolar As Double
    ''' <summary>
    ''' Stored on its own. Costo_Actual_Dolar and Ultimo_Costo_Dolar are not recalculated when this
    ''' rate changes.
    ''' </summary>
    Private _Tipo_Cambio As Double
    ''' <summary>
    ''' A stored flag that Initialize sets to False. No other field here reads it.
    ''' </summary>
    Private _Aplicar_Todas_Sucursales As Boolean
    Private _Paga_Impuestos As Boolean
    ''' <summary>
    ''' Declared Integer while most ids say Int32. In Visual Basic both name the same 32-bit type,
    ''' so the spellings are interchangeable.
    ''' </summary>
    Private _Prov_Id As Integer
    Private _Prov_Parte As String
    ''' <summary>
    ''' A second set of six margins and six prices, stored apart from _Margen1 to _Margen6 and
    ''' _Precio1 to _Precio6. Initialize resets all twelve to 0, and neither set is computed from
    ''' the other.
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
    ''' A Double with no range check. A value such as 150 or -10 is stored as given.
    ''' </summary>
    Private _Porc_Precio_Sugerido_Cliente As Double
    ''' <summary>
    ''' An Int32, so it holds whole numbers only. With implicit conversion, a Double such as 2.5
    ''' passed to its setter is rounded to even and stored as 2.
    ''' </summary>
    Private _Factor_Unidades As Int32
    ''' <summary>
    ''' Holds the Int32 behind the Boolean Guardar_Serie. Writes through that property store only 0
    ''' or -1, while Initialize writes 0 to this field directly.
    ''' </summary>
    Private _Guardar_Serie As Int32
    ''' <summary>
    ''' Each measurement group has its own unit id: this one for the six lengths, then
    ''' _Unidad_Id_Volumen, _Unidad_Id_Peso and _Unidad_Id_Temperatura. Changing a unit id never
    ''' converts the stored measurements.
    ''' </summary>
    Private _Unidad_Id_Longitud As Integer
    Private _Largo_Producto As Double
    Private _Ancho_Producto As Double
    Private _Alto_Producto As Double
    Private _Largo_Empaque As Double
    Private _Ancho_Empaque As Double
    Private _Alto_Empaque As Double
    ''' <summary>
    ''' Not derived here from Largo, Ancho and Alto. Changing a dimension leaves the stored volume
    ''' as it was until a caller sets it again.
    ''' </summary>
    Private _Cubicaje_Empaque As Double
    Private _Cubicaje_Producto As Double
    Private _Unidad_Id_Volumen As Integer
    ''' <summary>
    ''' A Double with no unit of its own. It is read against _Unidad_Id_Peso only by code outside
    ''' this class, and Initialize resets both to 0.
    ''' </summary>
    Private _Peso_Empaque As Double
    Private _Unidad_Id_Peso As Integer
    Private _Temperatura_Minima As Double
    Private _Temperatura_Maxima As Double
    Private _Unidad_Id_Temperatura As Integer
    ''' <summary>
    ''' An Int32 with no lower or upper bound enforced. Initialize sets it to 0.
    ''' </summary>
    Private _Estiba_Maximo As Int32
    ''' <summary>
    ''' Kept as a String, so no date or number format is enforced on its contents. Initialize sets
    ''' it to "".
    ''' </summary>
    Private _Ultimo_Calculo_Poliza As String
    Private _Modelo As String
    ''' <summary>
    ''' One of six flags that Initialize sets to True rather than False.
    ''' </summary>
    Private _Corporativo As Boolean
    ''' <summary>
    ''' A stored flag only. It does not change how any Double field in this class is rounded or
    ''' stored.
    ''' </summary>
    Private _Decimales As Boolean
    Private _Proveedor_Precio_Manual As Boolean
    ''' <summary>
    ''' These three are Decimal while the other costs and prices are Double. Combining one of them
    ''' with a Double gives a Double, so the result loses Decimal's exact base-ten digits. For
    ''' example, 0.1 has no exact Double form.
    ''' </summary>
    Private _Costo_Neto As Decimal
    Private _Costo_Bruto As Decimal
    Private _Precio_Maximo As Decimal
    ''' <summary>
    ''' Four Double amounts. Initialize resets each to 0, and no property here adds or compares
    ''' them.
    ''' </summary>
    Private _AxPA_Imp_Esp As Double
    Private _AxPA_Monto_Est As Double
    Private _AxPA_Costo As Double
    Private _AxPA_Monto_Bonificacion As Double
    ''' <summary>
    ''' Id field named without the underscore its neighbors use. The property GrupoEspId matches it
    ''' exactly.
    ''' </summary>
    Private _GrupoEspId As Int32
    ''' <summary>
    ''' A stored flag only. Nothing here compares any price with _Costo_Actual, whether it is True
    ''' or False.
    ''' </summary>
    Private _Venta_Bajo_Costo As Boolean
    ''' <summary>
    ''' A stored flag only. Setting it copies no price between the parent and child codes above, and
    ''' Initialize sets it to True.
    ''' </summary>
    Private _Hijo_Hereda_Precio As Boolean

    ''' <summary>
    ''' The property for this field is Lista_Impuestos, with an underscore the field name lacks. The
    ''' value is one String, and no separator or format is checked.
    ''' </summary>
    Private _ListaImpuestos As String
    Private _Express As Boolean
    Private _DevuelveProveedor As Boolean
    ''' <summary>
    ''' Separate from _Limite_Desc (Decimal) below, with its own property. After Initialize this
    ''' holds 100 while _Limite_Desc keeps its old value, so the two can disagree.
    ''' </summary>
    Private _LimiteDesc As Double
    ''' <summary>
    ''' Separate from _Activo. Initialize sets both to True, and each can change without the other.
    ''' </summary>
    Private _Activo_Venta As Boolean
    Private _Unidad_Tipo_Default As Int32
    ''' <summary>
    ''' The only Int64 field in the class. Values above 2,147,483,647 do not fit an Int32, so
    ''' copying it into one needs a range check.
    ''' </summary>
    Private _Consecutivo As Int64
    ''' <summary>
    ''' The flag and _GrupoObs_Id are stored independently. Initialize resets them to False and 0.
    ''' </summary>
    Private _Solicita_Observacion As Boolean
    Private _GrupoObs_Id As Int32
    ''' <summary>
    ''' Separate from _Asociado_Servicio_Externo further down. Initialize sets both to False, and
    ''' neither follows the other.
    ''' </summary>
    Private _Servicio_Externo As Boolean
    Private _Aplicacion_Devolucion_Iva As Boolean
    Private _Ajuste_Produccion_Post_Venta As Boolean

    ''' <summary>
    ''' The e-commerce fields that follow are stored and returned whether this flag is True or
    ''' False. It gates nothing inside this class.
    ''' </summary>
    Private _Venta_Ecommerce As Boolean
    Private _Nombre_Ecommerce As String
    Private _CategoriaEcommerce_Id As Int32
    ''' <summary>
    ''' _Variable is a Boolean and _Variable_Conjunto a String. They are unrelated fields despite
    ''' the shared prefix.
    ''' </summary>
    Private _Variable As Boolean
    ''' <summary>
    ''' A String with no list of accepted values. Initialize sets it to "".
    ''' </summary>
    Private _Visibilidad As String
    Private _Descripcion_Completa_Ecommerce As String
    Private _Variable_Conjunto As String

    ''' <summary>
    ''' Initialize never creates or clears this list. It is Nothing on a new instance until a caller
    ''' assigns one, and on a reused instance it keeps the previous article's attributes.
    ''' </summary>
    Private _Atributos As List(Of TRegArticuloAtributo)

    ''' <summary>
    ''' Its property is Codigo_Equivalente, with an underscore the field lacks, so mapping by name
    ''' must use the property spelling.
    ''' </summary>
    Private _CodigoEquivalente As String
    ''' <summary>
    ''' Initialize does not touch this field or the next five. Clearing a record for reuse with
    ''' Initialize leaves their earlier values in place.
    ''' </summary>
    Private _Ultimo_Precio_Maximo As Double
    ''' <summary>
    ''' These "last" amounts are Doubles, while Costo_Neto, Costo_Bruto and Precio_Maximo are
    ''' Decimals. Copying between a pair crosses Decimal and Double, and no code here keeps a pair
    ''' equal.
    ''' </summary>
    Private _Ultimo_Costo_Neto As Double
    Private _Ultimo_Costo_Bruto As Double
    Private _Produccion_Post_Venta As Double
    ''' <summary>
    ''' This Decimal field is separate from _LimiteDesc (Double) above. Writing one never changes
    ''' the other. Initialize sets only _LimiteDesc, to 100, and leaves this one as it was.
    ''' </summary>
    Private _Limite_Desc As Decimal
    ''' <summary>
    ''' Three supplier fields stand apart: this Int32, _Prov_Id and the Boolean _Prov_Principal.
    ''' Initialize resets _Prov_Id and _Prov_Principal but not this one.
    ''' </summary>
    Private _Proveedor_Principal As Int32
    ''' <summary>
    ''' Never reset, so on a new instance it holds DateTime.MinValue, 0001-01-01. The reset dates
    ''' hold 1900-01-01, so a "no date" test must cover both values.
    ''' </summary>
    Private _Fec_Inclusion As DateTime
    ''' <summary>
    ''' The flag and its two window dates are stored separately. A date set here has no effect
    ''' unless code outside this class reads the flag.
    ''' </summary>
    Private _Articulo_Nuevo_Eco As Boolean
    Private _Articulo_Nuevo_Eco_FecInicial As DateTime
    Private _Articulo_Nuevo_Eco_FecFinal As DateTime
    Private _Articulo_TopVentas_Mostrar As Boolean
    Private _Articulo_OcultoSinExistencia_Eco As Boolean
    ''' <summary>
    ''' A plain Double. Nothing here checks it against _Cantidad_Minima, _Limite_Inventario_Eco or
    ''' _Validar_Inventario_Eco.
    ''' </summary>
    Private _Existencia As Double
    Private _Aplica_Regalia As Boolean
    Private _Articulo_Distribuido_CEDI As Boolean
    Private _Articulo_Aplica_Lote As Boolean
    ''' <summary>
    ''' A Double with no unit or range enforced. Initialize sets it to 0.
    ''' </summary>
    Private _Gramaje As Double
    Private _Articulo_TopVentas_Forzar As Boolean
    Private _Articulo_Promocion_Eco As Boolean
    Private _Articulo_Promocion_Eco_FecInicial As DateTime
    Private _Articulo_Promocion_Eco_FecFinal As DateTime
    ''' <summary>
    ''' These two limits are Decimal while _Existencia and _Cantidad_Minima are Double. Comparing a
    ''' limit with one of those Doubles widens the Decimal to Double first.
    ''' </summary>
    Private _Articulo_Limite_Cantidad_Eco As Decimal
    ''' <summary>
    ''' A String with no format check. Initialize sets it to "".
    ''' </summary>
    Private _Articulo_Criterio_Busqueda_Eco As String
    Private _Validar_Inventario_Eco As Boolean
    Private _Limite_Inventario_Eco As Decimal
    Private _Prov_Principal As Boolean
    Private _Mostrar_Etiqueta_Oferta_Eco As Boolean
    ''' <summary>
    ''' The flag and the day count are independent. A count is kept even when _Articulo_Vence is
    ''' False, and Initialize resets them to False and 0.
    ''' </summary>
    Private _Articulo_Vence As Boolean
    Private _Articulo_Dias_Vence As Int32
    Private _Asociado_Servicio_Externo As Boolean

    ''' <summary>
    ''' A property declared without an access word, like this one, is Public by default in a Visual
    ''' Basic class, so any caller can read and overwrite each field through its property.
    ''' </summary>
    Property Articulo_Id As String
        Get
            Return _Articulo_Id
        End Get
        Set(ByVal value As String)
            _Articulo_Id = value
        End Set
    End Property

    Property Casa_Id As Int32
        Get
            Return _Casa_Id
        End Get
        Set(ByVal value As Int32)
            _Casa_Id = value
        End Set
    End Property

    Property TipoArticulo_Id As Int32
        Get
            Return _TipoArticulo_Id
        End Get
        Set(ByVal value As Int32)
            _TipoArticulo_Id = value
        End Set
    End Property

    Property Categoria_Id As Int32
        Get
            Return _Categoria_Id
        End Get
        Set(ByVal value As Int32)
            _Categoria_Id = value
        End Set
    End Property

    Property SubCategoria_Id As Int32
        Get
            Return _SubCategoria_Id
        End Get
        Set(ByVal value As Int32)
            _SubCategoria_Id = value
        End Set
    End Property

    Property SubCategoria2_Id As Int32
        Get
            Return _SubCategoria2_Id
        End Get
        Set(ByVal value As Int32)
            _SubCategoria2_Id = value
        End Set
    End Property

    Property SubCategoria3_Id As Int32
        Get
            Return _SubCategoria3_Id
        End Get
        Set(ByVal value As Int32)
            _SubCategoria3_Id = value
        End Set
    End Property

    Property SubCategoria4_Id As Int32
        Get
            Return _SubCategoria4_Id
        End Get
        Set(ByVal value As Int32)
            _SubCategoria4_Id = value
        End Set
    End Property

    Property Depto_Id As Int32
        Get
            Return _Depto_Id
        End Get
        Set(ByVal value As Int32)
            _Depto_Id = value
        End Set
    End Property

    Property Marca_Id As Int32
        Get
            Return _Marca_Id
        End Get
        Set(ByVal value As Int32)
            _Marca_Id = value
        End Set
    End Property

    Property Nauca_Id As String
        Get
            Return _Nauca_Id
        End Get
        Set(ByVal value As String)
            _Nauca_Id = value
        End Set
    End Property

    Property Unidad_Id As Int32
        Get
            Return _Unidad_Id
        End Get
        Set(ByVal value As Int32)
            _Unidad_Id = value
        End Set
    End Property

    Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
        End Set
    End Property

    Property Nombre_Corto As String
        Get
            Return _Nombre_Corto
        End Get
        Set(ByVal value As String)
            _Nombre_Corto = value
        End Set
    End Property

    Property Codigo_Principal As String
        Get
            Return _Codigo_Principal
        End Get
        Set(ByVal value As String)
            _Codigo_Principal = value
        End Set
    End Property

    Property Codigo_Conjunto As String
        Get
            Return _Codigo_Conjunto
        End Get
        Set(ByVal value As String)
            _Codigo_Conjunto = value
        End Set
    End Property

    Property Nombre_Conjunto As String
        Get
            Return _Nombre_Conjunto
        End Get
        Set(ByVal value As String)
            _Nombre_Conjunto = value
        End Set
    End Property

    Property Codigo_Interno As String
        Get
            Return _Codigo_Interno
        End Get
        Set(ByVal value As String)
            _Codigo_Interno = value
        End Set
    End Property

    Property Codigo_Padre As String
        Get
            Return _Codigo_Padre
        End Get
        Set(ByVal value As String)
            _Codigo_Padre = value
        End Set
    End Property

    Property Nombre_Padre As String
        Get
            Return _Nombre_Padre
        End Get
        Set(ByVal value As String)
            _Nombre_Padre = value
        End Set
    End Property

    Property Codigo_Hijo As String
        Get
            Return _Codigo_Hijo
        End Get
        Set(ByVal value As String)
            _Codigo_Hijo = value
        End Set
    End Property

    Property Nombre_Hijo As String
        Get
            Return _Nombre_Hijo
        End Get
        Set(ByVal value As String)
            _Nombre_Hijo = value
        End Set
    End Property

    Property Custom1 As String
        Get
            Return _Custom1
        End Get
        Set(ByVal value As String)
            _Custom1 = value
        End Set
    End Property

    Property Custom2 As String
        Get
            Return _Custom2
        End Get
        Set(ByVal value As String)
            _Custom2 = value
        End Set
    End Property

    Property Custom3 As String
        Get
            Return _Custom3
        End Get
        Set(ByVal value As String)
            _Custom3 = value
        End Set
    End Property

    Property Custom4 As String
        Get
            Return _Custom4
        End Get
        Set(ByVal value As String)
            _Custom4 = value
        End Set
    End Property

    Property Custom5 As String
        Get
            Return _Custom5
        End Get
        Set(ByVal value As String)
            _Custom5 = value
        End Set
    End Property

    Property Factor_Unitario As Int32
        Get
            Return _Factor_Unitario
        End Get
        Set(ByVal value As Int32)
            _Factor_Unitario = value
        End Set
    End Property

    Property Observacion As String
        Get
            Return _Observacion
        End Get
        Set(ByVal value As String)
            _Observacion = value
        End Set
    End Property

    Property Puntaje As Int32
        Get
            Return _Puntaje
        End Get
        Set(ByVal value As Int32)
            _Puntaje = value
        End Set
    End Property

    Property ABC As String
        Get
            Return _ABC
        End Get
        Set(ByVal value As String)
            _ABC = value
        End Set
    End Property

    Property ABC_Auto As Boolean
        Get
            Return _ABC_Auto
        End Get
        Set(ByVal value As Boolean)
            _ABC_Auto = value
        End Set
    End Property

    Property Rotacion_Dias As Boolean
        Get
            Return _Rotacion_Dias
        End Get
        Set(ByVal value As Boolean)
            _Rotacion_Dias = value
        End Set
    End Property

    ''' <summary>
    ''' Rotacion_Maximo and Rotacion_Minimo are set independently, and nothing here keeps the
    ''' minimum at or below the maximum.
    ''' </summary>
    Property Rotacion_Maximo As Double
        Get
            Return _Rotacion_Maximo
        End Get
        Set(ByVal value As Double)
            _Rotacion_Maximo = value
        End Set
    End Property

    Property Rotacion_Minimo As Double
        Get
            Return _Rotacion_Minimo
        End Get
        Set(ByVal value As Double)
            _Rotacion_Minimo = value
        End Set
    End Property

    Property Costo_Actual As Double
        Get
            Return _Costo_Actual
        End Get
        Set(ByVal value As Double)
            _Costo_Actual = value
        End Set
    End Property

    Property Margen1 As Double
        Get
            Return _Margen1
        End Get
        Set(ByVal value As Double)
            _Margen1 = value
        End Set
    End Property

    Property Margen2 As Double
        Get
            Return _Margen2
        End Get
        Set(ByVal value As Double)
            _Margen2 = value
        End Set
    End Property

    Property Margen3 As Double
        Get
            Return _Margen3
        End Get
        Set(ByVal value As Double)
            _Margen3 = value
        End Set
    End Property

    Property Margen4 As Double
        Get
            Return _Margen4
        End Get
        Set(ByVal value As Double)
            _Margen4 = value
        End Set
    End Property

    Property Margen5 As Double
        Get
            Return _Margen5
        End Get
        Set(ByVal value As Double)
            _Margen5 = value
        End Set
    End Property

    Property Margen6 As Double
        Get
            Return _Margen6
        End Get
        Set(ByVal value As Double)
            _Margen6 = value
        End Set
    End Property

    Property Precio1 As Double
        Get
            Return _Precio1
        End Get
        Set(ByVal value As Double)
            _Precio1 = value
        End Set
    End Property

    Property Precio2 As Double
        Get
            Return _Precio2
        End Get
        Set(ByVal value As Double)
            _Precio2 = value
        End Set
    End Property

    Property Precio3 As Double
        Get
            Return _Precio3
        End Get
        Set(ByVal value As Double)
            _Precio3 = value
        End Set
    End Property

    Property Precio4 As Double
        Get
            Return _Precio4
        End Get
        Set(ByVal value As Double)
            _Precio4 = value
        End Set
    End Property

    Property Precio5 As Double
        Get
            Return _Precio5
        End Get
        Set(ByVal value As Double)
            _Precio5 = value
        End Set
    End Property

    Property Precio6 As Double
        Get
            Return _Precio6
        End Get
        Set(ByVal value As Double)
            _Precio6 = value
        End Set
    End Property

    Property Precio_Ext1 As Double
        Get
            Return _Precio_Ext1
        End Get
        Set(ByVal value As Double)
            _Precio_Ext1 = value
        End Set
    End Property

    Property Precio_Ext2 As Double
        Get
            Return _Precio_Ext2
        End Get
        Set(ByVal value As Double)
            _Precio_Ext2 = value
        End Set
    End Property

    Property Precio_Ext3 As Double
        Get
            Return _Precio_Ext3
        End Get
        Set(ByVal value As Double)
            _Precio_Ext3 = value
        End Set
    End Property

    Property Precio_Ext4 As Double
        Get
            Return _Precio_Ext4
        End Get
        Set(ByVal value As Double)
            _Precio_Ext4 = value
        End Set
    End Property

    Property Precio_Ext5 As Double
        Get
            Return _Precio_Ext5
        End Get
        Set(ByVal value As Double)
            _Precio_Ext5 = value
        End Set
    End Property

    Property Precio_Ext6 As Double
        Get
            Return _Precio_Ext6
        End Get
        Set(ByVal value As Double)
            _Precio_Ext6 = value
        End Set
    End Property

    Property Cliente_Frecuente As Boolean
        Get
            Return _Cliente_Frecuente
        End Get
        Set(ByVal value As Boolean)
            _Cliente_Frecuente = value
        End Set
    End Property

    Property Compuesto As Boolean
        Get
            Return _Compuesto
        End Get
        Set(ByVal value As Boolean)
            _Compuesto = value
        End Set
    End Property

    Property Precio_Compuesto As Double
        Get
            Return _Precio_Compuesto
        End Get
        Set(ByVal value As Double)
            _Precio_Compuesto = value
        End Set
    End Property

    Property Activo As Boolean
        Get
            Return _Activo
        End Get
        Set(ByVal value As Boolean)
            _Activo = value
        End Set
    End Property

    Property Permiso As Boolean
        Get
            Return _Permiso
        End Get
        Set(ByVal value As Boolean)
            _Permiso = value
        End Set
    End Property

    Property Precio_Etiqueta As Boolean
        Get
            Return _Precio_Etiqueta
        End Get
        Set(ByVal value As Boolean)
            _Precio_Etiqueta = value
        End Set
    End Property

    Property Solicita_Peso As Boolean
        Get
            Return _Solicita_Peso
        End Get
        Set(ByVal value As Boolean)
            _Solicita_Peso = value
        End Set
    End Property

    Property Venta_Bajo_Costo As Boolean
        Get
            Return _Venta_Bajo_Costo
        End Get
        Set(ByVal value As Boolean)
            _Venta_Bajo_Costo = value
        End Set
    End Property

    ''' <summary>
    ''' Accepts any Int32, including negatives. Code that reads it as on or off must decide how to
    ''' treat values other than 0 and 1.
    ''' </summary>
    Property Precio_Fijo As Int32
        Get
            Return _Precio_Fijo
        End Get
        Set(ByVal value As Int32)
            _Precio_Fijo = value
        End Set
    End Property

    Property Fec_Actualizacion As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal value As DateTime)
            _Fec_Actualizacion = value
        End Set
    End Property

    ''' <summary>
    ''' No check ties Vigencia_Fin to Vigencia_Inicio. After Initialize both hold 1900-01-01, so the
    ''' period is a single instant and not an open range.
    ''' </summary>
    Property Vigencia_Inicio As DateTime
        Get
            Return _Vigencia_Inicio
        End Get
        Set(ByVal value As DateTime)
            _Vigencia_Inicio = value
        End Set
    End Property

    Property Vigencia_Fin As DateTime
        Get
            Return _Vigencia_Fin
        End Get
        Set(ByVal value As DateTime)
            _Vigencia_Fin = value
        End Set
    End Property

    Property Datos_Garantia As Boolean
        Get
            Return _Datos_Garantia
        End Get
        Set(ByVal value As Boolean)
            _Datos_Garantia = value
        End Set
    End Property

    Property Tiempo_Garantia As Int32
        Get
            Return _Tiempo_Garantia
        End Get
        Set(ByVal value As Int32)
            _Tiempo_Garantia = value
        End Set
    End Property

    ''' <summary>
    ''' Visual Basic identifiers ignore case, so callers may write Ultimo_Costo and reach this
    ''' property. No other member named that way can coexist in this class.
    ''' </summary>
    Property Ultimo_costo As Double
        Get
            Return _Ultimo_costo
        End Get
        Set(ByVal value As Double)
            _Ultimo_costo = value
        End Set
    End Property

    ''' <summary>
    ''' Not updated when Ultimo_costo is set. A caller recording a new last cost must assign both.
    ''' </summary>
    Property Fecha_Act_UC As DateTime
        Get
            Return _Fecha_Act_UC
        End Get
        Set(ByVal value As DateTime)
            _Fecha_Act_UC = value
        End Set
    End Property

    Property Sugerencia As String
        Get
            Return _Sugerencia
        End Get
        Set(ByVal value As String)
            _Sugerencia = value
        End Set
    End Property

    Property Cantidad_Minima As Double
        Get
            Return _Cantidad_Minima
        End Get
        Set(ByVal value As Double)
            _Cantidad_Minima = value
        End Set
    End Property

    Property Costo_Actual_Dolar As Double
        Get
            Return _Costo_Actual_Dolar
        End Get
        Set(ByVal value As Double)
            _Costo_Actual_Dolar = value
        End Set
    End Property

    Property Ultimo_Costo_Dolar As Double
        Get
            Return _Ultimo_Costo_Dolar
        End Get
        Set(ByVal value As Double)
            _Ultimo_Costo_Dolar = value
        End Set
    End Property

    Property Tipo_Cambio As Double
        Get
            Return _Tipo_Cambio
        End Get
        Set(ByVal value As Double)
            _Tipo_Cambio = value
        End Set
    End Property

    Property Aplicar_Todas_Sucursales As Boolean
        Get
            Return _Aplicar_Todas_Sucursales
        End Get
        Set(ByVal value As Boolean)
            _Aplicar_Todas_Sucursales = value
        End Set
    End Property

    Property Paga_Impuestos As Boolean
        Get
            Return _Paga_Impuestos
        End Get
        Set(ByVal value As Boolean)
            _Paga_Impuestos = value
        End Set
    End Property

    Property Prov_Id As Integer
        Get
            Return _Prov_Id
        End Get
        Set(ByVal value As Integer)
            _Prov_Id = value
        End Set
    End Property

    Property Prov_Parte As String
        Get
            Return _Prov_Parte
        End Get
        Set(ByVal value As String)
            _Prov_Parte = value
        End Set
    End Property

    ''' <summary>
    ''' The properties are Margen_Simp1 to Margen_Simp6, without the underscore before the digit
    ''' that the fields _Margen_Simp_1 to _Margen_Simp_6 have. The Precio_Simp properties below
    ''' follow the same pattern.
    ''' </summary>
    Property Margen_Simp1 As Double
        Get
            Return _Margen_Simp_1
        End Get
        Set(ByVal value As Double)
            _Margen_Simp_1 = value
        End Set
    End Property

    Property Margen_Simp2 As Double
        Get
            Return _Margen_Simp_2
        End Get
        Set(ByVal value As Double)
            _Margen_Simp_2 = value
        End Set
    End Property

    Property Margen_Simp3 As Double
        Get
            Return _Margen_Simp_3
        End Get
        Set(ByVal value As Double)
            _Margen_Simp_3 = value
        End Set
    End Property

    Property Margen_Simp4 As Double
        Get
            Return _Margen_Simp_4
        End Get
        Set(ByVal value As Double)
            _Margen_Simp_4 = value
        End Set
    End Property

    Property Margen_Simp5 As Double
        Get
            Return _Margen_Simp_5
        End Get
        Set(ByVal value As Double)
            _Margen_Simp_5 = value
        End Set
    End Property

    Property Margen_Simp6 As Double
        Get
            Return _Margen_Simp_6
        End Get
        Set(ByVal value As Double)
            _Margen_Simp_6 = value
        End Set
    End Property

    Property Precio_Simp1 As Double
        Get
            Return _Precio_Simp_1
        End Get
        Set(ByVal value As Double)
            _Precio_Simp_1 = value
        End Set
    End Property

    Property Precio_Simp2 As Double
        Get
            Return _Precio_Simp_2
        End Get
        Set(ByVal value As Double)
            _Precio_Simp_2 = value
        End Set
    End Property

    Property Precio_Simp3 As Double
        Get
            Return _Precio_Simp_3
        End Get
        Set(ByVal value As Double)
            _Precio_Simp_3 = value
        End Set
    End Property

    Property Precio_Simp4 As Double
        Get
            Return _Precio_Simp_4
        End Get
        Set(ByVal value As Double)
            _Precio_Simp_4 = value
        End Set
    End Property

    Property Precio_Simp5 As Double
        Get
            Return _Precio_Simp_5
        End Get
        Set(ByVal value As Double)
            _Precio_Simp_5 = value
        End Set
    End Property

    Property Precio_Simp6 As Double
        Get
            Return _Precio_Simp_6
        End Get
        Set(ByVal value As Double)
            _Precio_Simp_6 = value
        End Set
    End Property

    Property Porc_Precio_Sugerido_Cliente As Double
        Get
            Return _Porc_Precio_Sugerido_Cliente
        End Get
        Set(ByVal value As Double)
            _Porc_Precio_Sugerido_Cliente = value
        End Set
    End Property

    Property Factor_Unidades As Int32
        Get
            Return _Factor_Unidades
        End Get
        Set(ByVal value As Int32)
            _Factor_Unidades = value
        End Set
    End Property

    ''' <summary>
    ''' The property type is Boolean while _Guardar_Serie is declared Int32. Initialize writes 0 to
    ''' the field directly.
    ''' </summary>
    Property Guardar_Serie As Boolean
        Get
            ' Returning the Int32 as a Boolean maps 0 to False and any other value to True, so 1
            ' and -1 both read as True.
            Return _Guardar_Serie
        End Get
        Set(ByVal value As Boolean)
            ' Storing the Boolean in the Int32 gives -1 for True and 0 for False, the Visual Basic
            ' numeric values of the two.
            _Guardar_Serie = value
        End Set
    End Property

    Property Unidad_Id_Longitud As Integer
        Get
            Return _Unidad_Id_Longitud
        End Get
        Set(ByVal value As Integer)
            _Unidad_Id_Longitud = value
        End Set
    End Property

    Property Largo_Producto As Double
        Get
            Return _Largo_Producto
        End Get
        Set(ByVal value As Double)
            _Largo_Producto = value
        End Set
    End Property

    Property Ancho_Producto As Double
        Get
            Return _Ancho_Producto
        End Get
        Set(ByVal value As Double)
            _Ancho_Producto = value
        End Set
    End Property

    Property Alto_Producto As Double
        Get
            Return _Alto_Producto
        End Get
        Set(ByVal value As Double)
            _Alto_Producto = value
        End Set
    End Property

    Property Largo_Empaque As Double
        Get
            Return _Largo_Empaque
        End Get
        Set(ByVal value As Double)
            _Largo_Empaque = value
        End Set
    End Property

    Property Ancho_Empaque As Double
        Get
            Return _Ancho_Empaque
        End Get
        Set(ByVal value As Double)
            _Ancho_Empaque = value
        End Set
    End Property

    Property Alto_Empaque As Double
        Get
            Return _Alto_Empaque
        End Get
        Set(ByVal value As Double)
            _Alto_Empaque = value
        End Set
    End Property

    Property Cubicaje_Empaque As Double
        Get
            Return _Cubicaje_Empaque
        End Get
        Set(ByVal value As Double)
            _Cubicaje_Empaque = value
        End Set
    End Property

    Property Cubicaje_Producto As Double
        Get
            Return _Cubicaje_Producto
        End Get
        Set(ByVal value As Double)
            _Cubicaje_Producto = value
        End Set
    End Property

    Property Unidad_Id_Volumen As Integer
        Get
            Return _Unidad_Id_Volumen
        End Get
        Set(ByVal value As Integer)
            _Unidad_Id_Volumen = value
        End Set
    End Property

    Property Peso_Empaque As Double
        Get
            Return _Peso_Empaque
        End Get
        Set(ByVal value As Double)
            _Peso_Empaque = value
        End Set
    End Property

    Property Unidad_Id_Peso As Integer
        Get
            Return _Unidad_Id_Peso
        End Get
        Set(ByVal value As Integer)
            _Unidad_Id_Peso = value
        End Set
    End Property

    ''' <summary>
    ''' The minimum and maximum temperatures are not compared on set. After Initialize both are 0,
    ''' which is a valid but degenerate range.
    ''' </summary>
    Property Temperatura_Minima As Double
        Get
            Return _Temperatura_Minima
        End Get
        Set(ByVal value As Double)
            _Temperatura_Minima = value
        End Set
    End Property

    Property Temperatura_Maxima As Double
        Get
            Return _Temperatura_Maxima
        End Get
        Set(ByVal value As Double)
            _Temperatura_Maxima = value
        End Set
    End Property

    Property Unidad_Id_Temperatura As Integer
        Get
            Return _Unidad_Id_Temperatura
        End Get
        Set(ByVal value As Integer)
            _Unidad_Id_Temperatura = value
        End Set
    End Property

    Property Estiba_Maximo As Int32
        Get
            Return _Estiba_Maximo
        End Get
        Set(ByVal value As Int32)
            _Estiba_Maximo = value
        End Set
    End Property

    Property Ultimo_Calculo_Poliza As String
        Get
            Return _Ultimo_Calculo_Poliza
        End Get
        Set(ByVal value As String)
            _Ultimo_Calculo_Poliza = value
        End Set
    End Property

    Property Modelo As String
        Get
            Return _Modelo
        End Get
        Set(ByVal value As String)
            _Modelo = value
        End Set
    End Property

    Property Corporativo As Boolean
        Get
            Return _Corporativo
        End Get
        Set(ByVal value As Boolean)
            _Corporativo = value
        End Set
    End Property

    Property Decimales As Boolean
        Get
            Return _Decimales
        End Get
        Set(ByVal value As Boolean)
            _Decimales = value
        End Set
    End Property

    Property Proveedor_Precio_Manual As Boolean
        Get
            Return _Proveedor_Precio_Manual
        End Get
        Set(ByVal value As Boolean)
            _Proveedor_Precio_Manual = value
        End Set
    End Property

    Property Costo_Neto As Decimal
        Get
            Return _Costo_Neto
        End Get
        Set(ByVal value As Decimal)
            _Costo_Neto = value
        End Set
    End Property

    Property Costo_Bruto As Decimal
        Get
            Return _Costo_Bruto
        End Get
        Set(ByVal value As Decimal)
            _Costo_Bruto = value
        End Set
    End Property

    Property Precio_Maximo As Decimal
        Get
            Return _Precio_Maximo
        End Get
        Set(ByVal value As Decimal)
            _Precio_Maximo = value
        End Set
    End Property

    ''' <summary>
    ''' The property name ends in "Espe" while the field is _AxPA_Imp_Esp. Anything that maps
    ''' columns or fields to properties by name must use the property spelling.
    ''' </summary>
    Property AxPA_Imp_Espe As Double
        Get
            Return _AxPA_Imp_Esp
        End Get
        Set(ByVal value As Double)
            _AxPA_Imp_Esp = value
        End Set
    End Property

    Property AxPA_Monto_Est As Double
        Get
            Return _AxPA_Monto_Est
        End Get
        Set(ByVal value As Double)
            _AxPA_Monto_Est = value
        End Set
    End Property

    Property AxPA_Costo As Double
        Get
            Return _AxPA_Costo
        End Get
        Set(ByVal value As Double)
            _AxPA_Costo = value
        End Set
    End Property

    Property AxPA_Monto_Bonificacion As Double
        Get
            Return _AxPA_Monto_Bonificacion
        End Get
        Set(ByVal value As Double)
            _AxPA_Monto_Bonificacion = value
        End Set
    End Property

    Property GrupoEspId As Int32
        Get
            Return _GrupoEspId
        End Get
        Set(value As Int32)
            ' Setters written without ByVal, from here on, behave like the ones above, since ByVal
            ' is the default parameter mode.
            _GrupoEspId = value
        End Set
    End Property

    Property Hijo_Hereda_Precio As Boolean
        Get
            Return _Hijo_Hereda_Precio
        End Get
        Set(ByVal value As Boolean)
            _Hijo_Hereda_Precio = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the String exactly as stored. After Initialize that is "", but a caller can set
    ''' Nothing.
    ''' </summary>
    Property Lista_Impuestos As String
        Get
            Return _ListaImpuestos
        End Get
        Set(value As String)
            _ListaImpuestos = value
        End Set
    End Property

    Property Express As Boolean
        Get
            Return _Express
        End Get
        Set(value As Boolean)
            _Express = value
        End Set
    End Property

    Property DevuelveProveedor As Boolean
        Get
            Return _DevuelveProveedor
        End Get
        Set(value As Boolean)
            _DevuelveProveedor = value
        End Set
    End Property

    Property LimiteDesc As Double
        Get
            Return _LimiteDesc
        End Get
        Set(value As Double)
            _LimiteDesc = value
        End Set
    End Property

    Property Activo_Venta As Boolean
        Get
            Return _Activo_Venta
        End Get
        Set(value As Boolean)
            _Activo_Venta = value
        End Set
    End Property

    Property Unidad_Tipo_Default As Int32
        Get
            Return _Unidad_Tipo_Default
        End Get
        Set(value As Int32)
            _Unidad_Tipo_Default = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the full Int64. Initialize sets it to 0 through an Int32 literal, which widens
    ''' without loss.
    ''' </summary>
    Property Consecutivo As Int64
        Get
            Return _Consecutivo
        End Get
        Set(value As Int64)
            _Consecutivo = value
        End Set
    End Property

    Property Solicita_Observacion As Boolean
        Get
            Return _Solicita_Observacion
        End Get
        Set(value As Boolean)
            _Solicita_Observacion = value
        End Set
    End Property

    Property GrupoObs_Id As Int32
        Get
            Return _GrupoObs_Id
        End Get
        Set(value As Int32)
            _GrupoObs_Id = value
        End Set
    End Property

    Property Servicio_Externo As Boolean
        Get
            Return _Servicio_Externo
        End Get
        Set(value As Boolean)
            _Servicio_Externo = value
        End Set
    End Property

    Property Aplicacion_Devolucion_Iva As Boolean
        Get
            Return _Aplicacion_Devolucion_Iva
        End Get
        Set(value As Boolean)
            _Aplicacion_Devolucion_Iva = value
        End Set
    End Property

    Property Ajuste_Produccion_Post_Venta As Boolean
        Get
            Return _Ajuste_Produccion_Post_Venta
        End Get
        Set(value As Boolean)
            _Ajuste_Produccion_Post_Venta = value
        End Set
    End Property

    Property Venta_Ecommerce As Boolean
        Get
            Return _Venta_Ecommerce
        End Get
        Set(value As Boolean)
            _Venta_Ecommerce = value
        End Set
    End Property

    Property Nombre_Ecommerce As String
        Get
            Return _Nombre_Ecommerce
        End Get
        Set(value As String)
            _Nombre_Ecommerce = value
        End Set
    End Property

    Property CategoriaEcommerce_Id As Int32
        Get
            Return _CategoriaEcommerce_Id
        End Get
        Set(value As Int32)
            _CategoriaEcommerce_Id = value
        End Set
    End Property

    Property Variable As Boolean
        Get
            Return _Variable
        End Get
        Set(value As Boolean)
            _Variable = value
        End Set
    End Property

    Property Visibilidad As String
        Get
            Return _Visibilidad
        End Get
        Set(value As String)
            _Visibilidad = value
        End Set
    End Property

    Property Descripcion_Completa_Ecommerce As String
        Get
            Return _Descripcion_Completa_Ecommerce
        End Get
        Set(value As String)
            _Descripcion_Completa_Ecommerce = value
        End Set
    End Property

    Property Variable_Conjunto As String
        Get
            Return _Variable_Conjunto
        End Get
        Set(value As String)
            _Variable_Conjunto = value
        End Set
    End Property

    ''' <summary>
    ''' The setter keeps the caller's own list, not a copy. Items the caller later adds to or
    ''' removes from that list show up here too, and the reverse also holds.
    ''' </summary>
    Property Atributos As List(Of TRegArticuloAtributo)
        Get
            Return _Atributos
        End Get
        Set(value As List(Of TRegArticuloAtributo))
            _Atributos = value
        End Set
    End Property

    ''' <summary>
    ''' The underscore in this property name is missing from the field _CodigoEquivalente. After
    ''' Initialize the value is "".
    ''' </summary>
    Property Codigo_Equivalente As String
        Get
            Return _CodigoEquivalente
        End Get
        Set(value As String)
            _CodigoEquivalente = value
        End Set
    End Property

    ''' <summary>
    ''' A Double, while Precio_Maximo is a Decimal. Setting one leaves the other unchanged, and
    ''' Initialize resets Precio_Maximo but not this one.
    ''' </summary>
    Property Ultimo_Precio_Maximo As Double
        Get
            Return _Ultimo_Precio_Maximo
        End Get
        Set(value As Double)
            _Ultimo_Precio_Maximo = value
        End Set
    End Property

    Property Ultimo_Costo_Neto As Double
        Get
            Return _Ultimo_Costo_Neto
        End Get
        Set(value As Double)
            _Ultimo_Costo_Neto = value
        End Set
    End Property

    Property Ultimo_Costo_Bruto As Double
        Get
            Return _Ultimo_Costo_Bruto
        End Get
        Set(value As Double)
            _Ultimo_Costo_Bruto = value
        End Set
    End Property

    Property Produccion_Post_Venta As Double
        Get
            Return _Produccion_Post_Venta
        End Get
        Set(value As Double)
            _Produccion_Post_Venta = value
        End Set
    End Property

    Property Limite_Desc As Decimal
        Get
            Return _Limite_Desc
        End Get
        Set(value As Decimal)
            _Limite_Desc = value
        End Set
    End Property

    Property Proveedor_Principal As Int32
        Get
            Return _Proveedor_Principal
        End Get
        Set(value As Int32)
            _Proveedor_Principal = value
        End Set
    End Property

    ''' <summary>
    ''' Returns 0001-01-01 on a new instance, since Initialize never sets it. On a reused instance
    ''' it returns the previous article's date.
    ''' </summary>
    Property Fec_Inclusion As DateTime
        Get
            Return _Fec_Inclusion
        End Get
        Set(value As DateTime)
            _Fec_Inclusion = value
        End Set
    End Property

    Property Es_Suelto As String
        Get
            Return _Es_Suelto
        End Get
        Set(value As String)
            _Es_Suelto = value
        End Set
    End Property

    Property Articulo_Nuevo_Eco As Boolean
        Get
            Return _Articulo_Nuevo_Eco
        End Get
        Set(value As Boolean)
            _Articulo_Nuevo_Eco = value
        End Set
    End Property

    ''' <summary>
    ''' Date is Visual Basic's name for DateTime, so these properties match their DateTime fields
    ''' exactly with no conversion.
    ''' </summary>
    Property Articulo_Nuevo_Eco_FecInicial As Date
        Get
            Return _Articulo_Nuevo_Eco_FecInicial
        End Get
        Set(value As Date)
            _Articulo_Nuevo_Eco_FecInicial = value
        End Set
    End Property

    Property Articulo_Nuevo_Eco_FecFinal As Date
        Get
            Return _Articulo_Nuevo_Eco_FecFinal
        End Get
        Set(value As Date)
            _Articulo_Nuevo_Eco_FecFinal = value
        End Set
    End Property

    Property Articulo_TopVentas_Mostrar As Boolean
        Get
            Return _Articulo_TopVentas_Mostrar
        End Get
        Set(value As Boolean)
            _Articulo_TopVentas_Mostrar = value
        End Set
    End Property

    Property Articulo_OcultoSinExistencia_Eco As Boolean
        Get
            Return _Articulo_OcultoSinExistencia_Eco
        End Get
        Set(value As Boolean)
            _Articulo_OcultoSinExistencia_Eco = value
        End Set
    End Property

    ''' <summary>
    ''' Declared late although its field comes first. Declaration order has no effect, and
    ''' Initialize resets this field before any other.
    ''' </summary>
    Property Emp_Id As Int32
        Get
            Return _Emp_Id
        End Get
        Set(value As Int32)
            _Emp_Id = value
        End Set
    End Property

    Property Existencia As Double
        Get
            Return _Existencia
        End Get
        Set(value As Double)
            _Existencia = value
        End Set
    End Property

    Property Aplica_Regalia As Boolean
        Get
            Return _Aplica_Regalia
        End Get
        Set(value As Boolean)
            _Aplica_Regalia = value
        End Set
    End Property

    Property Articulo_Distribuido_CEDI As Boolean
        Get
            Return _Articulo_Distribuido_CEDI
        End Get
        Set(value As Boolean)
            _Articulo_Distribuido_CEDI = value
        End Set
    End Property

    Property Articulo_Aplica_Lote As Boolean
        Get
            Return _Articulo_Aplica_Lote
        End Get
        Set(value As Boolean)
            _Articulo_Aplica_Lote = value
        End Set
    End Property

    Property Gramaje As Double
        Get
            Return _Gramaje
        End Get
        Set(value As Double)
            _Gramaje = value
        End Set
    End Property

    Property Articulo_TopVentas_Forzar As Boolean
        Get
            Return _Articulo_TopVentas_Forzar
        End Get
        Set(value As Boolean)
            _Articulo_TopVentas_Forzar = value
        End Set
    End Property

    Property Articulo_Promocion_Eco As Boolean
        Get
            Return _Articulo_Promocion_Eco
        End Get
        Set(value As Boolean)
            _Articulo_Promocion_Eco = value
        End Set
    End Property

    Property Articulo_Promocion_Eco_FecInicial As Date
        Get
            Return _Articulo_Promocion_Eco_FecInicial
        End Get
        Set(value As Date)
            _Articulo_Promocion_Eco_FecInicial = value
        End Set
    End Property

    Property Articulo_Promocion_Eco_FecFinal As Date
        Get
            Return _Articulo_Promocion_Eco_FecFinal
        End Get
        Set(value As Date)
            _Articulo_Promocion_Eco_FecFinal = value
        End Set
    End Property

    Property Articulo_Limite_Cantidad_Eco As Decimal
        Get
            Return _Articulo_Limite_Cantidad_Eco
        End Get
        Set(value As Decimal)
            _Articulo_Limite_Cantidad_Eco = value
        End Set
    End Property

    Property Articulo_Criterio_Busqueda_Eco As String
        Get
            Return _Articulo_Criterio_Busqueda_Eco
        End Get
        Set(value As String)
            _Articulo_Criterio_Busqueda_Eco = value
        End Set
    End Property

    Property Validar_Inventario_Eco As Boolean
        Get
            Return _Validar_Inventario_Eco
        End Get
        Set(value As Boolean)
            _Validar_Inventario_Eco = value
        End Set
    End Property

    Property Limite_Inventario_Eco As Decimal
        Get
            Return _Limite_Inventario_Eco
        End Get
        Set(value As Decimal)
            _Limite_Inventario_Eco = value
        End Set
    End Property

    Property Prov_Principal As Boolean
        Get
            Return _Prov_Principal
        End Get
        Set(value As Boolean)
            _Prov_Principal = value
        End Set
    End Property

    Property Mostrar_Etiqueta_Oferta_Eco As Boolean
        Get
            Return _Mostrar_Etiqueta_Oferta_Eco
        End Get
        Set(value As Boolean)
            _Mostrar_Etiqueta_Oferta_Eco = value
        End Set
    End Property

    Property Articulo_Vence As Boolean
        Get
            Return _Articulo_Vence
        End Get
        Set(value As Boolean)
            _Articulo_Vence = value
        End Set
    End Property

    ''' <summary>
    ''' Accepts any Int32, including 0 and negatives. Nothing here ties it to Articulo_Vence.
    ''' </summary>
    Property Articulo_Dias_Vence As Int32
        Get
            Return _Articulo_Dias_Vence
        End Get
        Set(value As Int32)
            _Articulo_Dias_Vence = value
        End Set
    End Property

    Property Asociado_Servicio_Externo As Boolean
        Get
            Return _Asociado_Servicio_Externo
        End Get
        Set(value As Boolean)
            _Asociado_Servicio_Externo = value
        End Set
    End Property

    ''' <summary>
    ''' Resets this record to its defaults: strings become "", numbers 0 and flags False, except for
    ''' the few marked below. Eight fields are never assigned here: _Atributos,
    ''' _Ultimo_Precio_Maximo, _Ultimo_Costo_Neto, _Ultimo_Costo_Bruto, _Produccion_Post_Venta,
    ''' _Limite_Desc, _Proveedor_Principal, _Fec_Inclusion and _Es_Suelto. On a reused instance they
    ''' keep the values they already had. On a new instance they keep the language defaults.
    ''' </summary>
    Sub Initialize()
        ' Each assignment in this routine takes a constant and reads no other field. Their order
        ' therefore does not matter, and calling Initialize twice leaves the same state as calling
        ' it once.
        _Emp_Id = 0
        ' After Initialize, string properties return "" rather than Nothing, so callers can call
        ' Trim or Length on them without a null check. The eight fields that Initialize does not
        ' reset are the exception.
        _Articulo_Id = ""
        _Casa_Id = 0
        _Categoria_Id = 0
        _SubCategoria_Id = 0
        _SubCategoria2_Id = 0
        _SubCategoria3_Id = 0
        _SubCategoria4_Id = 0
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
        ' Reset to 0, while _Factor_Unidades further down is reset to 1.
        _Factor_Unitario = 0
        _Observacion = ""
        _Puntaje = 0
        _ABC = ""
        _ABC_Auto = False
        _Rotacion_Dias = False
        _Rotacion_Maximo = 0
        _Rotacion_Minimo = 0
        ' Cost, the six margins and all twelve prices reset to 0 together. Right after Initialize,
        ' no price is left over from an earlier article's cost.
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
        ' Starts True, unlike the other flags. A record reset with Initialize is active unless a
        ' caller clears it.
        _Activo = True
        _Permiso = False
        _Precio_Etiqueta = False
        _Solicita_Peso = False
        _Venta_Bajo_Costo = False
        ' Reset to 0 like a False flag, even though the field is an Int32.
        _Precio_Fijo = 0
        ' Every date field reset here gets the same value, 1900-01-01, so one constant marks "no
        ' date" across the record. Fields never reset, such as _Fec_Inclusion, keep 0001-01-01 on
        ' a new instance instead. SQL Server's datetime type cannot store that value, since its
        ' range starts in 1753.
        _Fec_Actualizacion = CType("1900/01/01", DateTime)
        ' The two validity dates get the same value, so right after a reset Vigencia_Fin does not
        ' come before Vigencia_Inicio.
        _Vigencia_Inicio = CType("1900/01/01", DateTime)
        _Vigencia_Fin = CType("1900/01/01", DateTime)
        _Datos_Garantia = False
        _Tiempo_Garantia = 0
        _Ultimo_costo = 0
        ' Reset to the shared 1900-01-01 while _Ultimo_costo goes to 0 just above, so the last
        ' cost and its date clear together.
        _Fecha_Act_UC = CType("1900/01/01", DateTime)
        _Sugerencia = ""

        _Cantidad_Minima = 0


        ' The dollar costs reset to 0 along with the rate just below, so no dollar value survives
        ' from an earlier article.
        _Costo_Actual_Dolar = 0
        _Ultimo_Costo_Dolar = 0
        ' Resets to 0. Dividing a Double by it gives Infinity, or NaN when the numerator is also
        ' 0, instead of raising an error. For example 10 / 0 = Infinity and 0 / 0 = NaN, and
        ' either value then spreads through later arithmetic.
        _Tipo_Cambio = 0
        _Aplicar_Todas_Sucursales = False
        _Paga_Impuestos = False
        _Prov_Id = 0
        ' Reset to "" together with _Prov_Id set to 0 above. _Proveedor_Principal is not part of
        ' this reset.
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

        ' Starts at 1, not 0, unlike the other counts and factors. One is neutral when multiplying
        ' or dividing. A zero would wipe out a product, and integer division by zero throws
        ' DivideByZeroException.
        _Factor_Unidades = 1
        ' Resets the Int32 field behind the Boolean Guardar_Serie property to 0.
        _Guardar_Serie = 0

        _Unidad_Id_Longitud = 0
        _Largo_Producto = 0
        _Ancho_Producto = 0
        _Alto_Producto = 0
        _Largo_Empaque = 0
        _Ancho_Empaque = 0
        _Alto_Empaque = 0
        ' Both volumes reset to 0 together with all six dimensions, so they agree right after
        ' Initialize, since 0 × 0 × 0 = 0.
        _Cubicaje_Empaque = 0
        _Cubicaje_Producto = 0

        _Unidad_Id_Volumen = 0

        _Peso_Empaque = 0

        _Unidad_Id_Peso = 0

        _Temperatura_Minima = 0
        _Temperatura_Maxima = 0

        _Unidad_Id_Temperatura = 0

        ' Reset to 0. The field is an Int32, so this is exact.
        _Estiba_Maximo = 0

        _Ultimo_Calculo_Poliza = ""
        _Modelo = ""
        ' Another flag that resets to True. _Hijo_Hereda_Precio, _Express, _DevuelveProveedor and
        ' _Activo_Venta below do the same. Code that treats every reset flag as False will misread
        ' these five.
        _Corporativo = True
        _Decimales = False
        _Proveedor_Precio_Manual = False

        ' The integer literal 0 widens to Decimal without loss, so these three Decimal fields
        ' reset exactly to zero.
        _Costo_Neto = 0
        _Costo_Bruto = 0
        _Precio_Maximo = 0
        ' Writes the field behind the property AxPA_Imp_Espe, whose name differs from the field's.
        _AxPA_Imp_Esp = 0
        _AxPA_Monto_Est = 0
        _AxPA_Costo = 0
        _AxPA_Monto_Bonificacion = 0
        ' Reset to 0. _GrupoObs_Id further down resets separately to the same value.
        _GrupoEspId = 0
        _Hijo_Hereda_Precio = True
        ' Set to "", so Lista_Impuestos returns an empty string rather than Nothing until a caller
        ' assigns it.
        _ListaImpuestos = ""
        _Express = True
        _DevuelveProveedor = True
        ' Starts at 100, not 0. Only this Double field is set. The Decimal _Limite_Desc is not
        ' assigned in this routine.
        _LimiteDesc = 100
        _Activo_Venta = True
        _Unidad_Tipo_Default = 0
        ' The Int32 literal 0 widens to the Int64 field without loss.
        _Consecutivo = 0
        _Solicita_Observacion = False
        _GrupoObs_Id = 0
        _Servicio_Externo = False
        _Aplicacion_Devolucion_Iva = False
        _Ajuste_Produccion_Post_Venta = False

        ' The e-commerce flag resets to False, and its name, category and texts reset to 0 or ""
        ' right after it.
        _Venta_Ecommerce = False
        _Nombre_Ecommerce = ""
        _CategoriaEcommerce_Id = 0
        _Variable = False
        _Visibilidad = ""
        _Descripcion_Completa_Ecommerce = ""
        _Variable_Conjunto = ""
        ' Reset here even though the Ultimo_ fields declared just after it are not.
        _CodigoEquivalente = ""
        ' Both e-commerce "new article" dates reset to the shared 1900-01-01 value together with
        ' the False flag below. A window from 1900-01-01 to 1900-01-01 covers no present date.
        _Articulo_Nuevo_Eco_FecInicial = CType("1900/01/01", DateTime)
        _Articulo_Nuevo_Eco_FecFinal = CType("1900/01/01", DateTime)
        _Articulo_Nuevo_Eco = False
        _Articulo_TopVentas_Mostrar = False
        _Articulo_OcultoSinExistencia_Eco = False
        ' Stock resets to 0, the same as _Cantidad_Minima above.
        _Existencia = 0
        _Aplica_Regalia = False
        _Articulo_Distribuido_CEDI = False
        _Articulo_Aplica_Lote = False
        _Gramaje = 0
        _Articulo_TopVentas_Forzar = False
        _Articulo_Promocion_Eco = False
        ' The promotion window resets the same way as the "new article" window: both ends at
        ' 1900-01-01, with _Articulo_Promocion_Eco False.
        _Articulo_Promocion_Eco_FecInicial = CType("1900/01/01", DateTime)
        _Articulo_Promocion_Eco_FecFinal = CType("1900/01/01", DateTime)
        ' Both Decimal e-commerce limits reset exactly to 0, with _Validar_Inventario_Eco False
        ' between them.
        _Articulo_Limite_Cantidad_Eco = 0
        _Articulo_Criterio_Busqueda_Eco = ""
        _Validar_Inventario_Eco = False
        _Limite_Inventario_Eco = 0
        ' Resets only this Boolean. The Int32 _Proveedor_Principal keeps whatever it held.
        _Prov_Principal = False
        _Mostrar_Etiqueta_Oferta_Eco = False
        ' The expiry flag and its day count reset together to False and 0.
        _Articulo_Vence = False
        _Articulo_Dias_Vence = 0
        ' After this last step, six flags hold True: _Activo, _Corporativo, _Hijo_Hereda_Precio,
        ' _Express, _DevuelveProveedor and _Activo_Venta. _Factor_Unidades is the only value set
        ' to 1 and _LimiteDesc the only one set to 100. Every other value written here is 0,
        ' False, "" or 1900-01-01.
        _Asociado_Servicio_Externo = False
    End Sub

End Class
End Namespace
