' Holds one row linking a sales discount to a card within a company, adding a Double percentage to
' the ids and update date. Properties store values as given, so the percentage has no range check
' and may be negative or above 100. Initialize zeroes the ids and the percentage and sets a fixed
' date.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Links a sales discount to a card with a percentage, per company.
''' </summary>
Public Class TRegDescuentoVentaTarjeta
    Private _Emp_Id As Integer
    Private _Descuento_Id As Integer
    Private _Tarjeta_Id As Integer
    ''' <summary>
    ''' A Double, so a value such as 12.5 keeps its fraction. Whether 12.5 means 12.5% or a 0.125
    ''' factor is not decided in this record.
    ''' </summary>
    Private _Porcentaje As Double
    Private _Fec_Actualizacion As DateTime
    Private _Consecutivo As Integer

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property

    Public Property Descuento_Id() As Integer
        Get
            Return Me._Descuento_Id
        End Get
        Set(ByVal value As Integer)
            Me._Descuento_Id = value
        End Set
    End Property

    Public Property Tarjeta_Id() As Integer
        Get
            Return Me._Tarjeta_Id
        End Get
        Set(ByVal value As Integer)
            Me._Tarjeta_Id = value
        End Set
    End Property

    Public Property Fec_Actualizacion() As DateTime
        Get
            Return Me._Fec_Actualizacion
        End Get
        Set(ByVal value As DateTime)
            Me._Fec_Actualizacion = value
        End Set
    End Property

    Public Property Porcentaje() As Double
        Get
            Return Me._Porcentaje
        End Get
        Set(ByVal value As Double)
            Me._Porcentaje = value
        End Set
    End Property

    ''' <summary>
    ''' Porcentaje resets to 0.0, so a reset record applies no percentage.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Tarjeta_Id = 0
        Me._Descuento_Id = 0
        Me._Porcentaje = 0.0
        ' The text is converted at run time to 1900-01-01 00:00.
        Me._Fec_Actualizacion = "1900/01/01"
    End Sub

End Class
End Namespace
