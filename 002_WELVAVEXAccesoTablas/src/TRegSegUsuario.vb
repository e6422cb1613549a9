' Holds one user's account data as plain properties: identity and role, login and password state,
' lockout, display flags, audit users and dates, and DobleFactor device details. The class has no
' logic beyond property access and Initialize, which resets most fields to blank defaults. Each
' property reads and writes its own private field, except the last three, which are
' auto-properties. Because the constructor sets nothing, Initialize decides whether strings read
' as "" or as Nothing.
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
Public Class TRegSegUsuario
    ''' <summary>
    ''' Int32 and Integer are the same type, so these ids match the Integer ids used by the other
    ''' record classes.
    ''' </summary>
    Private _Emp_Id As Int32
    Private _Usuario_Id As Int32
    Private _Rol_Id As Int32
    Private _Rol_Nombre As String
    Private _Nombre As String
    Private _Login As String
    Private _Password As String
    ''' <summary>
    ''' Initialize sets this to 1 Jan 1900 and Expira to True. Nothing in this class compares the
    ''' two fields or derives one from the other.
    ''' </summary>
    Private _Fecha_Exp_Pw As Date
    Private _Corporativo As Boolean
    Private _Email As String
    Private _Llave As String
    ''' <summary>
    ''' Horario and TipoValidacion are plain Int32 values reset to 0. This class puts no range on
    ''' them.
    ''' </summary>
    Private _Horario As Int32
    Private _Expira As Boolean
    Private _Forzar_Politica_Pw As Boolean
    Private _Cambiar_Pw_Siguiente_Ingreso As Boolean
    Private _Puede_Cambiar_Pw As Boolean
    Private _Cuenta_Deshabilitada As Boolean
    ''' <summary>
    ''' The flag and Cuenta_Bloqueada_Hasta are independent fields, and setting one never changes
    ''' the other.
    ''' </summary>
    Private _Cuenta_Bloqueada As Boolean
    Private _Cuenta_Bloqueada_Hasta As Date
    ''' <summary>
    ''' Free text reset to "" by Initialize. Nothing in this class writes it otherwise.
    ''' </summary>
    Private _Mensaje As String
    ''' <summary>
    ''' Exposed as Muestra_Costos and Muestra_Precio, with an underscore the fields lack. Initialize
    ''' starts costs as True and price as False.
    ''' </summary>
    Private _MuestraCostos As Boolean
    Private _MuestraPrecio As Boolean
    Private _Vendedor_Id As Int32
    Private _TipoValidacion As Int32
    ''' <summary>
    ''' Only a flag: no code in this class encrypts or decrypts Password, whatever this holds.
    ''' </summary>
    Private _Password_AES As Boolean
    ''' <summary>
    ''' These three ids reset to 0 together with the three Usuario_Fec_* dates, which reset to 1 Jan
    ''' 1900.
    ''' </summary>
    Private _Usuario_Id_Actualiza As Int32
    Private _Usuario_Id_Crea As Int32
    Private _Usuario_Id_Inhabilita As Int32
    Private _Usuario_Fec_Creacion As Date
    Private _Usuario_Fec_Deshabilitado As Date
    Private _Usuario_Fec_Actualizacion As Date
    ''' <summary>
    ''' Initialize sets this to "" rather than Nothing, so its length can be read right after the
    ''' call.
    ''' </summary>
    Private _ConexionBDServer As String
    Private _CC_Id As Integer
    Private _Repartidor_Id As Integer

    ''' <summary>
    ''' Initialize clears these flags and device strings but stamps DF_Fecha_Autentica with the
    ''' current time.
    ''' </summary>
    Private _DobleFactor As Boolean
    Private _DF_Fecha_Autentica As Date
    Private _DF_Dispositivo As String
    Private _DF_Dispositivo_Nombre As String
    Private _DF_Dispositivo_OS As String
    Private _Tiene_PinDF As Boolean
    Public Property Emp_Id() As Int32
        Get
            Return _Emp_Id
        End Get
        Set(value As Int32)
            _Emp_Id = value
        End Set
    End Property
    Public Property Vendedor_Id() As Int32
        Get
            Return _Vendedor_Id
        End Get
        Set(value As Int32)
            _Vendedor_Id = value
        End Set
    End Property
    Public Property Usuario_Id() As Int32
        Get
            Return _Usuario_Id
        End Get
        Set(value As Int32)
            _Usuario_Id = value
        End Set
    End Property


    Public Property Usuario_Id_Actualiza() As Int32
        Get
            Return _Usuario_Id_Actualiza
        End Get
        Set(value As Int32)
            _Usuario_Id_Actualiza = value
        End Set
    End Property

    Public Property Usuario_Id_Inhabilita() As Int32
        Get
            Return _Usuario_Id_Inhabilita
        End Get
        Set(value As Int32)
            _Usuario_Id_Inhabilita = value
        End Set
    End Property

    Public Property Usuario_Id_Crea() As Int32
        Get
            Return _Usuario_Id_Crea
        End Get
        Set(value As Int32)
            _Usuario_Id_Crea = value
        End Set
    End Property
    Public Property Rol_Id() As Int32
        Get
            Return _Rol_Id
        End Get
        Set(value As Int32)
            _Rol_Id = value
        End Set
    End Property
    Public Property Rol_Nombre() As String
        Get
            Return _Rol_Nombre
        End Get
        Set(value As String)
            _Rol_Nombre = value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            _Nombre = value
        End Set
    End Property
    Public Property Login() As String
        Get
            Return _Login
        End Get
        Set(value As String)
            _Login = value
        End Set
    End Property
    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(value As String)
            _Password = value
        End Set
    End Property

    Public Property Fecha_Exp_Pw() As Date
        Get
            Return _Fecha_Exp_Pw
        End Get
        Set(value As Date)
            _Fecha_Exp_Pw = value
        End Set
    End Property
    Public Property Usuario_Fec_Creacion() As Date
        Get
            Return _Usuario_Fec_Creacion
        End Get
        Set(value As Date)
            _Usuario_Fec_Creacion = value
        End Set
    End Property

    Public Property Usuario_Fec_Deshabilitado() As Date
        Get
            Return _Usuario_Fec_Deshabilitado
        End Get
        Set(value As Date)
            _Usuario_Fec_Deshabilitado = value
        End Set
    End Property
    Public Property Usuario_Fec_Actualizacion() As Date
        Get
            Return _Usuario_Fec_Actualizacion
        End Get
        Set(value As Date)
            _Usuario_Fec_Actualizacion = value
        End Set
    End Property
    Public Property Corporativo() As Boolean
        Get
            Return _Corporativo
        End Get
        Set(value As Boolean)
            _Corporativo = value
        End Set
    End Property
    Public Property Email() As String
        Get
            Return _Email
        End Get
        Set(value As String)
            _Email = value
        End Set
    End Property
    Public Property Llave() As String
        Get
            Return _Llave
        End Get
        Set(value As String)
            _Llave = value
        End Set
    End Property
    Public Property Horario() As Int32
        Get
            Return _Horario
        End Get
        Set(value As Int32)
            _Horario = value
        End Set
    End Property
    Public Property Expira() As Boolean
        Get
            Return _Expira
        End Get
        Set(value As Boolean)
            _Expira = value
        End Set
    End Property
    Public Property Forzar_Politica_Pw() As Boolean
        Get
            Return _Forzar_Politica_Pw
        End Get
        Set(value As Boolean)
            _Forzar_Politica_Pw = value
        End Set
    End Property
    Public Property Cambiar_Pw_Siguiente_Ingreso() As Boolean
        Get
            Return _Cambiar_Pw_Siguiente_Ingreso
        End Get
        Set(value As Boolean)
            _Cambiar_Pw_Siguiente_Ingreso = value
        End Set
    End Property
    Public Property Puede_Cambiar_Pw() As Boolean
        Get
            Return _Puede_Cambiar_Pw
        End Get
        Set(value As Boolean)
            _Puede_Cambiar_Pw = value
        End Set
    End Property
    Public Property Cuenta_Deshabilitada() As Boolean
        Get
            Return _Cuenta_Deshabilitada
        End Get
        Set(value As Boolean)
            _Cuenta_Deshabilitada = value
        End Set
    End Property
    Public Property Cuenta_Bloqueada() As Boolean
        Get
            Return _Cuenta_Bloqueada
        End Get
        Set(value As Boolean)
            _Cuenta_Bloqueada = value
        End Set
    End Property
    Public Property Cuenta_Bloqueada_Hasta() As Date
        Get
            Return _Cuenta_Bloqueada_Hasta
        End Get
        Set(value As Date)
            _Cuenta_Bloqueada_Hasta = value
        End Set
    End Property
    Public Property Mensaje() As String
        Get
            Return _Mensaje
        End Get
        Set(value As String)
            _Mensaje = value
        End Set
    End Property
    Public Property Muestra_Precio() As Boolean
        Get
            Return _MuestraPrecio
        End Get
        Set(value As Boolean)
            _MuestraPrecio = value
        End Set
    End Property
    Public Property Muestra_Costos() As Boolean
        Get
            Return _MuestraCostos
        End Get
        Set(value As Boolean)
            _MuestraCostos = value
        End Set
    End Property
    Public Property TipoValidacion() As Int32
        Get
            Return _TipoValidacion
        End Get
        Set(value As Int32)
            _TipoValidacion = value
        End Set
    End Property
    Public Property Password_AES() As Boolean
        Get
            Return _Password_AES
        End Get
        Set(value As Boolean)
            _Password_AES = value
        End Set
    End Property

    Public Property ConexionBDServer() As String
        Get
            Return _ConexionBDServer
        End Get
        Set(value As String)
            _ConexionBDServer = value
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

    Public Property Repartidor_Id() As Integer
        Get
            Return _Repartidor_Id
        End Get
        Set(value As Integer)
            _Repartidor_Id = value
        End Set
    End Property

    Public Property Tiene_PinDF As Boolean
        Get
            Return _Tiene_PinDF
        End Get
        Set(value As Boolean)
            _Tiene_PinDF = value
        End Set
    End Property

    Public Property DobleFactor As Boolean
        Get
            Return _DobleFactor
        End Get
        Set(value As Boolean)
            _DobleFactor = value
        End Set
    End Property
    Public Property DF_Fecha_Autentica As Date
        Get
            Return _DF_Fecha_Autentica
        End Get
        Set(value As Date)
            _DF_Fecha_Autentica = value
        End Set
    End Property
    Public Property DF_Dispositivo As String
        Get
            Return _DF_Dispositivo
        End Get
        Set(value As String)
            _DF_Dispositivo = value
        End Set
    End Property
    Public Property DF_Dispositivo_Nombre As String
        Get
            Return _DF_Dispositivo_Nombre
        End Get
        Set(value As String)
            _DF_Dispositivo_Nombre = value
        End Set
    End Property
    Public Property DF_Dispositivo_OS As String
        Get
            Return _DF_Dispositivo_OS
        End Get
        Set(value As String)
            _DF_Dispositivo_OS = value
        End Set
    End Property

    ''' <summary>
    ''' Initialize does not touch these three. A reused instance keeps their earlier values, while a
    ''' new one starts them at False, False and Nothing.
    ''' </summary>
    Public Property Registro_Huella_Obligatorio As Boolean
    Public Property Usuario_Eliminado As Boolean
    ''' <summary>Kept as the text "dd/MM/yyyy hh:mm tt" that Record_Load writes.</summary>
    Public Property Usuario_Fec_Elimina_Huella As String

    ''' <summary>
    ''' Without this call, strings are Nothing, dates are Date.MinValue and every Boolean is False,
    ''' Expira and Muestra_Costos included.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Vendedor_Id = 0
        _MuestraPrecio = False
        _CC_Id = 0
        _Repartidor_Id = 0
        _ConexionBDServer = ""
        _Usuario_Id = 0
        _Rol_Id = 0
        _Rol_Nombre = ""
        _Nombre = ""
        _Login = ""
        _Password = ""
        ' 1 Jan 1900 serves as the blank date for every Date field here except DF_Fecha_Autentica.
        _Fecha_Exp_Pw = New Date(1900, 1, 1)
        _Corporativo = False
        _Email = ""
        _Llave = ""
        _Horario = 0
        ' Expira and _MuestraCostos are the only fields Initialize sets to True.
        _Expira = True
        _Forzar_Politica_Pw = False
        _Cambiar_Pw_Siguiente_Ingreso = False
        _Puede_Cambiar_Pw = False
        _Cuenta_Deshabilitada = False
        _Cuenta_Bloqueada = False
        _Cuenta_Bloqueada_Hasta = New Date(1900, 1, 1)
        _Mensaje = ""
        _MuestraCostos = True
        _TipoValidacion = 0
        _Password_AES = False

        _Usuario_Fec_Creacion = New Date(1900, 1, 1)
        _Usuario_Fec_Deshabilitado = New Date(1900, 1, 1)
        _Usuario_Fec_Actualizacion = New Date(1900, 1, 1)
        _Usuario_Id_Actualiza = 0
        _Usuario_Id_Crea = 0
        _Usuario_Id_Inhabilita = 0

        _Tiene_PinDF = False
        _DobleFactor = False
        ' Now is the local time when Initialize runs, so two calls give different values, unlike
        ' the fixed 1900 date used for the other dates.
        _DF_Fecha_Autentica = Now
        _DF_Dispositivo = ""
        _DF_Dispositivo_Nombre = ""
        _DF_Dispositivo_OS = ""


    End Sub


End Class
End Namespace
