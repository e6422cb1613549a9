' Holds one link between an administrative charge and a wallet for a company, with an update date
' and a sequence number. The properties pass straight through to private fields.
Namespace WELVAVEX.AccesoTablas
Public Class TRegMonederoCobroAdministrativoDetalle
    Private _Emp_Id As Integer
    Private _Cobro_Id As Integer
    Private _Monedero_Id As Integer
    Private _Fec_Actualizacion As Date
    Private _Consecutivo As Integer
    Public Property Emp_id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

   Public Property Monedero_Id() As Integer
        Get
            Return Me._Monedero_Id
        End Get
        Set(ByVal value As Integer)
            _Monedero_Id = value
        End Set
    End Property

    Public Property Cobro_Id() As Integer
        Get
            Return Me._Cobro_Id
        End Get
        Set(ByVal value As Integer)
            _Cobro_Id = value
        End Set
    End Property
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal value As Date)
            Me._Fec_Actualizacion = value
        End Set
    End Property
    Public Property Consecutivo() As Integer
        Get
            Return Me._Consecutivo
        End Get
        Set(ByVal value As Integer)
            Me._Consecutivo = value
        End Set
    End Property

    ''' <summary>
    ''' Clears all five fields. The date reset is written last, but the order has no effect because
    ''' no field depends on another.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Cobro_Id = 0
        _Monedero_Id = 0
        _Consecutivo = 0
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
