' Holds the link between a discount and a supplier for one company, plus an update timestamp. It
' has no sequence number or percentage of its own. The properties are unchecked wrappers, and
' Initialize zeroes the three ids and sets the timestamp from the same literal used in the sibling
' discount classes.
Namespace WELVAVEX.AccesoTablas
Public Class TRegDescuentoVentaProveedor
    Private _Emp_Id As Integer
    Private _Descuento_Id As Integer
    Private _Proveedor_Id As integer
    Private _Fec_Actualizacion As DateTime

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

    Public Property Proveedor_Id As Integer
        Get
            Return _Proveedor_Id
        End Get
        Set(value As Integer)
            _Proveedor_Id = value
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

    Public Sub Initialize()
        _Emp_Id = 0
        _Descuento_Id = 0
        _Proveedor_Id = 0
        ' Relies on the implicit conversion from String to DateTime, so this line compiles only
        ' with Option Strict off.
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
