' Links a client to a promotion within a company, with a consecutive, the client's name and a
' last-update date. The class does no key check or lookup; it only stores what is assigned.
' Initialize resets the consecutive first, but the order has no effect because each field is set
' independently.
Namespace WELVAVEX.AccesoTablas
Public Class TRegPromocionVolumenCliente
    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property

    Private _Promocion_Id As Integer
    Public Property Promocion_Id() As Integer
        Get
            Return _Promocion_Id
        End Get
        Set(ByVal Value As Integer)
            _Promocion_Id = Value
        End Set
    End Property

    Private _Cliente_Id As Integer
    Public Property Cliente_Id() As Integer
        Get
            Return _Cliente_Id
        End Get
        Set(ByVal Value As Integer)
            _Cliente_Id = Value
        End Set
    End Property

    Private _Fec_Actualizacion As Date
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            _Fec_Actualizacion = Value
        End Set
    End Property

    Private _Consecutivo As Integer
    Public Property Consecutivo() As Integer
        Get
            Return _Consecutivo
        End Get
        Set(ByVal Value As Integer)
            _Consecutivo = Value
        End Set
    End Property

    ''' <summary>
    ''' The name sits beside Cliente_Id but is filled separately, so the two match only if the
    ''' caller sets both.
    ''' </summary>
    Private _Cliente_Nombre As String
    Public Property Cliente_Nombre() As String
        Get
            Return _Cliente_Nombre
        End Get
        Set(ByVal value As String)
            _Cliente_Nombre = value
        End Set
    End Property

    Public Sub Initialize()
        _Consecutivo = 0
        _Emp_Id = 0
        _Promocion_Id = 0
        _Cliente_Id = 0
        ' String.Empty and "" are the same value, so this reset matches the other classes.
        _Cliente_Nombre = String.Empty
        _Fec_Actualizacion = "1900/01/01"
    End Sub

End Class
End Namespace
