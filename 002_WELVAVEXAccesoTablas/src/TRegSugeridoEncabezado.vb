' Holds one sugerido header record as a set of typed get/set properties: identifiers, flags and
' codes that shape the suggestion, a total and line count, a state string, and the user and date
' of creation, application and cancellation. Each property only reads or writes its own private
' field, with no validation or checks between fields. Construction does not set any values, so
' callers call Initialize to put every field into the defaults listed there before filling it in.
' Without that call, strings are Nothing and dates are DateTime.MinValue.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSugeridoEncabezado
    Private _Emp_ID As Integer
    Private _Sugerido_ID As Integer
    Private _Sugerido_Tipo As Integer
    Private _Centro_Compras As Integer
    Private _Consignacion As Boolean
    Private _Redondeo_Dum14 As Boolean
    ''' <summary>
    ''' _Total is a Double and _Lineas an Integer. Nothing here computes either one from other
    ''' fields, so they keep whatever the caller last set.
    ''' </summary>
    Private _Total As Double
    Private _Lineas As Integer
    ''' <summary>
    ''' _Estado and _Parametros are free-form strings with no enforced set of allowed values.
    ''' Initialize sets both to the empty string, not Nothing.
    ''' </summary>
    Private _Estado As String
    Private _Parametros As String
    Private _Usuario_Crea As Integer
    ''' <summary>
    ''' The create, apply and cancel date/user pairs are independent fields. Setting a date does not
    ''' set its user, and setting a user does not set its date.
    ''' </summary>
    Private _Fecha_Crea As DateTime
    Private _Fecha_Aplica As DateTime
    Private _Usuario_Aplica As Integer
    Private _Fecha_Anula As DateTime
    Private _Usuario_Anula As Integer
    ''' <summary>
    ''' Backing field for Incluye_Pedidos_Esp. _Inc_Demandas likewise backs Incluye_Demandas, so a
    ''' search by property name will not find these fields.
    ''' </summary>
    Private _Inc_Pedidos_Esp As Boolean
    Private _Promedio_Venta As Integer
    Private _Tipo As Integer
    Private _Tipo_PVD As Integer
    Private _Valor_PVD As Integer
    Private _Inc_Demandas As Boolean
    ''' <summary>
    ''' _Articulos is held as a single string, and any structure inside it is left to the caller.
    ''' </summary>
    Private _Articulos As String
    Private _Bonificacion_Cubre_Cantidad_Sugerida As Boolean
    Private _CEDI_Id_Recibe As Integer
    Private _TipoProveedor As Integer
    Private _CEDI_Id As Integer


    Public Property Emp_ID As Integer
        Get
            Return _Emp_ID
        End Get
        Set(ByVal Value As Integer)
            _Emp_ID = Value
        End Set
    End Property
    Public Property Sugerido_ID As Integer
        Get
            Return _Sugerido_ID
        End Get
        Set(ByVal Value As Integer)
            _Sugerido_ID = Value
        End Set
    End Property
    Public Property Sugerido_Tipo As Integer
        Get
            Return _Sugerido_Tipo
        End Get
        Set(ByVal Value As Integer)
            _Sugerido_Tipo = Value
        End Set
    End Property
    Public Property Centro_Compras As Integer
        Get
            Return _Centro_Compras
        End Get
        Set(ByVal Value As Integer)
            _Centro_Compras = Value
        End Set
    End Property
    Public Property Consignacion As Boolean
        Get
            Return _Consignacion
        End Get
        Set(ByVal Value As Boolean)
            _Consignacion = Value
        End Set
    End Property
    Public Property Redondeo_Dum14 As Boolean
        Get
            Return _Redondeo_Dum14
        End Get
        Set(ByVal Value As Boolean)
            _Redondeo_Dum14 = Value
        End Set
    End Property
    Public Property Total As Double
        Get
            Return _Total
        End Get
        Set(ByVal Value As Double)
            _Total = Value
        End Set
    End Property
    Public Property Lineas As Integer
        Get
            Return _Lineas
        End Get
        Set(ByVal Value As Integer)
            _Lineas = Value
        End Set
    End Property
    Public Property Estado As String
        Get
            Return _Estado
        End Get
        Set(ByVal Value As String)
            _Estado = Value
        End Set
    End Property
    Public Property Parametros As String
        Get
            Return _Parametros
        End Get
        Set(ByVal Value As String)
            _Parametros = Value
        End Set
    End Property
    Public Property Usuario_Crea As Integer
        Get
            Return _Usuario_Crea
        End Get
        Set(ByVal Value As Integer)
            _Usuario_Crea = Value
        End Set
    End Property
    Public Property Fecha_Crea As DateTime
        Get
            Return _Fecha_Crea
        End Get
        Set(ByVal Value As DateTime)
            _Fecha_Crea = Value
        End Set
    End Property
    Public Property Fecha_Aplica As DateTime
        Get
            Return _Fecha_Aplica
        End Get
        Set(ByVal Value As DateTime)
            _Fecha_Aplica = Value
        End Set
    End Property

    Public Property Usuario_Aplica As Integer
        Get
            Return _Usuario_Aplica
        End Get
        Set(ByVal Value As Integer)
            _Usuario_Aplica = Value
        End Set
    End Property
    Public Property Fecha_Anula As DateTime
        Get
            Return _Fecha_Anula
        End Get
        Set(ByVal Value As DateTime)
            _Fecha_Anula = Value
        End Set
    End Property

    Public Property Usuario_Anula As Integer
        Get
            Return _Usuario_Anula
        End Get
        Set(ByVal Value As Integer)
            _Usuario_Anula = Value
        End Set
    End Property


    Public Property Incluye_Pedidos_Esp As Boolean
        Get
            Return _Inc_Pedidos_Esp
        End Get
        Set(ByVal Value As Boolean)
            _Inc_Pedidos_Esp = Value
        End Set
    End Property


    Public Property Incluye_Demandas As Boolean
        Get
            Return _Inc_Demandas
        End Get
        Set(ByVal Value As Boolean)
            _Inc_Demandas = Value
        End Set
    End Property
    Public Property Promedio_Venta As Integer
        Get
            Return _Promedio_Venta
        End Get
        Set(ByVal Value As Integer)
            _Promedio_Venta = Value
        End Set
    End Property
    Public Property Tipo As Integer
        Get
            Return _Tipo
        End Get
        Set(ByVal Value As Integer)
            _Tipo = Value
        End Set
    End Property
    Public Property Tipo_PVD As Integer
        Get
            Return _Tipo_PVD
        End Get
        Set(ByVal Value As Integer)
            _Tipo_PVD = Value
        End Set
    End Property
    Public Property Valor_PVD As Integer
        Get
            Return _Valor_PVD
        End Get
        Set(ByVal Value As Integer)
            _Valor_PVD = Value
        End Set
    End Property
    Public Property Articulos As String
        Get
            Return _Articulos
        End Get
        Set(ByVal Value As String)
            _Articulos = Value
        End Set
    End Property
    Public Property TipoProveedor As Integer
        Get
            Return _TipoProveedor
        End Get
        Set(ByVal Value As Integer)
            _TipoProveedor = Value
        End Set
    End Property
    Public Property Bonificacion_Cubre_Cantidad_Sugerida As Boolean
        Get
            Return _Bonificacion_Cubre_Cantidad_Sugerida
        End Get
        Set(ByVal Value As Boolean)
            _Bonificacion_Cubre_Cantidad_Sugerida = Value
        End Set
    End Property
    Public Property CEDI_Id_Recibe As Integer
        Get
            Return _CEDI_Id_Recibe
        End Get
        Set(ByVal Value As Integer)
            _CEDI_Id_Recibe = Value
        End Set
    End Property

    Public Property CEDI_Id As Integer
        Get
            Return _CEDI_Id
        End Get
        Set(ByVal Value As Integer)
            _CEDI_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets every field declared in this class so one instance can be reused for a new record.
    ''' Most fields go to zero, False or the empty string. The exceptions are _Sugerido_Tipo and
    ''' _Tipo_PVD, which become 1, and _Valor_PVD, which becomes 30. Code that tests these three for
    ''' zero therefore sees different results before and after this call.
    ''' </summary>
    Public Sub Initialize()
        _Emp_ID = 0
        _Sugerido_ID = 0
        _Sugerido_Tipo = 1
        _Centro_Compras = 0
        _Consignacion = False
        _Redondeo_Dum14 = False
        _Total = 0.0
        _Lineas = 0
        _Estado = ""
        _Parametros = ""
        _Usuario_Crea = 0
        ' Assigning the text "1900/01/01" to a DateTime field converts it implicitly, following
        ' the same rules as CDate. The result is 1 January 1900 at 00:00, not DateTime.MinValue.
        _Fecha_Crea = "1900/01/01"
        _Fecha_Aplica = "1900/01/01"
        _Usuario_Aplica = 0
        _Fecha_Anula = "1900/01/01"
        _Usuario_Anula = 0
        _Inc_Pedidos_Esp = False
        _Promedio_Venta = 0
        _Tipo = 0
        _Tipo_PVD = 1
        _Valor_PVD = 30
        _Inc_Demandas = False
        _TipoProveedor = 0
        _Articulos = ""
        _Bonificacion_Cubre_Cantidad_Sugerida = False
        _CEDI_Id_Recibe = 0
        _CEDI_Id = 0
    End Sub
End Class
End Namespace
