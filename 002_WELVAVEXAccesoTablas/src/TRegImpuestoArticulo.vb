' Links one tax to one article of a company, carrying the tax name, an amount and a running number
' in Consecutivo. Initialize zeroes the numbers and sets both strings to empty.
Namespace WELVAVEX.AccesoTablas
Public Class TRegImpuestoArticulo
    Private _Consecutivo As Integer
    Private _Emp_Id As Integer
    Private _Articulo_Id As String
    Private _Impuesto_Id As Integer
    Private _Impuesto_Nombre As String
    Private _Monto As Double

    Public Property Impuesto_Nombre() As String
        Get
            Return _Impuesto_Nombre
        End Get
        Set(ByVal value As String)
            _Impuesto_Nombre = value
        End Set
    End Property

    ''' <summary>
    ''' The property is Long but the field is Integer, so a value assigned here must fit the Integer
    ''' range for the assignment to succeed. Any value read back is within that range.
    ''' </summary>
    Public Property Consecutivo() As Long
        Get
            Return _Consecutivo
        End Get
        Set(ByVal value As Long)
            _Consecutivo = value
        End Set
    End Property

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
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

    Public Property Impuesto_Id() As Integer
        Get
            Return _Impuesto_Id
        End Get
        Set(ByVal value As Integer)
            _Impuesto_Id = value
        End Set
    End Property

    Public Property Monto() As Double
        Get
            Return _Monto
        End Get
        Set(ByVal value As Double)
            _Monto = value
        End Set
    End Property

    Public Sub Initialize()
        _Consecutivo = 0
        _Emp_Id = 0
        _Articulo_Id = ""
        _Impuesto_Id = 0
        _Impuesto_Nombre = ""
        _Monto = 0
    End Sub
End Class
End Namespace
