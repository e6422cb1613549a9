' Carries one customer row as a plain property bag: every property reads and writes only its own
' storage, with no validation, events or values computed from other fields. Callers fill it
' property by property, and Initialize returns most fields to blank defaults so one instance can
' be reused for the next customer. A new instance and a reset one still differ, since strings are
' Nothing on a new one but empty after Initialize. Related groups such as credit, points, wallet
' card, retention and perception are stored side by side, and nothing in the class keeps them
' consistent.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' One customer: identity and contact data, five custom text fields, credit terms and balance,
''' points, default staff, wallet card data, and retention and perception settings. A new instance
''' has every Boolean False. The True defaults below apply only after Initialize runs.
''' </summary>
Public Class TRegCliente
    ''' <summary>
    ''' Initialize does not reset Cadena_Nombre or Cadena_Contado, so they carry over when an
    ''' instance is reused.
    ''' </summary>
    Private _Cadena_Nombre As String

    Public Property Cadena_Nombre() As String
        Get
            Return Me._Cadena_Nombre
        End Get
        Set(ByVal value As String)
            Me._Cadena_Nombre = value
        End Set
    End Property

    Private _Cadena_Contado As String
    Public Property Cadena_Contado() As String
        Get
            Return Me._Cadena_Contado
        End Get
        Set(ByVal value As String)
            Me._Cadena_Contado = value
        End Set
    End Property

    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property
    ''' <summary>
    ''' 0 both after Initialize and on a new instance, so a 0 cannot tell a reset record from one
    ''' never filled.
    ''' </summary>
    Private _Cliente_Id As Integer
    Public Property Cliente_Id() As Integer
        Get
            Return Me._Cliente_Id
        End Get
        Set(ByVal value As Integer)
            Me._Cliente_Id = value
        End Set
    End Property
    ''' <summary>
    ''' Plain Integer with no list of allowed values here; Initialize sets 0.
    ''' </summary>
    Private _Tipo_Id As Integer
    Public Property Tipo_Id() As Integer
        Get
            Return Me._Tipo_Id
        End Get
        Set(ByVal value As Integer)
            Me._Tipo_Id = value
        End Set
    End Property
    Private _Nombre As String
    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal value As String)
            Me._Nombre = value
        End Set
    End Property
    ''' <summary>
    ''' Independent of Nombre; neither falls back to the other when empty.
    ''' </summary>
    Private _Nombre_Comercial As String
    Public Property Nombre_Comercial() As String
        Get
            Return Me._Nombre_Comercial
        End Get
        Set(ByVal value As String)
            Me._Nombre_Comercial = value
        End Set
    End Property
    ''' <summary>
    ''' Cedula, Cliente_Identificacion, Cliente_DUI, Cliente_Registro and GLN are separate identity
    ''' strings; nothing here copies one into another or checks any format.
    ''' </summary>
    Private _Cedula As String
    Public Property Cedula() As String
        Get
            Return Me._Cedula
        End Get
        Set(ByVal value As String)
            Me._Cedula = value
        End Set
    End Property
    Private _Cliente_Identificacion As String
    Public Property Cliente_Identificacion() As String
        Get
            Return Me._Cliente_Identificacion
        End Get
        Set(ByVal value As String)
            Me._Cliente_Identificacion = value
        End Set
    End Property
    ''' <summary>
    ''' Apdo and Direccion are separate strings; nothing here joins them into one address.
    ''' </summary>
    Private _Apdo As String
    Public Property Apdo() As String
        Get
            Return Me._Apdo
        End Get
        Set(ByVal value As String)
            Me._Apdo = value
        End Set
    End Property
    Private _Direccion As String
    Public Property Direccion() As String
        Get
            Return Me._Direccion
        End Get
        Set(ByVal value As String)
            Me._Direccion = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as given, with no address format check; PermiteRecibirCorreos is a separate flag and
    ''' does not look at whether Email is empty.
    ''' </summary>
    Private _Email As String
    Public Property Email() As String
        Get
            Return Me._Email
        End Get
        Set(ByVal value As String)
            Me._Email = value
        End Set
    End Property
    ''' <summary>
    ''' Celular, Fax and Telefono are stored as typed; nothing normalises digits or checks length.
    ''' </summary>
    Private _Celular As String
    Public Property Celular() As String
        Get
            Return Me._Celular
        End Get
        Set(ByVal value As String)
            Me._Celular = value
        End Set
    End Property
    Private _Fax As String
    Public Property Fax() As String
        Get
            Return Me._Fax
        End Get
        Set(ByVal value As String)
            Me._Fax = value
        End Set
    End Property
    Private _Telefono As String
    Public Property Telefono() As String
        Get
            Return Me._Telefono
        End Get
        Set(ByVal value As String)
            Me._Telefono = value
        End Set
    End Property
    ''' <summary>
    ''' Five free-text slots with no fixed meaning in this record; each resets to "".
    ''' </summary>
    Private _Custom1 As String
    Public Property Custom1() As String
        Get
            Return Me._Custom1
        End Get
        Set(ByVal value As String)
            Me._Custom1 = value
        End Set
    End Property
    Private _Custom2 As String
    Public Property Custom2() As String
        Get
            Return Me._Custom2
        End Get
        Set(ByVal value As String)
            Me._Custom2 = value
        End Set
    End Property
    Private _Custom3 As String
    Public Property Custom3() As String
        Get
            Return Me._Custom3
        End Get
        Set(ByVal value As String)
            Me._Custom3 = value
        End Set
    End Property
    Private _Custom4 As String
    Public Property Custom4() As String
        Get
            Return Me._Custom4
        End Get
        Set(ByVal value As String)
            Me._Custom4 = value
        End Set
    End Property
    Private _Custom5 As String
    Public Property Custom5() As String
        Get
            Return Me._Custom5
        End Get
        Set(ByVal value As String)
            Me._Custom5 = value
        End Set
    End Property
    ''' <summary>
    ''' Plazo is a whole number and resets to 0. No range is enforced here.
    ''' </summary>
    Private _Plazo As Integer
    Public Property Plazo() As Integer
        Get
            Return Me._Plazo
        End Get
        Set(ByVal value As Integer)
            Me._Plazo = value
        End Set
    End Property
    ''' <summary>
    ''' Independent of Credito_Limite and Plazo; setting it does not clear or block the credit
    ''' fields.
    ''' </summary>
    Private _Solo_Efectivo As Boolean
    Public Property Solo_Efectivo() As Boolean
        Get
            Return Me._Solo_Efectivo
        End Get
        Set(ByVal value As Boolean)
            Me._Solo_Efectivo = value
        End Set
    End Property
    ''' <summary>
    ''' After Initialize this flag is False while Inicio_Dia_Primero is 1; nothing here ties the
    ''' number to the flag, so the number alone does not say whether it applies.
    ''' </summary>
    Private _Aplica_Dia_Primero As Boolean
    Public Property Aplica_Dia_Primero() As Boolean
        Get
            Return Me._Aplica_Dia_Primero
        End Get
        Set(ByVal value As Boolean)
            Me._Aplica_Dia_Primero = value
        End Set
    End Property

    ''' <summary>
    ''' Resets to 1, not 0, unlike the other numbers in this record.
    ''' </summary>
    Private _Inicio_Dia_Primero As Integer
    Public Property Inicio_Dia_Primero() As Integer
        Get
            Return Me._Inicio_Dia_Primero
        End Get
        Set(ByVal value As Integer)
            Me._Inicio_Dia_Primero = value
        End Set
    End Property
    ''' <summary>
    ''' Credito_Limite and Credito_Saldo are independent Doubles. Nothing in this record keeps the
    ''' balance under the limit.
    ''' </summary>
    Private _Credito_Limite As Double
    Public Property Credito_Limite() As Double
        Get
            Return Me._Credito_Limite
        End Get
        Set(ByVal value As Double)
            Me._Credito_Limite = value
        End Set
    End Property
    Private _Credito_Saldo As Double
    Public Property Credito_Saldo() As Double
        Get
            Return Me._Credito_Saldo
        End Get
        Set(ByVal value As Double)
            Me._Credito_Saldo = value
        End Set
    End Property
    ''' <summary>
    ''' Double with no range check; whether 10 means ten percent or ten units is not fixed here.
    ''' </summary>
    Private _Descuento As Double
    Public Property Descuento() As Double
        Get
            Return Me._Descuento
        End Get
        Set(ByVal value As Double)
            Me._Descuento = value
        End Set
    End Property
    ''' <summary>
    ''' Precio is an Integer, unlike the Double money fields, and resets to 0.
    ''' </summary>
    Private _Precio As Integer
    ''' <summary>
    ''' The project assigns across types implicitly, so Option Strict is Off, and a Double assigned
    ''' here is converted with banker's rounding: 2.5 stores 2 and 3.5 stores 4.
    ''' </summary>
    Public Property Precio() As Integer
        Get
            Return Me._Precio
        End Get
        Set(ByVal value As Integer)
            Me._Precio = value
        End Set
    End Property
    ''' <summary>
    ''' Earned and redeemed points are stored as separate counts for Gl and Lc. This record never
    ''' derives a balance from them.
    ''' </summary>
    Private _Punto_Gl_Canjeado As Integer
    Public Property Punto_Gl_Canjeado() As Integer
        Get
            Return Me._Punto_Gl_Canjeado
        End Get
        Set(ByVal value As Integer)
            Me._Punto_Gl_Canjeado = value
        End Set
    End Property
    ''' <summary>
    ''' A caller that wants an available balance has to subtract on its own, for example Ganado 120
    ''' and Canjeado 45 leave 75; nothing here stops Canjeado from exceeding Ganado.
    ''' </summary>
    Private _Punto_Gl_Ganado As Integer
    Public Property Punto_Gl_Ganado() As Integer
        Get
            Return Me._Punto_Gl_Ganado
        End Get
        Set(ByVal value As Integer)
            Me._Punto_Gl_Ganado = value
        End Set
    End Property
    Private _Punto_Lc_Canjeado As Integer
    Public Property Punto_Lc_Canjeado() As Integer
        Get
            Return Me._Punto_Lc_Canjeado
        End Get
        Set(ByVal value As Integer)
            Me._Punto_Lc_Canjeado = value
        End Set
    End Property
    Private _Punto_Lc_Ganado As Integer
    Public Property Punto_Lc_Ganado() As Integer
        Get
            Return Me._Punto_Lc_Ganado
        End Get
        Set(ByVal value As Integer)
            Me._Punto_Lc_Ganado = value
        End Set
    End Property
    ''' <summary>
    ''' The field is _Default but the property is EsDefault. Search for both when renaming.
    ''' </summary>
    Private _Default As Boolean
    Public Property EsDefault() As Boolean
        Get
            Return Me._Default
        End Get
        Set(ByVal value As Boolean)
            Me._Default = value
        End Set
    End Property
    ''' <summary>
    ''' Vendedor_Default and Cobrador_Default hold plain Integer ids, 0 after Initialize; nothing
    ''' here checks them against any staff list.
    ''' </summary>
    Private _Vendedor_Default As Integer
    Public Property Vendedor_Default() As Integer
        Get
            Return Me._Vendedor_Default
        End Get
        Set(ByVal value As Integer)
            Me._Vendedor_Default = value
        End Set
    End Property
    Private _Cobrador_Default As Integer
    Public Property Cobrador_Default() As Integer
        Get
            Return Me._Cobrador_Default
        End Get
        Set(ByVal value As Integer)
            Me._Cobrador_Default = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing after Initialize; check it before reading its tables.
    ''' </summary>
    Private _Detalle As DataSet
    Public Property Detalle() As DataSet
        Get
            Return Me._Detalle
        End Get
        Set(ByVal value As DataSet)
            Me._Detalle = value
        End Set
    End Property
    ''' <summary>
    ''' Kept apart from Credito_Saldo; no property adds the two or compares them with
    ''' Credito_Limite.
    ''' </summary>
    Private _Saldo_Prefactura As Double
    Public Property Saldo_Prefactura() As Double
        Get
            Return Me._Saldo_Prefactura
        End Get
        Set(ByVal value As Double)
            Me._Saldo_Prefactura = value
        End Set
    End Property
    ''' <summary>
    ''' Plain flag, False after Initialize; setting it does not change Precio or Descuento.
    ''' </summary>
    Private _Mayoreo As Boolean
    Public Property Mayoreo() As Boolean
        Get
            Return Me._Mayoreo
        End Get
        Set(ByVal value As Boolean)
            Me._Mayoreo = value
        End Set
    End Property
    ''' <summary>
    ''' TieneContacto is a separate flag; filling Contacto does not set it, and clearing it does not
    ''' empty Contacto.
    ''' </summary>
    Private _Contacto As String
    Public Property Contacto() As String
        Get
            Return Me._Contacto
        End Get
        Set(ByVal value As String)
            Me._Contacto = value
        End Set
    End Property
    ''' <summary>
    ''' Socio and Socio_Id are independent, so Socio False with a non-zero Socio_Id is accepted.
    ''' </summary>
    Private _Socio As Boolean
    Public Property Socio() As Boolean
        Get
            Return Me._Socio
        End Get
        Set(ByVal value As Boolean)
            Me._Socio = value
        End Set
    End Property
    ''' <summary>
    ''' Double with no range check; Initialize sets 0.
    ''' </summary>
    Private _Utilidad As Double
    Public Property Utilidad() As Double
        Get
            Return Me._Utilidad
        End Get
        Set(ByVal value As Double)
            Me._Utilidad = value
        End Set
    End Property
    Private _GLN As String
    Public Property GLN() As String
        Get
            Return Me._GLN
        End Get
        Set(ByVal value As String)
            Me._GLN = value
        End Set
    End Property
    ''' <summary>
    ''' Initialize sets this to 0 but leaves Cadena_Nombre and Cadena_Contado alone, so after a
    ''' reset those text fields can still hold the previous customer's values beside a 0 id.
    ''' </summary>
    Private _Cadena_Id As Integer
    Public Property Cadena_Id() As Integer
        Get
            Return Me._Cadena_Id
        End Get
        Set(ByVal value As Integer)
            Me._Cadena_Id = value
        End Set
    End Property
    ''' <summary>
    ''' Initialize does not reset Factura_Vencida, so it keeps its last value on reuse.
    ''' </summary>
    Private _Factura_Vencida As Boolean
    Public Property Factura_Vencida() As Boolean
        Get
            Return Me._Factura_Vencida
        End Get
        Set(ByVal value As Boolean)
            Me._Factura_Vencida = value
        End Set
    End Property
    Private _TieneContacto As Boolean

    Public Property TieneContacto() As Boolean
        Get
            Return Me._TieneContacto
        End Get
        Set(ByVal value As Boolean)
            Me._TieneContacto = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing on a new instance and "0" after Initialize, so an empty-card test has to cover
    ''' Nothing as well as "0".
    ''' </summary>
    Private _MonederoTarj_Id As String
    Public Property MonederoTarj_Id() As String
        Get
            Return Me._MonederoTarj_Id
        End Get
        Set(ByVal value As String)
            Me._MonederoTarj_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Card flag, card id and MonederoTarj_Monedero_Id are set separately; nothing here requires an
    ''' active card to have an id.
    ''' </summary>
    Private _MonederoTarj_Activa As Boolean
    Public Property MonederoTarj_Activa() As Boolean
        Get
            Return Me._MonederoTarj_Activa
        End Get
        Set(ByVal value As Boolean)
            Me._MonederoTarj_Activa = value
        End Set
    End Property


    ''' <summary>
    ''' Integer, while MonederoTarj_Id is a String, so the two ids cannot be compared directly
    ''' without a conversion.
    ''' </summary>
    Private _MonederoTarj_Monedero_Id As Integer
    Public Property MonederoTarj_Monedero_Id() As Integer
        Get
            Return Me._MonederoTarj_Monedero_Id
        End Get
        Set(ByVal value As Integer)
            Me._MonederoTarj_Monedero_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Initialize sets this to True, while a new instance starts False.
    ''' </summary>
    Private _Monedero_Activacion_Site As Boolean
    Public Property Monedero_Activacion_Site() As Boolean
        Get
            Return Me._Monedero_Activacion_Site
        End Get
        Set(ByVal value As Boolean)
            Me._Monedero_Activacion_Site = value
        End Set
    End Property

    ''' <summary>
    ''' Double with no range check; Initialize stores 0.0.
    ''' </summary>
    Private _CoPago As Double
    Public Property CoPago() As Double
        Get
            Return Me._CoPago
        End Get
        Set(ByVal value As Double)
            Me._CoPago = value
        End Set
    End Property

    ''' <summary>
    ''' TieneArticuloRelacionado and TieneAfiliado are stored flags only; nothing in this record
    ''' computes them from other data.
    ''' </summary>
    Private _TieneArticuloRelacionado As Boolean
    Public Property TieneArticuloRelacionado() As Boolean
        Get
            Return Me._TieneArticuloRelacionado
        End Get
        Set(ByVal value As Boolean)
            Me._TieneArticuloRelacionado = value
        End Set
    End Property

    Private _TieneAfiliado As Boolean
    Public Property TieneAfiliado() As Boolean
        Get
            Return Me._TieneAfiliado
        End Get
        Set(ByVal value As Boolean)
            Me._TieneAfiliado = value
        End Set
    End Property

    ''' <summary>
    ''' The field is _Cliente_FAS but the property is ClienteFAS. Initialize does not reset it.
    ''' </summary>
    Private _Cliente_FAS As Boolean
    Public Property ClienteFAS() As Boolean
        Get
            Return Me._Cliente_FAS
        End Get
        Set(ByVal value As Boolean)
            Me._Cliente_FAS = value
        End Set
    End Property
    ''' <summary>
    ''' True after Initialize, so a reset customer accepts e-mail until the flag is turned off.
    ''' </summary>
    Private _PermiteRecibirCorreos As Boolean
    Public Property PermiteRecibirCorreos() As Boolean
        Get
            Return Me._PermiteRecibirCorreos
        End Get
        Set(ByVal value As Boolean)
            Me._PermiteRecibirCorreos = value
        End Set
    End Property

    ''' <summary>
    ''' Free text reset to ""; no format is enforced here.
    ''' </summary>
    Private _Codigo_Interfaz As String

    Public Property Codigo_Interfaz() As String
        Get
            Return Me._Codigo_Interfaz
        End Get
        Set(ByVal value As String)
            Me._Codigo_Interfaz = value
        End Set
    End Property

    ''' <summary>
    ''' True after Initialize, so a reset customer counts as active.
    ''' </summary>
    Private _Activo As Boolean

    Public Property Activo() As Boolean
        Get
            Return Me._Activo
        End Get
        Set(ByVal value As Boolean)
            Me._Activo = value
        End Set
    End Property

    Private _Cliente_DUI As String

    Public Property Cliente_DUI() As String
        Get
            Return Me._Cliente_DUI
        End Get
        Set(ByVal value As String)
            Me._Cliente_DUI = value
        End Set
    End Property

    Private _Cliente_Giro As String

    Public Property Cliente_Giro() As String
        Get
            Return Me._Cliente_Giro
        End Get
        Set(ByVal value As String)
            Me._Cliente_Giro = value
        End Set
    End Property

    Private _Cliente_Registro As String

    Public Property Cliente_Registro() As String
        Get
            Return Me._Cliente_Registro
        End Get
        Set(ByVal value As String)
            Me._Cliente_Registro = value
        End Set
    End Property

    ''' <summary>
    ''' Retention and perception each store an apply flag, an amount and a percentage separately.
    ''' Nothing here keeps the amount in line with the percentage or ties either one to the flag.
    ''' </summary>
    Private _Cliente_Retencion_Aplica As Boolean

    Public Property Cliente_Retencion_Aplica() As Boolean
        Get
            Return Me._Cliente_Retencion_Aplica
        End Get
        Set(ByVal value As Boolean)
            Me._Cliente_Retencion_Aplica = value
        End Set
    End Property

    Private _Cliente_Retencion_Monto As Double

    Public Property Cliente_Retencion_Monto() As Double
        Get
            Return Me._Cliente_Retencion_Monto
        End Get
        Set(ByVal value As Double)
            Me._Cliente_Retencion_Monto = value
        End Set
    End Property

    ''' <summary>
    ''' Both Monto and Porcentaje are stored as given; this record never computes one from the
    ''' other, and whether a percentage is kept as 1 or 0.01 is not fixed here.
    ''' </summary>
    Private _Cliente_Retencion_Porcentaje As Double
    Public Property Cliente_Retencion_Porcentaje() As Double
        Get
            Return Me._Cliente_Retencion_Porcentaje
        End Get
        Set(ByVal value As Double)
            Me._Cliente_Retencion_Porcentaje = value
        End Set
    End Property

    ''' <summary>
    ''' Sits between the retention and perception groups but belongs to neither; it has no apply
    ''' flag and resets to 0.
    ''' </summary>
    Private _Cliente_Descuento_Tarjeta As Double
    Public Property Cliente_Descuento_Tarjeta() As Double
        Get
            Return Me._Cliente_Descuento_Tarjeta
        End Get
        Set(ByVal value As Double)
            Me._Cliente_Descuento_Tarjeta = value
        End Set
    End Property
    Private _Cliente_Percepcion_Aplica As Boolean

    Public Property Cliente_Percepcion_Aplica() As Boolean
        Get
            Return Me._Cliente_Percepcion_Aplica
        End Get
        Set(ByVal value As Boolean)
            Me._Cliente_Percepcion_Aplica = value
        End Set
    End Property

    Private _Cliente_Percepcion_Monto As Double

    Public Property Cliente_Percepcion_Monto() As Double
        Get
            Return Me._Cliente_Percepcion_Monto
        End Get
        Set(ByVal value As Double)
            Me._Cliente_Percepcion_Monto = value
        End Set
    End Property

    Private _Cliente_Percepcion_Porcentaje As Double
    Public Property Cliente_Percepcion_Porcentaje() As Double
        Get
            Return Me._Cliente_Percepcion_Porcentaje
        End Get
        Set(ByVal value As Double)
            Me._Cliente_Percepcion_Porcentaje = value
        End Set
    End Property

    ''' <summary>
    ''' Another Double discount, independent of Descuento and Cliente_Descuento_Tarjeta; nothing
    ''' here combines them.
    ''' </summary>
    Private _Desc_Financiero As Double
    Public Property Desc_Financiero() As Double
        Get
            Return Me._Desc_Financiero
        End Get
        Set(ByVal value As Double)
            Me._Desc_Financiero = value
        End Set
    End Property

    ''' <summary>
    ''' Plain Integer id, 0 after Initialize; nothing here checks it against the retention or
    ''' perception settings.
    ''' </summary>
    Private _Impuesto_Id As Integer
    Public Property Impuesto_Id() As Integer
        Get
            Return Me._Impuesto_Id
        End Get
        Set(ByVal value As Integer)
            Me._Impuesto_Id = value
        End Set
    End Property


    ''' <summary>
    ''' Long, unlike the Integer ids elsewhere in this record.
    ''' </summary>
    Private _Socio_Id As Long
    Public Property Socio_Id() As Long
        Get
            Return Me._Socio_Id
        End Get
        Set(ByVal value As Long)
            Me._Socio_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Resets almost every field for reuse. It does not reset Cadena_Nombre, Cadena_Contado,
    ''' Factura_Vencida or ClienteFAS. Non-zero defaults are Inicio_Dia_Primero 1;
    ''' Monedero_Activacion_Site, PermiteRecibirCorreos and Activo True; and MonederoTarj_Id "0".
    ''' </summary>
    Public Sub Initialize()
        ' Each assignment stands alone, so the order has no effect; a field added to this class
        ' must be added here too, or it will carry over on reuse like the four fields named above.
        Me._Emp_Id = 0
        Me._Cliente_Id = 0
        Me._Tipo_Id = 0
        ' Strings become "" rather than Nothing, so text members can be used without a null check
        ' after a reset, though not on a new instance.
        Me._Nombre = ""
        Me._Nombre_Comercial = ""
        Me._Cedula = ""
        Me._Cliente_Identificacion = ""
        Me._Apdo = ""
        Me._Direccion = ""
        Me._Email = ""
        Me._Celular = ""
        Me._Fax = ""
        Me._Telefono = ""
        Me._Custom1 = ""
        Me._Custom2 = ""
        Me._Custom3 = ""
        Me._Custom4 = ""
        Me._Custom5 = ""
        Me._Plazo = 0
        Me._Solo_Efectivo = False
        Me._Aplica_Dia_Primero = False
        Me._Inicio_Dia_Primero = 1
        Me._Credito_Limite = 0
        Me._Credito_Saldo = 0
        Me._Descuento = 0
        Me._Precio = 0
        Me._Punto_Gl_Canjeado = 0
        Me._Punto_Gl_Ganado = 0
        Me._Punto_Lc_Canjeado = 0
        Me._Punto_Lc_Ganado = 0
        Me._Default = False
        Me._Vendedor_Default = 0
        Me._Cobrador_Default = 0
        ' Only drops the reference: the DataSet itself is not disposed or cleared, so any other
        ' holder of it keeps its tables.
        Me._Detalle = Nothing
        Me._Saldo_Prefactura = 0
        Me._Mayoreo = False
        Me._Contacto = ""
        Me._Socio = False
        Me._Utilidad = 0
        Me._GLN = ""
        Me._Cadena_Id = 0
        ' Contacto was emptied above, so the flag and the text agree right after a reset.
        Me._TieneContacto = False
        ' Assigning the Integer 0 to this String stores "0", not "". A check for an empty card id
        ' must also treat "0" as empty.
        Me._MonederoTarj_Id = 0
        ' The card flag, card id and MonederoTarj_Monedero_Id all return to their off values here,
        ' while Monedero_Activacion_Site is turned on.
        Me._MonederoTarj_Activa = False
        Me._MonederoTarj_Monedero_Id = 0
        Me._Monedero_Activacion_Site = True
        Me._CoPago = 0.0
        Me._TieneAfiliado = False
        Me._TieneArticuloRelacionado = False
        Me._PermiteRecibirCorreos = True
        Me._Codigo_Interfaz = ""
        Me._Activo = True
        Me._Cliente_DUI = ""
        Me._Cliente_Giro = ""
        Me._Cliente_Registro = ""
        ' Both apply flags go False and their amounts and percentages 0, so after a reset neither
        ' group holds stale figures.
        Me._Cliente_Retencion_Aplica = False
        Me._Cliente_Retencion_Monto = 0
        Me._Cliente_Retencion_Porcentaje = 0
        Me._Cliente_Descuento_Tarjeta = 0
        Me._Cliente_Percepcion_Aplica = False
        Me._Cliente_Percepcion_Monto = 0
        Me._Cliente_Percepcion_Porcentaje = 0

        Me._Desc_Financiero = 0
        Me._Impuesto_Id = 0

        ' Cleared together with Socio above, so a reset record carries no stale Socio_Id.
        Me._Socio_Id = 0

    End Sub
    ' Members part 011 (TCliente) reads and writes.
    Public Property Cliente_Dato_Tributario_Vacio As Boolean
    ''' <summary>
    ''' These auto-properties and Cliente_Dato_Tributario_Vacio are outside Initialize, so a reused
    ''' instance keeps their last values, while a new one has False and 0.
    ''' </summary>
    Public Property Desc_FactContado As Double
    Public Property Desc_FactCredito As Double
    Public Property Nivel1_Id As Integer
    Public Property Nivel2_Id As Integer
    Public Property PlazoValidezCotizacion As Integer
End Class
End Namespace
