' Holds the settings of one Autorizador_Id for one Cadena_Id. These are login texts, two URL
' texts, a terminal, Integer Banco and Agencia codes, a channel, an active flag, two timeout
' counters and a flag for Recargas confirmation. Each property stores and returns its field
' unchanged, with no validation of URLs or ranges. Initialize puts every field into a blank state
' of zeros, String.Empty, False, and a fixed 1900 date for Fec_Actualizacion.
Namespace WELVAVEX.AccesoTablas
Public Class TRegAutorizadorServicioXCadena

    Private _Emp_Id As Integer

    Private _Autorizador_Id As Integer

    Private _Cadena_Id As Integer

    Private _Cadena_Nombre As String

    Private _Autorizador_Usuario As String

    ''' <summary>
    ''' Autorizador_Clave is kept as a plain String and returned exactly as stored; nothing in the
    ''' class transforms it.
    ''' </summary>
    Private _Autorizador_Clave As String

    Private _Autorizador_URL As String

    Private _Autorizador_Terminal As String

    ''' <summary>
    ''' Autorizador_Banco and Autorizador_Agencia are Integer codes, unlike the text fields around
    ''' them, so leading zeros are not preserved.
    ''' </summary>
    Private _Autorizador_Banco As Integer

    Private _Autorizador_Agencia As Integer

    Private _Autorizador_Canal As String

    Private _Autorizador_Activo As Boolean

    Private _Fec_Actualizacion As Date

    ''' <summary>
    ''' Both timeout fields are Integer with no range check, so zero or negative values pass
    ''' through. After Initialize alone, a caller reading them gets 0.
    ''' </summary>
    Private _Autorizador_TimeOut As Integer

    Private _Autorizador_Intentos_TimeOut As Integer

    Private _Autorizador_Activa_Confirmacion_Recargas As Boolean

    ''' <summary>
    ''' Autorizador_URL_Paquetes is a second URL text, separate from Autorizador_URL. Each is set
    ''' and read on its own, and neither defaults to the other.
    ''' </summary>
    Private _Autorizador_URL_Paquetes As String

#Region "Campos"

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property

    Public Property Autorizador_Id() As Integer
        Get
            Return Me._Autorizador_Id
        End Get
        Set(ByVal value As Integer)
            Me._Autorizador_Id = value
        End Set
    End Property

    Public Property Cadena_Id() As Integer
        Get
            Return Me._Cadena_Id
        End Get
        Set(ByVal value As Integer)
            Me._Cadena_Id = value
        End Set
    End Property

    Public Property Autorizador_Usuario() As String
        Get
            Return Me._Autorizador_Usuario
        End Get
        Set(ByVal value As String)
            Me._Autorizador_Usuario = value
        End Set
    End Property

    Public Property Autorizador_Clave() As String
        Get
            Return Me._Autorizador_Clave
        End Get
        Set(ByVal value As String)
            Me._Autorizador_Clave = value
        End Set
    End Property

    Public Property Autorizador_URL() As String
        Get
            Return Me._Autorizador_URL
        End Get
        Set(ByVal value As String)
            Me._Autorizador_URL = value
        End Set
    End Property

    Public Property Autorizador_Terminal() As String
        Get
            Return Me._Autorizador_Terminal
        End Get
        Set(ByVal value As String)
            Me._Autorizador_Terminal = value
        End Set
    End Property

    Public Property Autorizador_Banco() As Integer
        Get
            Return Me._Autorizador_Banco
        End Get
        Set(ByVal value As Integer)
            Me._Autorizador_Banco = value
        End Set
    End Property

    Public Property Autorizador_Agencia() As Integer
        Get
            Return Me._Autorizador_Agencia
        End Get
        Set(ByVal value As Integer)
            Me._Autorizador_Agencia = value
        End Set
    End Property

    Public Property Autorizador_Canal() As String
        Get
            Return Me._Autorizador_Canal
        End Get
        Set(ByVal value As String)
            Me._Autorizador_Canal = value
        End Set
    End Property

    Public Property Autorizador_Activo() As Boolean
        Get
            Return Me._Autorizador_Activo
        End Get
        Set(ByVal value As Boolean)
            Me._Autorizador_Activo = value
        End Set
    End Property

    Public Property Fec_Actualizacion() As Date
        Get
            Return Me._Fec_Actualizacion
        End Get
        Set(ByVal value As Date)
            Me._Fec_Actualizacion = value
        End Set
    End Property

    Public Property Autorizador_TimeOut() As Integer
        Get
            Return Me._Autorizador_TimeOut
        End Get
        Set(ByVal value As Integer)
            Me._Autorizador_TimeOut = value
        End Set
    End Property

    Public Property Autorizador_Intentos_TimeOut() As Integer
        Get
            Return Me._Autorizador_Intentos_TimeOut
        End Get
        Set(ByVal value As Integer)
            Me._Autorizador_Intentos_TimeOut = value
        End Set
    End Property

    Public Property Autorizador_Activa_Confirmacion_Recargas() As Boolean
        Get
            Return Me._Autorizador_Activa_Confirmacion_Recargas
        End Get
        Set(ByVal value As Boolean)
            Me._Autorizador_Activa_Confirmacion_Recargas = value
        End Set
    End Property

    ''' <summary>
    ''' The Cadena_Nombre property is declared apart from its field near the top; this placement
    ''' does not affect behavior.
    ''' </summary>
    Public Property Cadena_Nombre() As String
        Get
            Return Me._Cadena_Nombre
        End Get
        Set(ByVal value As String)
            Me._Cadena_Nombre = value
        End Set
    End Property

    Public Property Autorizador_URL_Paquetes() As String
        Get
            Return Me._Autorizador_URL_Paquetes
        End Get
        Set(ByVal value As String)
            Me._Autorizador_URL_Paquetes = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Resets all seventeen fields. A new instance without this call has Nothing in its String
    ''' fields and Date.MinValue in Fec_Actualizacion.
    ''' </summary>
    Public Sub Initialize()

        _Emp_Id = 0

        _Autorizador_Id = 0

        _Cadena_Id = 0

        _Autorizador_Usuario = String.Empty
        _Cadena_Nombre = String.Empty

        _Autorizador_Clave = String.Empty

        _Autorizador_URL = String.Empty

        _Autorizador_URL_Paquetes = String.Empty

        _Autorizador_Terminal = String.Empty

        _Autorizador_Banco = 0

        _Autorizador_Agencia = 0

        _Autorizador_Canal = String.Empty

        ' The reset record is inactive, so Autorizador_Activo must be set to True explicitly for a
        ' record built in code.
        _Autorizador_Activo = False

        ' The string is implicitly converted to the Date 1 January 1900, the reset value used here
        ' in place of Now.
        _Fec_Actualizacion = "1900/01/01"

        _Autorizador_TimeOut = 0

        _Autorizador_Intentos_TimeOut = 0

        _Autorizador_Activa_Confirmacion_Recargas = False

    End Sub

End Class
End Namespace
