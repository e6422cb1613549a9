' Describes one vehicle type: a code, a name, three dimensions, a maximum weight and
' distance-related figures. Everything except the code and name is held as Decimal. Properties
' store values as given, and Initialize zeroes the numbers and empties the name.
Namespace WELVAVEX.AccesoTablas
Public Class TRegTipoVehiculo
    Private _Codigo As Integer
    Public Property Codigo() As Integer
        Get
            Return Me._Codigo
        End Get
        Set(ByVal Value As Integer)
            Me._Codigo = Value
        End Set
    End Property

    Private _Nombre As String
    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal Value As String)
            Me._Nombre = Value
        End Set
    End Property

    ''' <summary>
    ''' Largo, Ancho and Alto are Decimal, so their product is computed in exact decimal arithmetic
    ''' rather than binary floating point.
    ''' </summary>
    Private _Largo As Decimal
    Public Property Largo() As Decimal
        Get
            Return Me._Largo
        End Get
        Set(ByVal Value As Decimal)
            Me._Largo = Value
        End Set
    End Property

    Private _Ancho As Decimal
    Public Property Ancho() As Decimal
        Get
            Return Me._Ancho
        End Get
        Set(ByVal Value As Decimal)
            Me._Ancho = Value
        End Set
    End Property

    Private _Alto As Decimal
    Public Property Alto() As Decimal
        Get
            Return Me._Alto
        End Get
        Set(ByVal Value As Decimal)
            Me._Alto = Value
        End Set
    End Property

    Private _Peso_Maximo As Decimal
    Public Property Peso_Maximo() As Decimal
        Get
            Return Me._Peso_Maximo
        End Get
        Set(ByVal Value As Decimal)
            Me._Peso_Maximo = Value
        End Set
    End Property

    Private _Kilometro_Base As Decimal
    Public Property Kilometro_Base() As Decimal
        Get
            Return Me._Kilometro_Base
        End Get
        Set(ByVal Value As Decimal)
            Me._Kilometro_Base = Value
        End Set
    End Property

    Private _Monto_Base As Decimal
    Private _Monto_Kilometro_Adicional As Decimal
    Public Property Monto_Kilometro_Adicional() As Decimal
        Get
            Return Me._Monto_Kilometro_Adicional
        End Get
        Set(ByVal Value As Decimal)
            Me._Monto_Kilometro_Adicional = Value
        End Set
    End Property


    Public Sub Initialize()
        _Codigo = 0
        _Nombre = ""
        _Largo = 0
        _Ancho = 0
        _Alto = 0
        _Peso_Maximo = 0
        _Kilometro_Base = 0
        _Monto_Base = 0
        ' Largo, Ancho and Alto were set to 0 just above, so the product here is 0 × 0 × 0 = 0.
        ' Any earlier dimension values have no effect on it.
        _Monto_Kilometro_Adicional = _Largo * _Ancho * _Alto
    End Sub

End Class
End Namespace
