' Links one coupon promotion to a client type within a company as a mutable record, with an active
' flag, an update time and a sequence number. Initialize resets all six fields.
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
Public Class TRegPromocionCuponTipoCliente

    Private _Emp_Id As Integer
    Private _Promocion_Cupon_Id As Integer
    ''' <summary>
    ''' Tipo_Cliente is an integer code whose meaning is not defined in this class. Any value is
    ''' accepted.
    ''' </summary>
    Private _Tipo_Cliente As Integer
    Private _Activo As Boolean
    Private _Fec_Actualizacion As DateTime
    Private _Consecutivo As Integer

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property
    Public Property Promocion_Cupon_Id() As Integer
        Get
            Return _Promocion_Cupon_Id
        End Get
        Set(ByVal Value As Integer)
            _Promocion_Cupon_Id = Value
        End Set
    End Property

    Public Property Tipo_Cliente() As Integer
        Get
            Return _Tipo_Cliente
        End Get
        Set(ByVal Value As Integer)
            _Tipo_Cliente = Value
        End Set
    End Property

    Public Property Activo() As Boolean
        Get
            Return _Activo
        End Get
        Set(ByVal Value As Boolean)
            _Activo = Value
        End Set
    End Property

    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property

    Public Property Consecutivo() As Integer
        Get
            Return _Consecutivo
        End Get
        Set(ByVal Value As Integer)
            _Consecutivo = Value
        End Set
    End Property

    Public Sub Initialize()

        _Emp_Id = 0
        _Promocion_Cupon_Id = 0
        _Tipo_Cliente = 0
        ' Unlike the agreement, affiliate and packaging records, which reset Activo to True, this
        ' link resets to inactive.
        _Activo = False
        ' The reset date becomes 1 January 1900 through string conversion, not the Date default of
        ' 1 January 0001.
        _Fec_Actualizacion = "1900/01/01"
        _Consecutivo = 0

    End Sub

End Class
End Namespace
