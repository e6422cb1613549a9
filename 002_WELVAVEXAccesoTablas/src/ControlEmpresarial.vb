' Defines plain record classes: one user-account record, TRegUsuarioDash, and four dashboard row
' shapes for VentaDiaria, Inventario, Mermas and Metas. Each class keeps every value in a private
' backing field behind a read/write property. The properties do no validation, conversion or side
' effect, so a getter returns exactly what the last setter stored. Only TRegUsuarioDash has
' behaviour beyond storage: its Initialize method resets most fields to fixed defaults that differ
' from the type defaults a constructor leaves. No state is shared between instances or classes,
' and no call order is required unless a caller wants the Initialize defaults.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Holds one Usuario record: ids, login strings, Pw-related Boolean flags, Cuenta lock state and a
''' Mensaje string. Initialize is the only way the class itself puts the record into a known state.
''' </summary>
Public Class TRegUsuarioDash
    ''' <summary>
    ''' Sets no field. A new instance therefore has Nothing strings, False Booleans, zero integers
    ''' and DateTime.MinValue dates, which differ from Initialize's values. For example, Expira
    ''' reads False right after New but True after Initialize.
    ''' </summary>
    Public Sub New()
        MyBase.New
    End Sub
#Region "declaracion de variables y sus propiedades"
    ''' <summary>
    ''' Initialize never touches this field, so a record reset with Initialize keeps the Emp_Id it
    ''' already had.
    ''' </summary>
    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Like _Emp_Id, this field is left alone by Initialize. A reused record therefore still
    ''' carries the previous Vendedor_Id unless the caller overwrites it.
    ''' </summary>
    Private _Vendedor_Id As Integer
    Public Property Vendedor_Id() As Integer
        Get
            Return _Vendedor_Id
        End Get
        Set(ByVal value As Integer)
            _Vendedor_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Initialize resets this field to 0. Zero is also its value after New, so the two states agree
    ''' on this field.
    ''' </summary>
    Private _Usuario_Id As Integer
    Public Property Usuario_Id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal value As Integer)
            _Usuario_Id = value
        End Set
    End Property

    Private _Rol_Id As Integer
    Public Property Rol_Id() As Integer
        Get
            Return _Rol_Id
        End Get
        Set(ByVal value As Integer)
            _Rol_Id = value
        End Set
    End Property

    Private _Rol_Nombre As String
    Public Property Rol_Nombre() As String
        Get
            Return _Rol_Nombre
        End Get
        Set(ByVal value As String)
            _Rol_Nombre = value
        End Set
    End Property

    Private _Nombre As String
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
        End Set
    End Property

    Private _Login As String
    Public Property Login() As String
        Get
            Return _Login
        End Get
        Set(ByVal value As String)
            _Login = value
        End Set
    End Property

    ''' <summary>
    ''' Stored and returned exactly as given. This class compares, transforms or checks nothing
    ''' about the value.
    ''' </summary>
    Private _Password As String
    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            _Password = value
        End Set
    End Property

    ''' <summary>
    ''' As a DateTime value type this field cannot hold Nothing. Initialize sets it to 1 January
    ''' 1900 (VB date literals are month/day/year), while New leaves 1/1/0001. Code that tests for
    ''' one of these values will not match a record in the other state.
    ''' </summary>
    Private _Fecha_Exp_Pw As DateTime
    Public Property Fecha_Exp_Pw() As DateTime
        Get
            Return _Fecha_Exp_Pw
        End Get
        Set(ByVal value As DateTime)
            _Fecha_Exp_Pw = value
        End Set
    End Property

    Private _Corporativo As Boolean
    Public Property Corporativo() As Boolean
        Get
            Return _Corporativo
        End Get
        Set(ByVal value As Boolean)
            _Corporativo = value
        End Set
    End Property

    Private _Email As String
    Public Property Email() As String
        Get
            Return _Email
        End Get
        Set(ByVal value As String)
            _Email = value
        End Set
    End Property

    Private _Llave As String
    Public Property Llave() As String
        Get
            Return _Llave
        End Get
        Set(ByVal value As String)
            _Llave = value
        End Set
    End Property

    ''' <summary>
    ''' A plain Integer with no range check, so negative or out-of-range values are stored as given.
    ''' Initialize sets it to 0.
    ''' </summary>
    Private _Horario As Integer
    Public Property Horario() As Integer
        Get
            Return _Horario
        End Get
        Set(ByVal value As Integer)
            _Horario = value
        End Set
    End Property

    ''' <summary>
    ''' After Initialize, this field and _MuestraCostos are the only Booleans set to True; every
    ''' other Boolean is reset to False.
    ''' </summary>
    Private _Expira As Boolean
    Public Property Expira() As Boolean
        Get
            Return _Expira
        End Get
        Set(ByVal value As Boolean)
            _Expira = value
        End Set
    End Property

    Private _Forzar_Politica_Pw As Boolean
    Public Property Forzar_Politica_Pw() As Boolean
        Get
            Return _Forzar_Politica_Pw
        End Get
        Set(ByVal value As Boolean)
            _Forzar_Politica_Pw = value
        End Set
    End Property

    Private _Cambiar_Pw_Siguiente_Ingreso As Boolean
    Public Property Cambiar_Pw_Siguiente_Ingreso() As Boolean
        Get
            Return _Cambiar_Pw_Siguiente_Ingreso
        End Get
        Set(ByVal value As Boolean)
            _Cambiar_Pw_Siguiente_Ingreso = value
        End Set
    End Property

    Private _Puede_Cambiar_Pw As Boolean
    Public Property Puede_Cambiar_Pw() As Boolean
        Get
            Return _Puede_Cambiar_Pw
        End Get
        Set(ByVal value As Boolean)
            _Puede_Cambiar_Pw = value
        End Set
    End Property

    ''' <summary>
    ''' The Cuenta flags are independent fields. Setting Cuenta_Deshabilitada does not change
    ''' Cuenta_Bloqueada or its date, and the reverse also holds.
    ''' </summary>
    Private _Cuenta_Deshabilitada As Boolean
    Public Property Cuenta_Deshabilitada() As Boolean
        Get
            Return _Cuenta_Deshabilitada
        End Get
        Set(ByVal value As Boolean)
            _Cuenta_Deshabilitada = value
        End Set
    End Property

    Private _Cuenta_Bloqueada As Boolean
    Public Property Cuenta_Bloqueada() As Boolean
        Get
            Return _Cuenta_Bloqueada
        End Get
        Set(ByVal value As Boolean)
            _Cuenta_Bloqueada = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing here ties this date to _Cuenta_Bloqueada. A record can hold Cuenta_Bloqueada False
    ''' with a future date, or True with the 1900 value from Initialize.
    ''' </summary>
    Private _Cuenta_Bloqueada_Hasta As DateTime
    Public Property Cuenta_Bloqueada_Hasta() As DateTime
        Get
            Return _Cuenta_Bloqueada_Hasta
        End Get
        Set(ByVal value As DateTime)
            _Cuenta_Bloqueada_Hasta = value
        End Set
    End Property

    ''' <summary>
    ''' Initialize sets this to an empty string. After New it is Nothing, so a Length call on it
    ''' throws until one of the two has assigned it.
    ''' </summary>
    Private _Mensaje As String
    Public Property Mensaje() As String
        Get
            Return _Mensaje
        End Get
        Set(ByVal value As String)
            _Mensaje = value
        End Set
    End Property

    ''' <summary>
    ''' The field name has no underscore between words, while the property Muestra_Costos does. Code
    ''' that looks up members by name needs Muestra_Costos for the property and _MuestraCostos for
    ''' the field.
    ''' </summary>
    Private _MuestraCostos As Boolean
    Public Property Muestra_Costos() As Boolean
        Get
            Return _MuestraCostos
        End Get
        Set(ByVal value As Boolean)
            _MuestraCostos = value
        End Set
    End Property

    ''' <summary>
    ''' Another unchecked Integer, reset to 0 by Initialize. Any value is accepted by the setter.
    ''' </summary>
    Private _TipoValidacion As Integer
    Public Property TipoValidacion() As Integer
        Get
            Return _TipoValidacion
        End Get
        Set(ByVal value As Integer)
            _TipoValidacion = value
        End Set
    End Property
    ''' <summary>
    ''' Writes the fields directly rather than through the setters; because the setters only assign,
    ''' the result is the same. Ids, _Horario and _TipoValidacion become 0, strings become "", both
    ''' dates become 1/1/1900, _Expira and _MuestraCostos become True and every other Boolean
    ''' becomes False. _Emp_Id and _Vendedor_Id are skipped. Calling it twice leaves the same state
    ''' as calling it once.
    ''' </summary>
    Public Sub Initialize()
        _Usuario_Id = 0
        _Rol_Id = 0
        _Rol_Nombre = ""
        _Nombre = ""
        _Login = ""
        _Password = ""
        ' #1/1/1900# is read as month/day/year by the VB compiler regardless of the machine's
        ' locale, so it is always 1 January 1900.
        _Fecha_Exp_Pw = #1/1/1900#
        _Corporativo = False
        _Email = ""
        _Llave = ""
        _Horario = 0
        ' True here differs from the False that New leaves, so a record that never ran Initialize
        ' reads Expira False.
        _Expira = True
        _Forzar_Politica_Pw = False
        _Cambiar_Pw_Siguiente_Ingreso = False
        _Puede_Cambiar_Pw = False
        _Cuenta_Deshabilitada = False
        _Cuenta_Bloqueada = False
        ' Uses the same 1/1/1900 value as _Fecha_Exp_Pw, so both dates share one reset value.
        _Cuenta_Bloqueada_Hasta = #1/1/1900#
        _Mensaje = ""
        ' True here, like _Expira. This is the second of the two Booleans that Initialize does not
        ' reset to False.
        _MuestraCostos = True
        _TipoValidacion = 0
    End Sub
#End Region
End Class

''' <summary>
''' One dashboard row carrying Emp_Id, Periodo, Fecha, Suc, Tipo_Sucursal and Zona ids and names,
''' three Nivel names, Monto, Cantidad and FechaGeneracion. TRegInventarioDashboard has the same
''' member set but is a separate type. Moving data between the two means copying each property.
''' </summary>
Public Class TRegVentaDiariaDashboard

    ''' <summary>
    ''' No Initialize exists in this class. After New, strings are Nothing and both dates are
    ''' 1/1/0001, so callers set every property they later read.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

#Region "Declaracion de variables y sus propiedades"
    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Any string, including Nothing or text in any format, is accepted. Nothing parses or checks
    ''' it against Fecha.
    ''' </summary>
    Private _Periodo As String
    Public Property Periodo() As String
        Get
            Return _Periodo
        End Get
        Set(ByVal value As String)
            _Periodo = value
        End Set
    End Property

    ''' <summary>
    ''' Fecha and FechaGeneracion are independent. Nothing enforces an order between them.
    ''' </summary>
    Private _Fecha As Date
    Public Property Fecha() As Date
        Get
            Return _Fecha
        End Get
        Set(ByVal value As Date)
            _Fecha = value
        End Set
    End Property

    ''' <summary>
    ''' Suc_Id, Suc_Nombre and Suc_Direccion are stored separately. Changing the id does not update
    ''' the name or the address.
    ''' </summary>
    Private _Suc_Id As Integer
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Private _Suc_Nombre As String
    Public Property Suc_Nombre() As String
        Get
            Return _Suc_Nombre
        End Get
        Set(ByVal value As String)
            _Suc_Nombre = value
        End Set
    End Property

    Private _Suc_Direccion As String
    Public Property Suc_Direccion() As String
        Get
            Return _Suc_Direccion
        End Get
        Set(ByVal value As String)
            _Suc_Direccion = value
        End Set
    End Property

    Private _Tipo_Sucursal_Id As Integer
    Public Property Tipo_Sucursal_Id() As Integer
        Get
            Return _Tipo_Sucursal_Id
        End Get
        Set(ByVal value As Integer)
            _Tipo_Sucursal_Id = value
        End Set
    End Property

    Private _Tipo_Sucursal_Nombre As String
    Public Property Tipo_Sucursal_Nombre() As String
        Get
            Return _Tipo_Sucursal_Nombre
        End Get
        Set(ByVal value As String)
            _Tipo_Sucursal_Nombre = value
        End Set
    End Property

    Private _Zona_Id As Integer
    Public Property Zona_Id() As Integer
        Get
            Return _Zona_Id
        End Get
        Set(ByVal value As Integer)
            _Zona_Id = value
        End Set
    End Property

    Private _Zona_Nombre As String
    Public Property Zona_Nombre() As String
        Get
            Return _Zona_Nombre
        End Get
        Set(ByVal value As String)
            _Zona_Nombre = value
        End Set
    End Property

    ''' <summary>
    ''' The three Nivel names are unrelated strings here. No hierarchy or non-empty rule is checked
    ''' between them.
    ''' </summary>
    Private _Nivel1_Nombre As String
    Public Property Nivel1_Nombre() As String
        Get
            Return _Nivel1_Nombre
        End Get
        Set(ByVal value As String)
            _Nivel1_Nombre = value
        End Set
    End Property

    Private _Nivel2_Nombre As String
    Public Property Nivel2_Nombre() As String
        Get
            Return _Nivel2_Nombre
        End Get
        Set(ByVal value As String)
            _Nivel2_Nombre = value
        End Set
    End Property

    Private _Nivel3_Nombre As String
    Public Property Nivel3_Nombre() As String
        Get
            Return _Nivel3_Nombre
        End Get
        Set(ByVal value As String)
            _Nivel3_Nombre = value
        End Set
    End Property

    ''' <summary>
    ''' Double is binary floating point, so adding 0.1 and 0.2 gives 0.30000000000000004. Sums of
    ''' Monto across rows can show such tails and may need rounding before display or equality
    ''' tests.
    ''' </summary>
    Private _Monto As Double
    Public Property Monto() As Double
        Get
            Return _Monto
        End Get
        Set(ByVal value As Double)
            _Monto = value
        End Set
    End Property

    ''' <summary>
    ''' Double allows fractional and negative quantities. The setter stores them unchanged.
    ''' </summary>
    Private _Cantidad As Double
    Public Property Cantidad() As Double
        Get
            Return _Cantidad
        End Get
        Set(ByVal value As Double)
            _Cantidad = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given. A row filled without setting it keeps DateTime.MinValue.
    ''' </summary>
    Private _FechaGeneracion As Date
    Public Property FechaGeneracion() As Date
        Get
            Return _FechaGeneracion
        End Get
        Set(ByVal value As Date)
            _FechaGeneracion = value
        End Set
    End Property

#End Region

End Class

''' <summary>
''' Same members, order and types as TRegVentaDiariaDashboard. The two classes share no base type or
''' interface in this code, so neither can be passed where the other is expected.
''' </summary>
Public Class TRegInventarioDashboard

    ''' <summary>
    ''' Leaves every field at its type default: 0, Nothing, or 1/1/0001 for the Date fields.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

#Region "Declaracion de variables y sus propiedades"
    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Free-form string with no format check. A caller that filters rows by Periodo compares these
    ''' strings exactly as stored.
    ''' </summary>
    Private _Periodo As String
    Public Property Periodo() As String
        Get
            Return _Periodo
        End Get
        Set(ByVal value As String)
            _Periodo = value
        End Set
    End Property

    ''' <summary>
    ''' Independent of FechaGeneracion. Either can be left at 1/1/0001 if never set.
    ''' </summary>
    Private _Fecha As Date
    Public Property Fecha() As Date
        Get
            Return _Fecha
        End Get
        Set(ByVal value As Date)
            _Fecha = value
        End Set
    End Property

    ''' <summary>
    ''' Not linked to Suc_Nombre or Suc_Direccion. Each must be set on its own.
    ''' </summary>
    Private _Suc_Id As Integer
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Private _Suc_Nombre As String
    Public Property Suc_Nombre() As String
        Get
            Return _Suc_Nombre
        End Get
        Set(ByVal value As String)
            _Suc_Nombre = value
        End Set
    End Property

    Private _Suc_Direccion As String
    Public Property Suc_Direccion() As String
        Get
            Return _Suc_Direccion
        End Get
        Set(ByVal value As String)
            _Suc_Direccion = value
        End Set
    End Property

    Private _Tipo_Sucursal_Id As Integer
    Public Property Tipo_Sucursal_Id() As Integer
        Get
            Return _Tipo_Sucursal_Id
        End Get
        Set(ByVal value As Integer)
            _Tipo_Sucursal_Id = value
        End Set
    End Property

    Private _Tipo_Sucursal_Nombre As String
    Public Property Tipo_Sucursal_Nombre() As String
        Get
            Return _Tipo_Sucursal_Nombre
        End Get
        Set(ByVal value As String)
            _Tipo_Sucursal_Nombre = value
        End Set
    End Property

    Private _Zona_Id As Integer
    Public Property Zona_Id() As Integer
        Get
            Return _Zona_Id
        End Get
        Set(ByVal value As Integer)
            _Zona_Id = value
        End Set
    End Property

    Private _Zona_Nombre As String
    Public Property Zona_Nombre() As String
        Get
            Return _Zona_Nombre
        End Get
        Set(ByVal value As String)
            _Zona_Nombre = value
        End Set
    End Property

    ''' <summary>
    ''' Nivel1 to Nivel3 names are separate strings with no checks between them.
    ''' </summary>
    Private _Nivel1_Nombre As String
    Public Property Nivel1_Nombre() As String
        Get
            Return _Nivel1_Nombre
        End Get
        Set(ByVal value As String)
            _Nivel1_Nombre = value
        End Set
    End Property

    Private _Nivel2_Nombre As String
    Public Property Nivel2_Nombre() As String
        Get
            Return _Nivel2_Nombre
        End Get
        Set(ByVal value As String)
            _Nivel2_Nombre = value
        End Set
    End Property

    Private _Nivel3_Nombre As String
    Public Property Nivel3_Nombre() As String
        Get
            Return _Nivel3_Nombre
        End Get
        Set(ByVal value As String)
            _Nivel3_Nombre = value
        End Set
    End Property

    ''' <summary>
    ''' Double arithmetic applies, as in the VentaDiaria row. Totals of Monto can carry small binary
    ''' rounding differences.
    ''' </summary>
    Private _Monto As Double
    Public Property Monto() As Double
        Get
            Return _Monto
        End Get
        Set(ByVal value As Double)
            _Monto = value
        End Set
    End Property

    ''' <summary>
    ''' Double, so fractional and negative Cantidad values pass through unchanged.
    ''' </summary>
    Private _Cantidad As Double
    Public Property Cantidad() As Double
        Get
            Return _Cantidad
        End Get
        Set(ByVal value As Double)
            _Cantidad = value
        End Set
    End Property

    ''' <summary>
    ''' Left at DateTime.MinValue unless a caller assigns it.
    ''' </summary>
    Private _FechaGeneracion As Date
    Public Property FechaGeneracion() As Date
        Get
            Return _FechaGeneracion
        End Get
        Set(ByVal value As Date)
            _FechaGeneracion = value
        End Set
    End Property

