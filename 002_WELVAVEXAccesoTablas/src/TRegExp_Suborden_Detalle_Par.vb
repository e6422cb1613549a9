' Carries the same detail fields as TRegExp_Suborden_Detalle (Integer ids, Articulo_Id and four
' Decimal amounts) through pass-through properties, plus a Subord_Id auto-property. Initialize
' puts the original fields into a zero or empty state but leaves Subord_Id untouched. Code that
' reuses an instance must therefore assign Subord_Id itself.
Namespace WELVAVEX.AccesoTablas
Public Class TRegExp_Suborden_Detalle_Par
    ''' <summary>
    ''' After this call Articulo_Id is an empty string rather than Nothing, and all four amounts are
    ''' zero. Subord_Id keeps whatever value it held.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Orden_Id = 0

        _CC_Id = 0

        _Articulo_Id = ""

        _Detalle_Pedido = 0.00
        _Detalle_Facturar = 0.00
        _Detalle_Precio_Unit = 0.00
        _Detalle_Precio_Original = 0.00
    End Sub
    ''' <summary>
    ''' Integer ids, the same as in TRegExp_Suborden_Detalle, so values copy across between the two
    ''' classes without conversion.
    ''' </summary>
    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Private _Suc_Id As Integer
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property
    Private _Orden_Id As Integer
    Public Property Orden_Id() As Integer
        Get
            Return _Orden_Id
        End Get
        Set(ByVal value As Integer)
            _Orden_Id = value
        End Set
    End Property

    Private _CC_Id As Integer
    Public Property CC_Id() As Integer
        Get
            Return _CC_Id
        End Get
        Set(ByVal value As Integer)
            _CC_Id = value
        End Set
    End Property

    ' Part 019 (TExp_Orden_Encabezado_Par.Eliminar_Orden_Completo) matches lines on it.
    Public Property Subord_Id As Integer

    ''' <summary>
    ''' Any string, including Nothing, is stored as given; no trimming or length check is made.
    ''' </summary>
    Private _Articulo_Id As String
    Public Property Articulo_Id() As String
        Get
            Return _Articulo_Id
        End Get
        Set(ByVal value As String)
            _Articulo_Id = value
        End Set
    End Property

    ''' <summary>
    ''' The amounts accept negative values and any Decimal scale. No check ties Detalle_Facturar to
    ''' Detalle_Pedido, or Detalle_Precio_Unit to Detalle_Precio_Original.
    ''' </summary>
    Private _Detalle_Pedido As Decimal
    Public Property Detalle_Pedido() As Decimal
        Get
            Return _Detalle_Pedido
        End Get
        Set(ByVal value As Decimal)
            _Detalle_Pedido = value
        End Set
    End Property
    Private _Detalle_Facturar As Decimal
    Public Property Detalle_Facturar() As Decimal
        Get
            Return _Detalle_Facturar
        End Get
        Set(ByVal value As Decimal)
            _Detalle_Facturar = value
        End Set
    End Property
    Private _Detalle_Precio_Unit As Decimal
    Public Property Detalle_Precio_Unit() As Decimal
        Get
            Return _Detalle_Precio_Unit
        End Get
        Set(ByVal value As Decimal)
            _Detalle_Precio_Unit = value
        End Set
    End Property
    Private _Detalle_Precio_Original As Decimal
    Public Property Detalle_Precio_Original() As Decimal
        Get
            Return _Detalle_Precio_Original
        End Get
        Set(ByVal value As Decimal)
            _Detalle_Precio_Original = value
        End Set
    End Property
End Class
End Namespace
