' Holds one Tipo_Id with its name and update time for a company. Initialize clears the id fields
' and the name, and stamps the update time with the current moment instead of a fixed placeholder.
Namespace WELVAVEX.AccesoTablas
Public Class TRegServicio_Externo_Tipo
    ' [ Private Members ]
    Private _Emp_Id             As Integer
    Private _Tipo_Id            As Integer
    Private _Tipo_Nombre        As String
    Private _Tipo_Fec_Actualizacion As DateTime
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

    Public Property Tipo_Id() As Integer
        Get
            Return _Tipo_Id
        End Get
        Set(ByVal value As Integer)
            _Tipo_Id = value
        End Set
    End Property

    Public Property Tipo_Nombre() As String
        Get
            Return _Tipo_Nombre
        End Get
        Set(ByVal value As String)
            _Tipo_Nombre = value
        End Set
    End Property

    Public Property Tipo_Fec_Actualizacion() As DateTime
        Get
            Return _Tipo_Fec_Actualizacion
        End Get
        Set(ByVal value As DateTime)
            _Tipo_Fec_Actualizacion = value
        End Set
    End Property
    ' [ Methods ]
    '  Initialize: Initializes the record object.
    Sub Initialize()
        _Emp_Id = Nothing
        _Tipo_Id = Nothing
        _Tipo_Nombre = ""
        ' Now gives the local current date and time, so two records reset at different moments get
        ' different values. Code that looks for a placeholder date to spot unset records will not
        ' find one here.
        _Tipo_Fec_Actualizacion = Now
    End Sub ' Initialize
End Class
End Namespace
