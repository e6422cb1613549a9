' Describes one alert definition: an Id, plus Nombre, Color and Mensaje as text, and three flags
' for sales detail, article search and article scan. Defaults are set in the constructor rather
' than in an Initialize method. Every new instance therefore starts with Id zero, empty strings
' and all three flags False, with no further call required.
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas
Public Class TRegFacturaAlerta

#Region "Variables Locales para las Propiedades"
    Private _Id As Int32
    Private _Nombre As String
    ''' <summary>
    ''' Color is kept as free text; nothing here parses or validates it.
    ''' </summary>
    Private _Color As String
    Private _Mensaje As String
    Private _IncluirEnDetalleVenta As Boolean
    Private _Busqueda_Articulo As Boolean
    Private _Escaneo_Articulo As Boolean
#End Region

#Region "Propiedades"

    Property Id() As Int32
        Get
            Id = _Id
        End Get
        Set(ByVal value As Int32)
            _Id = value
        End Set
    End Property

    Property Nombre() As String
        Get
            Nombre = _Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
        End Set
    End Property

    Property Color() As String
        Get
            Color = _Color
        End Get
        Set(ByVal value As String)
            _Color = value
        End Set
    End Property

    Property Mensaje() As String
        Get
            Mensaje = _Mensaje
        End Get
        Set(ByVal value As String)
            _Mensaje = value
        End Set
    End Property
    Property IncluirEnDetalleVenta() As Boolean
        Get
            IncluirEnDetalleVenta = _IncluirEnDetalleVenta
        End Get
        Set(ByVal value As Boolean)
            _IncluirEnDetalleVenta = value
        End Set
    End Property
    Property Busqueda_Articulo() As Boolean
        Get
            Busqueda_Articulo = _Busqueda_Articulo
        End Get
        Set(ByVal value As Boolean)
            _Busqueda_Articulo = value
        End Set
    End Property
    Property Escaneo_Articulo() As Boolean
        Get
            Escaneo_Articulo = _Escaneo_Articulo
        End Get
        Set(ByVal value As Boolean)
            _Escaneo_Articulo = value
        End Set
    End Property

#End Region

#Region "Funciones Generales"

    ''' <summary>
    ''' There is no reset method, so reusing an instance means assigning each property again or
    ''' creating a new one.
    ''' </summary>
    Public Sub New()
        _Id = 0
        _Nombre = ""
        _Color = ""
        _Mensaje = ""
        _IncluirEnDetalleVenta = False
        _Escaneo_Articulo = False
        _Busqueda_Articulo = False

    End Sub

#End Region

End Class
End Namespace
