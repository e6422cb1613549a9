' Carries the settings of one update source keyed by company, branch and module ids, each exposed
' as a read-write property over its own field. Those settings are an address string, force and
' active flags, an ftp flag, a user name and password, and a last-update date. Initialize resets
' only part of that state, so a reused instance can keep values from earlier use.
Namespace WELVAVEX.AccesoTablas
Public Class TRegDatosActualizador
    Private _Emp_Id As Integer
    Private _Suc_id As Integer
    Private _Modulo_Id As Integer
    Private _URLActualizador As String
    Private _ForzarActualizacion As Boolean
    Private _Activo As Boolean
    Private _ftp As Boolean
    Private _Usuario As String
    Private _Password As String
    Private _Fec_Actualizacion As Date


    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Suc_id() As Integer
        Get
            Return _Suc_id
        End Get
        Set(value As Integer)
            _Suc_id = value
        End Set
    End Property

    Public Property Modulo_Id() As Integer
        Get
            Return _Modulo_Id
        End Get
        Set(value As Integer)
            _Modulo_Id = value
        End Set
    End Property

    Public Property URLActualizador() As String
        Get
            Return _URLActualizador
        End Get
        Set(value As String)
            _URLActualizador = value
        End Set
    End Property

    Public Property ForzarActualizacion() As Boolean
        Get
            Return _ForzarActualizacion
        End Get
        Set(value As Boolean)
            _ForzarActualizacion = value
        End Set
    End Property

    Public Property Activo() As Boolean
        Get
            Return _Activo
        End Get
        Set(value As Boolean)
            _Activo = value
        End Set
    End Property

    Public Property Ftp() As Boolean
        Get
            Return _ftp
        End Get
        Set(value As Boolean)
            _ftp = value
        End Set
    End Property

    Public Property Usuario() As String
        Get
            Return _Usuario
        End Get
        Set(value As String)
            _Usuario = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(value As String)
            _Password = value
        End Set
    End Property

    ''' <summary>
    ''' Until a value is assigned this holds Date.MinValue, not the value Initialize sets. Code
    ''' testing for an unset date must therefore know which path created the object.
    ''' </summary>
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property

    ''' <summary>
    ''' Resets seven of the ten fields. Ftp, Usuario and Password keep whatever they held before,
    ''' which on a new instance is False and Nothing.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_id = 0
        _Modulo_Id = 0
        _URLActualizador = ""
        _ForzarActualizacion = False
        _Activo = False
        ' Visual Basic's implicit conversion turns the string into a Date, which compiles only
        ' with Option Strict Off and parses by the current culture's rules.
        _Fec_Actualizacion = "1900/01/01"
    End Sub

End Class
End Namespace
