' Holds account and password security settings as typed properties over Private fields. Derived
' classes cannot reach these fields, unlike the Protected ones in TRegParamGenerales. No
' constructor is declared, so a new instance keeps language defaults until Initialize is called.
' Initialize then assigns a fixed starting value to each backing field. Callers that load stored
' settings must set the properties after calling Initialize, or Initialize will overwrite them.
Namespace WELVAVEX.AccesoTablas
Public Class TRegParamSeguridad
    Private _Longitud As Integer
    Private _Historia As Integer
    Private _Vigencia As Integer
    Private _Exitos As Boolean
    Private _Fallidos As Boolean
    Private _Fec_Actualizacion As Date
    Private _Max_Dia_Cambio_Pw As Integer
    Private _Bloquear_Cuenta_Intentos_Fallidos As Boolean
    Private _Cantidad_Intentos_Fallidos As Integer
    Private _Tiempo_Bloqueo As Integer
    Private _Heredar_Permisos_Usuarios_Rol As Boolean
    Private _Maximo_Historial_Bitacora As Integer
    Private _Deshabilitar_Cuenta_Roles As Boolean
    Private _Deshabilitar_Cuenta_Sucursales As Boolean
    Private _Deshabilitar_Cuenta_Permisos As Boolean
    Private _Deshabilitar_Cuenta_Asignar_Rol As Boolean
    Private _Deshabilitar_Cuenta_Asignar_Rol_Id As Integer

    Private _Max_Dia_Autentica_DobleFactor As Integer
    Private _Pais As String
    Private _Max_Dia_Deshabilita_CuentasInactivas As Integer
    Public Property Longitud() As Integer
        Get
            Return _Longitud
        End Get
        Set(ByVal Value As Integer)
            _Longitud = Value
        End Set
    End Property
    Public Property Historia() As Integer
        Get
            Return _Historia
        End Get
        Set(ByVal Value As Integer)
            _Historia = Value
        End Set
    End Property
    Public Property Vigencia() As Integer
        Get
            Return _Vigencia
        End Get
        Set(ByVal Value As Integer)
            _Vigencia = Value
        End Set
    End Property
    Public Property Exitos() As Boolean
        Get
            Return _Exitos
        End Get
        Set(ByVal Value As Boolean)
            _Exitos = Value
        End Set
    End Property
    Public Property Fallidos() As Boolean
        Get
            Return _Fallidos
        End Get
        Set(ByVal Value As Boolean)
            _Fallidos = Value
        End Set
    End Property
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            _Fec_Actualizacion = Value
        End Set
    End Property

    Public Property Max_Dia_Cambio_Pw() As Integer
        Get
            Return _Max_Dia_Cambio_Pw
        End Get
        Set(ByVal Value As Integer)
            _Max_Dia_Cambio_Pw = Value
        End Set
    End Property

    Public Property Bloquear_Cuenta_Intentos_Fallidos() As Boolean
        Get
            Return _Bloquear_Cuenta_Intentos_Fallidos
        End Get
        Set(ByVal Value As Boolean)
            _Bloquear_Cuenta_Intentos_Fallidos = Value
        End Set
    End Property


    Public Property Cantidad_Intentos_Fallidos() As Integer
        Get
            Return _Cantidad_Intentos_Fallidos
        End Get
        Set(ByVal Value As Integer)
            _Cantidad_Intentos_Fallidos = Value
        End Set
    End Property

    Public Property Tiempo_Bloqueo() As Integer
        Get
            Return _Tiempo_Bloqueo
        End Get
        Set(ByVal Value As Integer)
            _Tiempo_Bloqueo = Value
        End Set
    End Property

    Public Property Heredar_Permisos_Usuarios_Rol() As Boolean
        Get
            Return _Heredar_Permisos_Usuarios_Rol
        End Get
        Set(ByVal Value As Boolean)
            _Heredar_Permisos_Usuarios_Rol = Value
        End Set
    End Property

    Public Property Maximo_Historial_Bitacora() As Integer
        Get
            Return _Maximo_Historial_Bitacora
        End Get
        Set(ByVal Value As Integer)
            _Maximo_Historial_Bitacora = Value
        End Set
    End Property

    Public Property Deshabilitar_Cuenta_Roles() As Boolean
        Get
            Return _Deshabilitar_Cuenta_Roles
        End Get
        Set(ByVal Value As Boolean)
            _Deshabilitar_Cuenta_Roles = Value
        End Set
    End Property


    Public Property Deshabilitar_Cuenta_Sucursales() As Boolean
        Get
            Return _Deshabilitar_Cuenta_Sucursales
        End Get
        Set(ByVal Value As Boolean)
            _Deshabilitar_Cuenta_Sucursales = Value
        End Set
    End Property

    Public Property Deshabilitar_Cuenta_Permisos() As Boolean
        Get
            Return _Deshabilitar_Cuenta_Permisos
        End Get
        Set(ByVal Value As Boolean)
            _Deshabilitar_Cuenta_Permisos = Value
        End Set
    End Property

    Public Property Deshabilitar_Cuenta_Asignar_Rol() As Boolean
        Get
            Return _Deshabilitar_Cuenta_Asignar_Rol
        End Get
        Set(ByVal Value As Boolean)
            _Deshabilitar_Cuenta_Asignar_Rol = Value
        End Set
    End Property

    Public Property Deshabilitar_Cuenta_Asignar_Rol_Id() As Integer
        Get
            Return _Deshabilitar_Cuenta_Asignar_Rol_Id
        End Get
        Set(ByVal Value As Integer)
            _Deshabilitar_Cuenta_Asignar_Rol_Id = Value
        End Set
    End Property

    Public Property Max_Dia_Autentica_DobleFactor() As Integer
        Get
            Return _Max_Dia_Autentica_DobleFactor
        End Get
        Set(ByVal Value As Integer)
            _Max_Dia_Autentica_DobleFactor = Value
        End Set
    End Property
    Public Property Pais() As String
        Get
            Return _Pais
        End Get
        Set(ByVal Value As String)
            _Pais = Value
        End Set
    End Property


    Public Property Max_Dia_Deshabilita_CuentasInactivas() As Integer
        Get
            Return _Max_Dia_Deshabilita_CuentasInactivas
        End Get
        Set(ByVal Value As Integer)
            _Max_Dia_Deshabilita_CuentasInactivas = Value
        End Set
    End Property


    ''' <summary>Nothing loads it: Parametro_Seguridad has no such column, so it reads False.</summary>
    Public Property Habilitar_Encriptacion_AES As Boolean

    ''' <summary>
    ''' Can be called again at any time to reset every backing field listed here. It does not touch
    ''' Habilitar_Encriptacion_AES, which keeps whatever it held.
    ''' </summary>
    Public Sub Initialize()
        ' Assigning Nothing to an Integer or Boolean gives that type's default. So _Longitud
        ' becomes 0 and _Exitos becomes False, the same as a fresh field.
        _Longitud = Nothing
        _Historia = Nothing
        _Vigencia = Nothing
        _Exitos = Nothing
        _Fallidos = Nothing
        ' A fixed date parsed from the literal text replaces the Date default, so a freshly
        ' initialized instance never reports the minimum Date value here.
        _Fec_Actualizacion = CDate("1900/01/01")
        ' 15 is stored as is. Nothing here compares it with _Vigencia, which becomes 0.
        _Max_Dia_Cambio_Pw = 15
        _Bloquear_Cuenta_Intentos_Fallidos = Nothing
        ' Default failed-attempt count of 3 and block time of 60. Both take effect only as stored
        ' numbers, since the lock flag on the line above is reset to False.
        _Cantidad_Intentos_Fallidos = 3
        _Tiempo_Bloqueo = 60
        _Heredar_Permisos_Usuarios_Rol = False
        _Maximo_Historial_Bitacora = 20
        _Deshabilitar_Cuenta_Roles = False
        _Deshabilitar_Cuenta_Sucursales = False
        _Deshabilitar_Cuenta_Permisos = False
        _Deshabilitar_Cuenta_Asignar_Rol = False
        ' Nothing gives 0 here, matching the False flag on the line above.
        _Deshabilitar_Cuenta_Asignar_Rol_Id = Nothing
        ' Both day limits start at 0.
        _Max_Dia_Autentica_DobleFactor = 0
        ' Unlike the other fields, the String field gets a fixed country name rather than Nothing,
        ' so code reading Pais after Initialize receives text.
        _Pais = "Costa Rica"
        _Max_Dia_Deshabilita_CuentasInactivas = 0

    End Sub
End Class
End Namespace
