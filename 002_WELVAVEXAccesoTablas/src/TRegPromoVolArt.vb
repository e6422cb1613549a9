' Holds one article entry of a volume promotion for a company. It carries the Promocion_Id, the
' article code as text, an update time and a Consecutivo number. Initialize resets every field so
' one instance can be refilled for another row.
Namespace WELVAVEX.AccesoTablas
Public Class TRegPromoVolArt
    ' [ Private Members ]
    Private _Emp_Id             As Integer
    Private _Promocion_Id       As Integer
    ''' <summary>
    ''' The article code is text rather than a number, so Initialize sets it to an empty string
    ''' instead of leaving it null.
    ''' </summary>
    Private _Articulo_Id        As String
    Private _Fecha_Actualizacion As DateTime
    ''' <summary>
    ''' A plain Integer carried with the row. Nothing in this class generates it or checks it for
    ''' uniqueness.
    ''' </summary>
    Private _Consecutivo        As Integer


    ' [ Constructors ]
    Public Sub New()

    End Sub

    ' [ Properties ]
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Promocion_Id() As Integer
        Get
            Return _Promocion_Id
        End Get
        Set(ByVal value As Integer)
            _Promocion_Id = value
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

    Public Property Fecha_Actualizacion() As DateTime
        Get
            Return _Fecha_Actualizacion
        End Get
        Set(ByVal value As DateTime)
            _Fecha_Actualizacion = value
        End Set
    End Property

    Public Property Consecutivo() As Integer
        Get
            Return _Consecutivo
        End Get
        Set(ByVal value As Integer)
            _Consecutivo = value
        End Set
    End Property
   
    ' [ Methods ]

    '  Initialize: Initializes the record object.
    Sub Initialize()
        ' Assigning Nothing sets the numeric fields to 0, and the article code becomes empty text.
        _Emp_Id             = Nothing
        _Promocion_Id       = Nothing
        _Articulo_Id        = ""
        _Consecutivo        = Nothing

        ' Gives the date a fixed placeholder value, parsed from the string by VB's run-time
        ' conversion, matching the other record classes.
        _Fecha_Actualizacion = CType("1900/01/01", Date)

    End Sub ' Initialize

End Class
End Namespace
