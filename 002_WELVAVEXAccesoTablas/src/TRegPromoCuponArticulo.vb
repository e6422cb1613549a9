' Holds one article entry of a coupon promotion for a company. It stores a discount, a percentage
' and an amount as Double, and a base piece count and an unbilled piece count as Decimal, plus an
' update date and a sequence number. No value is computed from another here, so the record keeps
' whatever combination of discount fields it is given.
Namespace WELVAVEX.AccesoTablas
Public Class TRegPromoCuponArticulo

    Private _Emp_Id As Integer
    Private _Promocion_Id As Integer
    Private _Articulo_Id As String
    Private _Descuento As Double
    Private _Porcentaje As Double
    Private _Monto As Double
    ''' <summary>
    ''' The piece counts are Decimal, which is exact in base ten. The money values above are Double
    ''' and can carry binary rounding; for example, 0.1 + 0.2 in Double is not exactly 0.3.
    ''' </summary>
    Private _PiezaBase As Decimal
    Private _PiezaNoCobrada As Decimal
    Private _Fecha_Actualizacion As Date
    Private _Consecutivo As Integer

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Promocion_Id() As Integer
        Get
            Return Me._Promocion_Id
        End Get
        Set(ByVal value As Integer)
            _Promocion_Id = value
        End Set
    End Property

    Public Property Articulo_Id() As String
        Get
            Return Me._Articulo_Id
        End Get
        Set(ByVal value As String)
            _Articulo_Id = value
        End Set
    End Property

    Public Property Descuento() As Double
        Get
            Return Me._Descuento
        End Get
        Set(ByVal value As Double)
            _Descuento = value
        End Set
    End Property

    Public Property Porcentaje() As Double
        Get
            Return Me._Porcentaje
        End Get
        Set(ByVal value As Double)
            _Porcentaje = value
        End Set
    End Property

    Public Property Monto() As Double
        Get
            Return Me._Monto
        End Get
        Set(ByVal value As Double)
            _Monto = value
        End Set
    End Property


    Public Property PiezaNoCobrada() As Decimal
        Get
            Return Me._PiezaNoCobrada
        End Get
        Set(ByVal value As Decimal)
            _PiezaNoCobrada = value
        End Set
    End Property

    Public Property PiezaBase() As Decimal
        Get
            Return Me._PiezaBase
        End Get
        Set(ByVal value As Decimal)
            _PiezaBase = value
        End Set
    End Property

    Public Property Fecha_Actualizacion() As Date
        Get
            Return _Fecha_Actualizacion
        End Get
        Set(ByVal value As Date)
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


    ''' <summary>
    ''' Zeroes all numbers, empties the article id and sets the date from "1900/01/01" by implicit
    ''' conversion. Assigning the integer 0 to a Decimal or Double field widens it without loss.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Promocion_Id = 0
        _Descuento = 0
        _Porcentaje = 0
        _Monto = 0
        _PiezaBase = 0
        _PiezaNoCobrada = 0
        _Articulo_Id = ""
        _Consecutivo = 0
        _Fecha_Actualizacion = "1900/01/01"
    End Sub

End Class
End Namespace
