' Carries a promotion's id, type and coupon amount as three plain properties, with Initialize
' zeroing all three so the object can be refilled.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCuponesxPromocion

#Region "Propiedades"

    Private _Promocion_Id As Integer
    Public Property Promocion_Id() As Integer
        Get
            Return _Promocion_Id
        End Get
        Set(ByVal Value As Integer)
            _Promocion_Id = Value
        End Set
    End Property

    Private _Promocion_Tipo As Integer
    Public Property Promocion_Tipo() As Integer
        Get
            Return _Promocion_Tipo
        End Get
        Set(ByVal Value As Integer)
            _Promocion_Tipo = Value
        End Set
    End Property

    Private _Monto_Cupon As Double

    Public Property Monto_Cupon() As Double
        Get
            Return _Monto_Cupon
        End Get
        Set(ByVal Value As Double)
            _Monto_Cupon = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Reuse depends on this call: a record filled for one promotion keeps its old values until it
    ''' runs.
    ''' </summary>
    Public Sub Initialize()

        _Promocion_Id = 0
        _Promocion_Tipo = 0
        _Monto_Cupon = 0

    End Sub

End Class
End Namespace
