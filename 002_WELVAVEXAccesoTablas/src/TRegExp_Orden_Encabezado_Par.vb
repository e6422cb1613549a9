' Holds one order header record as a flat set of private fields, each exposed through a public
' property whose getter and setter only read or write that field, with no validation, conversion
' or change tracking. The fields fall into groups: identifiers and status codes, milestone dates,
' user fields, money and discount amounts, display names for the client, location, branch and
' driver, delivery and e-commerce data, weights and coordinates, and fourteen TimeSpan timers. New
' does no work, so a fresh object holds plain .NET defaults. Initialize must be called to put in
' the values the record uses when empty: empty strings, zeros, 1 January 1900 for dates, and the
' current time of day for the timers. Initialize can also be called again to reset a reused
' object, apart from four fields it never assigns.
Namespace WELVAVEX.AccesoTablas
Public Class TRegExp_Orden_Encabezado_Par
    ''' <summary>
    ''' Integer key fields such as this one are 0 after both New and Initialize, so a stored 0
    ''' cannot be told apart from a record that was never filled in.
    ''' </summary>
    Private _Emp_Id As Integer              ' Empresa Id
    Private _CC_Id As Integer               ' Ejercicio
    Private _Orden_Id As Integer               ' ID
    ''' <summary>
    ''' _Ubicacion_Id is a String, while the client, zone and driver ids beside it are Integer, so
    ''' Initialize gives it an empty string rather than 0.
    ''' </summary>
    Private _Ubicacion_Id As String            ' Ubicacion
    Private _Cliente_Id As Integer                  ' Cliente
    Private _Zona_Id As Integer
    Private _Repartidor_Id As Integer
    ''' <summary>
    ''' Status is kept as a String code and Initialize sets it to an empty string. EstatusNombre
    ''' further down is a separate field, and nothing in this class keeps the two in step.
    ''' </summary>
    Private _Estatus_id As String               ' Estatus Actual
    ''' <summary>
    ''' These ten milestone dates start as Date.MinValue (1 January 0001) after New and become 1
    ''' January 1900 after Initialize. Code that tests for an unset date must know which of the two
    ''' was last applied, because the record gives no other marker.
    ''' </summary>
    Private _Inicio_Registro As Date                            ' Inicio del Registro
    Private _Fin_Registro As Date                           ' Fin del Registro
    Private _Fec_Activar As Date                            ' Fecha Activar
    Private _Fec_Despacho As Date                           ' Fecha Despacho
    Private _Fec_Factura As Date                            ' Fecha Factura
    Private _Fec_Ruta As Date                               ' Fecha Ruta 
    Private _Fec_Borrado As Date                            ' Fecha Borrado
    Private _Fec_Terminada As Date                          ' Fecha de Terminada
    Private _Fec_Pospuesto As Date                          ' Fecha Pospuesto
    Private _Fec_Modificado As Date
    ''' <summary>
    ''' The user fields here are Strings, while Usuario_Liquida further down is an Integer. A value
    ''' moved between them needs an explicit conversion.
    ''' </summary>
    Private _Usuario_Registro As String                    ' Usuario Registro
    Private _Usuario_Borrado As String
    Private _Usuario_Modificado As String
    ''' <summary>
    ''' Total and the rounding, change and discount amounts are Double, unlike the Decimal weight,
    ''' volume and coordinate fields. Arithmetic on them therefore follows binary floating-point
    ''' rounding rather than exact decimal arithmetic.
    ''' </summary>
    Private _Total As Double                          ' TOTAL
    ''' <summary>
    ''' Num_SubOrdenes is only a stored count. Nothing in this class derives it from, or checks it
    ''' against, any collection of sub-orders.
    ''' </summary>
    Private _Num_SubOrdenes As Integer
    Private _Suc_Factura As Integer
    ''' <summary>
    ''' Req_Factura and the other Boolean flags in this record read False after both New and
    ''' Initialize, until a caller sets them.
    ''' </summary>
    Private _Req_Factura As Boolean
    Private _MonederoTarj_id As String
    Private _Observaciones As String
    Private _Reparto As Integer
    Private _Fec_Ruta_Prom As Date
    Private _CF_Id As Integer
    Private _CF_Tarjeta_Id As String
    Private _Redondeo As Double
    Private _Cambio_Efectivo As Double
    Private _Descuento_Total As Double
    Private _Descuento_Exento As Double
    Private _Descuento_Gravado As Double
    ''' <summary>
    ''' Porc_Desc_Global is stored exactly as given. No code here relates it to Descuento_Total,
    ''' Descuento_Exento or Descuento_Gravado, so callers must keep the percentage and the amounts
    ''' consistent themselves.
    ''' </summary>
    Private _Porc_Desc_Global As Double
    Private _TipoDoc As Integer
    ''' <summary>
    ''' Cliente, the location texts, EstatusNombre, Suc_NombreFact and Repartidor_Nombre are plain
    ''' text stored next to the ids. Changing an id through its setter does not refresh any of these
    ''' names.
    ''' </summary>
    Private _Cliente As String
    Private _Nota_Encabezado As String
    Private _Nota_Pie As String
    Private _Ubicacion_Nombre As String
    ''' <summary>
    ''' The four level names are independent fields. Setting one leaves the other three as they
    ''' were, and each becomes an empty string after Initialize.
    ''' </summary>
    Private _Nivel1_Nombre As String
    Private _Nivel2_Nombre As String
    Private _Nivel3_Nombre As String
    Private _Nivel4_Nombre As String
    Private _Ubicacion_Referencia As String
    Private _Ubicacion_Direccion As String
    Private _Ubicacion_Localidad As String
    Private _Ubicacion_Num_Localidad As String
    Private _Color_Nombre As String
    Private _Ubicacion_Lado As String
    ''' <summary>
    ''' Ecommerce is a stored flag only. Nothing here ties it to Eco_Venta_Id or Suc_Id_eCommerce
    ''' being non-zero.
    ''' </summary>
    Private _Ecommerce As Boolean
    Private _Fec_Imprime As Date
    Private _Identificacion_Id As String
    Private _Orden_SubDoc_Id As Integer
    ''' <summary>
    ''' _Eco_Venta_Id is the only Long in the record. It can hold values above Integer.MaxValue
    ''' (2,147,483,647), but such a value would overflow if it were copied into one of the Integer
    ''' id fields.
    ''' </summary>
    Private _Eco_Venta_Id As Long
    Private _Suc_Id_eCommerce As Integer
    Private _Tipo_Entrega As String
    Private _Tarjeta_Valida As Boolean
    ''' <summary>
    ''' _Clase is declared Public even though it also has a Clase property. Code can write the field
    ''' directly, and both paths read and write the same storage.
    ''' </summary>
    Public _Clase As Integer
    ''' <summary>
    ''' Initialize never assigns _Duracion, _Disponible, _Disponible_Positivo or _Estatus_Suborden.
    ''' On a new object they stay Date.MinValue, Date.MinValue, False and Nothing. On a reused
    ''' object they keep whatever was last set.
    ''' </summary>
    Private _Duracion As Date
    Private _Disponible As Date
    Private _Disponible_Positivo As Boolean
    Private _Estatus_Suborden As String
    Private _claseTraj As String
    ''' <summary>
    ''' _Apoyo is the only string field whose Initialize value is not empty: it becomes the text NO.
    ''' </summary>
    Private _Apoyo As String
    ''' <summary>
    ''' Coordinates, weight and volume are Decimal, so they hold exact base-10 values. Initialize
    ''' sets all four to zero, and a caller setting them later replaces that zero unchanged.
    ''' </summary>
    Private _Latitud As Decimal
    Private _Longitud As Decimal
    Private _PesoTotal As Decimal
    Private _CubicajeTotal As Decimal
    Private _TipoVehiculo As String
    Private _Telefono As String
    Private _EstatusNombre As String
    Private _Suc_NombreFact As String
    Private _Repartidor_Nombre As String
    ''' <summary>
    ''' The fourteen TimeSpan fields read TimeSpan.Zero after New but hold a clock reading after
    ''' Initialize. For example, if Initialize runs at 2:30:05 PM, each holds 14:30:05 plus a
    ''' fraction of a second. Code reading them must expect either starting point.
    ''' </summary>
    Private _Tiempo_Orden As TimeSpan
    Private _Tiempo_Maximo_Orden As TimeSpan
    Private _Tiempo_Cambio_Orden As TimeSpan
    Private _Tiempo_Despacho As TimeSpan
    Private _Tiempo_Maximo_Despacho As TimeSpan
    Private _Tiempo_Cambio_Despacho As TimeSpan
    Private _Tiempo_Factura As TimeSpan
    Private _Tiempo_Maximo_Factura As TimeSpan
    Private _Tiempo_Cambio_Factura As TimeSpan
    Private _Tiempo_Ruta As TimeSpan
    Private _Tiempo_Maximo_Ruta As TimeSpan
    Private _Tiempo_Cambio_Ruta As TimeSpan
    Private _Tiempo_Retraso As TimeSpan
    Private _Tiempo_Estimado As TimeSpan
    ''' <summary>
    ''' _Tipo_Trancurrido is a plain Double, not a TimeSpan like the timers above it. Initialize
    ''' sets it to 0.
    ''' </summary>
    Private _Tipo_Trancurrido As Double
    Private _Correo As String
    ''' <summary>
    ''' Liquidada, Usuario_Liquida and Fec_Liquidada are separate fields. Setting one does not set
    ''' the others, so a record can say it is settled while still holding user 0 and the 1900 date.
    ''' </summary>
    Private _Liquidada As Boolean
    Private _Usuario_Liquida As Integer
    Private _Fec_Liquidada As Date
    ''' <summary>
    ''' _Detalle_Id is reset to 0 by Initialize, like the other Integer ids.
    ''' </summary>
    Private _Detalle_Id As Integer


    '
    '   Propiedad para _Emp_id
    '
    Public Property Emp_Id() As Integer                 ' Empresa Id
        Get
            ' Every getter in this class returns its field as it is. Every setter stores the value
            ' it receives unchanged, with no range check, trimming or null handling, so whatever a
            ' caller passes is what later readers get.
            Return _Emp_Id
        End Get
        Set(value As Integer)              ' Empresa Id
            _Emp_Id = value                ' Empresa Id
        End Set
    End Property
    '
    '   Propiedad para _CC_id
    '
    Public Property CC_Id() As Integer                  ' Ejercicio
        Get
            Return _CC_Id
        End Get
        Set(value As Integer)               ' Ejercicio
            _CC_Id = value                 ' Ejercicio
        End Set
    End Property
    '
    '   Propiedad para _Orden_Id
    '
    Public Property Orden_Id() As Integer                  ' Id
        Get
            Return _Orden_Id
        End Get
        Set(value As Integer)               ' Id
            _Orden_Id = value                 ' Id
        End Set
    End Property
    '
    '   Propiedad para _Ubicacion_Id
    '
    Public Property Ubicacion_Id() As String
        Get
            ' After New this returns Nothing. After Initialize it returns an empty string, and it
            ' returns Nothing again if a caller sets Nothing.
            Return _Ubicacion_Id
        End Get
        Set(value As String)
            ' Setting Nothing stores Nothing. Only Initialize replaces string fields with empty
            ' strings.
            _Ubicacion_Id = value
        End Set
    End Property
    '
    '   Propiedad para _Cliente_Id
    '
    Public Property Cliente_Id() As Integer
        Get
            Return _Cliente_Id
        End Get
        Set(value As Integer)
            _Cliente_Id = value
        End Set
    End Property
    '
    '   Propiedad para _Zona_Id
    '
    Public Property Zona_Id() As Integer
        Get
            Return _Zona_Id
        End Get
        Set(value As Integer)
            _Zona_Id = value
        End Set
    End Property
    '
    '   Propiedad para _Repartidor_Id
    '
    Public Property Repartidor_Id() As Integer
        Get
            Return _Repartidor_Id
        End Get
        Set(value As Integer)
            _Repartidor_Id = value
        End Set
    End Property
    '
    '   Propiedad para _Estatus_id
    '
    Public Property Estatus_id() As String
        Get
            Return _Estatus_id
        End Get
        Set(value As String)
            _Estatus_id = value
        End Set
    End Property
    '
    '   Propiedad para _Inicio_Registro
    '
    Public Property Inicio_Registro() As Date               ' Inicio del Registro
        Get
            Return _Inicio_Registro
        End Get
        Set(value As Date)               ' Inicio del Registro
            ' The date setters accept any Date, including Date.MinValue. Nothing here requires
            ' Fin_Registro to fall on or after Inicio_Registro.
            _Inicio_Registro = value                 ' Inicio del Registro
        End Set
    End Property
    '
    '   Propiedad para _Fin_Registro
    '
    Public Property Fin_Registro() As Date               ' Fin del Registro
        Get
            Return _Fin_Registro
        End Get
        Set(value As Date)               ' Fin del Registro
            _Fin_Registro = value                 ' Fin del Registro
        End Set
    End Property
    '
    '   Propiedad para _Fec_Activar
    '
    Public Property Fec_Activar() As Date               ' Fecha de Activar
        Get
            Return _Fec_Activar
        End Get
        Set(value As Date)               ' Fecha de Activar
            _Fec_Activar = value                 ' Fecha de Activar
        End Set
    End Property
    '
    '   Propiedad para _Fec_Despacho
    '
    Public Property Fec_Despacho() As Date               ' Fecha de Despacho
        Get
            Return _Fec_Despacho
        End Get
        Set(value As Date)               ' Fecha de Despacho
            _Fec_Despacho = value                 ' Fecha de Despacho
        End Set
    End Property
    '
    '   Propiedad para _Fec_Factura
    '
    Public Property Fec_Factura() As Date               ' Fecha de Factura
        Get
            Return _Fec_Factura
        End Get
        Set(value As Date)               ' Fecha de Factura
            _Fec_Factura = value                 ' Fecha de Factura
        End Set
    End Property
    '
    '   Propiedad para _Fec_Ruta
    '
    Public Property Fec_Ruta() As Date               ' Fecha de Ruta
        Get
            Return _Fec_Ruta
        End Get
        Set(value As Date)               ' Fecha de Ruta
            _Fec_Ruta = value                 ' Fecha de Ruta
        End Set
    End Property
    '
    '   Propiedad para _Fec_Borrado
    '
    Public Property Fec_Borrado() As Date               ' Fecha de Borrado
        Get
            Return _Fec_Borrado
        End Get
        Set(value As Date)               ' Fecha de Borrado
            _Fec_Borrado = value                 ' Fecha de Borrado
        End Set
    End Property
    '
    '   Propiedad para _Fec_Terminada
    '
    Public Property Fec_Terminada() As Date               ' Fecha de Terminada
        Get
            Return _Fec_Terminada
        End Get
        Set(value As Date)               ' Fecha de Terminada
            _Fec_Terminada = value                 ' Fecha de Terminada
        End Set
    End Property
    '
    '   Propiedad para _Fec_Pospuesto
    '
    Public Property Fec_Pospuesto() As Date               ' Fecha de Pospuesto
        Get
            Return _Fec_Pospuesto
        End Get
        Set(value As Date)               ' Fecha de Pospuesto
            _Fec_Pospuesto = value                 ' Fecha de Pospuesto
        End Set
    End Property
    '
    '   Propiedad para _Fec_Modificado
    '
    Public Property Fec_Modificado() As Date               ' Fecha de Modificado
        Get
            Return _Fec_Modificado
        End Get
        Set(value As Date)               ' Fecha de Modificado
            _Fec_Modificado = value                 ' Fecha de Modificado
        End Set
    End Property
    '
    '   Propiedad para _Usuario_Registro
    '
    Public Property Usuario_Registro() As String            ' Usuario de Registro
        Get
            Return _Usuario_Registro
        End Get
        Set(value As String)             ' Usuario de Registro
            _Usuario_Registro = value                 ' Usuario de Registro
        End Set
    End Property
    '
    '   Propiedad para _Usuario_Borrado 
    '
    Public Property Usuario_Borrado() As String             ' Usuario de borrado
        Get
            Return _Usuario_Borrado
        End Get
        Set(value As String)             ' Usuario de borrado
            _Usuario_Borrado = value                  ' Usuario de borrado
        End Set
    End Property
    '
    '   Propiedad para _Usuario_Modificado
    '
    Public Property Usuario_Modificado() As String            ' Usuario de modificacion
        Get
            Return _Usuario_Modificado
        End Get
        Set(value As String)             ' Usuario de modificacion
            _Usuario_Modificado = value                 ' Usuario de modificacion
        End Set
    End Property
    '
    '   Propiedad para _Total 
    '
    Public Property Total() As Double                 ' Total
        Get
            ' Total is returned as last set. No code in this class recomputes it from the
            ' discounts, the rounding or the number of sub-orders.
            Return _Total
        End Get
        Set(value As Double)              ' Total
            _Total = value                ' Total
        End Set
    End Property
    '
    '   Propiedad para _Num_SubOrdenes
    '
    Public Property Num_SubOrdenes() As Integer
        Get
            Return _Num_SubOrdenes
        End Get
        Set(value As Integer)
            _Num_SubOrdenes = value
        End Set
    End Property
    '
    '   Propiedad para _Suc_Factura
    '
    Public Property Suc_Factura() As Integer
        Get
            Return _Suc_Factura
        End Get
        Set(value As Integer)
            _Suc_Factura = value
        End Set
    End Property
    '
    '   Propiedad para _Req_Factura
    '
    Public Property Req_Factura() As Boolean
        Get
            Return _Req_Factura
        End Get
        Set(value As Boolean)
            _Req_Factura = value
        End Set
    End Property
    '
    '   Propiedad para _MonederoTarj_id
    '
    Public Property MonederoTarj_id() As String
        Get
            Return _MonederoTarj_id
        End Get
        Set(value As String)
            _MonederoTarj_id = value
        End Set
    End Property
    '
    '   Propiedad para _Observaciones
    '
    Public Property Observaciones() As String
        Get
            Return _Observaciones
        End Get
        Set(value As String)
            _Observaciones = value
        End Set
    End Property
    '
    '   Propiedad para _Reparto
    '
    Public Property Reparto() As Integer
        Get
            Return _Reparto
        End Get
        Set(value As Integer)
            _Reparto = value
        End Set
    End Property
    '
    '   Propiedad para _Fec_Ruta_Prom
    '
    Public Property Fec_Ruta_Prom() As Date
        Get
            ' Fec_Ruta_Prom is one of the three dates outside the milestone block that Initialize
            ' also sets to 1 January 1900.
            Return _Fec_Ruta_Prom
        End Get
        Set(value As Date)
            _Fec_Ruta_Prom = value
        End Set
    End Property
    '
    '   Propiedad para _CF_Id 
    '
    Public Property CF_Id() As Integer
        Get
            Return _CF_Id
        End Get
        Set(value As Integer)
            _CF_Id = value
        End Set
    End Property
    '
    '   Propiedad para _CF_Tarjeta_Id 
    '
    Public Property CF_Tarjeta_Id() As String
        Get
            Return _CF_Tarjeta_Id
        End Get
        Set(value As String)
            _CF_Tarjeta_Id = value
        End Set
    End Property
    '
    ' Properties for Property_Redondeo
    Public Property Redondeo() As Double
        Get
            Return _Redondeo
        End Get
        Set(ByVal value As Double)
            _Redondeo = value
        End Set
    End Property
    '
    ' Properties for Property_Cambio_Efectivo
    '
    Public Property Cambio_Efectivo() As Double
        Get
            Return _Cambio_Efectivo
        End Get
        Set(ByVal Value As Double)
            _Cambio_Efectivo = Value
        End Set
    End Property
    '
    ' Properties for Property_Descuento_Total
    '
    Public Property Descuento_Total() As Double
        Get
            Return _Descuento_Total
        End Get
        Set(ByVal Value As Double)
            _Descuento_Total = Value
        End Set
    End Property
    '
    ' Properties for Property_Descuento_Exento
    '
    Public Property Descuento_Exento() As Double
        Get
            Return _Descuento_Exento
        End Get
        Set(ByVal Value As Double)
            _Descuento_Exento = Value
        End Set
    End Property
    '
    ' Properties for Property_Descuento_Gravado
    '
    Public Property Descuento_Gravado() As Double
        Get
            Return _Descuento_Gravado
        End Get
        Set(ByVal Value As Double)
            _Descuento_Gravado = Value
        End Set
    End Property
    '
    ' Properties for Property_Porc_Desc_Global
    '
    Public Property Porc_Desc_Global() As Double
        Get
            Return _Porc_Desc_Global
        End Get
        Set(ByVal Value As Double)
            _Porc_Desc_Global = Value
        End Set
    End Property
    '
    ' Properties for Property_TipoDoc
    '
    Public Property TipoDoc() As Integer
        Get
            Return _TipoDoc
        End Get
        Set(ByVal Value As Integer)
            _TipoDoc = Value
        End Set
    End Property
    '
    ' Properties for Property_Cliente
    '
    Public Property Cliente() As String
        Get
            Return _Cliente
        End Get
        Set(ByVal Value As String)
            _Cliente = Value
        End Set
    End Property
    '
    ' Properties for Property_Nota_Encabezado
    '
    Public Property Nota_Encabezado() As String
        Get
            Return _Nota_Encabezado
        End Get
        Set(ByVal Value As String)
            _Nota_Encabezado = Value
        End Set
    End Property
    '
    ' Properties for Property_Nota_Pie
    '
    Public Property Nota_Pie() As String
        Get
            Return _Nota_Pie
        End Get
        Set(ByVal Value As String)
            _Nota_Pie = Value
        End Set
    End Property
    '
    ' Properties for Property_Ubicacion_Nombre
    '
    Public Property Ubicacion_Nombre() As String
        Get
            Return _Ubicacion_Nombre
        End Get
        Set(ByVal Value As String)
            _Ubicacion_Nombre = Value
        End Set
    End Property
    '
    ' Properties for Property_Nivel1_Nombre
    '
    Public Property Nivel1_Nombre() As String
        Get
            Return _Nivel1_Nombre
        End Get
        Set(ByVal Value As String)
            _Nivel1_Nombre = Value
        End Set
    End Property
    '
    ' Properties for Property_Nivel2_Nombre
    '
    Public Property Nivel2_Nombre() As String
        Get
            Return _Nivel2_Nombre
        End Get
        Set(ByVal Value As String)
            _Nivel2_Nombre = Value
        End Set
    End Property
    '
    ' Properties for Property_Nivel3_Nombre
    '
    Public Property Nivel3_Nombre() As String
        Get
            Return _Nivel3_Nombre
        End Get
        Set(ByVal Value As String)
            _Nivel3_Nombre = Value
        End Set
    End Property
    '
    ' Properties for Property_Nivel4_Nombre
    '
    Public Property Nivel4_Nombre() As String
        Get
            Return _Nivel4_Nombre
        End Get
        Set(ByVal Value As String)
            _Nivel4_Nombre = Value
        End Set
    End Property
    '
    ' Properties for Property_Ubicacion_Referencia
    '
    Public Property Ubicacion_Referencia() As String
        Get
            Return _Ubicacion_Referencia
        End Get
        Set(ByVal Value As String)
            _Ubicacion_Referencia = Value
        End Set
    End Property
    '
    ' Properties for Property_Ubicacion_Direccion
    '
    Public Property Ubicacion_Direccion() As String
        Get
            Return _Ubicacion_Direccion
        End Get
        Set(ByVal Value As String)
            _Ubicacion_Direccion = Value
        End Set
    End Property
    '
    ' Properties for Property_Ubicacion_Localidad
    '
    Public Property Ubicacion_Localidad() As String
        Get
            Return _Ubicacion_Localidad
        End Get
        Set(ByVal Value As String)
            _Ubicacion_Localidad = Value
        End Set
    End Property
    '
    ' Properties for Property_Ubicacion_Num_Localidad
    '
    Public Property Ubicacion_Num_Localidad() As String
        Get
            Return _Ubicacion_Num_Localidad
        End Get
        Set(ByVal Value As String)
            _Ubicacion_Num_Localidad = Value
        End Set
    End Property
    '
    ' Properties for Property_Color_Nombre
    '
    Public Property Color_Nombre() As String
        Get
            Return _Color_Nombre
        End Get
        Set(ByVal Value As String)
            _Color_Nombre = Value
        End Set
    End Property
    '
    ' Properties for Property_Ubicacion_Lado
    '
    Public Property Ubicacion_Lado() As String
        Get
            Return _Ubicacion_Lado
        End Get
        Set(ByVal Value As String)
            _Ubicacion_Lado = Value
        End Set
    End Property
    '
    '   Propiedad para _Ecommerce 
    '
    Public Property Ecommerce() As Boolean
        Get
            Return _Ecommerce
        End Get
        Set(ByVal Value As Boolean)
            _Ecommerce = Value
        End Set
    End Property
    '
    ' Properties for Property_Fec_Imprime
    '
    Public Property Fec_Imprime() As Date
        Get
            Return _Fec_Imprime
        End Get
        Set(ByVal Value As Date)
            _Fec_Imprime = Value
        End Set
    End Property
    '
    ' Properties for Property_Identificacion_Id
    '
    Public Property Identificacion_Id() As String
        Get
            Return _Identificacion_Id
        End Get
        Set(ByVal Value As String)
            _Identificacion_Id = Value
        End Set
    End Property
    '
    ' Properties for Property_Orden_SubDoc_Id
    '
    Public Property Orden_SubDoc_Id() As Integer
        Get
            Return _Orden_SubDoc_Id
        End Get
        Set(ByVal Value As Integer)
            _Orden_SubDoc_Id = Value
        End Set
    End Property
    '
    ' Properties for Eco_Venta_Id
    '
    Public Property Eco_Venta_Id() As Long
        Get
            Return _Eco_Venta_Id
        End Get
        Set(ByVal Value As Long)
            _Eco_Venta_Id = Value
        End Set
    End Property
    '
    ' Properties for Suc_Id_eCommerce
    '
    Public Property Suc_Id_eCommerce() As Integer
        Get
            Return _Suc_Id_eCommerce
        End Get
        Set(ByVal Value As Integer)
            _Suc_Id_eCommerce = Value
        End Set
    End Property
    '
    'Properties for Tipo_Entrega
    '
    Public Property Tipo_Entrega() As String
        Get
            Return _Tipo_Entrega
        End Get
        Set(ByVal Value As String)
            _Tipo_Entrega = Value
        End Set
    End Property
    '
    'Properties Tarjeta_Valida
    '
    Public Property Tarjeta_Valida() As Boolean
        Get
            Return _Tarjeta_Valida
        End Get
        Set(ByVal Value As Boolean)
            _Tarjeta_Valida = Value
        End Set
    End Property
    '
    'Properties for Clase
    '
    Public Property Clase() As Integer
        Get
            ' This reads the same storage that the Public _Clase field exposes, so a direct write
            ' to _Clase shows up here at once.
            Return _Clase
        End Get
        Set(ByVal Value As Integer)
            _Clase = Value
        End Set
    End Property
    '
    'Property Duracion
    '
    Public Property Duracion() As Date
        Get
            ' _Duracion is a Date rather than a TimeSpan, and Initialize leaves it untouched. It
            ' reads Date.MinValue until a caller sets it.
            Return _Duracion
        End Get
        Set(ByVal Value As Date)
            _Duracion = Value
        End Set
    End Property
    '
    'Property Disponible
    '
    Public Property Disponible() As Date
        Get
            Return _Disponible
        End Get
        Set(ByVal Value As Date)
            _Disponible = Value
        End Set
    End Property

    ''' <summary>
    ''' Disponible_Positivo is a stored flag only. Nothing here derives it from Disponible, so the
    ''' two can disagree if only one of them is set.
    ''' </summary>
    Public Property Disponible_Positivo() As Boolean
        Get
            Return _Disponible_Positivo
        End Get
        Set(ByVal Value As Boolean)
            _Disponible_Positivo = Value
        End Set
    End Property
    '
    'Property Estatus_Suborden
    '
    Public Property Estatus_Suborden() As String
        Get
            ' Estatus_Suborden is not reset by Initialize, so it returns Nothing on a fresh object
            ' and an earlier value on a reused one.
            Return _Estatus_Suborden
        End Get
        Set(ByVal Value As String)
            _Estatus_Suborden = Value
        End Set
    End Property
    '
    'Property claseTraj
    '
    Public Property claseTraj() As String
        Get
            Return _claseTraj
        End Get
        Set(ByVal Value As String)
            _claseTraj = Value
        End Set
    End Property
    '
    'Property Apoyo
    '
    Public Property Apoyo() As String
        Get
            Return _Apoyo
        End Get
        Set(ByVal Value As String)
            _Apoyo = Value
        End Set
    End Property
    '
    'Property Latitud
    '
    Public Property Latitud() As Decimal
        Get
            Return _Latitud
        End Get
        Set(ByVal Value As Decimal)
            _Latitud = Value
        End Set
    End Property
    '
    'Property Longitud
    '
    Public Property Longitud() As Decimal
        Get
            Return _Longitud
        End Get
        Set(ByVal Value As Decimal)
            _Longitud = Value
        End Set
    End Property
    '
    'Property PesoTotal
    '
    Public Property PesoTotal() As Decimal
        Get
            Return _PesoTotal
        End Get
        Set(ByVal Value As Decimal)
            _PesoTotal = Value
        End Set
    End Property
    '
    'Property CubicajeTotal
    '
    Public Property CubicajeTotal() As Decimal
        Get
            Return _CubicajeTotal
        End Get
        Set(ByVal Value As Decimal)
            _CubicajeTotal = Value
        End Set
    End Property
    '
    'Property TipoVehiculo
    '
    Public Property TipoVehiculo() As String
        Get
            Return _TipoVehiculo
        End Get
        Set(ByVal Value As String)
            _TipoVehiculo = Value
        End Set
    End Property
    '
    'Property Telefono
    '
    Public Property Telefono() As String
        Get
            Return _Telefono
        End Get
        Set(ByVal Value As String)
            _Telefono = Value
        End Set
    End Property
    '
    'Property EstatusNombre
    '
    Public Property EstatusNombre() As String
        Get
            Return _EstatusNombre
        End Get
        Set(ByVal Value As String)
            _EstatusNombre = Value
        End Set
    End Property
    '
    'Property Suc_NombreFact
    '
    Public Property Suc_NombreFact() As String
        Get
            Return _Suc_NombreFact
        End Get
        Set(ByVal Value As String)
            _Suc_NombreFact = Value
        End Set
    End Property
    '
    'Property Repartidor_Nombre
    '
    Public Property Repartidor_Nombre() As String
        Get
            Return _Repartidor_Nombre
        End Get
        Set(ByVal Value As String)
            _Repartidor_Nombre = Value
        End Set
    End Property
    '
    'Property Tiempo_Orden
    '
    Public Property Tiempo_Orden() As TimeSpan
        Get
            ' A TimeSpan can be negative or longer than one day, and this property stores either
            ' unchanged. Initialize's time-of-day value always lies between 00:00:00 and
            ' 23:59:59.9999999.
            Return _Tiempo_Orden
        End Get
        Set(ByVal Value As TimeSpan)
            _Tiempo_Orden = Value
        End Set
    End Property
    '
    'Property Tiempo_Maximo_Orden
    '
    Public Property Tiempo_Maximo_Orden() As TimeSpan
        Get
            Return _Tiempo_Maximo_Orden
        End Get
        Set(ByVal Value As TimeSpan)
            _Tiempo_Maximo_Orden = Value
        End Set
    End Property
    '
    'Property Tiempo_Cambio_Orden
    '
    Public Property Tiempo_Cambio_Orden() As TimeSpan
        Get
            Return _Tiempo_Cambio_Orden
        End Get
        Set(ByVal Value As TimeSpan)
            _Tiempo_Cambio_Orden = Value
        End Set
    End Property
    '
    'Propety Tiempo_Despacho
    '
    Public Property Tiempo_Despacho() As TimeSpan
        Get
            Return _Tiempo_Despacho
        End Get
        Set(ByVal Value As TimeSpan)
            _Tiempo_Despacho = Value
        End Set
    End Property
    '
    'Property Tiempo_Maximo_Despacho
    '
    Public Property Tiempo_Maximo_Despacho() As TimeSpan
        Get
            Return _Tiempo_Maximo_Despacho
        End Get
        Set(ByVal Value As TimeSpan)
            _Tiempo_Maximo_Despacho = Value
        End Set
    End Property
    '
    'Property Tiempo_Cambio_Despacho
    '
    Public Property Tiempo_Cambio_Despacho() As TimeSpan
        Get
            Return _Tiempo_Cambio_Despacho
        End Get
        Set(ByVal Value As TimeSpan)
            _Tiempo_Cambio_Despacho = Value
        End Set
    End Property
    '
    'Propety Tiempo_Factura
    '
    Public Property Tiempo_Factura() As TimeSpan
        Get
            Return _Tiempo_Factura
        End Get
        Set(ByVal Value As TimeSpan)
            _Tiempo_Factura = Value
        End Set
    End Property
    '
    'Property Tiempo_Maximo_Factura
    '
    Public Property Tiempo_Maximo_Factura() As TimeSpan
        Get
            Return _Tiempo_Maximo_Factura
        End Get
        Set(ByVal Value As TimeSpan)
            _Tiempo_Maximo_Factura = Value
        End Set
    End Property
    '
    'Property Tiempo_Cambio_Factura
    '
    Public Property Tiempo_Cambio_Factura() As TimeSpan
        Get
            Return _Tiempo_Cambio_Factura
        End Get
        Set(ByVal Value As TimeSpan)
            _Tiempo_Cambio_Factura = Value
        End Set
    End Property
    '
    'Propety Tiempo_Ruta
    '
    Public Property Tiempo_Ruta() As TimeSpan
        Get
            Return _Tiempo_Ruta
        End Get
        Set(ByVal Value As TimeSpan)
            _Tiempo_Ruta = Value
        End Set
    End Property
    '
    'Property Tiempo_Maximo_Ruta
    '
    Public Property Tiempo_Maximo_Ruta() As TimeSpan
        Get
            Return _Tiempo_Maximo_Ruta
        End Get
        Set(ByVal Value As TimeSpan)
            _Tiempo_Maximo_Ruta = Value
        End Set
    End Property
    '
    'Property Tiempo_Cambio_Ruta
    '
    Public Property Tiempo_Cambio_Ruta() As TimeSpan
        Get
            Return _Tiempo_Cambio_Ruta
        End Get
        Set(ByVal Value As TimeSpan)
            _Tiempo_Cambio_Ruta = Value
        End Set
    End Property
    '
    'Property Tiempo_Retraso
    '
    Public Property Tiempo_Retraso() As TimeSpan
        Get
            Return _Tiempo_Retraso
        End Get
        Set(ByVal Value As TimeSpan)
            _Tiempo_Retraso = Value
        End Set
    End Property
    '
    'Property Tiempo_Estimado
    '
    Public Property Tiempo_Estimado() As TimeSpan
        Get
            Return _Tiempo_Estimado
        End Get
        Set(ByVal Value As TimeSpan)
            _Tiempo_Estimado = Value
        End Set
    End Property
    '
    'Property Tipo_Trancurrido
    '
    Public Property Tipo_Trancurrido() As Double
        Get
            ' This returns the Double as stored, with no unit attached. Initialize makes it 0.
            Return _Tipo_Trancurrido
        End Get
        Set(ByVal Value As Double)
            _Tipo_Trancurrido = Value
        End Set
    End Property
    '
    'Property Correo
    '
    Public Property Correo() As String
        Get
            Return _Correo
        End Get
        Set(ByVal Value As String)
            _Correo = Value
        End Set
    End Property
    '
    'Property Liquidada
    '
    Public Property Liquidada() As Boolean
        Get
            Return _Liquidada
        End Get
        Set(ByVal Value As Boolean)
            _Liquidada = Value
        End Set
    End Property
    '
    'Property Usuario_Liquida
    '
    Public Property Usuario_Liquida() As Integer
        Get
            ' Usuario_Liquida is an Integer, unlike the String user fields, and reads 0 after both
            ' New and Initialize.
            Return _Usuario_Liquida
        End Get
        Set(ByVal Value As Integer)
            _Usuario_Liquida = Value
        End Set
    End Property
    '
    'Property Fec_Liquidada
    '
    Public Property Fec_Liquidada() As Date
        Get
            Return _Fec_Liquidada
        End Get
        Set(ByVal Value As Date)
            _Fec_Liquidada = Value
        End Set
    End Property
    '
    'Properties for Detalle_Id
    '
    Public Property Detalle_Id() As Integer
        Get
            Return _Detalle_Id
        End Get
        Set(ByVal Value As Integer)
            _Detalle_Id = Value
        End Set
    End Property
    '
    ' Procedimiento para inicializar las variables
    Public Sub Initialize()
        ' Gives the record its empty values. Call it after New, because New leaves strings as
        ' Nothing and dates as Date.MinValue. No assignment here reads another field, so the steps
        ' can run in any order. A second call resets every field it assigns while leaving the four
        ' fields it never touches as they were.
        _Emp_Id = 0
        _CC_Id = 0
        _Orden_Id = 0
        ' An empty string rather than Nothing, so code that calls string members such as Length or
        ' Trim on these fields after Initialize gets no NullReferenceException.
        _Ubicacion_Id = ""
        _Cliente_Id = 0
        _Zona_Id = 0
        _Repartidor_Id = 0
        _Estatus_id = ""
        ' The string literal is converted to Date at run time by Visual Basic's implicit
        ' conversion, which compiles only with Option Strict Off. The result is 1 January 1900 at
        ' midnight, and every date field assigned here receives that same value.
        _Inicio_Registro = "1900/01/01"
        _Fin_Registro = "1900/01/01"
        _Fec_Activar = "1900/01/01"
        _Fec_Despacho = "1900/01/01"
        _Fec_Factura = "1900/01/01"
        _Fec_Ruta = "1900/01/01"
        _Fec_Borrado = "1900/01/01"
        _Fec_Terminada = "1900/01/01"
        _Fec_Pospuesto = "1900/01/01"
        _Fec_Modificado = "1900/01/01"
        _Usuario_Registro = ""
        _Usuario_Borrado = ""
        _Usuario_Modificado = ""
        ' The Integer literal 0 widens to Double 0.0 without loss. The same holds for the
        ' rounding, change and discount amounts below.
        _Total = 0
        _Num_SubOrdenes = 0
        _Suc_Factura = 0
        _Req_Factura = False
        _MonederoTarj_id = ""
        _Observaciones = ""
        _Reparto = 0
        ' Same 1900 value as the milestone dates, so code that treats 1900 as unset covers this
        ' field too.
        _Fec_Ruta_Prom = "1900/01/01"
        _CF_Id = 0
        _CF_Tarjeta_Id = ""
        _Redondeo = 0
        _Cambio_Efectivo = 0
        _Descuento_Total = 0
        _Descuento_Exento = 0
        _Descuento_Gravado = 0
        _Porc_Desc_Global = 0
        _TipoDoc = 0
        _Cliente = ""
        _Nota_Encabezado = ""
        _Nota_Pie = ""
        _Ubicacion_Nombre = ""
        _Nivel1_Nombre = ""
        _Nivel2_Nombre = ""
        _Nivel3_Nombre = ""
        _Nivel4_Nombre = ""
        _Ubicacion_Referencia = ""
        _Ubicacion_Direccion = ""
        _Ubicacion_Localidad = ""
        _Ubicacion_Num_Localidad = ""
        _Color_Nombre = ""
        _Ubicacion_Lado = ""
        _Ecommerce = False
        ' Fec_Imprime also gets the 1900 value, which makes it distinct from a date actually
        ' recorded later.
        _Fec_Imprime = "1900/01/01"
        _Identificacion_Id = ""
        _Orden_SubDoc_Id = 0
        _Eco_Venta_Id = 0
        _Suc_Id_eCommerce = 0
        _Tipo_Entrega = ""
        _Tarjeta_Valida = False
        _Clase = 0
        _claseTraj = ""
        ' The text NO is stored literally, so a comparison against it is case-sensitive under the
        ' default Visual Basic string comparison.
        _Apoyo = "NO"
        ' The 0.0 literal is stored as Decimal zero in each of these four fields.
        _Latitud = 0.0
        _Longitud = 0.0
        _PesoTotal = 0.0
        _CubicajeTotal = 0.0
        _TipoVehiculo = ""
        _Telefono = ""
        _EstatusNombre = ""
        _Suc_NombreFact = ""
        _Repartidor_Nombre = ""
        ' Each timer gets the current local time of day. Now is read once per line, so the
        ' fourteen spans can differ by the time the method takes to run.
        _Tiempo_Orden = Now.TimeOfDay
        ' The maximum fields get the same kind of clock reading as the timers beside them. Right
        ' after Initialize, a maximum holds a time of day such as 09:15:00.1234567, not zero.
        _Tiempo_Maximo_Orden = Now.TimeOfDay
        _Tiempo_Cambio_Orden = Now.TimeOfDay
        _Tiempo_Despacho = Now.TimeOfDay
        _Tiempo_Maximo_Despacho = Now.TimeOfDay
        _Tiempo_Cambio_Despacho = Now.TimeOfDay
        _Tiempo_Factura = Now.TimeOfDay
        _Tiempo_Maximo_Factura = Now.TimeOfDay
        _Tiempo_Cambio_Factura = Now.TimeOfDay
        _Tiempo_Ruta = Now.TimeOfDay
        _Tiempo_Maximo_Ruta = Now.TimeOfDay
        _Tiempo_Cambio_Ruta = Now.TimeOfDay
        ' _Tiempo_Retraso and _Tiempo_Estimado also start from the clock, so a fresh record never
        ' shows a zero delay or a zero estimate, except when Initialize runs exactly at midnight.
        _Tiempo_Retraso = Now.TimeOfDay
        _Tiempo_Estimado = Now.TimeOfDay
        ' Numeric zero, unlike the TimeSpan fields just above, which hold the time of day.
        _Tipo_Trancurrido = 0
        _Correo = ""
        _Liquidada = False
        _Usuario_Liquida = 0
        ' Assigned after the timers, though order does not matter because no step here depends on
        ' another.
        _Detalle_Id = 0
        ' The last of the thirteen dates set to 1 January 1900, which leaves Duracion and
        ' Disponible as the only Date fields Initialize skips.
        _Fec_Liquidada = "1900/01/01"
    End Sub

    ''' <summary>
    ''' The constructor does no work, so fields keep .NET defaults: 0 for numbers, False for flags,
    ''' Nothing for strings, Date.MinValue for dates and TimeSpan.Zero for timers. Callers that need
    ''' the empty values Initialize gives must call it right after construction.
    ''' </summary>
    Public Sub New()

    End Sub
End Class

End Namespace
