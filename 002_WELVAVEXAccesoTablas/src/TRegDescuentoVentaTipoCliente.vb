' Holds the link between a discount and a client type for one company. It also carries an Activo
' flag, an update timestamp and a sequence number. The fields are exposed through plain get/set
' properties with no checks, and Initialize resets all six.
Namespace WELVAVEX.AccesoTablas
Public Class TRegDescuentoVentaTipoCliente
    Private _Emp_Id As Integer
    Private _Descuento_Id As Integer
    Private _Tipo_Cliente As Integer
    ''' <summary>
    ''' Initialize sets this to False, so a freshly reset row reads as inactive until a caller turns
    ''' it on.
    ''' </summary>
    Private _Activo As Boolean
    Private _Fec_Actualizacion As DateTime
    Private _Consecutivo As Integer


    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Descuento_Id As Integer
        Get
            Return _Descuento_Id
        End Get
        Set(value As Integer)
            _Descuento_Id = value
        End Set
    End Property

    Public Property Tipo_Cliente As Integer
        Get
            Return _Tipo_Cliente
        End Get
        Set(value As Integer)
            _Tipo_Cliente = value
        End Set
    End Property

    Public Property Activo As Boolean
        Get
            Return _Activo
        End Get
        Set(value As Boolean)
            _Activo = value
        End Set
    End Property

    Public Property Fec_Actualizacion As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(value As DateTime)
            _Fec_Actualizacion = value
        End Set
    End Property

    Public Property Consecutivo As Integer
        Get
            Return _Consecutivo
        End Get
        Set(value As Integer)
            _Consecutivo = value
        End Set
    End Property

    Public Sub Initialize()
        _Emp_Id = 0
        _Descuento_Id = 0
        _Tipo_Cliente = 0
        _Activo = False
        ' Implicit conversion from the string literal to DateTime, as in the other discount
        ' records. It needs Option Strict off.
        _Fec_Actualizacion = "1900/01/01"
        _Consecutivo = 0
    End Sub
End Class
End Namespace
