' Links one article to one agreement as a mutable record holding the link's own id, both keys, and
' who changed it and when. Initialize resets all five fields.
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
Public Class TRegConvenioXArticulo

    Private _Id As Integer
    Private _Convenio_Id As Integer
    ''' <summary>
    ''' Articulo_Id is a String, unlike the Integer agreement id, so article codes keep their exact
    ''' text, including leading zeros, and reset to an empty string.
    ''' </summary>
    Private _Articulo_Id As String
    Private _Usuario_Id As Integer
    Private _Fec_Actualizacion As DateTime

    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal Value As Integer)
            _Id = Value
        End Set
    End Property
    Public Property Convenio_Id() As Integer
        Get
            Return _Convenio_Id
        End Get
        Set(ByVal Value As Integer)
            _Convenio_Id = Value
        End Set
    End Property
    Public Property Articulo_Id() As String
        Get
            Return _Articulo_Id
        End Get
        Set(ByVal Value As String)
            _Articulo_Id = Value
        End Set
    End Property

    Public Property Usuario_Id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal Value As Integer)
            _Usuario_Id = Value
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
    Public Sub Initialize()

        _Id = 0
        _Convenio_Id = 0
        _Articulo_Id = ""
        _Usuario_Id = 0
        ' The reset date becomes 1 January 1900 through string conversion, not Date.MinValue.
        _Fec_Actualizacion = "1900/01/01"

    End Sub

End Class
End Namespace
