' Holds in-memory records for the data-access layer: per-Suc article cost and price data, article
' stock rows with three hierarchy levels and a Bodega, banks, and bodegas. Each class is a set of
' private fields wrapped one-to-one by read/write properties with no validation, conversion or
' derived values, so a property always returns exactly the last value assigned. All four classes
' have an Initialize method that resets fields to fixed defaults, but no constructor calls it, so
' callers must invoke it after New before relying on empty strings, the early default dates or the
' non-zero flags. The classes do not reference each other and share no state.
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Carries one article's cost breakdown, six margin and price slots, status flags, dollar figures
''' and descriptive names for one Emp_Id and Suc_Id pair. No member computes anything from another:
''' setting Costo_Bruto, Porc_Descuento or Porc_Impuesto leaves Costo_Neto, Costo_Total and the
''' prices untouched, so whoever fills the record must keep those figures consistent.
''' </summary>
Public Class TRegArticuloXSucursal
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Suc_Nombre As String
    ''' <summary>
    ''' The article key is a String while the other Id fields are Integer, so equality is text
    ''' equality: "010" and "10" are different keys here.
    ''' </summary>
    Private _Articulo_Id As String
    Private _Articulo_Codigo_Principal As String
    Private _Articulo_Nombre As String
    Private _tipo As String
    Private _Documento_id As Integer
    Private _Costo_Bruto As Double
    Private _Descuento As Double
    Private _Porc_Descuento As Double
    ''' <summary>
    ''' Exposed through the Descuento_Precios property, not a property named after the field, so
    ''' search for that name when tracing its use.
    ''' </summary>
    Private _Desc_Precios As Double
    Private _Pronto_Pago As Double
    Private _Porc_Pronto_Pago As Double
    Private _Costo_Neto As Double
    Private _Impuesto As Double
    Private _Porc_Impuesto As Double
    Private _Costo_Total As Double
    Private _Prov_id As Integer
    Private _Costo_Actual As Double
    Private _Costo_Anterior As Double
    Private _Ultimo_Costo As Double
    ''' <summary>
    ''' Declared Integer rather than Boolean, so the property accepts any integer; Initialize sets
    ''' it to 0.
    ''' </summary>
    Private _Precio_Fijo As Integer
    ''' <summary>
    ''' Margen1 to Margen6 and Precio1 to Precio6 are twelve independent slots; nothing here
    ''' recomputes a price when a margin changes, or the reverse.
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
    Private _Activo As Boolean
    ''' <summary>
    ''' Both update dates get the same fixed early date from Initialize, and stay at Date.MinValue
    ''' if Initialize is never called.
    ''' </summary>
    Private _Fec_Actualizacion As Date
    Private _Fecha_Act_UC As Date
    Private _ABC As String
    ''' <summary>
    ''' Stored apart from _ABC; the class never reads this flag or changes _ABC based on it.
    ''' </summary>
    Private _ABC_Auto As Boolean
    ''' <summary>
    ''' The dollar cost fields are not derived from the local cost fields through _Tipo_Cambio; each
    ''' one holds only what a caller assigns.
    ''' </summary>
    Private _Costo_Bruto_Dolar As Double
    Private _Costo_Actual_Dolar As Double
    Private _Ultimo_Costo_Dolar As Double
    Private _Tipo_Cambio As Double
    ''' <summary>
    ''' The only numeric field with a non-zero default: Initialize sets it to 100 rather than 0.
    ''' </summary>
    Private _LimiteDesc As Double
    Private _Codigo_Padre As String
    Private _Codigo_Hijo As String
    Private _Hijo_Hereda_Precio As Boolean
    ''' <summary>
    ''' Initialize does not reset this field, so a reused instance keeps its previous Es_Suelto
    ''' value after Initialize runs.
    ''' </summary>
    Private _Es_Suelto As Boolean
    Private _Factor_Unitario As Double
    Private _Activo_Venta As Boolean
    ''' <summary>
    ''' Exposed as the Marca property, and _Depto_Id as Depto, both returning the Integer id rather
    ''' than the names held in _Marca_Articulo and _Departamento_Articulo.
    ''' </summary>
    Private _Marca_Id As Integer
    Private _Articulo_Aplica_Lote As Boolean
    Private _Depto_Id As Integer
    Private _Fec_Ult_Compra As Date
    ''' <summary>
    ''' The name strings are stored separately from _Marca_Id and _Depto_Id; changing an id does not
    ''' update its matching name.
    ''' </summary>
    Private _Marca_Articulo As String
    Private _Departamento_Articulo As String
    Private _Tipo_Articulo As String
    Private _Articulo_Decimales As Boolean
    Private _Servicio_Externo As Boolean
    ''' <summary>
    ''' Declared with the implicit Value setter parameter, unlike most other properties, but it
    ''' behaves the same: a plain read and write of _Es_Suelto.
    ''' </summary>
    Public Property Es_Suelto() As Boolean
        Get
            Return _Es_Suelto
        End Get
        Set
            _Es_Suelto = Value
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

    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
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

    Public Property Articulo_Codigo_Principal() As String
        Get
            Return _Articulo_Codigo_Principal
        End Get
        Set(ByVal value As String)
            _Articulo_Codigo_Principal = value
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

    Public Property tipo() As String
        Get
            Return _tipo
        End Get
        Set(ByVal value As String)
            _tipo = value
        End Set
    End Property

    Public Property Documento_id() As Integer
        Get
            Return _Documento_id
        End Get
        Set(ByVal value As Integer)
            _Documento_id = value
        End Set
    End Property

    ''' <summary>
    ''' Costo_Bruto is only stored; the discount, prompt-payment and tax amounts and their
    ''' percentages beside it are never applied to it inside this class.
    ''' </summary>
    Public Property Costo_Bruto() As Double
        Get
            Return _Costo_Bruto
        End Get
        Set(ByVal value As Double)
            _Costo_Bruto = value
        End Set
    End Property

    Public Property Descuento() As Double
        Get
            Return _Descuento
        End Get
        Set(ByVal value As Double)
            _Descuento = value
        End Set
    End Property
    ''' <summary>
    ''' Reads and writes _Desc_Precios; it is separate from both Descuento and Porc_Descuento, and
    ''' none of the three is derived from another.
    ''' </summary>
    Public Property Descuento_Precios() As Double
        Get
            Return _Desc_Precios
        End Get
        Set(ByVal value As Double)
            _Desc_Precios = value
        End Set
    End Property

    Public Property Porc_Descuento() As Double
        Get
            Return _Porc_Descuento
        End Get
        Set(ByVal value As Double)
            _Porc_Descuento = value
        End Set
    End Property

    Public Property Pronto_Pago() As Double
        Get
            Return _Pronto_Pago
        End Get
        Set(ByVal value As Double)
            _Pronto_Pago = value
        End Set
    End Property

    Public Property Porc_Pronto_Pago() As Double
        Get
            Return _Porc_Pronto_Pago
        End Get
        Set(ByVal value As Double)
            _Porc_Pronto_Pago = value
        End Set
    End Property

    Public Property Costo_Neto() As Double
        Get
            Return _Costo_Neto
        End Get
        Set(ByVal value As Double)
            _Costo_Neto = value
        End Set
    End Property

    Public Property Impuesto() As Double
        Get
            Return _Impuesto
        End Get
        Set(ByVal value As Double)
            _Impuesto = value
        End Set
    End Property

    Public Property Porc_Impuesto() As Double
        Get
            Return _Porc_Impuesto
        End Get
        Set(ByVal value As Double)
            _Porc_Impuesto = value
        End Set
    End Property

    Public Property Costo_Total() As Double
        Get
            Return _Costo_Total
        End Get
        Set(ByVal value As Double)
            _Costo_Total = value
        End Set
    End Property

    Public Property Prov_id() As Integer
        Get
            Return _Prov_id
        End Get
        Set(ByVal value As Integer)
            _Prov_id = value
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

    Public Property Costo_Anterior() As Double
        Get
            Return _Costo_Anterior
        End Get
        Set(ByVal value As Double)
            _Costo_Anterior = value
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
    ''' Takes any Integer with no range check, so code that treats it as a flag must decide itself
    ''' how to read values other than 0 and 1.
    ''' </summary>
    Public Property Precio_Fijo() As Integer
        Get
            Return _Precio_Fijo
        End Get
        Set(ByVal value As Integer)
            _Precio_Fijo = value
        End Set
    End Property

    ''' <summary>
    ''' Any Double is accepted, including negative values; no limit is checked against LimiteDesc or
    ''' the cost fields.
    ''' </summary>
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

    ''' <summary>
    ''' Precio1 holds whatever was last assigned even if Margen1 or Costo_Actual changes later, so
    ''' the two can drift apart.
    ''' </summary>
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

    ''' <summary>
    ''' Initialize sets this to True, so a freshly initialized record counts as active until a
    ''' caller clears it.
    ''' </summary>
    Public Property Activo() As Boolean
        Get
            Return _Activo
        End Get
        Set(ByVal value As Boolean)
            _Activo = value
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

    Public Property Fecha_Act_UC() As Date
        Get
            Return _Fecha_Act_UC
        End Get
        Set(ByVal value As Date)
            _Fecha_Act_UC = value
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

    ''' <summary>
    ''' Not kept in step with Costo_Bruto; for example, setting Costo_Bruto to 200 with Tipo_Cambio
    ''' 4 leaves this at whatever it was, not 50.
    ''' </summary>
    Public Property Costo_Bruto_Dolar() As Double
        Get
            Return _Costo_Bruto_Dolar
        End Get
        Set(ByVal value As Double)
            _Costo_Bruto_Dolar = value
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

    ''' <summary>
    ''' Starts at 0.0 after Initialize, so a conversion that divides by it needs a real rate
    ''' assigned first.
    ''' </summary>
    Public Property Tipo_Cambio() As Double
        Get
            Return _Tipo_Cambio
        End Get
        Set(ByVal value As Double)
            _Tipo_Cambio = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to 100 after Initialize; the setter does not keep values within any range.
    ''' </summary>
    Public Property LimiteDesc() As Double
        Get
            Return _LimiteDesc
        End Get
        Set(ByVal value As Double)
            _LimiteDesc = value
        End Set
    End Property

    ''' <summary>
    ''' Codigo_Padre and Codigo_Hijo are plain strings with no check that either code exists, and
    ''' both reset to empty strings.
    ''' </summary>
    Public Property Codigo_Padre() As String
        Get
            Return _Codigo_Padre
        End Get
        Set(ByVal value As String)
            _Codigo_Padre = value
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

    ''' <summary>
    ''' Stored only; the class copies no prices between parent and child codes when this is True.
    ''' </summary>
    Public Property Hijo_Hereda_Precio() As Boolean
        Get
            Return _Hijo_Hereda_Precio
        End Get
        Set(ByVal value As Boolean)
            _Hijo_Hereda_Precio = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 0.0, so a caller that multiplies or divides by it must set it before use.
    ''' </summary>
    Public Property Factor_Unitario() As Double
        Get
            Return _Factor_Unitario
        End Get
        Set(ByVal value As Double)
            _Factor_Unitario = value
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
    ''' <summary>
    ''' Initialize sets this to True, matching Activo, while the other Boolean flags in this class
    ''' default to False.
    ''' </summary>
    Public Property Activo_Venta As Boolean
        Get
            Return _Activo_Venta
        End Get
        Set(value As Boolean)
            _Activo_Venta = value
        End Set
    End Property
    ''' <summary>
    ''' The name Marca returns the numeric _Marca_Id, not the brand text held in Marca_Articulo.
    ''' </summary>
    Public Property Marca() As Integer
        Get
            Return _Marca_Id
        End Get
        Set(ByVal value As Integer)
            _Marca_Id = value
        End Set
    End Property

    Public Property Depto() As Integer
        Get
            Return _Depto_Id
        End Get
        Set(ByVal value As Integer)
            _Depto_Id = value
        End Set
    End Property
    ''' <summary>
    ''' Reads and writes _Fec_Ult_Compra; if Initialize has not run it returns Date.MinValue rather
    ''' than the early default date.
    ''' </summary>
    Public Property Fecha_Ult_Compra As Date
        Get
            Return _Fec_Ult_Compra
        End Get
        Set(value As Date)
            _Fec_Ult_Compra = value
        End Set
    End Property

    Public Property Marca_Articulo As String
        Get
            Return _Marca_Articulo
        End Get
        Set(value As String)
            _Marca_Articulo = value
        End Set
    End Property

    Public Property Departamento_Articulo As String
        Get
            Return _Departamento_Articulo
        End Get
        Set(value As String)
            _Departamento_Articulo = value
        End Set
    End Property
    Public Property Tipo_Articulo As String
        Get
            Return _Tipo_Articulo
        End Get
        Set(value As String)
            _Tipo_Articulo = value
        End Set
    End Property
    Public Property Suc_Nombre As String
        Get
            Return _Suc_Nombre
        End Get
        Set(value As String)
            _Suc_Nombre = value
        End Set
    End Property

    Public Property Articulo_Decimales As Boolean
        Get
            Return _Articulo_Decimales
        End Get
        Set(value As Boolean)
            _Articulo_Decimales = value
        End Set
    End Property

    Public Property Servicio_Externo As Boolean
        Get
            Return _Servicio_Externo
        End Get
        Set(value As Boolean)
            _Servicio_Externo = value
        End Set
    End Property

    ''' <summary>
    ''' Resets every field except _Es_Suelto to a fixed default: numbers to zero, strings to empty,
    ''' both activity flags to True, _LimiteDesc to 100, and the three dates to one fixed early
    ''' date. Calling it on a reused instance clears earlier data; skipping it leaves strings as
    ''' Nothing and dates at Date.MinValue.
    ''' </summary>
    Public Sub Initialize()

        _Emp_Id = 0
        _Suc_Id = 0
        _Articulo_Id = ""
        _Articulo_Nombre = ""
        _Suc_Nombre = ""
        _Articulo_Codigo_Principal = ""
        _tipo = ""
        _Documento_id = 0
        _Costo_Bruto = 0.0
        _Descuento = 0.0
        _Desc_Precios = 0.0
        _Porc_Descuento = 0.0
        _Pronto_Pago = 0.0
        _Porc_Pronto_Pago = 0.0
        _Costo_Neto = 0.0
        _Impuesto = 0.0
        _Porc_Impuesto = 0.0
        _Costo_Total = 0.0
        _Prov_id = 0
        _Costo_Actual = 0.0
        _Costo_Anterior = 0.0
        _Ultimo_Costo = 0.0
        _Precio_Fijo = 0
        _Margen1 = 0.0
        _Margen2 = 0.0
        _Margen3 = 0.0
        _Margen4 = 0.0
        _Margen5 = 0.0
        _Margen6 = 0.0
        _Precio1 = 0.0
        _Precio2 = 0.0
        _Precio3 = 0.0
        _Precio4 = 0.0
        _Precio5 = 0.0
        _Precio6 = 0.0
        _Activo = True
        ' CDate turns the string literal into a Date; _Fec_Ult_Compra later gets the same date
        ' built from its numeric parts instead.
        _Fec_Actualizacion = CDate("1900/01/01")
        _Fecha_Act_UC = CDate("1900/01/01")
        _ABC = ""
        _ABC_Auto = False
        _Costo_Bruto_Dolar = 0.0
        _Costo_Actual_Dolar = 0.0
        _Ultimo_Costo_Dolar = 0.0
        _Tipo_Cambio = 0.0
        ' Kept at 100 rather than zero, unlike the other numeric defaults around it.
        _LimiteDesc = 100
        _Codigo_Padre = ""
        _Codigo_Hijo = ""
        _Hijo_Hereda_Precio = False
        _Factor_Unitario = 0.0
        _Articulo_Aplica_Lote = False
        _Activo_Venta = True
        _Marca_Id = 0
        _Depto_Id = 0
        ' Built from year, month and day numbers, so the result does not depend on parsing a date
        ' string.
        _Fec_Ult_Compra = New Date(1900, 1, 1)
        _Marca_Articulo = ""
        _Departamento_Articulo = ""
        _Tipo_Articulo = ""
        _Articulo_Decimales = False
        _Servicio_Externo = False

    End Sub

