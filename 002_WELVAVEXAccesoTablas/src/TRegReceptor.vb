' Holds a TRegReceptor record: its identification, names, location codes, phone, fax and e-mail, a
' formatted copy of the identification number and a format code. Every field is a String except
' Id, which is Int64, and Identificacion_Formato, which is Integer. Codes held as text keep their
' leading zeros and compare as strings. No property validates or converts its value.
Namespace WELVAVEX.AccesoTablas
Public Class TRegReceptor
    Private _Id As Int64
    Public Property Id() As Int64
        Get
            Return _Id
        End Get
        Set(ByVal value As Int64)
            _Id = value
        End Set
    End Property

    Private _Nombre As String
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
        End Set
    End Property

    Private _TipoIdentificacion As String
    Public Property TipoIdentificacion() As String
        Get
            Return _TipoIdentificacion
        End Get
        Set(ByVal value As String)
            _TipoIdentificacion = value
        End Set
    End Property

    Private _NumIdentificacion As String
    Public Property NumIdentificacion() As String
        Get
            Return _NumIdentificacion
        End Get
        Set(ByVal value As String)
            _NumIdentificacion = value
        End Set
    End Property

    ''' <summary>
    ''' Separate from NumIdentificacion. Both can be set at once, and the class does not choose
    ''' between them.
    ''' </summary>
    Private _NumIdentificacionExtranjero As String
    Public Property NumIdentificacionExtranjero() As String
        Get
            Return _NumIdentificacionExtranjero
        End Get
        Set(ByVal value As String)
            _NumIdentificacionExtranjero = value
        End Set
    End Property

    Private _NombreComercial As String
    Public Property NombreComercial() As String
        Get
            Return _NombreComercial
        End Get
        Set(ByVal value As String)
            _NombreComercial = value
        End Set
    End Property

    ''' <summary>
    ''' String here, while TRegProvincia.IdProvincia is an Integer, so matching the two needs a
    ''' conversion.
    ''' </summary>
    Private _IdProvincia As String
    Public Property IdProvincia() As String
        Get
            Return _IdProvincia
        End Get
        Set(ByVal value As String)
            _IdProvincia = value
        End Set
    End Property

    Private _IdCanton As String
    Public Property IdCanton() As String
        Get
            Return _IdCanton
        End Get
        Set(ByVal value As String)
            _IdCanton = value
        End Set
    End Property

    Private _IdDistrito As String
    Public Property IdDistrito() As String
        Get
            Return _IdDistrito
        End Get
        Set(ByVal value As String)
            _IdDistrito = value
        End Set
    End Property

    Private _IdBarrio As String
    Public Property IdBarrio() As String
        Get
            Return _IdBarrio
        End Get
        Set(ByVal value As String)
            _IdBarrio = value
        End Set
    End Property

    Private _OtrasSenas As String
    Public Property OtrasSenas() As String
        Get
            Return _OtrasSenas
        End Get
        Set(ByVal value As String)
            _OtrasSenas = value
        End Set
    End Property

    ''' <summary>
    ''' The country code is kept apart from the number for both phone and fax, each as text, so the
    ''' caller that joins them decides the separator.
    ''' </summary>
    Private _CodigoPaisTel As String
    Public Property CodigoPaisTel() As String
        Get
            Return _CodigoPaisTel
        End Get
        Set(ByVal value As String)
            _CodigoPaisTel = value
        End Set
    End Property

    Private _NumeroTel As String
    Public Property NumeroTel() As String
        Get
            Return _NumeroTel
        End Get
        Set(ByVal value As String)
            _NumeroTel = value
        End Set
    End Property

    Private _CodigoPaisFax As String
    Public Property CodigoPaisFax() As String
        Get
            Return _CodigoPaisFax
        End Get
        Set(ByVal value As String)
            _CodigoPaisFax = value
        End Set
    End Property

    Private _NumeroFax As String
    Public Property NumeroFax() As String
        Get
            Return _NumeroFax
        End Get
        Set(ByVal value As String)
            _NumeroFax = value
        End Set
    End Property

    Private _CorreoElectronico As String
    Public Property CorreoElectronico() As String
        Get
            Return _CorreoElectronico
        End Get
        Set(ByVal value As String)
            _CorreoElectronico = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the number after formatting. It is not rebuilt when NumIdentificacion changes, so the
    ''' caller must keep the two in step.
    ''' </summary>
    Private _NumIdentificacion_Con_Formato As String
    Public Property NumIdentificacion_Con_Formato() As String
        Get
            Return _NumIdentificacion_Con_Formato
        End Get
        Set(value As String)
            _NumIdentificacion_Con_Formato = value
        End Set
    End Property

    Private _Identificacion_Formato As Integer
    Public Property Identificacion_Formato() As Integer
        Get
            Return _Identificacion_Formato
        End Get
        Set(value As Integer)
            _Identificacion_Formato = value
        End Set
    End Property

    ''' <summary>
    ''' Blanks every string and zeroes Id, but sets Identificacion_Formato to 1, so an initialized
    ''' record starts with format 1 rather than 0.
    ''' </summary>
    Public Sub Initialize()
        _Id = 0
        _Nombre = ""
        _TipoIdentificacion = ""
        _NumIdentificacion = ""
        _NumIdentificacionExtranjero = ""
        _NombreComercial = ""
        _IdProvincia = ""
        _IdCanton = ""
        _IdDistrito = ""
        _IdBarrio = ""
        _OtrasSenas = ""
        _CodigoPaisTel = ""
        _NumeroTel = ""
        _CodigoPaisFax = ""
        _NumeroFax = ""
        _CorreoElectronico = ""
        _NumIdentificacion_Con_Formato = ""
        _Identificacion_Formato = 1
    End Sub
End Class
End Namespace
