' Records a rating for an article within an order: a score, a comment and a date, as plain
' properties with no checks.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoCalificacionArticuloOrden
    ''' <summary>
    ''' The order number is a Long, so it can hold values beyond the Integer range used by the keys
    ''' of other records in this namespace.
    ''' </summary>
    Private _Orden As Long
    Private _Articulo As String
    ''' <summary>
    ''' The score accepts any integer, and no range is enforced here.
    ''' </summary>
    Private _Puntuacion As Integer
    Private _Comentario As String
    Private _Fecha As Date
  
    Public Property Orden() As Long
        Get
            Return Me._Orden
        End Get
        Set(ByVal Value As Long)
            Me._Orden = Value
        End Set
    End Property
   
    Public Property Puntuacion() As Integer
        Get
            Return Me._Puntuacion
        End Get
        Set(ByVal Value As Integer)
            Me._Puntuacion = Value
        End Set
    End Property
    Public Property Articulo() As String
        Get
            Return Me._Articulo
        End Get
        Set(ByVal Value As String)
            Me._Articulo = Value
        End Set
    End Property
    Public Property Comentario() As String
        Get
            Return Me._Comentario
        End Get
        Set(ByVal Value As String)
            Me._Comentario = Value
        End Set
    End Property

    Public Property Fecha() As Date
        Get
            Return Me._Fecha
        End Get
        Set(ByVal Value As Date)
            Me._Fecha = Value
        End Set
    End Property
    Public Sub Initialize()
        Me._Orden = 0
        Me._Articulo = ""
        Me._Puntuacion = 0
        Me._Comentario = ""
        ' The string literal becomes the Date 1 January 1900 through implicit conversion, and
        ' serves as the empty date.
        Me._Fecha = "1900/01/01"
    End Sub
End Class
End Namespace
