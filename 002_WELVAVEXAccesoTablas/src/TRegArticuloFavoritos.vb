' Holds one row that links an article to a company, category and user, with the article's display
' order, an update date and a consecutive number. The properties pass values through without
' checks. The other Initialize methods reset dates to a fixed 1900 date, but this one stamps the
' current local time.
Namespace WELVAVEX.AccesoTablas
Public Class TRegArticuloFavoritos
    Private _Emp_Id As Integer
    Private _Categoria_Id As Integer
    Private _Articulo_Id As String
    Private _Articulo_Orden As Integer
    Private _Articulo_Fec_Actualizacion As Date
    Private _Usuario_Id As Integer
    Private _Consecutivo As Integer


    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Categoria_Id() As Integer
        Get
            Return _Categoria_Id
        End Get
        Set(value As Integer)
            _Categoria_Id = value
        End Set
    End Property

    Public Property Articulo_Id() As String
        Get
            Return _Articulo_Id
        End Get
        Set(value As String)
            _Articulo_Id = value
        End Set
    End Property

    Public Property Articulo_Orden() As Integer
        Get
            Return _Articulo_Orden
        End Get
        Set(value As Integer)
            _Articulo_Orden = value
        End Set
    End Property

    Public Property Articulo_Fec_Actualizacion() As Date
        Get
            Return _Articulo_Fec_Actualizacion
        End Get
        Set(value As Date)
            _Articulo_Fec_Actualizacion = value
        End Set
    End Property

    Public Property Usuario_Id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(value As Integer)
            _Usuario_Id = value
        End Set
    End Property
    Public Property Consecutivo() As Integer
        Get
            Return _Consecutivo
        End Get
        Set(value As Integer)
            _Consecutivo = value
        End Set
    End Property

    ''' <summary>
    ''' This must be called explicitly because New does not call it. Before it runs, the article id
    ''' is Nothing and the date is Date.MinValue.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Categoria_Id = 0
        _Articulo_Id = String.Empty
        _Articulo_Orden = 0
        ' Now is read when Initialize runs. Two records reset a moment apart therefore get
        ' different dates, and the value follows the machine's local clock and time zone.
        _Articulo_Fec_Actualizacion = Now
        _Usuario_Id = 0
        _Consecutivo = 0
    End Sub

End Class
End Namespace