End Class
''' <summary>
''' Carries one article's stock row for an Emp_Id, Suc_Id and Bodega_Id together with three numbered
''' hierarchy levels, each an id and name pair. It also holds quantities, costs, a price, several
''' status flags and an optional DataSet for composition detail, with no logic linking any of them.
''' </summary>
Public Class TRegAXBXS
    Private _Nivel1_Id As Integer
    Private _Nivel1_Nombre As String
    Private _Nivel2_Id As Integer
    Private _Nivel2_Nombre As String
    Private _Nivel3_Id As Integer
    Private _Nivel3_Nombre As String
    Private _Emp_Id As Integer
    Private _Emp_Nombre As String
    Private _Suc_Id As Integer
    Private _Suc_Nombre As String
    Private _Bodega_Id As Integer
    Private _Bodega_Nombre As String
    ''' <summary>
    ''' The article key is a String, as in TRegArticuloXSucursal, so joins between the two classes
    ''' compare it as text.
    ''' </summary>
    Private _Articulo_Id As String
    Private _Codigo_Principal As String
    Private _Articulo_Nombre As String
    Private _Existencia As Double
    Private _Costo_Actual As Double
    Private _Ultimo_Costo As Double
    Private _Compuesto As Boolean
    Private _Precio As Double
    Private _Articulo_Activo As Boolean
    Private _AXB_Activo As Boolean
    Private _AXS_Activo As Boolean
    Private _Articulo_Decimales As Boolean
    ''' <summary>
    ''' Holds a reference to a DataSet object; Initialize sets it to Nothing, so readers must check
    ''' for Nothing before touching its tables.
    ''' </summary>
    Private _Detalle_Composicion As DataSet
    Private _Articulo_DevuelveProveedor As Boolean
    Private _Comprometido As Double
    Private _Aplica_Lote As Boolean
    Private _Vence As Boolean
    Private _Dias_Vence As Integer
    Public Property Nivel1_Id As Integer
        Get
            Return _Nivel1_Id
        End Get
        Set(value As Integer)
            _Nivel1_Id = value
        End Set
    End Property

    ''' <summary>
    ''' The property is spelled Nievl1_Nombre while its field is _Nivel1_Nombre; the same holds for
    ''' levels 2 and 3, so callers must use the Nievl spelling.
    ''' </summary>
    Public Property Nievl1_Nombre As String
        Get
            Return _Nivel1_Nombre
        End Get
        Set(value As String)
            _Nivel1_Nombre = value
        End Set
    End Property
    Public Property Nivel2_Id As Integer
        Get
            Return _Nivel2_Id
        End Get
        Set(value As Integer)
            _Nivel2_Id = value
        End Set
    End Property

    Public Property Nievl2_Nombre As String
        Get
            Return _Nivel2_Nombre
        End Get
        Set(value As String)
            _Nivel2_Nombre = value
        End Set
    End Property
    Public Property Nivel3_Id As Integer
        Get
            Return _Nivel3_Id
        End Get
        Set(value As Integer)
            _Nivel3_Id = value
        End Set
    End Property

    Public Property Nievl3_Nombre As String
        Get
            Return _Nivel3_Nombre
        End Get
        Set(value As String)
            _Nivel3_Nombre = value
        End Set
    End Property
    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Emp_Nombre As String
        Get
            Return _Emp_Nombre
        End Get
        Set(value As String)
            _Emp_Nombre = value
        End Set
    End Property

    Public Property Suc_Id As Integer
        Get
            Return _Suc_Id
        End Get
        Set(value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Public Property Suc_Nombre As String
        Get
            Return _Suc_Nombre
        End Get
        Set(value As String)
            _Suc_Nombre = value
        End Set
    End Property
    Public Property Bodega_Id As Integer
        Get
            Return _Bodega_Id
        End Get
        Set(value As Integer)
            _Bodega_Id = value
        End Set
    End Property

    Public Property Bodega_Nombre As String
        Get
            Return _Bodega_Nombre
        End Get
        Set(value As String)
            _Bodega_Nombre = value
        End Set
    End Property
    Public Property Articulo_Id As String
        Get
            Return _Articulo_Id
        End Get
        Set(value As String)
            _Articulo_Id = value
        End Set
    End Property

    Public Property Codigo_Principal As String
        Get
            Return _Codigo_Principal
        End Get
        Set(value As String)
            _Codigo_Principal = value
        End Set
    End Property
    Public Property Articulo_Nombre As String
        Get
            Return _Articulo_Nombre
        End Get
        Set(value As String)
            _Articulo_Nombre = value
        End Set
    End Property

    ''' <summary>
    ''' Existencia and Comprometido are stored separately; nothing here subtracts one from the other
    ''' to give an available amount.
    ''' </summary>
    Public Property Existencia As Double
        Get
            Return _Existencia
        End Get
        Set(value As Double)
            _Existencia = value
        End Set
    End Property

    Public Property Costo_Actual As Double
        Get
            Return _Costo_Actual
        End Get
        Set(value As Double)
            _Costo_Actual = value
        End Set
    End Property
    ''' <summary>
    ''' A plain flag with no link to Detalle_Composicion: it can be True while the DataSet is
    ''' Nothing, or the reverse.
    ''' </summary>
    Public Property Compuesto As Boolean
        Get
            Return _Compuesto
        End Get
        Set(value As Boolean)
            _Compuesto = value
        End Set
    End Property

    Public Property Precio As Double
        Get
            Return _Precio
        End Get
        Set(value As Double)
            _Precio = value
        End Set
    End Property
    Public Property Ultimo_Costo As Double
        Get
            Return _Ultimo_Costo
        End Get
        Set(value As Double)
            _Ultimo_Costo = value
        End Set
    End Property

    Public Property Articulo_Activo As Boolean
        Get
            Return _Articulo_Activo
        End Get
        Set(value As Boolean)
            _Articulo_Activo = value
        End Set
    End Property
    ''' <summary>
    ''' AXB_Activo and AXS_Activo are separate from Articulo_Activo, and all three default to False
    ''' after Initialize.
    ''' </summary>
    Public Property AXB_Activo As Boolean
        Get
            Return _AXB_Activo
        End Get
        Set(value As Boolean)
            _AXB_Activo = value
        End Set
    End Property

    Public Property AXS_Activo As Boolean
        Get
            Return _AXS_Activo
        End Get
        Set(value As Boolean)
            _AXS_Activo = value
        End Set
    End Property

    Public Property Articulo_Decimales As Boolean
        Get
            Return _Articulo_Decimales
        End Get
        Set(value As Boolean)
            _Articulo_Decimales = value
        End Set
    End Property

    ''' <summary>
    ''' The setter keeps the caller's reference, so changes made later to that DataSet show through
    ''' this property.
    ''' </summary>
    Public Property Detalle_Composicion As DataSet
        Get
            Return _Detalle_Composicion
        End Get
        Set(value As DataSet)
            _Detalle_Composicion = value
        End Set
    End Property
    Public Property Articulo_DevuelveProveedor As Boolean
        Get
            Return _Articulo_DevuelveProveedor
        End Get
        Set(value As Boolean)
            _Articulo_DevuelveProveedor = value
        End Set
    End Property
    Public Property Comprometido As Double
        Get
            Return _Comprometido
        End Get
        Set(value As Double)
            _Comprometido = value
        End Set
    End Property
    Public Property Aplica_Lote As Boolean
        Get
            Return _Aplica_Lote
        End Get
        Set(value As Boolean)
            _Aplica_Lote = value
        End Set

    End Property

    ''' <summary>
    ''' Articulo_Vence and Articulo_Dias_Vence read and write _Vence and _Dias_Vence; a day count
    ''' can be set while Articulo_Vence is False.
    ''' </summary>
    Public Property Articulo_Vence As Boolean
        Get
            Return _Vence
        End Get
        Set(value As Boolean)
            _Vence = value
        End Set
    End Property
    Public Property Articulo_Dias_Vence As Integer
        Get
            Return _Dias_Vence
        End Get
        Set(value As Integer)
            _Dias_Vence = value
        End Set
    End Property
    ''' <summary>
    ''' Resets all thirty fields: numbers to zero, strings to empty, every flag to False, and
    ''' Detalle_Composicion to Nothing. Unlike TRegArticuloXSucursal, a freshly initialized row
    ''' counts as inactive until a caller sets the activity flags.
    ''' </summary>
    Public Sub Initialize()
        _Nivel1_Id = 0
        _Nivel1_Nombre = ""
        _Nivel2_Id = 0
        _Nivel2_Nombre = ""
        _Nivel3_Id = 0
        _Nivel3_Nombre = ""
        _Emp_Id = 0
        _Emp_Nombre = ""
        _Suc_Id = 0
        _Suc_Nombre = ""
        _Bodega_Id = 0
        _Bodega_Nombre = ""
        _Articulo_Id = ""
        _Codigo_Principal = ""
        _Articulo_Nombre = ""
        _Existencia = 0.0
        _Costo_Actual = 0.0
        _Compuesto = False
        _Precio = 0.0
        _Ultimo_Costo = 0.0
        _Articulo_Activo = False
        _AXB_Activo = False
        _AXS_Activo = False
        _Articulo_Decimales = False
        _Detalle_Composicion = Nothing
        _Articulo_DevuelveProveedor = False
        _Aplica_Lote = False
        _Vence = False
        _Comprometido = 0.0
        _Dias_Vence = 0

    End Sub

