' Holds the same fifteen fields, types and reset values as TRegValuacion_Inventario, in the same
' order, so a row of one can be copied to the other property by property with no conversion. Every
' property stores and returns its field unchanged. No total or average is computed inside the
' class; any summing of rows is done outside it.
Namespace WELVAVEX.AccesoTablas
Public Class TRegValuacion_Inventario_Resumen
    Private _Emp_id As Integer
    ''' <summary>
    ''' Text period key, so "5" and "05" are different values even where they name the same number.
    ''' </summary>
    Private _Periodo_id As String
    Private _Suc_id As Integer
    ''' <summary>
    ''' Article key kept as text exactly as assigned; no trimming or case change is applied.
    ''' </summary>
    Private _Articulo_id As String
    ''' <summary>
    ''' Two cost figures held independently; neither is derived from the other.
    ''' </summary>
    Private _Costo_Bruto As Double
    Private _Costo_Actual As Double
    ''' <summary>
    ''' Price slots one to six behave identically; each is a Double that Initialize sets to 0.
    ''' </summary>
    Private _Precio1 As Double
    Private _Precio2 As Double
    Private _Precio3 As Double
    Private _Precio4 As Double
    Private _Precio5 As Double
    Private _Precio6 As Double
    ''' <summary>
    ''' Double quantities allow fractions such as 0.5 as well as negative values; no range check
    ''' applies.
    ''' </summary>
    Private _Existencia As Double
    Private _Transito As Double
    ''' <summary>
    ''' Bodega_id is an Integer key that resets to 0 like Suc_id, so an assigned 0 cannot be told
    ''' apart from a reset value.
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
    ''' Resets each field in declaration order, strings to empty text and numbers to 0; there is no
    ''' date to set.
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
