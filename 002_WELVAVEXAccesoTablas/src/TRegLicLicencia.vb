' Holds one record as read-write properties, each backed by a private field whose name adds a
' second leading underscore. The getters and setters only read and assign, with no checks.
' Initialize puts the record into a known blank state: the numbers it lists go to 0, the two key
' strings to empty and the three dates to 1900-01-01. A caller that builds an instance and fills
' every field needs no call to Initialize, but one that reuses an instance or reads unset fields
' should call it first.
Namespace WELVAVEX.AccesoTablas
Public Class TRegLicLicencia
    Private __Lic_cliente_id As Int32
    Public Property _Lic_cliente_id() As Int32
        Get
            Return __Lic_cliente_id
        End Get
        Set(value As Int32)
            __Lic_cliente_id = value
        End Set
    End Property
    Private __Lic_sistema_id As Int32
    Public Property _Lic_sistema_id() As Int32
        Get
            Return __Lic_sistema_id
        End Get
        Set(value As Int32)
            __Lic_sistema_id = value
        End Set
    End Property
    Private __Lic_cantidad_sucursales As Int32
    Public Property _Lic_cantidad_sucursales() As Int32
        Get
            Return __Lic_cantidad_sucursales
        End Get
        Set(value As Int32)
            __Lic_cantidad_sucursales = value
        End Set
    End Property

    Private __Lic_tipo_act As Int32
    Public Property _Lic_tipo_act() As Int32
        Get
            Return __Lic_tipo_act
        End Get
        Set(value As Int32)
            __Lic_tipo_act = value
        End Set
    End Property

    Private __Lic_cantidad_demos As Int32
    Public Property _Lic_cantidad_demos() As Int32
        Get
            Return __Lic_cantidad_demos
        End Get
        Set(value As Int32)
            __Lic_cantidad_demos = value
        End Set
    End Property
    ''' <summary>
    ''' String fields start as Nothing on a new instance; only after Initialize do
    ''' _Lic_llave_licencia and _Lic_llave_ld read as empty strings.
    ''' </summary>
    Private __Lic_llave_licencia As String
    Public Property _Lic_llave_licencia() As String
        Get
            Return __Lic_llave_licencia
        End Get
        Set(value As String)
            __Lic_llave_licencia = value
        End Set
    End Property
    Private __Lic_llave_ld As String
    Public Property _Lic_llave_ld() As String
        Get
            Return __Lic_llave_ld
        End Get
        Set(value As String)
            __Lic_llave_ld = value
        End Set
    End Property
    ''' <summary>
    ''' Date fields start at Date.MinValue (year 1) on a new instance, not at the 1900-01-01 value
    ''' that Initialize writes.
    ''' </summary>
    Private __Lic_fecha_activacion As Date
    Public Property _Lic_fecha_activacion() As Date
        Get
            Return __Lic_fecha_activacion
        End Get
        Set(value As Date)
            __Lic_fecha_activacion = value
        End Set
    End Property
    Private __Lic_fecha_expiracion As Date
    Public Property _Lic_fecha_expiracion() As Date
        Get
            Return __Lic_fecha_expiracion
        End Get
        Set(value As Date)
            __Lic_fecha_expiracion = value
        End Set
    End Property
    Private __Lic_fecha_actualizacion As Date
    Public Property _Lic_fecha_actualizacion() As Date
        Get
            Return __Lic_fecha_actualizacion
        End Get
        Set(value As Date)
            __Lic_fecha_actualizacion = value
        End Set
    End Property
    Private __Lic_usuario_id_actualiza As Int32
    Public Property _Lic_usuario_id_actualiza() As Int32
        Get
            Return __Lic_usuario_id_actualiza
        End Get
        Set(value As Int32)
            __Lic_usuario_id_actualiza = value
        End Set
    End Property
    Public Sub Initialize()
        _Lic_cliente_id = 0
        _Lic_sistema_id = 0
        _Lic_cantidad_sucursales = 0
        _Lic_tipo_act = 0
        _Lic_llave_licencia = ""
        ' The string literal is converted to a Date at run time by Visual Basic's implicit
        ' conversion, which Option Strict On would reject; the result is midnight on 1 January
        ' 1900.
        _Lic_fecha_activacion = "1900/01/01"
        _Lic_fecha_expiracion = "1900/01/01"
        _Lic_fecha_actualizacion = "1900/01/01"
        _Lic_usuario_id_actualiza = 0
        _Lic_llave_ld = ""
    End Sub
End Class

End Namespace
