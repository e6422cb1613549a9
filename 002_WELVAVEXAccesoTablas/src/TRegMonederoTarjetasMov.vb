' Records one card movement: the card and company, a reference and a date, the amounts Inicial,
' Acumula, Cancela and Final, authorization and transaction numbers, an origin, a message, the
' client and a visit count, and an optional list of ClsProducto lines. Unlike the other record
' classes, its constructor calls Initialize, so every new instance already holds the defaults.
' ClsProducto is a plain line item made of public fields, with its own Inicializa reset.
Imports WELVAVEX.AccesoTablas

Namespace WELVAVEX.AccesoTablas
Public Class TRegMonederoTarjetasMov
    '============================================
    ' ======================================================================
    Private _Consecutivo As Long
    Private _Emp_Id As Integer
    Private _MonederoTarj_Id As String
    Private _Referencia As String
    Private _Fecha As DateTime
    ''' <summary>
    ''' Inicial, Acumula, Cancela and Final are stored independently, and the class never computes
    ''' Final from the others. For example, Inicial 100, Acumula 20 and Cancela 5 leave Final at
    ''' whatever value the caller assigns.
    ''' </summary>
    Private _Inicial As Double
    Private _Acumula As Double
    Private _Cancela As Double
    Private _Final As Double
    Private _Autorizacion As String
    ''' <summary>
    ''' Transaccion and Transaccion_Referencia are Int64, so they can hold values beyond the Integer
    ''' range used by the other ids.
    ''' </summary>
    Private _Transaccion As Int64
    Private _Transaccion_Referencia As Int64
    Private _Origen As String
    ''' <summary>
    ''' ListaProducto is Nothing after Initialize, so a new List must be assigned before any
    ''' ClsProducto lines can be added.
    ''' </summary>
    Private _ListaProducto As List(Of ClsProducto)
    Private _Mensaje As String
    Private _Cliente As String
    Private _Visita As Integer

    Public Property Consecutivo() As Long
        Get
            Return _Consecutivo
        End Get
        Set(Value As Long)
            _Consecutivo = Value
        End Set
    End Property
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(Value As Integer)
            _Emp_Id = Value
        End Set
    End Property
    Public Property MonederoTarj_Id() As String
        Get
            Return _MonederoTarj_Id
        End Get
        Set(Value As String)
            _MonederoTarj_Id = Value
        End Set
    End Property
    Public Property Referencia() As String
        Get
            Return _Referencia
        End Get
        Set(Value As String)
            _Referencia = Value
        End Set
    End Property
    Public Property Fecha() As DateTime
        Get
            Return _Fecha
        End Get
        Set(Value As DateTime)
            _Fecha = Value
        End Set
    End Property
    Public Property Inicial() As Double
        Get
            Return _Inicial
        End Get
        Set(Value As Double)
            _Inicial = Value
        End Set
    End Property
    Public Property Acumula() As Double
        Get
            Return _Acumula
        End Get
        Set(Value As Double)
            _Acumula = Value
        End Set
    End Property
    Public Property Cancela() As Double
        Get
            Return _Cancela
        End Get
        Set(Value As Double)
            _Cancela = Value
        End Set
    End Property
    Public Property Final() As Double
        Get
            Return _Final
        End Get
        Set(Value As Double)
            _Final = Value
        End Set
    End Property
    Public Property Autorizacion() As String
        Get
            Return _Autorizacion
        End Get
        Set(Value As String)
            _Autorizacion = Value
        End Set
    End Property
    Public Property Transaccion() As Int64
        Get
            Return _Transaccion
        End Get
        Set(Value As Int64)
            _Transaccion = Value
        End Set
    End Property
    Public Property Transaccion_Referencia() As Int64
        Get
            Return _Transaccion_Referencia
        End Get
        Set(Value As Int64)
            _Transaccion_Referencia = Value
        End Set
    End Property
    Public Property Origen() As String
        Get
            Return _Origen
        End Get
        Set(Value As String)
            _Origen = Value
        End Set
    End Property
    Public Property ListaProducto() As List(Of ClsProducto)
        Get
            Return _ListaProducto
        End Get
        Set(Value As List(Of ClsProducto))
            _ListaProducto = Value
        End Set
    End Property
    Public Property Mensaje() As String
        Get
            Return _Mensaje
        End Get
        Set(Value As String)
            _Mensaje = Value
        End Set
    End Property
    Public Property Cliente() As String
        Get
            Return _Cliente
        End Get
        Set(Value As String)
            _Cliente = Value
        End Set
    End Property
    Public Property Visita() As Integer
        Get
            Return _Visita
        End Get
        Set(Value As Integer)
            _Visita = Value
        End Set
    End Property
    ''' <summary>
    ''' Called from New and can be called again to reuse the instance. It also resets Consecutivo
    ''' and drops any product list by setting it to Nothing.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _MonederoTarj_Id = ""
        _Referencia = ""
        _Fecha = Now()
        _Inicial = 0
        _Acumula = 0
        _Cancela = 0
        _Final = 0
        _Consecutivo = 0
        _Autorizacion = ""
        _Transaccion = 0
        _Transaccion_Referencia = 0
        _ListaProducto = Nothing
        _Mensaje = ""
        _Cliente = ""
        _Visita = 0
        _Origen = ""
    End Sub
    ''' <summary>
    ''' MyBase.New runs first and then Initialize, so Fecha takes the construction time.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Initialize()
    End Sub
End Class

''' <summary>
''' ClsProducto has public fields and no constructor, so Articulo is Nothing and the numbers are
''' zero until Inicializa runs or a caller fills them.
''' </summary>
Public Class ClsProducto

    Public Articulo As String '=Laboratorio_Id-ArticuloId
    Public Cantidad As Double
    Public PrecioUnitario As Double
    Public IVA As Double
    ''' <summary>
    ''' PrecioTotal is its own field and is not derived from Cantidad, PrecioUnitario and IVA. For
    ''' example, Cantidad 2 and PrecioUnitario 50 leave PrecioTotal at 0 after Inicializa until a
    ''' caller sets it.
    ''' </summary>
    Public PrecioTotal As Double
    Public Bonifica As Double
    Public Sub Inicializa()
        Articulo = ""
        Cantidad = 0
        PrecioUnitario = 0
        IVA = 0
        PrecioTotal = 0
        Bonifica = 0
    End Sub
End Class
End Namespace
