' Holds the values of one row of the per-user temporary option table, together with readable
' module, menu, option and user names, a validation text and a comment. Each of its eighteen
' private fields has a read/write property that stores and returns the value unchanged. Its fields
' are those of TRegSegMenuOpcionesXUsuarioPermiso plus Opcion_Comentario, so code that copies
' between the two classes must handle that extra field. Call Initialize first when defined
' defaults matter, because a newly constructed instance otherwise holds Nothing strings and
' DateTime.MinValue dates.
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' A plain mutable record with the implicit parameterless constructor and no validation; no shared
''' state exists, so each instance is independent.
''' </summary>
Public Class TRegSegMenuOpcionesXUsuarioTemporal
    'Opciones temporales por usuario

    'Campos de la tabla

    '001  Consecutivo int(11) Yes
    '002  Opcion_Estado varchar(20) Yes
    '003  Modulo_Id int(11) Yes
    '004  Modulo_Nombre varchar(250) Yes
    '005  Opcion_Fec_Solicita datetime Yes
    '006  Menu_Id int(11) Yes
    '007  Menu_Nombre varchar(250) Yes
    '008  Opcion_Id int(11) Yes
    '009  Opcion_Nombre varchar(250) Yes
    '010  Usuario_Id int(11) Yes
    '011  Usuario_Nombre varchar(250) Yes
    '012  Opcion_Documento_Llave varchar(50) Yes
    '013  Opcion_Documento_Referencia varchar(250) Yes
    '014  Usuario_Autoriza int(11) Yes
    '015  Opcion_Fec_Autoriza datetime Yes
    '016  Opcion_Fec_Actualiza datetime Yes

    Private _Consecutivo As Integer
    ''' <summary>
    ''' A string of up to 20 characters in the table; any value is accepted here, and no list of
    ''' allowed states is enforced by this class.
    ''' </summary>
    Private _Opcion_Estado As String
    Private _Modulo_Id As Integer
    Private _Modulo_Nombre As String
    ''' <summary>
    ''' Resets to 1900-01-01 in Initialize, and that value is what callers see when no request date
    ''' has been assigned.
    ''' </summary>
    Private _Opcion_Fec_Solicita As DateTime
    Private _Menu_Id As Integer
    Private _Menu_Nombre As String
    Private _Opcion_Id As Integer
    Private _Opcion_Nombre As String
    ''' <summary>
    ''' Both user fields are Integer and reset to 0, so a value of 0 marks a user that has not been
    ''' assigned.
    ''' </summary>
    Private _Usuario_Id As Integer
    Private _Usuario_Nombre As String
    ''' <summary>
    ''' The table declares 50 characters; the setter passes longer strings through unchanged.
    ''' </summary>
    Private _Opcion_Documento_Llave As String
    Private _Opcion_Documento_Referencia As String
    Private _Usuario_Autoriza As Integer
    Private _Opcion_Fec_Autoriza As DateTime
    Private _Opcion_Fec_Actualiza As DateTime
    ''' <summary>
    ''' Together with Opcion_Comentario below, this is one of two fields not in the numbered column
    ''' list above.
    ''' </summary>
    Private _Opcion_Documento_Validar As String
    ''' <summary>
    ''' Documented below as varchar(500); as with every other string here, no length check is made
    ''' before storing it.
    ''' </summary>
    Private _Opcion_Comentario As String

    'Propiedades de la tabla

    ' 001  Consecutivo int(11) Yes
    Public Property Consecutivo() As Integer
        Get
            Return _Consecutivo
        End Get
        Set(ByVal Value As Integer)
            ' All setters in this class store the incoming value unchanged, with no range, length
            ' or null check.
            _Consecutivo = Value
        End Set
    End Property
    ' 002  Opcion_Estado varchar(20) Yes
    Public Property Opcion_Estado() As String
        Get
            Return _Opcion_Estado
        End Get
        Set(ByVal Value As String)
            _Opcion_Estado = Value
        End Set
    End Property
    ' 003  Modulo_Id int(11) Yes
    Public Property Modulo_Id() As Integer
        Get
            Return _Modulo_Id
        End Get
        Set(ByVal Value As Integer)
            _Modulo_Id = Value
        End Set
    End Property
    ' 004  Modulo_Nombre varchar(250) Yes
    Public Property Modulo_Nombre() As String
        Get
            Return _Modulo_Nombre
        End Get
        Set(ByVal Value As String)
            _Modulo_Nombre = Value
        End Set
    End Property
    ' 005  Opcion_Fec_Solicita datetime Yes
    Public Property Opcion_Fec_Solicita() As DateTime
        Get
            Return _Opcion_Fec_Solicita
        End Get
        Set(ByVal Value As DateTime)
            _Opcion_Fec_Solicita = Value
        End Set
    End Property
    ' 006  Menu_Id int(11) Yes
    Public Property Menu_Id() As Integer
        Get
            Return _Menu_Id
        End Get
        Set(ByVal Value As Integer)
            _Menu_Id = Value
        End Set
    End Property
    ' 007  Menu_Nombre varchar(250) Yes
    Public Property Menu_Nombre() As String
        Get
            Return _Menu_Nombre
        End Get
        Set(ByVal Value As String)
            _Menu_Nombre = Value
        End Set
    End Property
    ' 008  Opcion_Id int(11) Yes
    Public Property Opcion_Id() As Integer
        Get
            Return _Opcion_Id
        End Get
        Set(ByVal Value As Integer)
            _Opcion_Id = Value
        End Set
    End Property
    ' 009  Opcion_Nombre varchar(250) Yes
    Public Property Opcion_Nombre() As String
        Get
            Return _Opcion_Nombre
        End Get
        Set(ByVal Value As String)
            _Opcion_Nombre = Value
        End Set
    End Property
    ' 010  Usuario_Id int(11) Yes
    Public Property Usuario_Id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal Value As Integer)
            _Usuario_Id = Value
        End Set
    End Property
    ' 011  Usuario_Nombre varchar(250) Yes
    Public Property Usuario_Nombre() As String
        Get
            Return _Usuario_Nombre
        End Get
        Set(ByVal Value As String)
            _Usuario_Nombre = Value
        End Set
    End Property
    ' 012  Opcion_Documento_Llave varchar(50) Yes
    Public Property Opcion_Documento_Llave() As String
        Get
            Return _Opcion_Documento_Llave
        End Get
        Set(ByVal Value As String)
            _Opcion_Documento_Llave = Value
        End Set
    End Property
    ' 013  Opcion_Documento_Referencia varchar(250) Yes
    Public Property Opcion_Documento_Referencia() As String
        Get
            Return _Opcion_Documento_Referencia
        End Get
        Set(ByVal Value As String)
            _Opcion_Documento_Referencia = Value
        End Set
    End Property
    ' 014  Usuario_Autoriza int(11) Yes
    Public Property Usuario_Autoriza() As Integer
        Get
            Return _Usuario_Autoriza
        End Get
        Set(ByVal Value As Integer)
            _Usuario_Autoriza = Value
        End Set
    End Property
    ' 015  Opcion_Fec_Autoriza datetime Yes
    Public Property Opcion_Fec_Autoriza() As DateTime
        Get
            Return _Opcion_Fec_Autoriza
        End Get
        Set(ByVal Value As DateTime)
            _Opcion_Fec_Autoriza = Value
        End Set
    End Property
    ' 016  Opcion_Fec_Actualiza datetime Yes
    Public Property Opcion_Fec_Actualiza() As DateTime
        Get
            Return _Opcion_Fec_Actualiza
        End Get
        Set(ByVal Value As DateTime)
            _Opcion_Fec_Actualiza = Value
        End Set
    End Property

    ' 017 Opcion_Documento_Validar Informacion para validar la opción
    Public Property Opcion_Documento_Validar() As String
        Get
            Return _Opcion_Documento_Validar
        End Get
        Set(ByVal Value As String)
            _Opcion_Documento_Validar = Value
        End Set
    End Property

    ' 018 Opcion_Comentario varchar(500)
    Public Property Opcion_Comentario() As String
        Get
            Return _Opcion_Comentario
        End Get
        Set(ByVal Value As String)
            ' The last property; like the others it simply replaces the stored comment, so
            ' assigning Nothing leaves Nothing until Initialize runs again.
            _Opcion_Comentario = Value
        End Set
    End Property

    ''' <summary>
    ''' Puts every field into a known default state: 0 for integers, empty strings for text and
    ''' 1900-01-01 for dates. Repeated calls give the same result, so it also serves to clear an
    ''' instance before it is reused.
    ''' </summary>
    Public Sub Initialize()
        _Consecutivo = 0
        _Opcion_Estado = ""
        _Modulo_Id = 0
        _Modulo_Nombre = ""
        ' The literal "1900/01/01" is converted to a DateTime implicitly at run time, which
        ' requires Option Strict to be off.
        _Opcion_Fec_Solicita = "1900/01/01"
        _Menu_Id = 0
        _Menu_Nombre = ""
        _Opcion_Id = 0
        _Opcion_Nombre = ""
        _Usuario_Id = 0
        _Usuario_Nombre = ""
        _Opcion_Documento_Llave = ""
        _Opcion_Documento_Referencia = ""
        _Usuario_Autoriza = 0
        _Opcion_Fec_Autoriza = "1900/01/01"
        ' All three date fields share the same 1900-01-01 default, so one comparison detects any
        ' unset date.
        _Opcion_Fec_Actualiza = "1900/01/01"
        _Opcion_Documento_Validar = ""
        ' Set to an empty string rather than Nothing, matching the other text fields, so code can
        ' use the value directly.
        _Opcion_Comentario = ""
    End Sub
End Class
End Namespace
