' Holds one entry built from integer ids (Modulo_Id, Menu_Id, Opcion_Id, Usuario_Id, Emp_id,
' Suc_id, Caja_id, Cierre_id, Cadena_id), a Tipo_Validacion code, an Int64 Documento, a timestamp
' and several strings, each as a read-write property over a private field. Every getter and setter
' only reads or writes its own field, so any range or consistency rule between fields is left to
' the callers. Initialize writes 0 into the numbers it lists, empty strings into the text fields
' it lists and 1900-01-01 into the timestamp.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSegBitacoraValidacionOpcion
    Private _Modulo_Id As Int32
    Public Property Modulo_Id() As Int32
        Get
            Return _Modulo_Id
        End Get
        Set(value As Int32)
            _Modulo_Id = value
        End Set
    End Property
    Private _Menu_Id As Int32
    Public Property Menu_Id() As Int32
        Get
            Return _Menu_Id
        End Get
        Set(value As Int32)
            _Menu_Id = value
        End Set
    End Property
    Private _Opcion_Id As Int32
    Public Property Opcion_Id() As Int32
        Get
            Return _Opcion_Id
        End Get
        Set(value As Int32)
            _Opcion_Id = value
        End Set
    End Property
    Private _Opcion_Nombre As String
    Public Property Opcion_Nombre() As String
        Get
            Return _Opcion_Nombre
        End Get
        Set(value As String)
            _Opcion_Nombre = value
        End Set
    End Property
    Private _Usuario_Id As Int32
    Public Property Usuario_Id() As Int32
        Get
            Return _Usuario_Id
        End Get
        Set(value As Int32)
            _Usuario_Id = value
        End Set
    End Property
    Private _Usuario_Login As String
    Public Property Usuario_Login() As String
        Get
            Return _Usuario_Login
        End Get
        Set(value As String)
            _Usuario_Login = value
        End Set
    End Property

    ''' <summary>
    ''' Stored and returned exactly as given, with no transformation in this class.
    ''' </summary>
    Private _Usuario_Pass As String
    Public Property Usuario_Pass() As String
        Get
            Return _Usuario_Pass
        End Get
        Set(value As String)
            _Usuario_Pass = value
        End Set
    End Property
    ''' <summary>
    ''' DateTime, so the time of day is kept along with the date; a new instance holds
    ''' DateTime.MinValue until Initialize or the setter runs.
    ''' </summary>
    Private _Fecha_Validacion As DateTime
    Public Property Fecha_Validacion() As DateTime
        Get
            Return _Fecha_Validacion
        End Get
        Set(value As DateTime)
            _Fecha_Validacion = value
        End Set
    End Property
    Private _Descripcion As String
    Public Property Descripcion() As String
        Get
            Return _Descripcion
        End Get
        Set(value As String)
            _Descripcion = value
        End Set
    End Property
    Private _Comentario As String
    Public Property Comentario() As String
        Get
            Return _Comentario
        End Get
        Set(value As String)
            _Comentario = value
        End Set
    End Property
    Private _Tipo_Documento As String
    Public Property Tipo_Documento() As String
        Get
            Return _Tipo_Documento
        End Get
        Set(value As String)
            _Tipo_Documento = value
        End Set
    End Property
    ''' <summary>
    ''' Int64, the only 64-bit field here, so document numbers above 2,147,483,647 fit without
    ''' overflow.
    ''' </summary>
    Private _Documento As Int64
    Public Property Documento() As Int64
        Get
            Return _Documento
        End Get
        Set(value As Int64)
            _Documento = value
        End Set
    End Property
    Private _Pantalla As String
    Public Property Pantalla() As String
        Get
            Return _Pantalla
        End Get
        Set(value As String)
            _Pantalla = value
        End Set
    End Property

    ''' <summary>
    ''' Emp_id through Cadena_id are plain Int32 values with no validation; Initialize sets each to
    ''' 0, so a 0 read later cannot be told apart from an id that was never assigned.
    ''' </summary>
    Private _Emp_id As Int32
    Public Property Emp_id() As Int32
        Get
            Return _Emp_id
        End Get
        Set(value As Int32)
            _Emp_id = value
        End Set
    End Property
    Private _Suc_id As Int32
    Public Property Suc_id() As Int32
        Get
            Return _Suc_id
        End Get
        Set(value As Int32)
            _Suc_id = value
        End Set
    End Property
    Private _Caja_id As Int32
    Public Property Caja_id() As Int32
        Get
            Return _Caja_id
        End Get
        Set(value As Int32)
            _Caja_id = value
        End Set
    End Property
    ''' <summary>
    ''' An integer code with no enumeration behind it in this class; any Int32 value is accepted.
    ''' </summary>
    Private _Tipo_Validacion As Int32
    Public Property Tipo_Validacion() As Int32
        Get
            Return _Tipo_Validacion
        End Get
        Set(value As Int32)
            _Tipo_Validacion = value
        End Set
    End Property
    Private _Cierre_id As Int32
    Public Property Cierre_id() As Int32
        Get
            Return _Cierre_id
        End Get
        Set(value As Int32)
            _Cierre_id = value
        End Set
    End Property
    Private _Cadena_id As Int32
    Public Property Cadena_id() As Int32
        Get
            Return _Cadena_id
        End Get
        Set(value As Int32)
            _Cadena_id = value
        End Set
    End Property
    ''' <summary>
    ''' Writes through the private fields instead of the properties, so any logic added to a setter
    ''' would not run during a reset.
    ''' </summary>
    Public Sub Initialize()
        _Modulo_Id = 0
        _Menu_Id = 0
        _Opcion_Id = 0
        _Usuario_Id = 0
        _Usuario_Login = ""
        _Usuario_Pass = ""
        ' Implicit string-to-Date conversion under Option Strict Off; the result is 1 January 1900
        ' with a zero time-of-day part.
        _Fecha_Validacion = "1900/01/01"
        _Descripcion = ""
        _Comentario = ""
        _Tipo_Documento = ""
        _Documento = 0
        _Pantalla = ""
        _Emp_id = 0
        _Suc_id = 0
        _Caja_id = 0
        _Tipo_Validacion = 0
        _Cierre_id = 0
        _Cadena_id = 0
    End Sub
End Class
End Namespace
