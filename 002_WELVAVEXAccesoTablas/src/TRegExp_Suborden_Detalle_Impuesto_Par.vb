' Holds one tax line of a detail row: the same key fields as the detail classes, plus Impuesto_Id,
' three Decimal tax values and two Double percentages. Each setter writes its field only when the
' new value differs, which has the same visible result as a plain assignment; nothing else reacts
' to a change. Initialize sets every field to zero or empty and should run first, since a new
' instance otherwise starts with Articulo_Id as Nothing.
Namespace WELVAVEX.AccesoTablas
Public Class TRegExp_Suborden_Detalle_Impuesto_Par
    ''' <summary>
    ''' Resets all eleven fields. No field depends on another, so the order of these assignments
    ''' does not matter.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Orden_Id = 0
        _CC_Id = 0
        _Articulo_Id = String.Empty
        _Impuesto_Id = 0
        _Impuesto_Porc = 0
        _Impuesto_Cantidad = 0
        _Impuesto_Precio = 0
        _Impuesto_Porc_Original = 0
        _Impuesto_Porc_Exoneracion = 0.00
    End Sub

    ''' <summary>
    ''' Short holds -32768 to 32767. Converting a larger Integer into it, for example an Emp_Id of
    ''' 40000 from TRegExp_Suborden_Detalle, throws OverflowException under VB's default overflow
    ''' checking.
    ''' </summary>
    Private _Emp_Id As Short
    Public Property Emp_Id() As Short
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Short)
            If _Emp_Id <> value Then
                _Emp_Id = value
            End If
        End Set
    End Property
    Private _Suc_Id As Short
    Public Property Suc_Id() As Short
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Short)
            If _Suc_Id <> value Then
                _Suc_Id = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Orden_Id stays Integer, matching the detail classes, unlike the Short ids around it.
    ''' </summary>
    Private _Orden_Id As Integer
    Public Property Orden_Id() As Integer
        Get
            Return _Orden_Id
        End Get
        Set(ByVal value As Integer)
            If _Orden_Id <> value Then
                _Orden_Id = value
            End If
        End Set
    End Property
    Private _CC_Id As Short
    Public Property CC_Id() As Short
        Get
            Return _CC_Id
        End Get
        Set(ByVal value As Short)
            If _CC_Id <> value Then
                _CC_Id = value
            End If
        End Set
    End Property
    Private _Articulo_Id As String
    Public Property Articulo_Id() As String
        Get
            Return _Articulo_Id
        End Get
        Set(ByVal value As String)
            ' The shared String.Equals overload is used, so Nothing on either side compares
            ' without throwing. The comparison is ordinal and case-sensitive, so a value differing
            ' only in letter case is still written.
            If Not String.Equals(_Articulo_Id, value) Then
                _Articulo_Id = value
            End If
        End Set
    End Property

    Private _Impuesto_Id As Short
    Public Property Impuesto_Id() As Short
        Get
            Return _Impuesto_Id
        End Get
        Set(ByVal value As Short)
            If _Impuesto_Id <> value Then
                _Impuesto_Id = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Impuesto_Porc, Impuesto_Cantidad and Impuesto_Precio are Decimal, while the two percentages
    ''' below are Double. VB evaluates an expression that mixes them as Double, so Decimal exactness
    ''' is lost there.
    ''' </summary>
    Private _Impuesto_Porc As Decimal
    Public Property Impuesto_Porc() As Decimal
        Get
            Return _Impuesto_Porc
        End Get
        Set(ByVal value As Decimal)
            If _Impuesto_Porc <> value Then
                _Impuesto_Porc = value
            End If
        End Set
    End Property

    Private _Impuesto_Cantidad As Decimal
    Public Property Impuesto_Cantidad() As Decimal
        Get
            Return _Impuesto_Cantidad
        End Get
        Set(ByVal value As Decimal)
            If _Impuesto_Cantidad <> value Then
                _Impuesto_Cantidad = value
            End If
        End Set
    End Property

    Private _Impuesto_Precio As Decimal
    Public Property Impuesto_Precio() As Decimal
        Get
            Return _Impuesto_Precio
        End Get
        Set(ByVal value As Decimal)
            If _Impuesto_Precio <> value Then
                _Impuesto_Precio = value
            End If
        End Set
    End Property
    Private _Impuesto_Porc_Original As Double
    Public Property Impuesto_Porc_Original() As Double
        Get
            Return _Impuesto_Porc_Original
        End Get
        Set(ByVal value As Double)
            ' A NaN value never equals the stored one, so assigning NaN always writes. Apart from
            ' that the guard only skips a redundant store.
            If _Impuesto_Porc_Original <> value Then
                _Impuesto_Porc_Original = value
            End If
        End Set
    End Property
    Private _Impuesto_Porc_Exoneracion As Double
    Public Property Impuesto_Porc_Exoneracion() As Double
        Get
            Return _Impuesto_Porc_Exoneracion
        End Get
        Set(ByVal value As Double)
            If _Impuesto_Porc_Exoneracion <> value Then
                _Impuesto_Porc_Exoneracion = value
            End If
        End Set
    End Property

End Class
End Namespace
