' Holds one service charge of an order: three integer keys, a service identifier and three decimal
' amounts, each behind a plain get/set property with no checks. Initialize zeroes every field and
' can be called again to reuse an instance.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Record for one service charge on an order. Initialize resets all seven fields to zero.
''' </summary>
Public Class TRegExp_Orden_Servicio_Par
    ''' <summary>
    ''' All seven fields are value types whose default is already 0, so this only changes anything
    ''' on a reused instance.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Orden_Id = 0
        _CC_Id = 0
        _Servicio_id = 0
        _Servicio_Monto = 0.00
        _Servicio_Impuesto = 0.00
        _Servicio_Total = 0.00
    End Sub

    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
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
    Private _Servicio_id As Integer
    Public Property Servicio_id() As Integer
        Get
            Return _Servicio_id
        End Get
        Set(ByVal value As Integer)
            _Servicio_id = value
        End Set
    End Property
    ''' <summary>
    ''' The setter stores negatives as readily as positives. For example, after Initialize, setting
    ''' Servicio_Monto to 100 and Servicio_Impuesto to 16 leaves Servicio_Total at 0 until a caller
    ''' writes 116.
    ''' </summary>
    Private _Servicio_Monto As Decimal
    Public Property Servicio_Monto() As Decimal
        Get
            Return _Servicio_Monto
        End Get
        Set(ByVal value As Decimal)
            _Servicio_Monto = value
        End Set
    End Property
    Private _Servicio_Impuesto As Decimal
    Public Property Servicio_Impuesto() As Decimal
        Get
            Return _Servicio_Impuesto
        End Get
        Set(ByVal value As Decimal)
            _Servicio_Impuesto = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as given. Nothing here sums Servicio_Monto and Servicio_Impuesto into it, so whoever
    ''' fills the record keeps the three consistent.
    ''' </summary>
    Private _Servicio_Total As Decimal
    Public Property Servicio_Total() As Decimal
        Get
            Return _Servicio_Total
        End Get
        Set(ByVal value As Decimal)
            _Servicio_Total = value
        End Set
    End Property

End Class
End Namespace
