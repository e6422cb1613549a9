' Carries a set of integer, Boolean and Date settings as one record, each exposed by a property
' that stores whatever it is given with no range checks. Initialize is the only place defaults
' appear. Unlike the zeroing resets in the other records, it gives three integer fields non-zero
' starting values.
Namespace WELVAVEX.AccesoTablas

Public Class TRegParamSeguridadDash
    Private _Longitud As Integer
    Private _Historia As Integer
    Private _Vigencia As Integer
    Private _Exitos As Boolean
    Private _Fallidos As Boolean
    ''' <summary>
    ''' Until Initialize runs, this field holds the unset Date value of 1/1/0001, not 1900/01/01.
    ''' </summary>
    Private _Fec_Actualizacion As Date
    Private _Max_Dia_Cambio_Pw As Integer
    Private _Bloquear_Cuenta_Intentos_Fallidos As Boolean
    Private _Cantidad_Intentos_Fallidos As Integer
    Private _Tiempo_Bloqueo As Integer
    Private _Heredar_Permisos_Usuarios_Rol As Boolean


    Property Longitud As Integer
        Get
            Return _Longitud
        End Get
        Set
            _Longitud = Value
        End Set
    End Property

    Property Historia As Integer
        Get
            Return _Historia
        End Get
        Set
            _Historia = Value
        End Set
    End Property

    Property Vigencia As Integer
        Get
            Return _Vigencia
        End Get
        Set
            _Vigencia = Value
        End Set
    End Property

    Property Exitos As Boolean
        Get
            Return _Exitos
        End Get
        Set
            _Exitos = Value
        End Set
    End Property

    Property Fallidos As Boolean
        Get
            Return _Fallidos
        End Get
        Set
            _Fallidos = Value
        End Set
    End Property

    Property Fec_Actualizacion As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set
            _Fec_Actualizacion = Value
        End Set
    End Property

    Property Max_Dia_Cambio_Pw As Integer
        Get
            Return _Max_Dia_Cambio_Pw
        End Get
        Set
            _Max_Dia_Cambio_Pw = Value
        End Set
    End Property

    Property Bloquear_Cuenta_Intentos_Fallidos As Boolean
        Get
            Return _Bloquear_Cuenta_Intentos_Fallidos
        End Get
        Set
            _Bloquear_Cuenta_Intentos_Fallidos = Value
        End Set
    End Property

    Property Cantidad_Intentos_Fallidos As Integer
        Get
            Return _Cantidad_Intentos_Fallidos
        End Get
        Set
            _Cantidad_Intentos_Fallidos = Value
        End Set
    End Property

    Property Tiempo_Bloqueo As Integer
        Get
            Return _Tiempo_Bloqueo
        End Get
        Set
            _Tiempo_Bloqueo = Value
        End Set
    End Property

    Property Heredar_Permisos_Usuarios_Rol As Boolean
        Get
            Return _Heredar_Permisos_Usuarios_Rol
        End Get
        Set
            _Heredar_Permisos_Usuarios_Rol = Value
        End Set
    End Property

    ''' <summary>
    ''' Boolean fields are reset by assigning the Integer 0, which VB's implicit conversion turns
    ''' into False.
    ''' </summary>
    Sub Initialize()
        _Longitud = 0
        _Historia = 0
        _Vigencia = 0
        _Exitos = 0
        _Fallidos = 0
        ' The string is turned into a Date at run time by VB's implicit String-to-Date conversion,
        ' which Option Strict On does not allow. Read year first, "1900/01/01" gives midnight on 1
        ' January 1900.
        _Fec_Actualizacion = "1900/01/01"
        ' Max_Dia_Cambio_Pw, Cantidad_Intentos_Fallidos and Tiempo_Bloqueo start at 15, 3 and 60
        ' rather than zero. A freshly initialized record therefore reports those values until a
        ' caller overwrites them.
        _Max_Dia_Cambio_Pw = 15
        _Bloquear_Cuenta_Intentos_Fallidos = 0
        _Cantidad_Intentos_Fallidos = 3
        _Tiempo_Bloqueo = 60
        _Heredar_Permisos_Usuarios_Rol = 0
    End Sub

End Class

End Namespace
