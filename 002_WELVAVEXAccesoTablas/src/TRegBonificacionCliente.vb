' Links a bonus to a customer through the company, bonus and customer ids, with an update
' timestamp; Initialize sets the ids to zero and the date to the 1900 sentinel.
Namespace WELVAVEX.AccesoTablas
Public Class TRegBonificacionCliente
    Private _Emp_id As Integer
    Private _Bonificacion_id As Integer

    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get

        Set(ByVal Value As Integer)
            _Emp_id = Value
        End Set
    End Property

    Public Property Bonificacion_id() As Integer
        Get
            Return _Bonificacion_id
        End Get

        Set(ByVal Value As Integer)
            _Bonificacion_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Together with Emp_id and Bonificacion_id this forms the link; nothing here prevents two
    ''' instances with the same three ids.
    ''' </summary>
    Private _Cliente_id As Integer

    Public Property Cliente_id() As Integer
        Get
            Return _Cliente_id
        End Get

        Set(ByVal Value As Integer)
            _Cliente_id = Value
        End Set
    End Property

    Private _Fec_Actualizacion As DateTime

    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get

        Set(ByVal Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property

    Public Sub Initialize()
        _Emp_id = 0
        _Bonificacion_id = 0
        _Cliente_id = 0
        ' VB's implicit conversion turns the String literal into a Date, giving 1 January 1900.
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
