' Stores one key entry for a service: the company, Autorizador_Id and Servicio_Id it belongs to, a
' Servicio_Llave_Id with its name, and a last-update time. Properties read and write the fields
' directly. Initialize gives every field a known value so the instance can be refilled for another
' key.
Namespace WELVAVEX.AccesoTablas
Public Class TRegServicioExternoLlaveConsulta
    Private _Emp_Id                           As Integer
    Private _Autorizador_Id                   As Integer
    Private _Servicio_Id                      As Integer
    ''' <summary>
    ''' Together with Emp_Id, Autorizador_Id and Servicio_Id, this identifies a key entry. The class
    ''' does not enforce uniqueness among them.
    ''' </summary>
    Private _Servicio_Llave_Id                As Integer
    ''' <summary>
    ''' The name can be null until Initialize runs or a caller sets it.
    ''' </summary>
    Private _Servicio_Llave_Nombre            As String
    Private _Servicio_Fec_Actualizacion       As DateTime


    ' [ Constructors ]
    Public Sub New()

    End Sub

    ' [ Properties ]
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Public Property Autorizador_Id() As Integer
        Get
            Return _Autorizador_Id
        End Get
        Set(ByVal value As Integer)
            _Autorizador_Id = value
        End Set
    End Property
    Public Property Servicio_Id() As Integer
        Get
            Return _Servicio_Id
        End Get
        Set(ByVal value As Integer)
            _Servicio_Id = value
        End Set
    End Property
    Public Property Servicio_Llave_Id() As Integer
        Get
            Return _Servicio_Llave_Id
        End Get
        Set(ByVal value As Integer)
            _Servicio_Llave_Id = value
        End Set
    End Property
    Public Property Servicio_Llave_Nombre() As String
        Get
            Return _Servicio_Llave_Nombre
        End Get
        Set(ByVal value As String)
            _Servicio_Llave_Nombre = value
        End Set
    End Property
    Public Property Servicio_Fec_Actualizacion() As DateTime
        Get
            Return _Servicio_Fec_Actualizacion
        End Get
        Set(ByVal value As DateTime)
            _Servicio_Fec_Actualizacion = value
        End Set
    End Property

    ' [ Methods ]

    '  Initialize: Initializes the record object.
    Sub Initialize()
        ' Assigning Nothing sets the four Integer keys to 0.
        _Emp_Id                           = Nothing
        _Autorizador_Id                   = Nothing
        _Servicio_Id                      = Nothing
        _Servicio_Llave_Id                = Nothing
        ' Empty text rather than null, so readers of Servicio_Llave_Nombre always get a string
        ' after a reset.
        _Servicio_Llave_Nombre            = ""
        ' A fixed placeholder date parsed from a string. It is the same value on every call,
        ' unlike a reset that uses Now.
        _Servicio_Fec_Actualizacion       = CType("1900/01/01", Date)
    End Sub ' Initialize

End Class
End Namespace
