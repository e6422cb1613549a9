' Holds a bonus header: company, bonus id, article, quantity, a start and end date, the entering
' user, timestamps, and an optional list of TRegBonificacionDetalle lines. The header and each
' detail line carry their own Emp_id and Bonificacion_id. Nothing here keeps those keys in step,
' so whoever builds the list must copy them. Initialize resets the scalar fields to zero, empty
' text or the 1900 sentinel, and drops the detail list.
Namespace WELVAVEX.AccesoTablas
Public Class TRegBonificacion
    Private _Emp_id As Integer
    Private _Bonificacion_id As Integer
    Private _Articulo_Id As String
    Private _Articulo_Nombre As String
    ''' <summary>
    ''' Stored as Double, so fractional quantities such as 2.5 are kept as given.
    ''' </summary>
    Private _Cantidad As Double
    ''' <summary>
    ''' Fecha_Inicio and Fecha_Fin are stored as given, and no check keeps the start at or before
    ''' the end.
    ''' </summary>
    Private _Fecha_Inicio As DateTime
    Private _Fecha_Fin As DateTime
    Private _Usuario_id As Integer
    Private _Fecha_Ingreso As DateTime
    Private _Fec_Actualizacion As DateTime

    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(ByVal value As Integer)
            _Emp_id = value
        End Set
    End Property

    Public Property Bonificacion_id() As Integer
        Get
            Return _Bonificacion_id
        End Get
        Set(ByVal value As Integer)
            _Bonificacion_id = value
        End Set
    End Property

    Public Property Articulo_Id() As String
        Get
            Return _Articulo_Id
        End Get
        Set(ByVal value As String)
            _Articulo_Id = value
        End Set
    End Property

    Public Property Articulo_Nombre() As String
        Get
            Return _Articulo_Nombre
        End Get
        Set(ByVal value As String)
            _Articulo_Nombre = value
        End Set
    End Property

    Public Property Cantidad() As Double
        Get
            Return _Cantidad
        End Get
        Set(ByVal value As Double)
            _Cantidad = value
        End Set
    End Property

    Public Property Fecha_Inicio() As DateTime
        Get
            Return _Fecha_Inicio
        End Get
        Set(ByVal value As DateTime)
            _Fecha_Inicio = value
        End Set
    End Property

    Public Property Fecha_Fin() As DateTime
        Get
            Return _Fecha_Fin
        End Get
        Set(ByVal value As DateTime)
            _Fecha_Fin = value
        End Set
    End Property

    Public Property Usuario_id() As Integer
        Get
            Return _Usuario_id
        End Get
        Set(ByVal value As Integer)
            _Usuario_id = value
        End Set
    End Property

    Public Property Fecha_Ingreso() As DateTime
        Get
            Return _Fecha_Ingreso
        End Get
        Set(ByVal value As DateTime)
            _Fecha_Ingreso = value
        End Set
    End Property

    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal value As DateTime)
            _Fec_Actualizacion = value
        End Set
    End Property

    ''' <summary>
    ''' The getter and setter pass the List object by reference. Items added through Detalles
    ''' therefore change this record's own list, with no copy made.
    ''' </summary>
    Private _Detalles As List(Of TRegBonificacionDetalle)

    Public Property Detalles() As List(Of TRegBonificacionDetalle)
        Get
            Return _Detalles
        End Get
        Set(ByVal value As List(Of TRegBonificacionDetalle))
            _Detalles = value
        End Set
    End Property

    ''' <summary>
    ''' Resets all eleven fields, including the detail list, so a reused instance loses its previous
    ''' lines.
    ''' </summary>
    Public Sub Initialize()
        _Emp_id = 0
        _Bonificacion_id = 0
        _Articulo_Id = ""
        _Articulo_Nombre = ""
        _Cantidad = 0
        ' Both ends of the range become 1 January 1900, so after Initialize the range starts and
        ' ends on the same sentinel day.
        _Fecha_Inicio = "1900/01/01"
        _Fecha_Fin = "1900/01/01"
        _Usuario_id = 0
        _Fecha_Ingreso = "1900/01/01"
        _Fec_Actualizacion = "1900/01/01"
        ' Detalles becomes Nothing, not an empty list. Callers must assign a new List before
        ' calling Add; otherwise Add raises a NullReferenceException.
        _Detalles = Nothing

    End Sub

End Class
End Namespace
