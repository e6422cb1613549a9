' Holds one terms-and-conditions entry for a promotion, keyed by Emp_Id, Suc_Id, Promocion_Id and
' its own Id, with a Tipo, a Mensaje and an update time. Properties store and return values
' unchanged, so the link to a promotion exists only as the matching Promocion_Id value.
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoPromocionTerminoCondicion
    Private _Emp_Id As Integer
    Private _Promocion_Id As Integer
    Private _Id As Integer
    Private _Suc_Id As Integer
    Private _Tipo As Integer
    Private _Mensaje As String
    Private _Fec_Actualizacion As Date

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Public Property Promocion_Id() As Integer
        Get
            Return _Promocion_Id
        End Get
        Set(ByVal value As Integer)
            _Promocion_Id = value
        End Set
    End Property

    Public Property Tipo() As Integer
        Get
            Return _Tipo
        End Get
        Set(ByVal value As Integer)
            _Tipo = value
        End Set
    End Property

    Public Property Mensaje() As String
        Get
            Return _Mensaje
        End Get
        Set(ByVal value As String)
            _Mensaje = value
        End Set
    End Property

    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property

    ''' <summary>
    ''' Zeroes the four ids and Tipo, empties Mensaje, and stamps Fec_Actualizacion with the current
    ''' time. A reset record therefore carries a real date rather than Date.MinValue, which callers
    ''' may otherwise need to tell apart.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Id = 0
        _Suc_Id = 0
        _Promocion_Id = 0
        _Mensaje = ""
        _Fec_Actualizacion = Now
        _Tipo = 0
    End Sub
End Class
End Namespace
