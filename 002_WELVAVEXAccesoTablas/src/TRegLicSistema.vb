' Holds one record of an integer id, a name, a description, three Boolean flags and an integer
' update-user id as read-write properties over private fields, the same shape as TRegLicModulo
' without its two extra ids. Initialize writes 0, empty strings and False into every field, so a
' reset instance reads the same as a freshly built one except that the strings become empty
' instead of Nothing.
Namespace WELVAVEX.AccesoTablas
Public Class TRegLicSistema
    Private __Sis_id As Int32
    Public Property _Sis_id() As Int32
        Get
            Return __Sis_id
        End Get
        Set(value As Int32)
            __Sis_id = value
        End Set
    End Property
    Private __Sis_nombre As String
    Public Property _Sis_nombre() As String
        Get
            Return __Sis_nombre
        End Get
        Set(value As String)
            __Sis_nombre = value
        End Set
    End Property
    Private __Sis_descripcion As String
    Public Property _Sis_descripcion() As String
        Get
            Return __Sis_descripcion
        End Get
        Set(value As String)
            __Sis_descripcion = value
        End Set
    End Property
    Private __Sis_act_venta As Boolean
    Public Property _Sis_act_venta() As Boolean
        Get
            Return __Sis_act_venta
        End Get
        Set(value As Boolean)
            __Sis_act_venta = value
        End Set
    End Property
    Private __Sis_act_renta As Boolean
    Public Property _Sis_act_renta() As Boolean
        Get
            Return __Sis_act_renta
        End Get
        Set(value As Boolean)
            __Sis_act_renta = value
        End Set
    End Property
    Private __Sis_act_demo As Boolean
    Public Property _Sis_act_demo() As Boolean
        Get
            Return __Sis_act_demo
        End Get
        Set(value As Boolean)
            __Sis_act_demo = value
        End Set
    End Property
    Private __Sis_usuario_id_actualiza As Int32
    Public Property _Sis_usuario_id_actualiza() As Int32
        Get
            Return __Sis_usuario_id_actualiza
        End Get
        Set(value As Int32)
            __Sis_usuario_id_actualiza = value
        End Set
    End Property

    ''' <summary>
    ''' Goes through the public properties rather than the fields; since each setter only assigns,
    ''' the effect is the same as writing the fields directly.
    ''' </summary>
    Public Sub Initialize()
        _Sis_id = 0
        _Sis_nombre = ""
        _Sis_descripcion = ""
        _Sis_act_venta = False
        _Sis_act_renta = False
        _Sis_act_demo = False
        _Sis_usuario_id_actualiza = 0
    End Sub
End Class
End Namespace
