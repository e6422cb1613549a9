' Holds one detail line. It has the same Emp_Id, CC_Id and Cotizacion_Id fields as TRegCotizacion,
' plus a Detalle_Id, an article id kept as text, a name, a Double quantity and price, and a
' MsgError text. Every property passes values straight through, with no validation or computed
' line total.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCotizacionDetalle
    Private _Emp_Id As Integer
    Private _CC_Id As Integer
    Private _Cotizacion_Id As Integer
    Private _Detalle_Id As Integer
    ''' <summary>
    ''' Stored as a String, so ids with leading zeros or letters are kept exactly as assigned.
    ''' </summary>
    Private _Articulo_id As String
    Private _Nombre As String
    Private _Cotizacion_cantidad As Double
    Private _Cotizacion_Precio As Double
    Private _MsgError As String

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property

    Public Property CC_Id() As Integer
        Get
            Return Me._CC_Id
        End Get
        Set(ByVal Value As Integer)
            Me._CC_Id = Value
        End Set
    End Property

    Public Property Cotizacion_Id() As Integer
        Get
            Return Me._Cotizacion_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Cotizacion_Id = Value
        End Set
    End Property

    Public Property Detalle_Id() As Integer
        Get
            Return Me._Detalle_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Detalle_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' Quantity and price are both Double, so a product such as 3 * 0.1 gives 0.30000000000000004;
    ''' round any total the caller derives.
    ''' </summary>
    Public Property Cotizacion_cantidad() As Double
        Get
            Return Me._Cotizacion_cantidad
        End Get
        Set(ByVal Value As Double)
            Me._Cotizacion_cantidad = Value
        End Set
    End Property


    Public Property Articulo_id() As String
        Get
            Return Me._Articulo_id
        End Get
        Set(ByVal Value As String)
            Me._Articulo_id = Value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal Value As String)
            Me._Nombre = value
        End Set
    End Property
    Public Property Cotizacion_Precio() As Double
        Get
            Return Me._Cotizacion_Precio
        End Get
        Set(ByVal Value As Double)
            Me._Cotizacion_Precio = Value
        End Set
    End Property

    ''' <summary>
    ''' Plain text slot with no link to the other fields; setting it does not change or clear
    ''' anything else on the line.
    ''' </summary>
    Public Property MsgError As String
        Get
            Return Me._MsgError
        End Get
        Set(value As String)
            Me._MsgError = value
        End Set
    End Property

    ''' <summary>
    ''' Resets the ids and quantity to 0 and the text fields, including MsgError, to empty strings.
    ''' Assigning Nothing to the Double price also yields 0.0, since Nothing for a value type is its
    ''' default.
    ''' </summary>
    Sub Initialize()
        Me._Emp_Id = 0
        Me._CC_Id = 0
        Me._Cotizacion_Id = 0
        Me._Detalle_Id = 0
        Me._Cotizacion_cantidad = 0
        Me._Articulo_id = ""
        Me._Nombre = ""
        Me._Cotizacion_Precio = Nothing
        Me._MsgError = ""
    End Sub
End Class
End Namespace
