' Carries one accounting catalog row as private fields behind pass-through properties, plus the
' public field Cadena. Initialize resets the fields behind the properties so the object can be
' reused. It does not touch Cadena, which keeps whatever was last assigned, or 0 on a new
' instance.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCatalogoConta
    Private _Empresa As Long
    ''' <summary>
    ''' ID is text, unlike Empresa, Tipo, Nivel and Estado, so ordering and comparison on it are
    ''' string-based: "10" sorts before "9".
    ''' </summary>
    Private _ID As String
    Private _Cuenta As String
    Private _Nombre As String
    Private _Padres As String
    Private _Tipo As Long
    Private _Nivel As Long
    Private _Estado As Long
    Private _Actualizacion As Date

    ''' <summary>
    ''' Cadena is a plain field with no backing property. It is read and written directly, and
    ''' Initialize leaves it as it is.
    ''' </summary>
    Public Cadena As Integer
    Public Property Empresa As Long
        Set(value As Long)
            _Empresa = value
        End Set

        Get
            Return _Empresa
        End Get
    End Property
    Public Property ID As String
        Set(value As String)
            _ID = value
        End Set

        Get
            Return _ID
        End Get

    End Property
    Public Property Cuenta As String
        Set(value As String)
            _Cuenta = value
        End Set

        Get
            Return _Cuenta
        End Get
    End Property
    Public Property Nombre As String
        Set(value As String)
            _Nombre = value
        End Set

        Get
            Return _Nombre
        End Get
    End Property

    Public Property Padres As String
        Set(value As String)
            _Padres = value
        End Set

        Get
            Return _Padres
        End Get
    End Property


    Public Property Tipo As Long
        Set(value As Long)
            _Tipo = value
        End Set

        Get
            Return _Tipo
        End Get
    End Property

    Public Property Nivel As Long
        Set(value As Long)
            _Nivel = value
        End Set

        Get
            Return _Nivel
        End Get
    End Property
    Public Property Estado As Long
        Set(value As Long)
            _Estado = value
        End Set

        Get
            Return _Estado
        End Get
    End Property

    Public Property Actualizacion As Date
        Set(value As Date)
            _Actualizacion = value
        End Set

        Get
            Return _Actualizacion
        End Get
    End Property
    Public Sub Initialize()
        _Empresa = 0
        _ID = 0
        _Cuenta = ""
        _Nombre = ""
        _Padres = ""
        _Tipo = 0
        _Nivel = 0
        _Estado = 0
        ' Actualizacion gets the same 1900-01-01 starting date the other record classes use, not
        ' Date's default.
        _Actualizacion = CDate("1900/01/01")


    End Sub
End Class
End Namespace
