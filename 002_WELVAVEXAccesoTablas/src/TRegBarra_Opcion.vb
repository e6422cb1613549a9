' Holds one option of a bar as text fields plus an update timestamp. It has no logic beyond
' getters, setters and a reset. Callers either fill the properties directly or call Initialize
' first, which replaces the type defaults with empty strings and a fixed sentinel date.
Namespace WELVAVEX.AccesoTablas
Public Class TRegBarra_Opcion
    ''' <summary>
    ''' The class has no constructor, so every String field stays Nothing until Initialize or a
    ''' setter assigns it.
    ''' </summary>
    Private _Nombre As String
    Private _FX As String
    Private _Barra As String
    Private _Texto As String
    ''' <summary>
    ''' The value is kept as text, not as a number, so any conversion to an image index happens in
    ''' the caller.
    ''' </summary>
    Private _ImageIndex As String
    Private _ToolTip As String
    Private _Fec_Actualizacion As DateTime

    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property

    Public Property FX() As String
        Get
            Return _FX
        End Get
        Set(ByVal Value As String)
            _FX = Value
        End Set
    End Property

    Public Property Barra() As String
        Get
            Return _Barra
        End Get
        Set(ByVal Value As String)
            _Barra = Value
        End Set
    End Property

    Public Property Texto() As String
        Get
            Return _Texto
        End Get
        Set(ByVal Value As String)
            _Texto = Value
        End Set
    End Property

    Public Property ImageIndex() As String
        Get
            Return _ImageIndex
        End Get
        Set(ByVal Value As String)
            _ImageIndex = Value
        End Set
    End Property

    Public Property ToolTip() As String
        Get
            Return _ToolTip
        End Get
        Set(ByVal Value As String)
            _ToolTip = Value
        End Set
    End Property

    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets all seven fields. After this, the strings read as "" instead of Nothing and the date
    ''' is the 1900 sentinel.
    ''' </summary>
    Public Sub Initialize()
        _Nombre = ""
        _FX = ""
        _Barra = ""
        _Texto = ""
        _ImageIndex = ""
        _ToolTip = ""
        ' The String literal becomes a Date through Visual Basic's implicit conversion, which
        ' needs Option Strict Off. The result is 1 January 1900, not DateTime.MinValue.
        _Fec_Actualizacion = "1900/01/01"
    End Sub

End Class
End Namespace
