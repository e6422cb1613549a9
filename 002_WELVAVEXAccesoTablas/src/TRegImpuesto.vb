' Record for one tax definition of a company: identifiers, a name, a percentage, whether it
' applies to sales and to purchases, an exemption flag and an interface code. Properties pass
' straight through to their fields. Initialize gives the starting values. Without it, both Aplica
' flags stay False from the language default instead of True.
Namespace WELVAVEX.AccesoTablas
Public Class TRegImpuesto
    Private _Emp_Id As Integer
    Private _Impuesto_Id As Integer
    Private _Nombre As String
    ''' <summary>
    ''' Stored exactly as assigned; nothing here checks its range or turns it into a fraction.
    ''' </summary>
    Private _Porcentaje As Double
    Private _Aplica_Venta As Boolean
    Private _Aplica_Compra As Boolean
    Private _Exonerar As Boolean
    Private _Codigo_Interfaz As String

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Impuesto_Id() As Integer
        Get
            Return _Impuesto_Id
        End Get
        Set(ByVal value As Integer)
            _Impuesto_Id = value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
        End Set
    End Property

    Public Property Porcentaje() As Double
        Get
            Return _Porcentaje
        End Get
        Set(ByVal value As Double)
            _Porcentaje = value
        End Set
    End Property

    Public Property Aplica_Venta() As Boolean
        Get
            Return _Aplica_Venta
        End Get
        Set(value As Boolean)
            _Aplica_Venta = value
        End Set
    End Property

    Public Property Aplica_Compra() As Boolean
        Get
            Return _Aplica_Compra
        End Get
        Set(value As Boolean)
            _Aplica_Compra = value
        End Set
    End Property

    Public Property Exonerar() As Boolean
        Get
            Return _Exonerar
        End Get
        Set(value As Boolean)
            _Exonerar = value
        End Set
    End Property

    Public Property Codigo_Interfaz() As String
        Get
            Return _Codigo_Interfaz
        End Get
        Set(value As String)
            _Codigo_Interfaz = value
        End Set
    End Property

    Public Sub Initialize()
        _Emp_Id = 0
        _Impuesto_Id = 0
        _Nombre = ""
        _Porcentaje = 0
        ' A freshly initialized tax applies to both sales and purchases and is not exempted, so
        ' code building a sale-only or purchase-only tax must clear the other flag itself.
        _Aplica_Venta = True
        _Aplica_Compra = True
        _Exonerar = False
        _Codigo_Interfaz = ""
    End Sub

End Class
End Namespace
