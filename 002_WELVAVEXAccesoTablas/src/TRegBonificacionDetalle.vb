' Holds one detail line of a bonus: the company and bonus keys, the bonused article's id and name,
' the bonused quantity and an update timestamp. Instances are the elements of
' TRegBonificacion.Detalles. Initialize resets them to zero, empty text and the 1900 sentinel
' date.
Namespace WELVAVEX.AccesoTablas
Public Class TRegBonificacionDetalle
    Private _Emp_id As Integer
    Private _Bonificacion_id As Integer
    ''' <summary>
    ''' The article id is text, as on the bonus header, so matching a detail line to the header's
    ''' article is a string comparison.
    ''' </summary>
    Private _Articulo_Id As String

    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get

        Set(ByVal Value As Integer)
            _Emp_id = Value
        End Set
    End Property

    Public Property Bonificacion_id() As Integer
        Get
            Return _Bonificacion_id
        End Get

        Set(ByVal Value As Integer)
            _Bonificacion_id = Value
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

    Private _Articulo_Nombre As String

    Public Property Articulo_Nombre() As String
        Get
            Return _Articulo_Nombre
        End Get

        Set(ByVal Value As String)
            _Articulo_Nombre = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as Double, so a fractional bonused quantity such as 0.5 is kept.
    ''' </summary>
    Private _Cantidad_Bonificada As Double

    Public Property Cantidad_Bonificada() As Double
        Get
            Return _Cantidad_Bonificada
        End Get

        Set(ByVal Value As Double)
            _Cantidad_Bonificada = Value
        End Set
    End Property

    Private _Fec_Actualizacion As DateTime

    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get

        Set(ByVal Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets all six fields; the strings become "" rather than Nothing.
    ''' </summary>
    Public Sub Initialize()
        _Emp_id = 0
        _Bonificacion_id = 0
        _Articulo_Id = ""
        _Articulo_Nombre = ""
        _Cantidad_Bonificada = 0
        _Fec_Actualizacion = "1900/01/01"
    End Sub

End Class
End Namespace
