' Records one article excluded from a wallet plan for a company, with an update date and a
' sequence number. Articulo_Nombre is an auto property with a hidden backing field, unlike the
' explicit fields above it.
Namespace WELVAVEX.AccesoTablas
Public Class TRegMonederoPlanArticuloExcluido
    Private _Emp_Id As Integer
    Private _Monedero_Id As Integer
    Private _Articulo_Id As String
    Private _Fec_Actualizacion As Date
    Private _Consecutivo As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Monedero_Id() As Integer
        Get
            Return _Monedero_Id
        End Get
        Set(ByVal value As Integer)
            _Monedero_Id = value
        End Set
    End Property

    Public Property Articulo_Id() As String
        Get
            Return _Articulo_Id
        End Get
        Set(ByVal value As String)
            _Articulo_Id = value
        End Set
    End Property

    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property

    Public Property Consecutivo() As Integer
        Get
            Return _Consecutivo
        End Get
        Set(ByVal value As Integer)
            _Consecutivo = value
        End Set
    End Property

    ''' <summary>
    ''' Resets the five explicit fields. The date string is converted implicitly to midnight of
    ''' January 1, 1900.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Monedero_Id = 0
        _Articulo_Id = ""
        _Fec_Actualizacion = "1900/01/01"
        _Consecutivo = 0
    End Sub
    ' Members part 011 (TMonederoPlanArticuloExcluido) reads and writes.
    Public Property Articulo_Nombre As String
End Class
End Namespace