#End Region

End Class

''' <summary>
''' A row whose amounts are split into Exento, Gravado, Descuento and Impuesto, followed by Meta
''' fields and Ajuste_Inv. Its location fields are declared in Zona, Tipo_Sucursal, Suc order rather
''' than the Suc-first order of the VentaDiaria row. Of the two Meta-style classes, only this one
''' has Meta_Porc and Ajuste_Inv.
''' </summary>
Public Class TRegMermasDashboard

    ''' <summary>
    ''' Fields start at type defaults, so Double and Integer members read 0 until set.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

#Region "Declaracion de variables y sus propiedades"
    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Accepted as any string. No format or relation to FechaGeneracion is enforced.
    ''' </summary>
    Private _Periodo As String
    Public Property Periodo() As String
        Get
            Return _Periodo
        End Get
        Set(ByVal value As String)
            _Periodo = value
        End Set
    End Property

    ''' <summary>
    ''' Zona_Id and Zona_Nombre are independent. Setting one leaves the other as it was.
    ''' </summary>
    Private _Zona_Id As Integer
    Public Property Zona_Id() As Integer
        Get
            Return _Zona_Id
        End Get
        Set(ByVal value As Integer)
            _Zona_Id = value
        End Set
    End Property

    Private _Zona_Nombre As String
    Public Property Zona_Nombre() As String
        Get
            Return _Zona_Nombre
        End Get
        Set(ByVal value As String)
            _Zona_Nombre = value
        End Set
    End Property

    Private _Tipo_Sucursal_Id As Integer
    Public Property Tipo_Sucursal_Id() As Integer
        Get
            Return _Tipo_Sucursal_Id
        End Get
        Set(ByVal value As Integer)
            _Tipo_Sucursal_Id = value
        End Set
    End Property

    Private _Tipo_Sucursal_Nombre As String
    Public Property Tipo_Sucursal_Nombre() As String
        Get
            Return _Tipo_Sucursal_Nombre
        End Get
        Set(ByVal value As String)
            _Tipo_Sucursal_Nombre = value
        End Set
    End Property

    Private _Suc_Id As Integer
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Private _Suc_Nombre As String
    Public Property Suc_Nombre() As String
        Get
            Return _Suc_Nombre
        End Get
        Set(ByVal value As String)
            _Suc_Nombre = value
        End Set
    End Property

    Private _Suc_Direccion As String
    Public Property Suc_Direccion() As String
        Get
            Return _Suc_Direccion
        End Get
        Set(ByVal value As String)
            _Suc_Direccion = value
        End Set
    End Property

    Private _Nivel1_Nombre As String
    Public Property Nivel1_Nombre() As String
        Get
            Return _Nivel1_Nombre
        End Get
        Set(ByVal value As String)
            _Nivel1_Nombre = value
        End Set
    End Property

    Private _Nivel2_Nombre As String
    Public Property Nivel2_Nombre() As String
        Get
            Return _Nivel2_Nombre
        End Get
        Set(ByVal value As String)
            _Nivel2_Nombre = value
        End Set
    End Property

    Private _Nivel3_Nombre As String
    Public Property Nivel3_Nombre() As String
        Get
            Return _Nivel3_Nombre
        End Get
        Set(ByVal value As String)
            _Nivel3_Nombre = value
        End Set
    End Property

    ''' <summary>
    ''' No property combines Exento, Gravado, Descuento and Impuesto, so any total is worked out by
    ''' callers from the four stored values.
    ''' </summary>
    Private _Exento As Double
    Public Property Exento() As Double
        Get
            Return _Exento
        End Get
        Set(ByVal value As Double)
            _Exento = value
        End Set
    End Property

    Private _Gravado As Double
    Public Property Gravado() As Double
        Get
            Return _Gravado
        End Get
        Set(ByVal value As Double)
            _Gravado = value
        End Set
    End Property

    ''' <summary>
    ''' Stored with whatever sign the caller gives. Nothing here decides whether a Descuento is
    ''' positive or negative.
    ''' </summary>
    Private _Descuento As Double
    Public Property Descuento() As Double
        Get
            Return _Descuento
        End Get
        Set(ByVal value As Double)
            _Descuento = value
        End Set
    End Property

    Private _Impuesto As Double
    Public Property Impuesto() As Double
        Get
            Return _Impuesto
        End Get
        Set(ByVal value As Double)
            _Impuesto = value
        End Set
    End Property

    ''' <summary>
    ''' A stored value only; nothing recomputes it from the amounts above.
    ''' </summary>
    Private _Meta_Monto As Double
    Public Property Meta_Monto() As Double
        Get
            Return _Meta_Monto
        End Get
        Set(ByVal value As Double)
            _Meta_Monto = value
        End Set
    End Property

    ''' <summary>
    ''' Stored, not derived. Setting Meta_Monto to 1000 or changing Gravado leaves Meta_Porc at
    ''' whatever was last assigned.
    ''' </summary>
    Private _Meta_Porc As Double
    Public Property Meta_Porc() As Double
        Get
            Return _Meta_Porc
        End Get
        Set(ByVal value As Double)
            _Meta_Porc = value
        End Set
    End Property

    ''' <summary>
    ''' A stored Double with no link to the other amounts or to Meta_Porc.
    ''' </summary>
    Private _Ajuste_Inv As Double
    Public Property Ajuste_Inv() As Double
        Get
            Return _Ajuste_Inv
        End Get
        Set(ByVal value As Double)
            _Ajuste_Inv = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing ensures this field is positive. With 0, a caller dividing by it with \ gets a
    ''' DivideByZeroException, while / yields Infinity or NaN.
    ''' </summary>
    Private _Meta_Dias_Habiles As Integer
    Public Property Meta_Dias_Habiles() As Integer
        Get
            Return _Meta_Dias_Habiles
        End Get
        Set(ByVal value As Integer)
            _Meta_Dias_Habiles = value
        End Set
    End Property

    ''' <summary>
    ''' The property keeps this exact spelling, which is the name code must use to reach it. Nothing
    ''' checks that it stays at or below Meta_Dias_Habiles.
    ''' </summary>
    Private _Meta_Dias_Transacurridos As Integer
    Public Property Meta_Dias_Transacurridos() As Integer
        Get
            Return _Meta_Dias_Transacurridos
        End Get
        Set(ByVal value As Integer)
            _Meta_Dias_Transacurridos = value
        End Set
    End Property

    ''' <summary>
    ''' Left at 1/1/0001 unless set.
    ''' </summary>
    Private _FechaGeneracion As Date
    Public Property FechaGeneracion() As Date
        Get
            Return _FechaGeneracion
        End Get
        Set(ByVal value As Date)
            _FechaGeneracion = value
        End Set
    End Property

#End Region

End Class

''' <summary>
''' Same members as TRegMermasDashboard except Meta_Porc and Ajuste_Inv, and it is a separate type.
''' Copying a Mermas row into it drops those two values.
''' </summary>
Public Class TRegMetasDashboard

    ''' <summary>
    ''' Leaves all fields at type defaults; there is no Initialize to call.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

#Region "Declaracion de variables y sus propiedades"
    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Free-form string, stored unchanged.
    ''' </summary>
    Private _Periodo As String
    Public Property Periodo() As String
        Get
            Return _Periodo
        End Get
        Set(ByVal value As String)
            _Periodo = value
        End Set
    End Property

    Private _Zona_Id As Integer
    Public Property Zona_Id() As Integer
        Get
            Return _Zona_Id
        End Get
        Set(ByVal value As Integer)
            _Zona_Id = value
        End Set
    End Property

    Private _Zona_Nombre As String
    Public Property Zona_Nombre() As String
        Get
            Return _Zona_Nombre
        End Get
        Set(ByVal value As String)
            _Zona_Nombre = value
        End Set
    End Property

    Private _Tipo_Sucursal_Id As Integer
    Public Property Tipo_Sucursal_Id() As Integer
        Get
            Return _Tipo_Sucursal_Id
        End Get
        Set(ByVal value As Integer)
            _Tipo_Sucursal_Id = value
        End Set
    End Property

    Private _Tipo_Sucursal_Nombre As String
    Public Property Tipo_Sucursal_Nombre() As String
        Get
            Return _Tipo_Sucursal_Nombre
        End Get
        Set(ByVal value As String)
            _Tipo_Sucursal_Nombre = value
        End Set
    End Property

    Private _Suc_Id As Integer
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Private _Suc_Nombre As String
    Public Property Suc_Nombre() As String
        Get
            Return _Suc_Nombre
        End Get
        Set(ByVal value As String)
            _Suc_Nombre = value
        End Set
    End Property

    Private _Suc_Direccion As String
    Public Property Suc_Direccion() As String
        Get
            Return _Suc_Direccion
        End Get
        Set(ByVal value As String)
            _Suc_Direccion = value
        End Set
    End Property

    Private _Nivel1_Nombre As String
    Public Property Nivel1_Nombre() As String
        Get
            Return _Nivel1_Nombre
        End Get
        Set(ByVal value As String)
            _Nivel1_Nombre = value
        End Set
    End Property

    Private _Nivel2_Nombre As String
    Public Property Nivel2_Nombre() As String
        Get
            Return _Nivel2_Nombre
        End Get
        Set(ByVal value As String)
            _Nivel2_Nombre = value
        End Set
    End Property

    Private _Nivel3_Nombre As String
    Public Property Nivel3_Nombre() As String
        Get
            Return _Nivel3_Nombre
        End Get
        Set(ByVal value As String)
            _Nivel3_Nombre = value
        End Set
    End Property

    ''' <summary>
    ''' Exento, Gravado, Descuento and Impuesto are independent Doubles. No total is kept in sync
    ''' with them.
    ''' </summary>
    Private _Exento As Double
    Public Property Exento() As Double
        Get
            Return _Exento
        End Get
        Set(ByVal value As Double)
            _Exento = value
        End Set
    End Property

    Private _Gravado As Double
    Public Property Gravado() As Double
        Get
            Return _Gravado
        End Get
        Set(ByVal value As Double)
            _Gravado = value
        End Set
    End Property

    Private _Descuento As Double
    Public Property Descuento() As Double
        Get
            Return _Descuento
        End Get
        Set(ByVal value As Double)
            _Descuento = value
        End Set
    End Property

    Private _Impuesto As Double
    Public Property Impuesto() As Double
        Get
            Return _Impuesto
        End Get
        Set(ByVal value As Double)
            _Impuesto = value
        End Set
    End Property

    ''' <summary>
    ''' No percentage property exists in this class, so any ratio to the amounts is computed outside
    ''' it.
    ''' </summary>
    Private _Meta_Monto As Double
    Public Property Meta_Monto() As Double
        Get
            Return _Meta_Monto
        End Get
        Set(ByVal value As Double)
            _Meta_Monto = value
        End Set
    End Property

    ''' <summary>
    ''' Can be 0 or negative. Integer division by it with \ throws DivideByZeroException, and /
    ''' returns Infinity or NaN.
    ''' </summary>
    Private _Meta_Dias_Habiles As Integer
    Public Property Meta_Dias_Habiles() As Integer
        Get
            Return _Meta_Dias_Habiles
        End Get
        Set(ByVal value As Integer)
            _Meta_Dias_Habiles = value
        End Set
    End Property

    ''' <summary>
    ''' Spelled as in TRegMermasDashboard. Nothing limits it to the value of Meta_Dias_Habiles.
    ''' </summary>
    Private _Meta_Dias_Transacurridos As Integer
    Public Property Meta_Dias_Transacurridos() As Integer
        Get
            Return _Meta_Dias_Transacurridos
        End Get
        Set(ByVal value As Integer)
            _Meta_Dias_Transacurridos = value
        End Set
    End Property

    ''' <summary>
    ''' Independent of Periodo. It stays at DateTime.MinValue when never assigned.
    ''' </summary>
    Private _FechaGeneracion As Date
    Public Property FechaGeneracion() As Date
        Get
            Return _FechaGeneracion
        End Get
        Set(ByVal value As Date)
            _FechaGeneracion = value
        End Set
    End Property

#End Region

End Class
End Namespace
