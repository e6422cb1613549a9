' Models one client row with id, name, description, login, password, mail address, an integer
' update type, an update timestamp and the id of the user who last changed it. Fields carry a
' double underscore and the matching properties a single one, and every property only reads or
' writes its field. Initialize writes through those properties rather than the fields, which has
' the same effect because the setters do nothing else.
Namespace WELVAVEX.AccesoTablas
Public Class TRegLicCliente
    Private __Cliente_id As Integer
    Private __Cliente_nombre As String
    Private __Cliente_descripcion As String
    Private __Cliente_login As String
    Private __Cliente_password As String
    Private __Cliente_correo As String
    Private __Cliente_tipo_act As Integer
    ''' <summary>
    ''' Declared as DateTime while its property says Date. In Visual Basic both name
    ''' System.DateTime, so no conversion occurs between field and property.
    ''' </summary>
    Private __Cliente_fecha_act As DateTime
    Private __Cliente_usuario_id_actualiza As Integer

    Public Property _Cliente_id() As Integer
        Get
            Return __Cliente_id
        End Get
        Set(ByVal Value As Integer)
            __Cliente_id = Value
        End Set
    End Property
    Public Property _Cliente_nombre() As String
        Get
            Return __Cliente_nombre
        End Get
        Set(ByVal Value As String)
            __Cliente_nombre = Value
        End Set
    End Property
    Public Property _Cliente_descripcion() As String
        Get
            Return __Cliente_descripcion
        End Get
        Set(ByVal Value As String)
            __Cliente_descripcion = Value
        End Set
    End Property
    Public Property _Cliente_login() As String
        Get
            Return __Cliente_login
        End Get
        Set(ByVal Value As String)
            __Cliente_login = Value
        End Set
    End Property
    Public Property _Cliente_password() As String
        Get
            Return __Cliente_password
        End Get
        Set(ByVal Value As String)
            __Cliente_password = Value
        End Set
    End Property
    Public Property _Cliente_correo() As String
        Get
            Return __Cliente_correo
        End Get
        Set(ByVal Value As String)
            __Cliente_correo = Value
        End Set
    End Property
    Public Property _Cliente_tipo_act() As Integer
        Get
            Return __Cliente_tipo_act
        End Get
        Set(ByVal Value As Integer)
            __Cliente_tipo_act = Value
        End Set
    End Property
    Public Property _Cliente_fecha_act() As Date
        Get
            Return __Cliente_fecha_act
        End Get
        Set(ByVal Value As Date)
            __Cliente_fecha_act = Value
        End Set
    End Property
    Public Property _Cliente_usuario_id_actualiza() As Integer
        Get
            Return __Cliente_usuario_id_actualiza
        End Get
        Set(ByVal Value As Integer)
            __Cliente_usuario_id_actualiza = Value
        End Set
    End Property

    ''' <summary>
    ''' Clears eight of the nine values. _Cliente_usuario_id_actualiza is not touched and keeps its
    ''' earlier value, which is zero on a new instance.
    ''' </summary>
    Public Sub Initialize()
        _Cliente_id = 0
        _Cliente_nombre = ""
        _Cliente_descripcion = ""
        _Cliente_login = ""
        _Cliente_password = ""
        _Cliente_correo = ""
        _Cliente_tipo_act = 0
        ' Uses implicit string-to-Date conversion, which needs Option Strict Off and parses by the
        ' current culture, the same as the other records' Initialize.
        _Cliente_fecha_act = "1900/01/01"
    End Sub
End Class
End Namespace
