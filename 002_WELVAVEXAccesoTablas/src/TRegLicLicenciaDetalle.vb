' Holds a record of integer counts and ids, three dates and a list of TRegLicModulo objects,
' exposed as plain read-write properties over private fields. The _Lic_modulos property links this
' record to TRegLicModulo: it stores and returns the list by reference, so code that adds to the
' returned list changes this record's list. Initialize sets the integers to 0, each date to
' 1900-01-01 and the module list to Nothing, so callers must assign a new list before adding
' modules to a reset record.
Namespace WELVAVEX.AccesoTablas
Public Class TRegLicLicenciaDetalle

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
    Private __Lic_grupo_id As Int32
    Public Property _Lic_grupo_id() As Int32
        Get
            Return __Lic_grupo_id
        End Get
        Set(value As Int32)
            __Lic_grupo_id = value
        End Set
    End Property
    Private __Lic_grupo_tipo_lic As Int32
    Public Property _Lic_grupo_tipo_lic() As Int32
        Get
            Return __Lic_grupo_tipo_lic
        End Get
        Set(value As Int32)
            __Lic_grupo_tipo_lic = value
        End Set
    End Property

    Private __Lic_cantidad_Suc As Int32
    Public Property _Lic_cantidad_Suc() As Int32
        Get
            Return __Lic_cantidad_Suc
        End Get
        Set(value As Int32)
            __Lic_cantidad_Suc = value
        End Set
    End Property
    Private __Lic_estaciones_Suc As Int32
    Public Property _Lic_estaciones_Suc() As Int32
        Get
            Return __Lic_estaciones_Suc
        End Get
        Set(value As Int32)
            __Lic_estaciones_Suc = value
        End Set
    End Property
    Private __Lic_estaciones_Adc As Int32
    Public Property _Lic_estaciones_Adc() As Int32
        Get
            Return __Lic_estaciones_Adc
        End Get
        Set(value As Int32)
            __Lic_estaciones_Adc = value
        End Set
    End Property
    Private __Lic_usuarios As Int32
    Public Property _Lic_usuarios() As Int32
        Get
            Return __Lic_usuarios
        End Get
        Set(value As Int32)
            __Lic_usuarios = value
        End Set
    End Property
    Private __Lic_usuarios_Adc As Int32
    Public Property _Lic_usuarios_Adc() As Int32
        Get
            Return __Lic_usuarios_Adc
        End Get
        Set(value As Int32)
            __Lic_usuarios_Adc = value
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
    Private __Lic_mod_id As Int32
    Public Property _Lic_mod_id() As Int32
        Get
            Return __Lic_mod_id
        End Get
        Set(value As Int32)
            __Lic_mod_id = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing until a list is assigned; both a new instance and a reset one hold no list, so
    ''' reading _Lic_modulos.Count or adding to it throws NullReferenceException until a setter call
    ''' supplies one.
    ''' </summary>
    Private __Lic_modulos As List(Of TRegLicModulo)
    Public Property _Lic_modulos() As List(Of TRegLicModulo)
        Get
            Return __Lic_modulos
        End Get
        Set(value As List(Of TRegLicModulo))
            __Lic_modulos = value
        End Set
    End Property
    ''' <summary>
    ''' Like the other Date fields, starts at Date.MinValue on a new instance and becomes 1900-01-01
    ''' only through Initialize.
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

    Public Sub Initialize()
        _Lic_cliente_id = 0
        _Lic_sistema_id = 0
        _Lic_grupo_id = 0
        _Lic_grupo_tipo_lic = 0

        _Lic_cantidad_Suc = 0
        _Lic_estaciones_Suc = 0
        _Lic_estaciones_Adc = 0
        _Lic_usuarios = 0
        _Lic_usuarios_Adc = 0
        _Lic_tipo_act = 0
        _Lic_mod_id = 0
        ' Setting Nothing rather than a new empty list means a reset record and a record given an
        ' empty list differ: one fails a null check, the other has Count = 0.
        _Lic_modulos = Nothing
        ' Each of the three dates gets the same 1900-01-01 value through implicit string-to-Date
        ' conversion, so right after Initialize the activation, expiry and update dates compare
        ' equal.
        _Lic_fecha_activacion = "1900/01/01"
        _Lic_fecha_expiracion = "1900/01/01"
        _Lic_fecha_actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
