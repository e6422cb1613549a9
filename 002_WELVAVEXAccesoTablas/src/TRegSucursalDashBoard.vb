' Holds one dashboard entry for a company and branch: Proceso, Estado, an integer Cantidad,
' Mensaje, the update time, and Modulo_Id and Menu_Id. TRegSucursalDashBoardDetalle has a
' DashBoard_Id field, but this class holds no collection of details, so the two link only through
' matching values.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSucursalDashBoard
    Private _Id As Integer
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property
    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Private _Suc_Id As Integer
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property


    ''' <summary>
    ''' Free text. Nothing here limits which Proceso or Estado values are accepted.
    ''' </summary>
    Private _Proceso As String
    Public Property Proceso() As String
        Get
            Return _Proceso
        End Get
        Set(value As String)
            _Proceso = value
        End Set
    End Property

    Private _Estado As String
    Public Property Estado() As String
        Get
            Return _Estado
        End Get
        Set(ByVal value As String)
            _Estado = value
        End Set
    End Property

    ''' <summary>
    ''' Integer, so it holds whole counts only, up to Integer.MaxValue.
    ''' </summary>
    Private _Cantidad As Integer
    Public Property Cantidad() As Integer
        Get
            Return _Cantidad
        End Get
        Set(ByVal value As Integer)
            _Cantidad = value
        End Set
    End Property

    Private _Mensaje As String
    Public Property Mensaje() As String
        Get
            Return _Mensaje
        End Get
        Set(value As String)
            _Mensaje = value
        End Set
    End Property

    Private _Fec_Actualizacion As Date
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property

    Private _Modulo_Id As Integer
    Public Property Modulo_Id() As Integer
        Get
            Return _Modulo_Id
        End Get
        Set(ByVal value As Integer)
            _Modulo_Id = value
        End Set
    End Property

    Private _Menu_Id As Integer
    Public Property Menu_Id() As Integer
        Get
            Return _Menu_Id
        End Get
        Set(ByVal value As Integer)
            _Menu_Id = value
        End Set
    End Property


    ''' <summary>
    ''' Resets all ten fields and stamps Fec_Actualizacion with the local time of the call, so a
    ''' second call changes that stamp.
    ''' </summary>
    Public Sub Initialize()
        _Id = 0
        _Emp_Id = 0
        _Suc_Id = 0
        _Proceso = ""
        _Estado = ""
        _Cantidad = 0
        _Mensaje = ""
        _Fec_Actualizacion = Now()
        _Modulo_Id = 0
        _Menu_Id = 0

    End Sub

End Class
End Namespace
