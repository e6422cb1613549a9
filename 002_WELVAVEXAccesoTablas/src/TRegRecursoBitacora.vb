' Describes one log entry for a resource request: a Long entry id, a date and a state, the
' resource and use it refers to, and then one user id and one date for each step of the request.
' It also keeps an approval flag, a notification email, the current version parts, and a second
' set of new version parts with a flag marking a version change. Every property is a plain
' pass-through, so the class enforces no order between steps and no link between the flag and the
' new version values. Initialize must run after construction to turn Nothing strings and
' Date.MinValue dates into empty text and the fixed 1900 placeholder.
Namespace WELVAVEX.AccesoTablas
Public Class TRegRecursoBitacora

#Region "Declaraciones"
    ''' <summary>
    ''' Consecutivo_id is a Long, matching the same field in TRegRecursoBitacoraDetalle,
    ''' TRegRecursoBitacoraArchivo and TRegBitacoraObservacion.
    ''' </summary>
    Dim _Consecutivo_id As Long
    Dim _Fecha As Date
    Dim _Estado As Integer
    Dim _Emp_id As Integer
    ''' <summary>
    ''' Recurso_id is a Long as in TRegRecurso, while the detail, file and observation log classes
    ''' hold it as Integer, so copying it into them narrows and overflows above Integer.MaxValue.
    ''' </summary>
    Dim _Recurso_id As Long
    Dim _Uso_id As Integer

    ''' <summary>
    ''' Five step user ids are kept: Solicitado, Pendiente, Autorizado, Denegado and Recibido. There
    ''' is no user field for the Devuelto step.
    ''' </summary>
    Dim _Usuario_id_Solicitado As Integer
    Dim _Usuario_id_Pendiente As Integer
    Dim _Usuario_id_Autorizado As Integer
    Dim _Usuario_id_Denegado As Integer
    Dim _Usuario_id_Recibido As Integer

    ''' <summary>
    ''' Six step dates are kept, one more than the user ids, because Fecha_Devuelto has a date but
    ''' no matching user field.
    ''' </summary>
    Dim _Fecha_Solicitado As Date
    Dim _Fecha_Pendiente As Date
    Dim _Fecha_Autorizado As Date
    Dim _Fecha_Denegado As Date
    Dim _Fecha_Devuelto As Date
    Dim _Fecha_Recibido As Date

    ''' <summary>
    ''' Aprobacion and Email_Notificacion are stored as given, and nothing here checks the email
    ''' text.
    ''' </summary>
    Dim _Aprobacion As Boolean
    Dim _Email_Notificacion As String
    Dim _Version_Major As Integer
    Dim _Version_Minor As Integer
    Dim _Version_Revision As Integer
    ''' <summary>
    ''' Cambio_Version is independent of the Nueva parts below, and setting it does not copy or
    ''' clear them, so callers must keep the two in step.
    ''' </summary>
    Dim _Cambio_Version As Boolean
    Dim _Version_Major_Nueva As Integer
    Dim _Version_Minor_Nueva As Integer
    Dim _Version_Revision_Nueva As Integer

#End Region

