' Carries one process log entry: module and menu numbers, menu name, user number and an XML text
' payload. All five are held as plain pass-through properties. Initialize resets numbers to 0 and
' text to an empty string.
Namespace WELVAVEX.AccesoTablas
Public Class TRegBitacoraProceso

    '***********************************************************
    '*** DEFINICION DE ATRIBUTOS.    ***'
    '***********************************************************

    Private _Modulo_Id As Integer
    Public Property Modulo_Id() As Integer
        Get
            Return _Modulo_Id
        End Get
        Set(ByVal value As Integer)
            _Modulo_Id = value
        End Set
    End Property

    Private _Menu_Id As Integer
    Public Property Menu_Id() As Integer
        Get
            Return _Menu_Id
        End Get
        Set(ByVal value As Integer)
            _Menu_Id = value
        End Set
    End Property

    Private _Menu_Nombre As String
    Public Property Menu_Nombre() As String
        Get
            Return _Menu_Nombre
        End Get
        Set(ByVal value As String)
            _Menu_Nombre = value
        End Set
    End Property

    Private _Usuario_Id As Integer
    Public Property Usuario_Id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal value As Integer)
            _Usuario_Id = value
        End Set
    End Property

    ''' <summary>
    ''' The XML text is only stored. Nothing here parses or validates it, so any markup passes
    ''' through unchanged.
    ''' </summary>
    Private _XML As String
    Public Property XML() As String
        Get
            Return _XML
        End Get
        Set(ByVal value As String)
            _XML = value
        End Set
    End Property

    ''' <summary>
    ''' Before this runs, Menu_Nombre and XML are Nothing rather than empty strings.
    ''' </summary>
    Public Sub Initialize()
        _Modulo_Id = 0
        _Menu_Id = 0
        _Menu_Nombre = ""
        _Usuario_Id = 0
        _XML = ""
    End Sub

End Class
End Namespace
