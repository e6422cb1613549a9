' Holds one media item: a Long id, an integer type id, a name and a file text, through plain
' get/set properties. Initialize zeroes the numbers and sets both strings to empty, so the string
' members are not Nothing after it runs unless reassigned.
Namespace WELVAVEX.AccesoTablas

Public Class TRegMultimedia
#Region "Variables"
    ''' <summary>
    ''' ID is a Long, wider than the Integer Tipo_Id. Assigning ID to an Integer needs a conversion
    ''' that fails above 2,147,483,647.
    ''' </summary>
    Private _ID As Long
    Private _Tipo_Id As Integer
    Private _Nombre As String
    Private _Archivo As String

#End Region

#Region "Propiedades"
    Public Property ID() As Long
        Get
            Return _ID
        End Get
        Set(ByVal Value As Long)
            _ID = Value
        End Set
    End Property
    Public Property Tipo_Id() As Integer
        Get
            Return _Tipo_Id
        End Get
        Set(ByVal Value As Integer)
            _Tipo_Id = Value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property
    Public Property Archivo() As String
        Get
            Return _Archivo
        End Get
        Set(ByVal Value As String)
            _Archivo = Value
        End Set
    End Property

#End Region

#Region "Inicializar"
    Public Sub Initialize()
        _ID = 0
        _Tipo_Id = 0
        _Nombre = ""
        _Archivo = ""
    End Sub

#End Region
End Class
End Namespace
