' Holds the full settings of one Monedero loyalty plan. These cover identity and type, name and
' state, a validity window and day count, amount limits, per-point cost and value, BIN settings,
' Boolean feature switches, filter and benefit codes, and the plan's list entries. Tipo uses the
' TTipoPlanMonedero enumeration, and Tipo_Lista_Monedero carries TRegListaPlan rows, so one plan
' object keeps all its list entries together. Each property stores its value in a private field
' without validation, and Initialize sets the defaults, including a new empty list.
Imports WELVAVEX.AccesoTablas

Namespace WELVAVEX.AccesoTablas
Public Class TRegMonederoPlanLealtad
    '============================================
    ' MonederoPlanLealtad Table Structure 
    ' ======================================================================
    Private _Emp_Id As Integer
    Private _Monedero_Id As Integer
    ''' <summary>
    ''' Tipo holds an enumeration value. Initialize sets it to TTipoPlanMonedero.Ninguno; before
    ''' that it holds the enumeration's zero value.
    ''' </summary>
    Private _Tipo As TTipoPlanMonedero
    Private _Nombre As String
    Private _Estado As String
    ''' <summary>
    ''' Dias_Vigencia is a day count, while Fecha_Inicio, Fecha_Final and Fecha_Limite_Uso are
    ''' absolute dates. The class does not check that Fecha_Final falls after Fecha_Inicio or that
    ''' the day count agrees with the dates.
    ''' </summary>
    Private _Dias_Vigencia As Integer
    Private _Fecha_Inicio As DateTime
    Private _Fecha_Final As DateTime
    Private _Fecha_Limite_Uso As DateTime
    ''' <summary>
    ''' Monto_Minimo and Monto_Maximo are independent Doubles. Nothing here enforces Monto_Minimo
    ''' &lt;= Monto_Maximo, so any range check belongs to the code that fills them.
    ''' </summary>
    Private _Monto_Minimo As Double
    Private _Monto_Maximo As Double
    ''' <summary>
    ''' Costo_X_Punto and Valor_X_Punto are kept separately. A plan with Costo_X_Punto 10 and
    ''' Valor_X_Punto 0.5 simply stores both numbers, and no points arithmetic happens in this
    ''' class.
    ''' </summary>
    Private _Costo_X_Punto As Double
    Private _Valor_X_Punto As Double
    ''' <summary>
    ''' Configuracion_Bin, Bin and Bin_DigitoVerificador are stored independently. Bin is a String,
    ''' so a leading zero in its value is kept.
    ''' </summary>
    Private _Configuracion_Bin As Boolean
    Private _Bin As String
    Private _Bin_DigitoVerificador As Boolean
    ''' <summary>
    ''' All the Boolean switches, Activo included, are False after Initialize, so a newly
    ''' initialized plan has every switch off until a caller turns one on.
    ''' </summary>
    Private _Activo As Boolean
    Private _Acumula_Siguiente_Compra As Boolean
    Private _Activacion_Site As Boolean
    Private _Permite_Recarga As Boolean
    Private _Permite_Acumular As Boolean
    Private _Fec_Actualizacion As DateTime
    Private _Usuario_Id As Integer
    Private _Tipo_Filtro As String
    Private _Filtro_Codigo As String
    Private _Monto As Double
    Private _No_Cobrada As Integer
    Private _Tipo_Beneficio As String
    Private _Tipo_Lista As String
    ''' <summary>
    ''' The setter stores the caller's List reference itself, so later changes made through either
    ''' reference are seen by both.
    ''' </summary>
    Private _Tipo_Lista_Monedero As List(Of TRegListaPlan)

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(Value As Integer)
            _Emp_Id = Value
        End Set
    End Property
    Public Property Monedero_Id() As Integer
        Get
            Return _Monedero_Id
        End Get
        Set(Value As Integer)
            _Monedero_Id = Value
        End Set
    End Property
    Public Property Tipo() As TTipoPlanMonedero
        Get
            Return _Tipo
        End Get
        Set(Value As TTipoPlanMonedero)
            _Tipo = Value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(Value As String)
            _Nombre = Value
        End Set
    End Property
    Public Property Estado() As String
        Get
            Return _Estado
        End Get
        Set(Value As String)
            _Estado = Value
        End Set
    End Property
    Public Property Dias_Vigencia() As Integer
        Get
            Return _Dias_Vigencia
        End Get
        Set(Value As Integer)
            _Dias_Vigencia = Value
        End Set
    End Property
    Public Property Fecha_Inicio() As DateTime
        Get
            Return _Fecha_Inicio
        End Get
        Set(Value As DateTime)
            _Fecha_Inicio = Value
        End Set
    End Property
    Public Property Fecha_Final() As DateTime
        Get
            Return _Fecha_Final
        End Get
        Set(Value As DateTime)
            _Fecha_Final = Value
        End Set
    End Property
    Public Property Fecha_Limite_Uso() As DateTime
        Get
            Return _Fecha_Limite_Uso
        End Get
        Set(Value As DateTime)
            _Fecha_Limite_Uso = Value
        End Set
    End Property
    Public Property Monto_Minimo() As Double
        Get
            Return _Monto_Minimo
        End Get
        Set(Value As Double)
            _Monto_Minimo = Value
        End Set
    End Property
    Public Property Monto_Maximo() As Double
        Get
            Return _Monto_Maximo
        End Get
        Set(Value As Double)
            _Monto_Maximo = Value
        End Set
    End Property
    Public Property Costo_X_Punto() As Double
        Get
            Return _Costo_X_Punto
        End Get
        Set(Value As Double)
            _Costo_X_Punto = Value
        End Set
    End Property
    Public Property Valor_X_Punto() As Double
        Get
            Return _Valor_X_Punto
        End Get
        Set(Value As Double)
            _Valor_X_Punto = Value
        End Set
    End Property
    Public Property Configuracion_Bin() As Boolean
        Get
            Return _Configuracion_Bin
        End Get
        Set(Value As Boolean)
            _Configuracion_Bin = Value
        End Set
    End Property
    Public Property Bin() As String
        Get
            Return _Bin
        End Get
        Set(Value As String)
            _Bin = Value
        End Set
    End Property
    Public Property Bin_DigitoVerificador() As Boolean
        Get
            Return _Bin_DigitoVerificador
        End Get
        Set(Value As Boolean)
            _Bin_DigitoVerificador = Value
        End Set
    End Property
    Public Property Activo() As Boolean
        Get
            Return _Activo
        End Get
        Set(Value As Boolean)
            _Activo = Value
        End Set
    End Property
    Public Property Acumula_Siguiente_Compra() As Boolean
        Get
            Return _Acumula_Siguiente_Compra
        End Get
        Set(Value As Boolean)
            _Acumula_Siguiente_Compra = Value
        End Set
    End Property
    Public Property Activacion_Site() As Boolean
        Get
            Return _Activacion_Site
        End Get
        Set(Value As Boolean)
            _Activacion_Site = Value
        End Set
    End Property
    Public Property Permite_Recarga() As Boolean
        Get
            Return _Permite_Recarga
        End Get
        Set(Value As Boolean)
            _Permite_Recarga = Value
        End Set
    End Property
    Public Property Permite_Acumular() As Boolean
        Get
            Return _Permite_Acumular
        End Get
        Set(Value As Boolean)
            _Permite_Acumular = Value
        End Set
    End Property
    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property
    Public Property Usuario_Id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(Value As Integer)
            _Usuario_Id = Value
        End Set
    End Property
    Public Property Tipo_Filtro() As String
        Get
            Return _Tipo_Filtro
        End Get
        Set(Value As String)
            _Tipo_Filtro = Value
        End Set
    End Property
    Public Property Filtro_Codigo() As String
        Get
            Return _Filtro_Codigo
        End Get
        Set(Value As String)
            _Filtro_Codigo = Value
        End Set
    End Property
    Public Property Monto() As Double
        Get
            Return _Monto
        End Get
        Set(Value As Double)
            _Monto = Value
        End Set
    End Property
    Public Property No_Cobrada() As Integer
        Get
            Return _No_Cobrada
        End Get
        Set(Value As Integer)
            _No_Cobrada = Value
        End Set
    End Property
    Public Property Tipo_Beneficio() As String
        Get
            Return _Tipo_Beneficio
        End Get
        Set(Value As String)
            _Tipo_Beneficio = Value
        End Set
    End Property
    '================================
    Public Property Tipo_Lista() As String
        Get
            Return _Tipo_Lista
        End Get
        Set(Value As String)
            _Tipo_Lista = Value
        End Set
    End Property
    ''' <summary>
    ''' Before Initialize the getter returns Nothing, so calling Add on the result throws a
    ''' NullReferenceException. After Initialize it returns an empty list.
    ''' </summary>
    Public Property Tipo_Lista_Monedero() As List(Of TRegListaPlan)
        Get
            Return _Tipo_Lista_Monedero
        End Get
        Set(Value As List(Of TRegListaPlan))
            _Tipo_Lista_Monedero = Value
        End Set
    End Property
    '======================================
    Public Sub Initialize()
        ' No constructor in the class runs this, so the defaults below and the empty list only
        ' exist once Initialize has been called after New.
        _Emp_Id = 0
        _Monedero_Id = 0
        _Tipo = TTipoPlanMonedero.Ninguno
        _Nombre = ""
        _Estado = ""
        _Dias_Vigencia = 0
        ' The three plan dates all start at roughly the same moment from Now, so the validity
        ' window has no real length until a caller sets actual dates.
        _Fecha_Inicio = Now
        _Fecha_Final = Now
        _Fecha_Limite_Uso = Now
        _Monto_Minimo = 0
        _Monto_Maximo = 0
        _Costo_X_Punto = 0
        _Valor_X_Punto = 0
        _Configuracion_Bin = False
        _Bin = ""
        _Bin_DigitoVerificador = False
        _Activo = False
        _Acumula_Siguiente_Compra = False
        _Activacion_Site = False
        _Permite_Recarga = False
        _Permite_Acumular = False
        _Fec_Actualizacion = Now
        _Usuario_Id = 0
        _Tipo_Filtro = ""
        _Filtro_Codigo = ""
        _Monto = 0
        _No_Cobrada = 0
        _Tipo_Beneficio = ""
        '=== DATOS ADICIONALES ===
        _Tipo_Lista = ""
        ' A new empty list is created on each call. It replaces any list assigned earlier, and the
        ' old TRegListaPlan entries are not carried over.
        _Tipo_Lista_Monedero = New List(Of TRegListaPlan)

    End Sub
End Class
End Namespace
