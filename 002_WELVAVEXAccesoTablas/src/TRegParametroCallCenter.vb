' Holds one set of call-centre parameter values as a plain in-memory record. Each public property
' reads or writes its own private field directly, with no conversion or side effect. Initialize is
' the only member that writes many fields at once, and it puts the record into a known reset state
' before a caller fills it. An instance that is never initialized keeps the .NET defaults instead:
' Nothing for strings and Date.MinValue (0001-01-01) for dates. Those defaults differ from the
' reset values, so code reading a fresh instance must handle both states.
Imports System

Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Call-centre parameters: per-driver limits, colour and class strings for the suffixes I, M, T, N
''' and E, refresh and history settings, counters, the default client and freight item, and map
''' keys. Values are stored as given, and nothing here checks ranges.
''' </summary>
Public Class TRegParametroCallCenter

    ''' <summary>
    ''' Both ids are 0 before and after Initialize, so a zero alone does not show whether values
    ''' were ever loaded.
    ''' </summary>
    Private _Emp_id As Integer
    Private _CC_Id As Integer
    ''' <summary>
    ''' The amount is a binary Double, so values such as 0.1 are not exact, and equality tests on
    ''' sums can fail by tiny margins.
    ''' </summary>
    Private _Monto_x_repartidor As Double
    ''' <summary>
    ''' A Long field, and its property must keep the same type so that setting it never narrows the
    ''' value.
    ''' </summary>
    Private _Orden_x_repartidor As Long
    ''' <summary>
    ''' Stored as a Date rather than a number or TimeSpan, and reset to 1900-01-01 like the other
    ''' dates.
    ''' </summary>
    Private _Espera_x_repartidor As Date
    ''' <summary>
    ''' Colours are kept as text. Nothing here parses or validates them, so a bad value only fails
    ''' where it is converted.
    ''' </summary>
    Private _ParBackColor_I As String
    ''' <summary>
    ''' Each suffix has one field in each of three groups (back colour, fore colour, class), 15
    ''' fields in all. Nothing in code ties the groups together, so a new suffix needs a field, a
    ''' property and a reset line in each group.
    ''' </summary>
    Private _ParBackColor_M As String
    Private _ParBackColor_T As String
    Private _ParBackColor_N As String
    Private _ParBackColor_E As String
    Private _ParForeColor_I As String
    Private _ParForeColor_M As String
    Private _ParForeColor_T As String
    Private _ParForeColor_N As String
    Private _ParForeColor_E As String
    ''' <summary>
    ''' Wait time and refresh interval are Double and reset to 0.0. This record does not fix a unit
    ''' for either.
    ''' </summary>
    Private _ParTiempoEspera As Double
    Private _ParRefrescaMonitoreo As Double
    ''' <summary>
    ''' Both history values are plain Long counts and read 0 until set.
    ''' </summary>
    Private _ParOrdenesHistoria As Long
    Private _ParDiasMonitoreo As Long
    ''' <summary>
    ''' Counter values. This record only holds them and never increments them itself.
    ''' </summary>
    Private _con_num_reclamo As Long
    ''' <summary>
    ''' The order counter and the temporary order counter are independent fields, and writing one
    ''' leaves the other unchanged.
    ''' </summary>
    Private _con_num_orden As Long
    Private _con_num_orden_temp As Long
    ''' <summary>
    ''' These read "" after Initialize but Nothing on a fresh instance. String.IsNullOrEmpty treats
    ''' both states the same way.
    ''' </summary>
    Private _ParClienteDefault As String
    Private _ParArticuloFlete As String
    Private _Servicio_Id As Integer
    Private _Par_Forma_Pago As String
    ''' <summary>
    ''' This field sits here among the declarations, but its property comes near the top. Order has
    ''' no effect on behaviour.
    ''' </summary>
    Private _Par_Mov_Interbodega As Integer
    Private _Flete_Monto As Double
    ''' <summary>
    ''' The flag and the Monto_x_repartidor amount are separate fields, and setting one never
    ''' changes the other.
    ''' </summary>
    Private _ParMontoRepartidor As Boolean
    Private _ParClase_I As String
    Private _ParClase_M As String
    Private _ParClase_T As String
    Private _ParClase_N As String
    Private _ParClase_E As String
    ''' <summary>
    ''' Two separate map keys are held, Bing here and Google at the end. Neither falls back to the
    ''' other.
    ''' </summary>
    Private _ParBing_Maps_Key As String
    ''' <summary>
    ''' Holds 1900-01-01 after Initialize but 0001-01-01 on an instance never initialized. A test
    ''' for "no date" must allow for both.
    ''' </summary>
    Private _Fec_Actualizacion As Date
    Private _ParRepartidorActivaTracking As Boolean
    Private _ParPais_Servicio_Activo As Integer
    ''' <summary>
    ''' The URL is stored as plain text. It is never parsed into a Uri, so a malformed value is only
    ''' found where it is used.
    ''' </summary>
    Private _ParUrl_Localizacion_Cliente As String
    Private _ParEmail_Alias As String
    Private _ParGoogle_Maps_Key As String
    ''' <summary>
    ''' Every property follows this pattern: the getter returns the field and the setter assigns it.
    ''' A read right after a write returns the same value, including Nothing for strings.
    ''' </summary>
    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(value As Integer)
            _Emp_id = value
        End Set
    End Property

    Public Property CC_Id() As Integer
        Get
            Return _CC_Id
        End Get
        Set(value As Integer)
            _CC_Id = value
        End Set
    End Property

    Public Property Par_Mov_Interbodega() As Integer
        Get
            Return _Par_Mov_Interbodega
        End Get
        Set(value As Integer)
            _Par_Mov_Interbodega = value
        End Set
    End Property

    Public Property Monto_x_repartidor() As Double
        Get
            Return _Monto_x_repartidor
        End Get
        Set(value As Double)
            _Monto_x_repartidor = value
        End Set
    End Property

    Public Property Orden_x_repartidor() As Long
        Get
            Return _Orden_x_repartidor
        End Get
        Set(value As Long)
            _Orden_x_repartidor = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the whole Date, time part included. After Initialize it reads 1900-01-01 at
    ''' midnight.
    ''' </summary>
    Public Property Espera_x_repartidor() As Date
        Get
            Return _Espera_x_repartidor
        End Get
        Set(value As Date)
            _Espera_x_repartidor = value
        End Set
    End Property

    Public Property ParBackColor_I() As String
        Get
            Return _ParBackColor_I
        End Get
        Set(value As String)
            _ParBackColor_I = value
        End Set
    End Property

    Public Property ParBackColor_M() As String
        Get
            Return _ParBackColor_M
        End Get
        Set(value As String)
            _ParBackColor_M = value
        End Set
    End Property

    Public Property ParBackColor_T() As String
        Get
            Return _ParBackColor_T
        End Get
        Set(value As String)
            _ParBackColor_T = value
        End Set
    End Property

    Public Property ParBackColor_N() As String
        Get
            Return _ParBackColor_N
        End Get
        Set(value As String)
            _ParBackColor_N = value
        End Set
    End Property

    Public Property ParBackColor_E() As String
        Get
            Return _ParBackColor_E
        End Get
        Set(value As String)
            _ParBackColor_E = value
        End Set
    End Property

    Public Property ParForeColor_I() As String
        Get
            Return _ParForeColor_I
        End Get
        Set(value As String)
            _ParForeColor_I = value
        End Set
    End Property

    Public Property ParForeColor_M() As String
        Get
            Return _ParForeColor_M
        End Get
        Set(value As String)
            _ParForeColor_M = value
        End Set
    End Property

    Public Property ParForeColor_T() As String
        Get
            Return _ParForeColor_T
        End Get
        Set(value As String)
            _ParForeColor_T = value
        End Set
    End Property

    Public Property ParForeColor_N() As String
        Get
            Return _ParForeColor_N
        End Get
        Set(value As String)
            _ParForeColor_N = value
        End Set
    End Property

    Public Property ParForeColor_E() As String
        Get
            Return _ParForeColor_E
        End Get
        Set(value As String)
            _ParForeColor_E = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the raw Double. After Initialize it reads 0.0, the same as an instance never
    ''' initialized.
    ''' </summary>
    Public Property ParTiempoEspera() As Double
        Get
            Return _ParTiempoEspera
        End Get
        Set(value As Double)
            _ParTiempoEspera = value
        End Set
    End Property

    Public Property ParRefrescaMonitoreo() As Double
        Get
            Return _ParRefrescaMonitoreo
        End Get
        Set(value As Double)
            _ParRefrescaMonitoreo = value
        End Set
    End Property

    Public Property ParOrdenesHistoria() As Long
        Get
            Return _ParOrdenesHistoria
        End Get
        Set(value As Long)
            _ParOrdenesHistoria = value
        End Set
    End Property

    Public Property ParDiasMonitoreo() As Long
        Get
            Return _ParDiasMonitoreo
        End Get
        Set(value As Long)
            _ParDiasMonitoreo = value
        End Set
    End Property

    ''' <summary>
    ''' Writing a counter here only replaces the held value. Nothing is incremented or stored
    ''' elsewhere.
    ''' </summary>
    Public Property con_num_reclamo() As Long
        Get
            Return _con_num_reclamo
        End Get
        Set(value As Long)
            _con_num_reclamo = value
        End Set
    End Property

    Public Property con_num_orden() As Long
        Get
            Return _con_num_orden
        End Get
        Set(value As Long)
            _con_num_orden = value
        End Set
    End Property

    Public Property con_num_orden_temp() As Long
        Get
            Return _con_num_orden_temp
        End Get
        Set(value As Long)
            _con_num_orden_temp = value
        End Set
    End Property

    Public Property ParClienteDefault() As String
        Get
            Return _ParClienteDefault
        End Get
        Set(value As String)
            _ParClienteDefault = value
        End Set
    End Property

    Public Property ParArticuloFlete() As String
        Get
            Return _ParArticuloFlete
        End Get
        Set(value As String)
            _ParArticuloFlete = value
        End Set
    End Property

    Public Property Par_Forma_Pago() As String
        Get
            Return _Par_Forma_Pago
        End Get
        Set(value As String)
            _Par_Forma_Pago = value
        End Set
    End Property

    Public Property Servicio_Id() As Integer
        Get
            Return _Servicio_Id
        End Get
        Set(value As Integer)
            _Servicio_Id = value
        End Set
    End Property


    Public Property Flete_Monto() As Double
        Get
            Return _Flete_Monto
        End Get
        Set(value As Double)
            _Flete_Monto = value
        End Set
    End Property

    Public Property ParMontoRepartidor() As Boolean
        Get
            Return _ParMontoRepartidor
        End Get
        Set(value As Boolean)
            _ParMontoRepartidor = value
        End Set
    End Property

    Public Property ParClase_I() As String
        Get
            Return _ParClase_I
        End Get
        Set(value As String)
            _ParClase_I = value
        End Set
    End Property

    Public Property ParClase_M() As String
        Get
            Return _ParClase_M
        End Get
        Set(value As String)
            _ParClase_M = value
        End Set
    End Property

    Public Property ParClase_T() As String
        Get
            Return _ParClase_T
        End Get
        Set(value As String)
            _ParClase_T = value
        End Set
    End Property

    Public Property ParClase_N() As String
        Get
            Return _ParClase_N
        End Get
        Set(value As String)
            _ParClase_N = value
        End Set
    End Property

    Public Property ParClase_E() As String
        Get
            Return _ParClase_E
        End Get
        Set(value As String)
            _ParClase_E = value
        End Set
    End Property


    ''' <summary>
    ''' The key is returned exactly as stored, so an empty or Nothing value reaches callers
    ''' unchanged.
    ''' </summary>
    Public Property ParBing_Maps_Key() As String
        Get
            Return _ParBing_Maps_Key
        End Get
        Set(value As String)
            _ParBing_Maps_Key = value
        End Set
    End Property

    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property

    Public Property ParRepartidorActivaTracking() As Boolean
        Get
            Return _ParRepartidorActivaTracking
        End Get
        Set(value As Boolean)
            _ParRepartidorActivaTracking = value
        End Set
    End Property
    ''' <summary>
    ''' Reads 0 on an instance never initialized and 1 after Initialize.
    ''' </summary>
    Public Property ParPais_Servicio_Activo() As Integer
        Get
            Return _ParPais_Servicio_Activo
        End Get
        Set(value As Integer)
            _ParPais_Servicio_Activo = value
        End Set
    End Property

    Public Property ParUrl_Localizacion_Cliente() As String
        Get
            Return _ParUrl_Localizacion_Cliente
        End Get
        Set(value As String)
            _ParUrl_Localizacion_Cliente = value
        End Set
    End Property
    Public Property ParEmail_Alias() As String
        Get
            Return _ParEmail_Alias
        End Get
        Set(value As String)
            _ParEmail_Alias = value
        End Set
    End Property

    ''' <summary>
    ''' Like the Bing key, this value is returned as stored and has no reset value other than "".
    ''' </summary>
    Public Property ParGoogle_Maps_Key() As String
        Get
            Return _ParGoogle_Maps_Key
        End Get
        Set(value As String)
            _ParGoogle_Maps_Key = value
        End Set
    End Property


    ''' <summary>
    ''' Resets for reuse. Strings become "" rather than Nothing, and booleans become False.
    ''' </summary>
    Public Sub Initialize()
        ' Every one of the 41 declared fields is reset below. A new field needs a line here as
        ' well, or a reused instance will keep its previous value.
        _Emp_id = 0
        _CC_Id = 0
        _Monto_x_repartidor = 0.0
        _Orden_x_repartidor = 0
        ' The string becomes a Date at run time, which needs Option Strict to be off.
        _Espera_x_repartidor = ("1900/01/01")
        _ParBackColor_I = ""
        _ParBackColor_M = ""
        _ParBackColor_T = ""
        _ParBackColor_N = ""
        _ParBackColor_E = ""
        _ParForeColor_I = ""
        _ParForeColor_M = ""
        _ParForeColor_T = ""
        _ParForeColor_N = ""
        _ParForeColor_E = ""
        _ParTiempoEspera = 0.0
        _ParRefrescaMonitoreo = 0.0
        _ParOrdenesHistoria = 0
        _ParDiasMonitoreo = 0
        _con_num_reclamo = 0
        _con_num_orden = 0
        _con_num_orden_temp = 0
        _ParClienteDefault = ""
        _ParArticuloFlete = ""
        _Par_Forma_Pago = ""
        ' Reset here between the payment form and the service id, unlike its place in the
        ' declarations. Only the resulting value matters.
        _Par_Mov_Interbodega = 0
        _Servicio_Id = 0
        _Flete_Monto = 0.0
        ' False is also the value on a fresh instance, so the reset and never-initialized states
        ' cannot be told apart for the booleans.
        _ParMontoRepartidor = False
        _ParClase_I = ""
        _ParClase_M = ""
        _ParClase_T = ""
        _ParClase_N = ""
        _ParClase_E = ""
        _ParBing_Maps_Key = ""
        ' Uses the same string-to-Date conversion as the wait value, so both dates hold the same
        ' reset value afterwards.
        _Fec_Actualizacion = ("1900/01/01")
        _ParRepartidorActivaTracking = False
        ' This is the only non-zero default in the reset. The active service country is 1 after
        ' Initialize but 0 in an instance that was never initialized.
        _ParPais_Servicio_Activo = 1
        ' The URL, email alias and Google key go back to "" after the country line, which ends the
        ' reset.
        _ParUrl_Localizacion_Cliente = ""
        _ParEmail_Alias = ""
        _ParGoogle_Maps_Key = ""
    End Sub
End Class
End Namespace
