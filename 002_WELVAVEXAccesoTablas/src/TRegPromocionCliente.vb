' Links one coupon promotion to one client within a company as a mutable record with a sequence
' number, the client's name and an update time. Initialize resets all six fields.
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
Public Class TRegPromocionCliente

    Private _Emp_Id As Integer
    Private _Promocion_Cupon_Id As Integer
    Private _Cliente_Id As Integer
    Private _Consecutivo As Integer
    ''' <summary>
    ''' Cliente_Nombre is stored next to Cliente_Id and is not derived from it. The two can disagree
    ''' if only one of them is set.
    ''' </summary>
    Private _Cliente_Nombre As String
    Private _Fec_Actualizacion As DateTime


    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property

    Public Property Cliente_Nombre() As String
        Get
            Return _Cliente_Nombre
        End Get
        Set(ByVal Value As String)
            _Cliente_Nombre = Value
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
    Public Property Cliente_Id() As Integer
        Get
            Return _Cliente_Id
        End Get
        Set(ByVal Value As Integer)
            _Cliente_Id = Value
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
    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets the record for reuse. Before this runs, Cliente_Nombre is Nothing rather than an
    ''' empty string.
    ''' </summary>
    Public Sub Initialize()

        _Emp_Id = 0
        _Promocion_Cupon_Id = 0
        _Cliente_Id = 0
        _Consecutivo = 0
        _Cliente_Nombre = ""
        ' The literal is converted to the Date 1 January 1900 on assignment.
        _Fec_Actualizacion = "1900/01/01"

    End Sub

End Class
End Namespace
