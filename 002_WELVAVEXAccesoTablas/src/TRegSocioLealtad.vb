' Holds one loyalty member's contact details: a Long id, name, phone and e-mail, plus an error
' message string. The properties store text as given with no format check. Initialize sets the id
' to 0 and all text to empty strings.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSocioLealtad

#Region "Variables Locales"

    Private _Id As Long
    Private _Nombre As String
    Private _Telefono As String
    Private _Correo As String
    ''' <summary>
    ''' Error text carried on the same record as the member data. An empty value after Initialize
    ''' means none has been set since.
    ''' </summary>
    Private _Msg_Error As String

#End Region

#Region "Propiedades"
    Property Id() As Long
        Get
            Return _Id
        End Get
        Set(ByVal value As Long)
            _Id = value
        End Set
    End Property

    Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
        End Set
    End Property

    Property Telefono() As String
        Get
            Return _Telefono
        End Get
        Set(ByVal value As String)
            _Telefono = value
        End Set
    End Property

    Property Correo() As String
        Get
            Return _Correo
        End Get
        Set(ByVal value As String)
            _Correo = value
        End Set
    End Property

    Property Msg_Error() As String
        Get
            Return _Msg_Error
        End Get
        Set(ByVal value As String)
            _Msg_Error = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Text fields become empty strings rather than Nothing, so string operations on them after a
    ''' reset do not fail.
    ''' </summary>
    Public Sub Initialize()
        _Id = 0
        _Nombre = ""
        _Telefono = ""
        _Correo = ""
        _Msg_Error = ""
    End Sub
End Class
End Namespace
