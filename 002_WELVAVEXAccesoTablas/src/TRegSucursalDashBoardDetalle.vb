' Holds one detail row: its own Id, a DashBoard_Id, Descripcion, Fecha and an integer Cantidad.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSucursalDashBoardDetalle
    Private _Id As Integer
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing here checks that this value matches an existing TRegSucursalDashBoard.Id.
    ''' </summary>
    Private _DashBoard_Id As Integer
    Public Property DashBoard_Id() As Integer
        Get
            Return _DashBoard_Id
        End Get
        Set(ByVal value As Integer)
            _DashBoard_Id = value
        End Set
    End Property

    Private _Descripcion As String
    Public Property Descripcion() As String
        Get
            Return _Descripcion
        End Get
        Set(ByVal value As String)
            _Descripcion = value
        End Set
    End Property

    Private _Fecha As Date
    Public Property Fecha() As Date
        Get
            Return _Fecha
        End Get
        Set(ByVal value As Date)
            _Fecha = value
        End Set
    End Property

    Private _Cantidad As Integer
    Public Property Cantidad() As Integer
        Get
            Return _Cantidad
        End Get
        Set(ByVal value As Integer)
            _Cantidad = value
        End Set
    End Property

    ''' <summary>
    ''' Fecha takes the local time of the call rather than a fixed date, so two rows initialized at
    ''' different moments differ.
    ''' </summary>
    Public Sub Initialize()
        _Id = 0
        _DashBoard_Id = 0
        _Descripcion = ""
        _Fecha = Now()
        _Cantidad = 0

    End Sub

End Class
End Namespace
