' Holds one card of a Monedero loyalty plan. It covers the card's text Id, its company and plan, a
' Padre value, a name, a hash and a balance, plus the Visita and Premio counters and the Activa,
' Bloqueada and Registrada flags. It also holds the Ingreso, Activacion, Ultima_Compra,
' Ultima_Recarga and Expira_Saldo dates, and the Categoria and Descripcion values. Properties
' store values in private fields as given, and Initialize sets the defaults.
Imports WELVAVEX.AccesoTablas

Namespace WELVAVEX.AccesoTablas
Public Class TRegMonederoTarjetaPlanLealtad
    '============================================
    ' Monedero Tarjeta Table Structure 
    ' ======================================================================
    Private _Id As String
    Private _Emp_Id As Integer
    Private _Monedero_Id As Integer
    Private _Padre As String
    Private _Nombre As String
    Private _Hash As String
    ''' <summary>
    ''' Saldo is held as a String rather than a number, so any arithmetic on the balance needs a
    ''' conversion in the calling code.
    ''' </summary>
    Private _Saldo As String
    Private _Fec_Actualizacion As DateTime
    Private _Usuario_Id As Integer
    Private _Mensaje As String
    Private _Visita As Integer
    Private _Premio As Double
    ''' <summary>
    ''' Activa and Bloqueada are independent flags that both start False. The class itself allows a
    ''' card to be active and blocked at the same time.
    ''' </summary>
    Private _Activa As Boolean
    Private _Bloqueada As Boolean
    ''' <summary>
    ''' These five dates are plain DateTime values, not nullable, so there is no way here to mark
    ''' one as absent. Initialize fills all five with Now.
    ''' </summary>
    Private _Ingreso As DateTime
    Private _Activacion As DateTime
    Private _Ultima_Compra As DateTime
    Private _Ultima_Recarga As DateTime
    Private _Expira_Saldo As DateTime
    Private _Registrada As Boolean
    Private _Categoria As Integer '=Categoria de Cliente
    Private _Descripcion As String 'Descripcion Proporcionada por la Empresa

    Public Property Id() As String
        Get
            Return _Id
        End Get
        Set(Value As String)
            _Id = Value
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
    Public Property Monedero_Id() As Integer
        Get
            Return _Monedero_Id
        End Get
        Set(Value As Integer)
            _Monedero_Id = Value
        End Set
    End Property
    Public Property Padre() As String
        Get
            Return _Padre
        End Get
        Set(Value As String)
            _Padre = Value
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
    Public Property Hash() As String
        Get
            Return _Hash
        End Get
        Set(Value As String)
            _Hash = Value
        End Set
    End Property
    Public Property Saldo() As String
        Get
            Return _Saldo
        End Get
        Set(Value As String)
            _Saldo = Value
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
    Public Property Mensaje() As String
        Get
            Return _Mensaje
        End Get
        Set(Value As String)
            _Mensaje = Value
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
    Public Property Premio() As Double
        Get
            Return _Premio
        End Get
        Set(Value As Double)
            _Premio = Value
        End Set
    End Property
    Public Property Activa() As Boolean
        Get
            Return _Activa
        End Get
        Set(Value As Boolean)
            _Activa = Value
        End Set
    End Property
    Public Property Bloqueada() As Boolean
        Get
            Return _Bloqueada
        End Get
        Set(Value As Boolean)
            _Bloqueada = Value
        End Set
    End Property
    Public Property Ingreso() As DateTime
        Get
            Return _Ingreso
        End Get
        Set(Value As DateTime)
            _Ingreso = Value
        End Set
    End Property
    Public Property Activacion() As DateTime
        Get
            Return _Activacion
        End Get
        Set(Value As DateTime)
            _Activacion = Value
        End Set
    End Property
    Public Property Ultima_Compra() As DateTime
        Get
            Return _Ultima_Compra
        End Get
        Set(Value As DateTime)
            _Ultima_Compra = Value
        End Set
    End Property
    Public Property Ultima_Recarga() As DateTime
        Get
            Return _Ultima_Recarga
        End Get
        Set(Value As DateTime)
            _Ultima_Recarga = Value
        End Set
    End Property
    Public Property Expira_Saldo() As DateTime
        Get
            Return _Expira_Saldo
        End Get
        Set(Value As DateTime)
            _Expira_Saldo = Value
        End Set
    End Property
    Public Property Registrada() As Boolean
        Get
            Return _Registrada
        End Get
        Set(Value As Boolean)
            _Registrada = Value
        End Set
    End Property
    Public Property Categoria() As Integer
        Get
            Return _Categoria
        End Get
        Set(Value As Integer)
            _Categoria = Value
        End Set
    End Property
    Public Property Descripcion() As String
        Get
            Return _Descripcion
        End Get
        Set(Value As String)
            _Descripcion = Value
        End Set
    End Property
    '-----------------------------------------------------
    Public Sub Initialize()
        ' Runs only when called, since the class has no constructor. Every date, Expira_Saldo
        ' included, becomes the current time, so a reset card has an expiry equal to its reset
        ' moment until a real date is set.
        _Id = ""
        _Emp_Id = 0
        _Monedero_Id = 0
        _Padre = ""
        _Hash = ""
        ' Assigning the number 0 to the String Saldo stores the text "0".
        _Saldo = 0
        _Fec_Actualizacion = Now()
        _Usuario_Id = 0
        _Mensaje = ""
        _Nombre = ""
        _Visita = 0
        _Premio = 0
        _Activa = False
        _Bloqueada = False
        _Ingreso = Now
        _Activacion = Now
        _Ultima_Compra = Now
        _Ultima_Recarga = Now
        _Expira_Saldo = Now
        _Registrada = False
        _Categoria = 0
        _Descripcion = ""
    End Sub
End Class
End Namespace
