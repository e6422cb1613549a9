' Holds one entry of a sale's state history: its ID, the sale id (exposed through the Venta
' property), the state text, the date and a comment. The values are passed through as given, and
' Initialize supplies the starting values.
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoVentaEstadoHistorico
    Private _ID As Integer
    Private _Venta_Id As Long
    Private _Estado As String
    Private _Fecha As Date
    Private _Comentario As String


    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property

    ''' <summary>
    ''' The Venta property reads and writes _Venta_Id, so the sale id is exposed under the name
    ''' Venta.
    ''' </summary>
    Public Property Venta() As Long
        Get
            Return _Venta_Id
        End Get
        Set(ByVal value As Long)
            _Venta_Id = value
        End Set
    End Property

    Public Property Estado() As String
        Get
            Return _Estado
        End Get
        Set(ByVal value As String)
            _Estado = value
        End Set
    End Property

    Public Property Fecha() As Date
        Get
            Return _Fecha
        End Get
        Set(ByVal value As Date)
            _Fecha = value
        End Set
    End Property

    Public Property Comentario() As String
        Get
            Return _Comentario
        End Get
        Set(ByVal value As String)
            _Comentario = value
        End Set
    End Property


    ''' <summary>
    ''' The integer 0 becomes the text "0" in _Estado, and the string "1900/01/01" is converted to a
    ''' Date on assignment. A reset entry therefore has Estado "0" and a date of 1 January 1900, not
    ''' Date.MinValue.
    ''' </summary>
    Public Sub Initialize()
        _ID = 0
        _Venta_Id = 0
        _Estado = 0
        _Fecha = "1900/01/01"
        _Comentario = ""
    End Sub
End Class
End Namespace