End Class

''' <summary>
''' Holds one bank entry for an Emp_Id with its cheque acceptance, active flag, interface code and
''' Moneda_Id.
''' </summary>
Public Class TRegBanco
    Private _Emp_Id As Integer
    Private _Banco_Id As Integer
    Private _Nombre As String
    Private _Acepta_Cheque As Boolean
    Private _Activo As Boolean
    Private _Codigo_Interfaz As String
    Private _Moneda_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Banco_Id() As Integer
        Get
            Return _Banco_Id
        End Get
        Set(ByVal value As Integer)
            _Banco_Id = value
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
    Public Property Acepta_Cheque() As Boolean
        Get
            Return _Acepta_Cheque
        End Get
        Set(ByVal value As Boolean)
            _Acepta_Cheque = value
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

    Public Property Codigo_Interfaz() As String
        Get
            Return _Codigo_Interfaz
        End Get
        Set(ByVal value As String)
            _Codigo_Interfaz = value
        End Set
    End Property
    Public Property Moneda_Id() As Integer
        Get
            Return _Moneda_Id
        End Get
        Set(ByVal value As Integer)
            _Moneda_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Uses String.Empty for its strings and sets Activo to False, so a new bank record counts as
    ''' inactive until a caller sets it.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Banco_Id = 0
        _Nombre = String.Empty
        _Acepta_Cheque = False
        _Activo = False
        _Codigo_Interfaz = String.Empty
        _Moneda_Id = 0
    End Sub
End Class

''' <summary>
''' Holds one bodega for an Emp_Id and Suc_Id, with contact fields and three default and
''' availability flags.
''' </summary>
Public Class TRegBodega
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Bodega_Id As Integer
    Private _Nombre As String
    Private _Email As String
    Private _Responsable As String
    Private _Default_Apartado As Boolean
    Private _Default_Facturacion As Boolean
    Private _Existencia_Disponible As Boolean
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

    Public Property Bodega_Id() As Integer
        Get
            Return _Bodega_Id
        End Get
        Set(ByVal value As Integer)
            _Bodega_Id = value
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

    Public Property Email() As String
        Get
            Return _Email
        End Get
        Set(ByVal value As String)
            _Email = value
        End Set
    End Property

    Public Property Responsable() As String
        Get
            Return _Responsable
        End Get
        Set(ByVal value As String)
            _Responsable = value
        End Set
    End Property

    ''' <summary>
    ''' Each bodega record stores its own default flags; nothing here ensures only one bodega per
    ''' Suc_Id is the default.
    ''' </summary>
    Public Property Default_Apartado() As Boolean
        Get
            Return _Default_Apartado
        End Get
        Set(ByVal value As Boolean)
            _Default_Apartado = value
        End Set
    End Property

    Public Property Default_Facturacion() As Boolean
        Get
            Return _Default_Facturacion
        End Get
        Set(ByVal value As Boolean)
            _Default_Facturacion = value
        End Set
    End Property

    Public Property Existencia_Disponible() As Boolean
        Get
            Return _Existencia_Disponible
        End Get
        Set(ByVal value As Boolean)
            _Existencia_Disponible = value
        End Set
    End Property

    ''' <summary>
    ''' Clears the nine declared fields to zero, empty strings and False; the auto-property
    ''' Conversion_Automatica_Hijos_Padres is not reset, so it keeps its earlier value on a reused
    ''' instance.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Bodega_Id = 0
        _Nombre = ""
        _Email = ""
        _Responsable = ""
        _Default_Apartado = False
        _Default_Facturacion = False
        _Existencia_Disponible = False
    End Sub

    ' Members part 011 (TBodega) reads and writes.
    Public Property Conversion_Automatica_Hijos_Padres As Boolean
End Class
End Namespace
