' Carries one card record: a string card id under a company id, the MonederoTarj_Suc_id, Caja_id
' and Usuario_id values, and the Acumulado, Cancelado and Saldo amounts. It also holds purchase
' data, Activa, Acumula and Principal flags, client and Monedero ids, an Origen text, and
' auto-implemented holder fields. Hand-written properties wrap private fields reset by Initialize;
' the auto-implemented ones are outside Initialize. Two properties are exposed under names that
' differ from their fields: Principal and MonederoTarj_ClienteId.
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlClient



Namespace WELVAVEX.AccesoTablas
Public Class TRegMonederoTarjeta

#Region "Variables Locales para las Propiedades"
    Private _Emp_id As Int32
    Private _MonederoTarj_id As String
    Private _Ingreso As Date
    Private _MonederoTarj_Suc_id As Int32
    Private _MonederoTarj_Caja_id As Int32
    Private _MonederoTarj_Usuario_id As Int32
    Private _Acumulado As Double
    Private _Cancelado As Double
    ''' <summary>
    ''' Saldo is stored, not computed. With Acumulado 100 and Cancelado 30, Saldo stays at whatever
    ''' was last assigned rather than becoming 70.
    ''' </summary>
    Private _Saldo As Double
    Private _UltCompra As Date
    Private _Mon_Compra As Double
    Private _Acumula As Boolean
    Private _MSG As String
    Private _Fec_Actualizacion As Date
    Private _Activacion As Date
    Private _Activa As Boolean


    ''' <summary>
    ''' This field backs the property named Principal.
    ''' </summary>
    Private _Tarjeta_Principal As Boolean

    ''' <summary>
    ''' This field backs MonederoTarj_ClienteId and is Int32, whereas TRegCFTarjeta keeps its client
    ''' id as Int64.
    ''' </summary>
    Private _Cliente_Id As Int32
    Private _Monedero_Id As Int32

    Private _Origen As String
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
    Property MonederoTarj_id() As String
        Get
            MonederoTarj_id = _MonederoTarj_id
        End Get
        Set(ByVal value As String)
            _MonederoTarj_id = value
        End Set
    End Property

    Property Ingreso() As Date
        Get
            Ingreso = _Ingreso
        End Get
        Set(ByVal value As Date)
            _Ingreso = value
        End Set
    End Property

    Property Activacion() As Date
        Get
            Activacion = _Activacion
        End Get
        Set(ByVal value As Date)
            _Activacion = value
        End Set
    End Property

    Property Activa() As Boolean
        Get
            Activa = _Activa
        End Get
        Set(ByVal value As Boolean)
            _Activa = value
        End Set
    End Property

    Property Principal() As Boolean
        Get
            Principal = _Tarjeta_Principal
        End Get
        Set(ByVal value As Boolean)
            _Tarjeta_Principal = value
        End Set
    End Property

    Property MonederoTarj_Suc_id() As Int32
        Get
            MonederoTarj_Suc_id = _MonederoTarj_Suc_id
        End Get
        Set(ByVal value As Int32)
            _MonederoTarj_Suc_id = value
        End Set
    End Property

    Property MonederoTarj_Caja_id() As Int32
        Get
            MonederoTarj_Caja_id = _MonederoTarj_Caja_id
        End Get
        Set(ByVal value As Int32)
            _MonederoTarj_Caja_id = value
        End Set
    End Property

    Property MonederoTarj_Usuario_id() As Int32
        Get
            MonederoTarj_Usuario_id = _MonederoTarj_Usuario_id
        End Get
        Set(ByVal value As Int32)
            _MonederoTarj_Usuario_id = value
        End Set
    End Property
    Property Acumulado() As Double
        Get
            Acumulado = _Acumulado
        End Get
        Set(ByVal value As Double)
            _Acumulado = value
        End Set
    End Property
    Property Cancelado() As Double
        Get
            Cancelado = _Cancelado
        End Get
        Set(ByVal value As Double)
            _Cancelado = value
        End Set
    End Property
    Property Saldo() As Double
        Get
            Saldo = _Saldo
        End Get
        Set(ByVal value As Double)
            _Saldo = value
        End Set
    End Property
    Property UltCompra() As Date
        Get
            UltCompra = _UltCompra
        End Get
        Set(ByVal value As Date)
            _UltCompra = value
        End Set
    End Property
    Property Mon_Compra() As Double
        Get
            Mon_Compra = _Mon_Compra
        End Get
        Set(ByVal value As Double)
            _Mon_Compra = value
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

    Property MSG() As String
        Get
            MSG = _MSG
        End Get
        Set(ByVal value As String)
            _MSG = value
        End Set
    End Property

    Property Fec_Actualizacion() As Date
        Get
            Fec_Actualizacion = _Fec_Actualizacion
        End Get
        Set(ByVal value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property

    Property MonederoTarj_ClienteId() As Int32
        Get
            MonederoTarj_ClienteId = _Cliente_Id
        End Get
        Set(ByVal value As Int32)
            _Cliente_Id = value
        End Set
    End Property

    Property Monedero_Id() As Int32
        Get
            Monedero_Id = _Monedero_Id
        End Get
        Set(ByVal value As Int32)
            _Monedero_Id = value
        End Set
    End Property

    Property Origen() As String
        Get
            Origen = _Origen
        End Get
        Set(ByVal value As String)
            _Origen = value
        End Set
    End Property

#End Region

#Region "Funciones Generales"
    Public Sub Initialize()
        Me._Emp_id = 0
        ' The integer 0 is implicitly converted, so MonederoTarj_id becomes the string "0" rather
        ' than empty.
        Me._MonederoTarj_id = 0
        Me._Ingreso = "1900/01/01"
        Me._MonederoTarj_Suc_id = 0
        Me._MonederoTarj_Caja_id = 0
        Me._MonederoTarj_Usuario_id = 0
        Me._Acumulado = 0
        Me._Cancelado = 0
        Me._Saldo = 0
        Me._UltCompra = "1900/01/01"
        Me._Mon_Compra = 0
        ' Acumula and Activa both start True, so an initialized card counts as active and
        ' accumulating until set otherwise.
        Me._Acumula = True
        Me._MSG = ""
        Me._Fec_Actualizacion = "1900/01/01"
        Me._Monedero_Id = 0
        ' The client id starts at -1 rather than 0, unlike every other id here, so a test for zero
        ' will not detect a card that has no client assigned.
        Me._Cliente_Id = -1
        Me._Activa = True
        ' Principal starts False, so a card is secondary unless explicitly marked.
        Me._Tarjeta_Principal = False
        Me._Activacion = "1900/01/01"
        Me._Origen = ""
    End Sub

#End Region

    ' Members part 011 (TMonederoTarjeta) reads and writes.
    Public Property Celular As String
    ''' <summary>
    ''' Like Celular, these auto-implemented properties are not reset by Initialize. New instances
    ''' hold language defaults: Nothing for strings, 0 for numbers and the minimum Date for
    ''' Fecha_Nacimiento.
    ''' </summary>
    Public Property Email As String
    Public Property Fecha_Nacimiento As Date
    Public Property FormatoId As Integer
    Public Property Genero As String
    Public Property Identificacion As String
    ''' <summary>
    ''' MonederoTarj_Caja_Act and MonederoTarj_Suc_Act are Integer, but MonederoTarj_Usuario_Act is
    ''' a String while the hand-written MonederoTarj_Usuario_id is Int32.
    ''' </summary>
    Public Property MonederoTarj_Caja_Act As Integer
    Public Property MonederoTarj_Suc_Act As Integer
    Public Property MonederoTarj_Usuario_Act As String
    Public Property Monedero_Nombre As String
    ''' <summary>
    ''' This limit is stored on its own; nothing here compares it with Acumulado.
    ''' </summary>
    Public Property Monto_Maximo_Acumulado As Double
    Public Property Nivel1_Id As Integer
    Public Property Nivel2_Id As Integer
    Public Property Nivel3_Id As Integer
    Public Property Nivel4_Id As Integer
    Public Property Numero_Formulario As String
    Public Property Primer_Apellido As String
    Public Property Primer_Nombre As String
    Public Property Segundo_Apellido As String
    Public Property Segundo_Nombre As String
    Public Property Telefono As String
End Class
End Namespace
