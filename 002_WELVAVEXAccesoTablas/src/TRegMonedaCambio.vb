' For a company, a currency id and a date, holds an amount plus an Id stored as a Double.
' Initialize zeroes the numbers and sets the date to a fixed default parsed by CDate. Before
' Initialize, Fecha_Id holds DateTime.MinValue instead.
Namespace WELVAVEX.AccesoTablas
Public Class TRegMonedaCambio
    Private _Emp_Id As Integer
    Private _Moneda_Id As Integer
    Private _Fecha_Id As DateTime
    Private _Monto As Double
    Private _Id As Double

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Moneda_Id() As Integer
        Get
            Return _Moneda_Id
        End Get
        Set(ByVal value As Integer)
            _Moneda_Id = value
        End Set
    End Property

    Public Property Fecha_Id() As DateTime
        Get
            Return _Fecha_Id
        End Get
        Set(ByVal value As DateTime)
            _Fecha_Id = value
        End Set
    End Property

    Public Property Monto() As Double
        Get
            Return _Monto
        End Get
        Set(ByVal value As Double)
            _Monto = value
        End Set
    End Property

    Public Property Id() As Double
        Get
            Return _Id
        End Get
        Set(ByVal value As Double)
            _Id = value
        End Set
    End Property

    Public Sub Initialize()
        _Emp_Id = 0
        _Moneda_Id = 0
        ' An unset date should be recognised by comparing with this parsed default; comparing with
        ' Nothing tests DateTime.MinValue instead.
        _Fecha_Id = CDate("1900/01/01")
        _Monto = 0.0
        _Id = 0.0
    End Sub

End Class
End Namespace