#Region "Propiedades"
    Public Property Consecutivo_id() As Long
        Get
            Return _Consecutivo_id
        End Get
        Set(value As Long)
            _Consecutivo_id = value
        End Set
    End Property
    Public Property Fecha() As Date
        Get
            Return _Fecha
        End Get
        Set(value As Date)
            _Fecha = value
        End Set
    End Property
    Public Property Estado() As Integer
        Get
            Return _Estado
        End Get
        Set(value As Integer)
            _Estado = value
        End Set
    End Property

    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(value As Integer)
            _Emp_id = value
        End Set
    End Property
    Public Property Recurso_id() As Long
        Get
            Return _Recurso_id
        End Get
        Set(value As Long)
            _Recurso_id = value
        End Set
    End Property
    Public Property Uso_id() As Integer
        Get
            Return _Uso_id
        End Get
        Set(value As Integer)
            _Uso_id = value
        End Set
    End Property

    Public Property Usuario_id_Solicitado() As Integer
        Get
            Return _Usuario_id_Solicitado
        End Get
        Set(value As Integer)
            _Usuario_id_Solicitado = value
        End Set
    End Property
    Public Property Usuario_id_Pendiente() As Integer
        Get
            Return _Usuario_id_Pendiente
        End Get
        Set(value As Integer)
            _Usuario_id_Pendiente = value
        End Set
    End Property
    Public Property Usuario_id_Autorizado() As Integer
        Get
            Return _Usuario_id_Autorizado
        End Get
        Set(value As Integer)
            _Usuario_id_Autorizado = value
        End Set
    End Property

    Public Property Usuario_id_Denegado() As Integer
        Get
            Return _Usuario_id_Denegado
        End Get
        Set(value As Integer)
            _Usuario_id_Denegado = value
        End Set
    End Property

    Public Property Usuario_id_Recibido() As Integer
        Get
            Return _Usuario_id_Recibido
        End Get
        Set(value As Integer)
            _Usuario_id_Recibido = value
        End Set
    End Property

    Public Property Fecha_Solicitado() As Date
        Get
            Return _Fecha_Solicitado
        End Get
        Set(value As Date)
            _Fecha_Solicitado = value
        End Set
    End Property
    Public Property Fecha_Pendiente() As Date
        Get
            Return _Fecha_Pendiente
        End Get
        Set(value As Date)
            _Fecha_Pendiente = value
        End Set
    End Property
    Public Property Fecha_Autorizado() As Date
        Get
            Return _Fecha_Autorizado
        End Get
        Set(value As Date)
            _Fecha_Autorizado = value
        End Set
    End Property
    Public Property Fecha_Denegado() As Date
        Get
            Return _Fecha_Denegado
        End Get
        Set(value As Date)
            _Fecha_Denegado = value
        End Set
    End Property
    Public Property Fecha_Devuelto() As Date
        Get
            Return _Fecha_Devuelto
        End Get
        Set(value As Date)
            _Fecha_Devuelto = value
        End Set
    End Property
    Public Property Fecha_Recibido() As Date
        Get
            Return _Fecha_Recibido
        End Get
        Set(value As Date)
            _Fecha_Recibido = value
        End Set
    End Property

    Public Property Aprobacion() As Boolean
        Get
            Return _Aprobacion
        End Get
        Set(value As Boolean)
            _Aprobacion = value
        End Set
    End Property
    Public Property Email_Notificacion() As String
        Get
            Return _Email_Notificacion
        End Get
        Set(value As String)
            _Email_Notificacion = value
        End Set
    End Property
    Public Property Version_Major() As Integer
        Get
            Return _Version_Major
        End Get
        Set(value As Integer)
            _Version_Major = value
        End Set
    End Property
    Public Property Version_Minor() As Integer
        Get
            Return _Version_Minor
        End Get
        Set(value As Integer)
            _Version_Minor = value
        End Set
    End Property
    Public Property Version_Revision() As Integer
        Get
            Return _Version_Revision
        End Get
        Set(value As Integer)
            _Version_Revision = value
        End Set
    End Property
    Public Property Cambio_Version() As Boolean
        Get
            Return _Cambio_Version
        End Get
        Set(value As Boolean)
            _Cambio_Version = value
        End Set
    End Property
    Public Property Version_Major_Nueva() As Integer
        Get
            Return _Version_Major_Nueva
        End Get
        Set(value As Integer)
            _Version_Major_Nueva = value
        End Set
    End Property
    Public Property Version_Minor_Nueva() As Integer
        Get
            Return _Version_Minor_Nueva
        End Get
        Set(value As Integer)
            _Version_Minor_Nueva = value
        End Set
    End Property
    Public Property Version_Revision_Nueva() As Integer
        Get
            Return _Version_Revision_Nueva
        End Get
        Set(value As Integer)
            _Version_Revision_Nueva = value
        End Set
    End Property

#End Region

    Public Sub New()
    End Sub

    Public Sub Initialize()

        _Consecutivo_id = 0
        ' Fecha is reset with CDate of a text date, which is parsed with the current culture's
        ' rules, whereas the step dates below use New Date(1900, 1, 1) and do not depend on
        ' culture.
        _Fecha = CDate("1900/01/01")
        _Estado = 0
        _Emp_id = 0
        _Recurso_id = 0
        _Uso_id = 0

        _Usuario_id_Solicitado = 0
        _Usuario_id_Pendiente = 0
        _Usuario_id_Autorizado = 0
        _Usuario_id_Denegado = 0
        _Usuario_id_Recibido = 0

        ' After Initialize every step date holds the same placeholder, so comparing them says
        ' nothing about step order until real dates are set.
        _Fecha_Solicitado = New Date(1900, 1, 1)
        _Fecha_Pendiente = New Date(1900, 1, 1)
        _Fecha_Autorizado = New Date(1900, 1, 1)
        _Fecha_Denegado = New Date(1900, 1, 1)
        _Fecha_Devuelto = New Date(1900, 1, 1)
        _Fecha_Recibido = New Date(1900, 1, 1)

        _Aprobacion = False
        _Email_Notificacion = ""
        _Version_Major = 0
        _Version_Minor = 0
        _Version_Revision = 0
        ' The change flag and both sets of version parts are reset together, leaving the current
        ' and new versions both at 0.0.0 with the flag off.
        _Cambio_Version = False
        _Version_Major_Nueva = 0
        _Version_Minor_Nueva = 0
        _Version_Revision_Nueva = 0

    End Sub

End Class
End Namespace
