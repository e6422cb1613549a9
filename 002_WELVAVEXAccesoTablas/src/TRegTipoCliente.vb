' Holds one client-type record with its keys, a name, a Double discount and an Integer price
' value. It also carries five auto-implemented properties: a freight amount, cash and credit
' discounts, and two flags. Initialize resets only the five fields backed by private variables.
Namespace WELVAVEX.AccesoTablas
Public Class TRegTipoCliente
    Private _Emp_Id As Integer
    Private _Tipo_Id As Integer
    Private _Nombre As String
    Private _Descuento As Double
    ''' <summary>
    ''' _Precio is an Integer while _Descuento is a Double, and the class interprets neither value.
    ''' </summary>
    Private _Precio As Integer

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property


    Public Property Tipo_Id As Integer
        Get
            Return _Tipo_Id
        End Get
        Set(ByVal Value As Integer)
            _Tipo_Id = Value
        End Set
    End Property


    Public Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property


    Public Property Descuento As Double
        Get
            Return _Descuento
        End Get
        Set(ByVal Value As Double)
            _Descuento = Value
        End Set
    End Property


    Public Property Precio As Integer
        Get
            Return _Precio
        End Get
        Set(ByVal Value As Integer)
            _Precio = Value
        End Set
    End Property

    ''' <summary>
    ''' Cobrar_Flete_Facturas_Monto, Desc_FactContado, Desc_FactCredito, Obliga_Cargar_Monedero and
    ''' Solicita_Permiso_Facturar are not reset here. A reused instance keeps their previous values,
    ''' while a new one has 0 and False.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Tipo_Id = 0
        _Nombre = ""
        _Descuento = 0
        _Precio = 0
    End Sub

    ' Members part 011 (TTipoCliente) reads and writes.
    Public Property Cobrar_Flete_Facturas_Monto As Double
    Public Property Desc_FactContado As Double
    Public Property Desc_FactCredito As Double
    Public Property Obliga_Cargar_Monedero As Boolean
    Public Property Solicita_Permiso_Facturar As Boolean
End Class

End Namespace
