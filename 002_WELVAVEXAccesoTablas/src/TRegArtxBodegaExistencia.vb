' Holds the Existencia value for one Articulo_Id at a Sucursal and Bodega, plus a Tipo string.
' Unlike the other record classes here, it sets its defaults in the constructor instead of an
' Initialize method.
Namespace WELVAVEX.AccesoTablas
Public Class TRegArtxBodegaExistencia

    ''' <summary>
    ''' Every new instance starts with empty strings and zero Existencia, so readers never find
    ''' Nothing in a string property unless a caller assigns it.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        _Sucursal = ""
        _Bodega = ""
        _Articulo_Id = ""
        _Tipo = ""
        _Existencia = 0
    End Sub
    Private _Tipo As String
    Public Property Tipo() As String
        Get
            Return _Tipo
        End Get
        Set(value As String)
            _Tipo = value
        End Set
    End Property
    Private _Sucursal As String
    Public Property Sucursal() As String
        Get
            Return _Sucursal
        End Get
        Set(ByVal Value As String)
            _Sucursal = Value
        End Set
    End Property

    Private _Bodega As String
    Public Property Bodega() As String
        Get
            Return _Bodega
        End Get
        Set(ByVal Value As String)
            _Bodega = Value
        End Set
    End Property

    Private _Articulo_Id As String
    Public Property Articulo_Id() As String
        Get
            Return _Articulo_Id
        End Get
        Set(ByVal Value As String)
            _Articulo_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' Double, so fractional quantities are kept, but exact equality comparisons can suffer from
    ''' binary rounding.
    ''' </summary>
    Private _Existencia As Double
    Public Property Existencia() As Double
        Get
            Return _Existencia
        End Get
        Set(ByVal Value As Double)
            _Existencia = Value
        End Set
    End Property

End Class
End Namespace
