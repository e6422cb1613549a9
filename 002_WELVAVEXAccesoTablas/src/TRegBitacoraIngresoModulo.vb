' Holds one entry of a module-access log as a mutable record: module, company, branch, register,
' log id, user, timestamp, an access flag and several validation settings. Every property reads
' and writes its backing field directly, with no checks, so a caller gets back exactly what it
' stored, including Nothing for Usuario. No constructor calls Initialize, so a new instance holds
' the language defaults (0, Nothing, False, 1 January 0001) until Initialize is called, and code
' that relies on the reset values below must call it after New.
Namespace WELVAVEX.AccesoTablas
Public Class TRegBitacoraIngresoModulo
    Private _Modulo As Integer
    Private _Empresa As Integer
    Private _Sucursal As Integer
    Private _Caja As Integer
    ''' <summary>
    ''' Bitacora_id is a Long, unlike the Integer keys beside it, so it can hold values above
    ''' Integer.MaxValue (2,147,483,647).
    ''' </summary>
    Private _Bitacora_id As Long
    Private _Usuario As String
    Private _Fecha As Date
    Private _Ingreso As Boolean
    ''' <summary>
    ''' Tipo_Validacion, Param_Usuario and Tipo_Validacion_Modulo are plain integer codes whose
    ''' meaning is not decided anywhere in this class; they are stored exactly as given.
    ''' </summary>
    Private _Tipo_Validacion As Integer
    Private _Param_Usuario As Integer
    Private _Tipo_Validacion_Modulo As Integer
    Private _EsLogin As Boolean
    Private _EsModuloWeb As Boolean

    Public Property Modulo() As Integer
        Get
            Return _Modulo
        End Get
        Set(ByVal Value As Integer)
            _Modulo = Value
        End Set
    End Property

    Public Property Empresa() As Integer
        Get
            Return _Empresa
        End Get
        Set(ByVal Value As Integer)
            _Empresa = Value
        End Set
    End Property

    Public Property Sucursal() As Integer
        Get
            Return _Sucursal
        End Get
        Set(ByVal Value As Integer)
            _Sucursal = Value
        End Set
    End Property

    Public Property Caja() As Integer
        Get
            Return _Caja
        End Get
        Set(ByVal Value As Integer)
            _Caja = Value
        End Set
    End Property

    Public Property Bitacora_id() As Long
        Get
            Return _Bitacora_id
        End Get
        Set(ByVal Value As Long)
            _Bitacora_id = Value
        End Set
    End Property

    Public Property Usuario() As String
        Get
            Return _Usuario
        End Get
        Set(ByVal Value As String)
            _Usuario = Value
        End Set
    End Property

    Public Property Fecha() As Date
        Get
            Return _Fecha
        End Get
        Set(ByVal Value As Date)
            _Fecha = Value
        End Set
    End Property

    Public Property Ingreso() As Boolean
        Get
            Return _Ingreso
        End Get
        Set(ByVal Value As Boolean)
            _Ingreso = Value
        End Set
    End Property

    Public Property Tipo_Validacion() As Integer
        Get
            Return _Tipo_Validacion
        End Get
        Set(ByVal Value As Integer)
            _Tipo_Validacion = Value
        End Set
    End Property

    Public Property Tipo_Validacion_Modulo() As Integer
        Get
            Return _Tipo_Validacion_Modulo
        End Get
        Set(ByVal Value As Integer)
            _Tipo_Validacion_Modulo = Value
        End Set
    End Property

    Public Property Param_Usuario() As Integer
        Get
            Return _Param_Usuario
        End Get
        Set(ByVal Value As Integer)
            _Param_Usuario = Value
        End Set
    End Property

    Public Property EsLogin() As Boolean
        Get
            Return _EsLogin
        End Get
        Set(ByVal Value As Boolean)
            _EsLogin = Value
        End Set
    End Property

    Public Property EsModuloWeb() As Boolean
        Get
            Return _EsModuloWeb
        End Get
        Set(ByVal Value As Boolean)
            _EsModuloWeb = Value
        End Set
    End Property

    ''' <summary>
    ''' Puts every field back to a fixed value so one instance can be reused for another entry; the
    ''' order of the assignments does not matter because none of them reads another field.
    ''' </summary>
    Public Sub Initialize()
        _Modulo = 0
        _Empresa = 0
        _Sucursal = 0
        _Caja = 0
        _Bitacora_id = 0
        _Usuario = ""
        ' The string literal is converted to a Date on assignment, which only compiles with Option
        ' Strict Off. The result is 1 January 1900, not the type's own default of 1 January 0001,
        ' so a test against Date.MinValue will not detect a reset record.
        _Fecha = "1900/01/01"
        ' Assigning Nothing to a Boolean stores that type's default, so Ingreso ends up False.
        _Ingreso = Nothing
        _Tipo_Validacion = 0
        _Tipo_Validacion_Modulo = 0
        _Param_Usuario = 0
        ' EsLogin is the only field reset to True. An instance that never had Initialize called
        ' still reads False here, so the two states can be told apart.
        _EsLogin = True
        _EsModuloWeb = False

    End Sub

End Class
End Namespace
