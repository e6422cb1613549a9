' Holds one row of figures keyed by Integer and String ids: two costs, six prices, two quantities
' and a Bodega_id, all behind properties that store and return their fields unchanged. No figure
' is computed from another here; for example, no price is derived from Costo_Actual. Initialize
' resets the strings to empty text and every number to 0.
Namespace WELVAVEX.AccesoTablas
Public Class TRegValuacion_Inventario
    Private _Emp_id As Integer
    ''' <summary>
    ''' Periodo_id is text, so ordering periods by it is string ordering: "10" sorts before "9"
    ''' unless the values share a fixed width.
    ''' </summary>
    Private _Periodo_id As String
    Private _Suc_id As Integer
    ''' <summary>
    ''' Articulo_id is also text, so ids with leading zeros or letters are kept exactly as assigned.
    ''' </summary>
    Private _Articulo_id As String
    ''' <summary>
    ''' Costo_Bruto and Costo_Actual are separate Doubles; setting one never updates the other.
    ''' </summary>
    Private _Costo_Bruto As Double
    Private _Costo_Actual As Double
    ''' <summary>
    ''' Six numbered price slots that behave identically; nothing here orders them or requires any
    ''' of them to be filled.
    ''' </summary>
    Private _Precio1 As Double
    Private _Precio2 As Double
    Private _Precio3 As Double
    Private _Precio4 As Double
    Private _Precio5 As Double
    Private _Precio6 As Double
    ''' <summary>
    ''' Existencia and Transito are Doubles, so fractional quantities such as 2.5 can be stored, and
    ''' negative values are not rejected.
    ''' </summary>
    Private _Existencia As Double
    Private _Transito As Double
    ''' <summary>
    ''' Bodega_id is separate from Suc_id; no link between the two is checked here.
    ''' </summary>
    Private _Bodega_id As Integer

    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(ByVal Value As Integer)
            _Emp_id = Value
        End Set
    End Property
    Public Property Periodo_id() As String
        Get
            Return _Periodo_id
        End Get
        Set(ByVal Value As String)
            _Periodo_id = Value
        End Set
    End Property
    Public Property Suc_id() As Integer
        Get
            Return _Suc_id
        End Get
        Set(ByVal Value As Integer)
            _Suc_id = Value
        End Set
    End Property
    Public Property Articulo_id() As String
        Get
            Return _Articulo_id
        End Get
        Set(ByVal Value As String)
            _Articulo_id = Value
        End Set
    End Property
    Public Property Costo_Bruto() As Double
        Get
            Return _Costo_Bruto
        End Get
        Set(ByVal Value As Double)
            _Costo_Bruto = Value
        End Set
    End Property
    Public Property Costo_Actual() As Double
        Get
            Return _Costo_Actual
        End Get
        Set(ByVal Value As Double)
            _Costo_Actual = Value
        End Set
    End Property
    Public Property Precio1() As Double
        Get
            Return _Precio1
        End Get
        Set(ByVal Value As Double)
            _Precio1 = Value
        End Set
    End Property
    Public Property Precio2() As Double
        Get
            Return _Precio2
        End Get
        Set(ByVal Value As Double)
            _Precio2 = Value
        End Set
    End Property
    Public Property Precio3() As Double
        Get
            Return _Precio3
        End Get
        Set(ByVal Value As Double)
            _Precio3 = Value
        End Set
    End Property
    Public Property Precio4() As Double
        Get
            Return _Precio4
        End Get
        Set(ByVal Value As Double)
            _Precio4 = Value
        End Set
    End Property
    Public Property Precio5() As Double
        Get
            Return _Precio5
        End Get
        Set(ByVal Value As Double)
            _Precio5 = Value
        End Set
    End Property
    Public Property Precio6() As Double
        Get
            Return _Precio6
        End Get
        Set(ByVal Value As Double)
            _Precio6 = Value
        End Set
    End Property
    Public Property Existencia() As Double
        Get
            Return _Existencia
        End Get
        Set(ByVal Value As Double)
            _Existencia = Value
        End Set
    End Property
    Public Property Transito() As Double
        Get
            Return _Transito
        End Get
        Set(ByVal Value As Double)
            _Transito = Value
        End Set
    End Property
    Public Property Bodega_id() As Integer
        Get
            Return _Bodega_id
        End Get
        Set(ByVal Value As Integer)
            _Bodega_id = Value
        End Set
    End Property
    ''' <summary>
    ''' Sets all fifteen fields. This record has no date field, so no 1900-01-01 placeholder is
    ''' involved, unlike the other records here.
    ''' </summary>
    Sub Initialize()
        _Emp_id = 0
        _Periodo_id = ""
        _Suc_id = 0
        _Articulo_id = ""
        _Costo_Bruto = 0
        _Costo_Actual = 0
        _Precio1 = 0
        _Precio2 = 0
        _Precio3 = 0
        _Precio4 = 0
        _Precio5 = 0
        _Precio6 = 0
        _Existencia = 0
        _Transito = 0
        _Bodega_id = 0
    End Sub

End Class
End Namespace
