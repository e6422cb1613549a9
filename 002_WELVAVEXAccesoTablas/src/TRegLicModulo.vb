' Holds one record of three integer ids, a name, a description, three Boolean flags and an integer
' update-user id, each as a read-write property over a private field. The List(Of TRegLicModulo)
' in TRegLicLicenciaDetalle holds instances of this class, passed by reference through that
' record's getter and setter. Initialize writes 0 into the ids, empty strings into the name and
' description and False into the flags.
Namespace WELVAVEX.AccesoTablas
Public Class TRegLicModulo
    Private __Mod_id As Int32
    Public Property _Mod_id() As Int32
        Get
            Return __Mod_id
        End Get
        Set(value As Int32)
            __Mod_id = value
        End Set
    End Property
    Private __Mod_sis_id As Int32
    Public Property _Mod_sis_id() As Int32
        Get
            Return __Mod_sis_id
        End Get
        Set(value As Int32)
            __Mod_sis_id = value
        End Set
    End Property
    Private __Mod_grupo_id As Int32
    Public Property _Mod_grupo_id() As Int32
        Get
            Return __Mod_grupo_id
        End Get
        Set(value As Int32)
            __Mod_grupo_id = value
        End Set
    End Property
    Private __Mod_nombre As String
    Public Property _Mod_nombre() As String
        Get
            Return __Mod_nombre
        End Get
        Set(value As String)
            __Mod_nombre = value
        End Set
    End Property
    Private __Mod_descripcion As String
    Public Property _Mod_descripcion() As String
        Get
            Return __Mod_descripcion
        End Get
        Set(value As String)
            __Mod_descripcion = value
        End Set
    End Property
    ''' <summary>
    ''' The three Boolean flags are independent: nothing here stops more than one of _Mod_act_venta,
    ''' _Mod_act_renta and _Mod_act_demo from being True at once, and all start False.
    ''' </summary>
    Private __Mod_act_venta As Boolean
    Public Property _Mod_act_venta() As Boolean
        Get
            Return __Mod_act_venta
        End Get
        Set(value As Boolean)
            __Mod_act_venta = value
        End Set
    End Property
    Private __Mod_act_renta As Boolean
    Public Property _Mod_act_renta() As Boolean
        Get
            Return __Mod_act_renta
        End Get
        Set(value As Boolean)
            __Mod_act_renta = value
        End Set
    End Property
    Private __Mod_act_demo As Boolean
    Public Property _Mod_act_demo() As Boolean
        Get
            Return __Mod_act_demo
        End Get
        Set(value As Boolean)
            __Mod_act_demo = value
        End Set
    End Property
    Private __Mod_usuario_id_actualiza As Int32
    Public Property _Mod_usuario_id_actualiza() As Int32
        Get
            Return __Mod_usuario_id_actualiza
        End Get
        Set(value As Int32)
            __Mod_usuario_id_actualiza = value
        End Set
    End Property

    ''' <summary>
    ''' Writes blank values into the id, text and flag fields in place, so one instance can be
    ''' reused across rows; the two string fields move from Nothing to empty.
    ''' </summary>
    Public Sub Initialize()
        _Mod_id = 0
        _Mod_sis_id = 0
        _Mod_grupo_id = 0
        _Mod_nombre = ""
        _Mod_descripcion = ""
        _Mod_act_venta = False
        _Mod_act_renta = False
        _Mod_act_demo = False
    End Sub
End Class
End Namespace
