' Carries one plan record: Emp_id and Monedero_id, a name, Desde, Hasta and Limite_Uso dates,
' Boolean switches, minimum amounts and a formula id. A second group of auto-implemented
' properties covers weekday flags, hours, age, client and limit settings. The hand-written
' properties wrap private fields that Initialize resets. The auto-implemented ones at the end are
' outside Initialize, so they keep whatever they last held. No method here reads or combines any
' of these values.
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlClient



Namespace WELVAVEX.AccesoTablas
Public Class TRegMonederoPlan

#Region "Variables Locales para las Propiedades"
    Private _Emp_id As Int32
    Private _Monedero_id As Int32
    Private _Nombre As String
    ''' <summary>
    ''' Desde, Hasta and Limite_Uso are independent Date fields; no ordering between them is
    ''' enforced here.
    ''' </summary>
    Private _Desde As Date
    Private _Hasta As Date
    Private _Limite_Uso As Date
    Private _Estado As Boolean
    Private _Acumula As Boolean
    Private _SoloSiteActiva As Boolean
    Private _AsignaPuntosSite As Boolean
    Private _Monto_Minimo As Double
    Private _Acumula_Punto_Venta_Monedero As Boolean
    Private _Monto_Minimo_Canje As Double
    Private _Monedero_Formula_Acum As Int32
#End Region

#Region "Propiedades"
    Property Emp_id() As Int32
        Get
            Emp_id = _Emp_id
        End Get
        Set(ByVal value As Int32)
            _Emp_id = value
        End Set
    End Property
    Property Monedero_id() As Int32
        Get
            Monedero_id = _Monedero_id
        End Get
        Set(ByVal value As Int32)
            _Monedero_id = value
        End Set
    End Property
    Property Nombre() As String
        Get
            Nombre = _Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
        End Set
    End Property
    Property Desde() As Date
        Get
            Desde = _Desde
        End Get
        Set(ByVal value As Date)
            _Desde = value
        End Set
    End Property
    Property Hasta() As Date
        Get
            Hasta = _Hasta
        End Get
        Set(ByVal value As Date)
            _Hasta = value
        End Set
    End Property
    Property Limite_Uso() As Date
        Get
            Limite_Uso = _Limite_Uso
        End Get
        Set(ByVal value As Date)
            _Limite_Uso = value
        End Set
    End Property
    Property Estado() As Boolean
        Get
            Estado = _Estado
        End Get
        Set(ByVal value As Boolean)
            _Estado = value
        End Set
    End Property
    Property Acumula() As Boolean
        Get
            Acumula = _Acumula
        End Get
        Set(ByVal value As Boolean)
            _Acumula = value
        End Set
    End Property
    Property SoloSiteActiva() As Boolean
        Get
            SoloSiteActiva = _SoloSiteActiva
        End Get
        Set(ByVal value As Boolean)
            _SoloSiteActiva = value
        End Set
    End Property
    Property AsignaPuntosSite() As Boolean
        Get
            AsignaPuntosSite = _AsignaPuntosSite
        End Get
        Set(ByVal value As Boolean)
            _AsignaPuntosSite = value
        End Set
    End Property
    Property Monto_Minimo() As Double
        Get
            Monto_Minimo = _Monto_Minimo
        End Get
        Set(ByVal value As Double)
            _Monto_Minimo = value
        End Set
    End Property
    Property Acumula_Punto_Venta_Monedero() As Boolean
        Get
            Acumula_Punto_Venta_Monedero = _Acumula_Punto_Venta_Monedero
        End Get
        Set(ByVal value As Boolean)
            _Acumula_Punto_Venta_Monedero = value
        End Set
    End Property
    Property Monto_Minimo_Canje() As Double
        Get
            Monto_Minimo_Canje = _Monto_Minimo_Canje
        End Get
        Set(ByVal value As Double)
            _Monto_Minimo_Canje = value
        End Set
    End Property
    Property Monedero_Formula_Acum() As Int32
        Get
            Monedero_Formula_Acum = _Monedero_Formula_Acum
        End Get
        Set(ByVal value As Int32)
            _Monedero_Formula_Acum = value
        End Set
    End Property

#End Region

#Region "Funciones Generales"
    Public Sub Initialize()
        Me._Emp_id = 0
        Me._Monedero_id = 0
        Me._Nombre = ""
        Me._Desde = "1900/01/01"
        Me._Hasta = "1900/01/01"
        Me._Limite_Uso = "1900/01/01"
        Me._Estado = False
        ' Acumula defaults to True, unlike the other switches, so a freshly initialized plan
        ' reports Acumula True while Estado is False.
        Me._Acumula = True
        Me._SoloSiteActiva = False
        Me._AsignaPuntosSite = False
        Me._Monto_Minimo = 0
        Me._Acumula_Punto_Venta_Monedero = False
        ' Monto_Minimo_Canje and Monedero_Formula_Acum default to 1 rather than 0, so code
        ' treating zero as "unset" will not see an initialized plan as unset.
        Me._Monto_Minimo_Canje = 1
        Me._Monedero_Formula_Acum = 1
    End Sub



#End Region

    ' Members part 011 (TMonederoPlan) reads and writes.
    Public Property Acumula_FP_Monedero As Boolean
    ''' <summary>
    ''' Initialize does not touch these auto-implemented properties. On a new instance they hold
    ''' language defaults (False, 0 or the minimum Date), and on a reused instance they keep their
    ''' previous values.
    ''' </summary>
    Public Property Aplica_Cliente As Boolean
    Public Property Aplica_Validacion_Edad As Boolean
    ''' <summary>
    ''' Dia1 to Dia7 are seven separate flags; nothing here ties them to particular weekdays.
    ''' </summary>
    Public Property Dia1 As Boolean
    Public Property Dia2 As Boolean
    Public Property Dia3 As Boolean
    Public Property Dia4 As Boolean
    Public Property Dia5 As Boolean
    Public Property Dia6 As Boolean
    Public Property Dia7 As Boolean
    Public Property Dias_Inactividad As Integer
    Public Property Edad_Minima_Permitida As Integer
    ''' <summary>
    ''' Hora_Inicio and Hora_Final are full Date values; nothing here strips or ignores the date
    ''' part.
    ''' </summary>
    Public Property Hora_Final As Date
    Public Property Hora_Inicio As Date
    Public Property Marca_Comercial_Id As Integer
    ''' <summary>
    ''' TRegMonederoTarjeta has its own Monto_Maximo_Acumulado; nothing here links the two.
    ''' </summary>
    Public Property Monto_Maximo_Acumulado As Double
    Public Property Valida_Numero_Tarjeta As Boolean
End Class
End Namespace
