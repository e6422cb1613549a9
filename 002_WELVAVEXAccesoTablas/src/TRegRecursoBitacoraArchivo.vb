' Describes a file attached to a resource log entry: the entry id, a detail id and a file id, the
' company and resource, an observation, a path, the original and stored file names, and a date.
' Properties pass through to private fields without checks. The empty constructor leaves strings
' as Nothing until Initialize sets them to empty text and the date to the 1900 placeholder.
Namespace WELVAVEX.AccesoTablas
Public Class TRegRecursoBitacoraArchivo
    Dim _Consecutivo_id As Long
    ''' <summary>
    ''' Consecutivo_id, Detalle_id, Emp_id and Recurso_id have the same names and types as in
    ''' TRegRecursoBitacoraDetalle, with Archivo_id added as a further Integer.
    ''' </summary>
    Dim _Detalle_id As Integer
    Dim _Archivo_id As Integer
    Dim _Emp_id As Integer
    ''' <summary>
    ''' Recurso_id is an Integer here, while TRegRecursoBitacora and TRegRecurso use Long, so a
    ''' value taken from them narrows on assignment.
    ''' </summary>
    Dim _Recurso_id As Integer
    Dim _Observacion As String
    ''' <summary>
    ''' Ruta, Nombre_Original and Nombre_Almacenado are separate strings, and nothing here joins the
    ''' path to a name or checks that either exists.
    ''' </summary>
    Dim _Ruta As String
    Dim _Nombre_Original As String
    Dim _Nombre_Almacenado As String
    Dim _Fecha As Date


#Region "Propiedades"

    Public Property Consecutivo_id() As Long
        Get
            Return _Consecutivo_id
        End Get
        Set(value As Long)
            _Consecutivo_id = value
        End Set
    End Property

    Public Property Detalle_id() As Integer
        Get
            Return _Detalle_id
        End Get
        Set(value As Integer)
            _Detalle_id = value
        End Set
    End Property
    Public Property Archivo_id() As Integer
        Get
            Return _Archivo_id
        End Get
        Set(value As Integer)
            _Archivo_id = value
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

    Public Property Recurso_id() As Integer
        Get
            Return _Recurso_id
        End Get
        Set(value As Integer)
            _Recurso_id = value
        End Set
    End Property

    Public Property Observacion() As String
        Get
            Return _Observacion
        End Get
        Set(value As String)
            _Observacion = value
        End Set
    End Property
    Public Property Ruta() As String
        Get
            Return _Ruta
        End Get
        Set(value As String)
            _Ruta = value
        End Set
    End Property
    Public Property Nombre_Original() As String
        Get
            Return _Nombre_Original
        End Get
        Set(value As String)
            _Nombre_Original = value
        End Set
    End Property

    Public Property Nombre_Almacenado() As String
        Get
            Return _Nombre_Almacenado
        End Get
        Set(value As String)
            _Nombre_Almacenado = value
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


#End Region

    Public Sub New()
    End Sub

    Public Sub Initialize()
        _Consecutivo_id = 0
        _Detalle_id = 0
        _Archivo_id = 0
        _Emp_id = 0
        _Recurso_id = 0
        _Observacion = ""
        _Ruta = ""
        _Nombre_Original = ""
        _Nombre_Almacenado = ""
        _Fecha = New Date(1900, 1, 1)
    End Sub


End Class
End Namespace
