' Keeps one purchase-suggestion line as a set of private fields, each exposed through a public
' property whose getter returns the field and whose setter assigns it unchanged. No property reads
' or updates another field, so setters can be called in any order and each value stays independent
' of the rest. Initialize is the only method that touches every field at once: it zeroes the
' numbers, sets the Boolean to False and sets both strings to empty. Any relation between the
' fields is left to the calling code.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Holds one purchase-suggestion line. Every setter stores the value as given, with no range checks
''' and no consistency checks between stock, minimum, maximum and quantity fields.
''' </summary>
Public Class TRegSugeridoDetalle
    ''' <summary>
    ''' With no constructor, the Integer identifiers start at 0, the same value Initialize writes,
    ''' so a zero here cannot tell an unset instance from a reset one.
    ''' </summary>
    Private _Emp_ID As Integer
    Private _Sugerido_ID As Integer
    Private _Linea_ID As Integer
    Private _Suc_ID As Integer
    ''' <summary>
    ''' Articulo_ID is a String, unlike the other identifiers. It stays Nothing on a new instance
    ''' until Initialize or the setter assigns it.
    ''' </summary>
    Private _Articulo_ID As String
    Private _Proveedor_ID As Integer
    ''' <summary>
    ''' The Double fields start at 0.0 on construction, which matches what Initialize writes, so for
    ''' numbers a new instance and an initialized one hold the same values.
    ''' </summary>
    Private _Existencia As Double
    Private _Transito As Double
    Private _Comprometido As Double
    Private _Minimo As Double
    Private _Maximo As Double
    ''' <summary>
    ''' This is the only Boolean field; it starts False, and Initialize also sets it to False.
    ''' </summary>
    Private _Rotacion_EnDias As Boolean
    Private _PromedioVentaDiaria As Double
    Private _Sugerido As Double
    Private _Cantidad As Double
    Private _Cantidad_Minima As Double
    Private _Existencia_CEDI As Double
    Private _Factor_Empaque As Double
    ''' <summary>
    ''' Bonificado is an Integer while the neighbouring quantities are Double, so it cannot hold a
    ''' fractional amount.
    ''' </summary>
    Private _Bonificado As Integer
    Private _Costo As Double
    Private _ProntoPago As Double
    Private _Descuento As Double
    ''' <summary>
    ''' Like _Articulo_ID, this String stays Nothing until it is assigned, so calling a String
    ''' member on ABC of a new instance raises a NullReferenceException.
    ''' </summary>
    Private _ABC As String

    Public Property Emp_ID As Integer
        Get
            Return _Emp_ID
        End Get
        Set(ByVal Value As Integer)
            _Emp_ID = Value
        End Set
    End Property
    Public Property Sugerido_ID As Integer
        Get
            Return _Sugerido_ID
        End Get
        Set(ByVal Value As Integer)
            _Sugerido_ID = Value
        End Set
    End Property
    Public Property Linea_ID As Integer
        Get
            Return _Linea_ID
        End Get
        Set(ByVal Value As Integer)
            _Linea_ID = Value
        End Set
    End Property
    Public Property Suc_ID As Integer
        Get
            Return _Suc_ID
        End Get
        Set(ByVal Value As Integer)
            _Suc_ID = Value
        End Set
    End Property
    ''' <summary>
    ''' The setter also accepts Nothing, so the empty string written by Initialize can be replaced
    ''' with Nothing again.
    ''' </summary>
    Public Property Articulo_ID As String
        Get
            Return _Articulo_ID
        End Get
        Set(ByVal Value As String)
            _Articulo_ID = Value
        End Set
    End Property
    Public Property Proveedor_ID As Integer
        Get
            Return _Proveedor_ID
        End Get
        Set(ByVal Value As Integer)
            _Proveedor_ID = Value
        End Set
    End Property
    ''' <summary>
    ''' Minimo and Maximo live in separate fields, and writing one never changes the other.
    ''' </summary>
    Public Property Minimo As Double
        Get
            Return _Minimo
        End Get
        Set(ByVal Value As Double)
            _Minimo = Value
        End Set
    End Property
    Public Property Transito As Double
        Get
            Return _Transito
        End Get
        Set(ByVal Value As Double)
            _Transito = Value
        End Set
    End Property
    Public Property Comprometido As Double
        Get
            Return _Comprometido
        End Get
        Set(ByVal Value As Double)
            _Comprometido = Value
        End Set
    End Property


    Public Property Maximo As Double
        Get
            Return _Maximo
        End Get
        Set(ByVal Value As Double)
            _Maximo = Value
        End Set
    End Property
    Public Property Existencia As Double
        Get
            Return _Existencia
        End Get
        Set(ByVal Value As Double)
            _Existencia = Value
        End Set
    End Property
    Public Property Rotacion_EnDias As Boolean
        Get
            Return _Rotacion_EnDias
        End Get
        Set(ByVal Value As Boolean)
            _Rotacion_EnDias = Value
        End Set
    End Property
    Public Property PromedioVentaDiaria As Double
        Get
            Return _PromedioVentaDiaria
        End Get
        Set(ByVal Value As Double)
            _PromedioVentaDiaria = Value
        End Set
    End Property
    ''' <summary>
    ''' Setting Sugerido leaves Cantidad and Cantidad_Minima as they are, and setting either of
    ''' those leaves Sugerido as it is.
    ''' </summary>
    Public Property Sugerido As Double
        Get
            Return _Sugerido
        End Get
        Set(ByVal Value As Double)
            _Sugerido = Value
        End Set
    End Property
    Public Property Cantidad As Double
        Get
            Return _Cantidad
        End Get
        Set(ByVal Value As Double)
            _Cantidad = Value
        End Set
    End Property
    Public Property Cantidad_Minima As Double
        Get
            Return _Cantidad_Minima
        End Get
        Set(ByVal Value As Double)
            _Cantidad_Minima = Value
        End Set
    End Property
    Public Property Existencia_CEDI As Double
        Get
            Return _Existencia_CEDI
        End Get
        Set(ByVal Value As Double)
            _Existencia_CEDI = Value
        End Set
    End Property
    ''' <summary>
    ''' Zero is stored as given here, and after Initialize this property reads 0.0.
    ''' </summary>
    Public Property Factor_Empaque As Double
        Get
            Return _Factor_Empaque
        End Get
        Set(ByVal Value As Double)
            _Factor_Empaque = Value
        End Set
    End Property
    ''' <summary>
    ''' Under Option Strict Off, assigning a Double converts it with banker's rounding, so 2.5 is
    ''' stored as 2 and 3.5 as 4. Under Option Strict On, the assignment needs an explicit
    ''' conversion.
    ''' </summary>
    Public Property Bonificado As Integer
        Get
            Return _Bonificado
        End Get
        Set(ByVal Value As Integer)
            _Bonificado = Value
        End Set
    End Property
    Public Property Costo As Double
        Get
            Return _Costo
        End Get
        Set(ByVal Value As Double)
            _Costo = Value
        End Set
    End Property


    Public Property ProntoPago As Double
        Get
            Return _ProntoPago
        End Get
        Set(ByVal Value As Double)
            _ProntoPago = Value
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
    ''' <summary>
    ''' The setter stores any text, an empty string or Nothing, and the getter returns exactly that.
    ''' </summary>
    Public Property ABC As String
        Get
            Return _ABC
        End Get
        Set(ByVal Value As String)
            _ABC = Value
        End Set
    End Property


    ''' <summary>
    ''' Resets every field, setting strings to empty rather than Nothing. Call it before reusing an
    ''' instance, because a freshly constructed one still has Nothing in its strings.
    ''' </summary>
    Public Sub Initialize()
        _Emp_ID = 0
        _Sugerido_ID = 0
        _Linea_ID = 0
        _Suc_ID = 0
        ' An empty string rather than Nothing means that, after Initialize, Articulo_ID.Length
        ' returns 0 instead of throwing.
        _Articulo_ID = ""
        _Proveedor_ID = 0
        ' The reset order differs from the declaration order, so compare against the full field
        ' list when adding a field.
        _Existencia = 0.0
        _Transito = 0.0
        _Existencia_CEDI = 0.0
        _Comprometido = 0.0
        _Minimo = 0.0
        _Maximo = 0.0
        ' Rotacion_EnDias is the one field that Initialize sets to False rather than to zero or an
        ' empty string.
        _Rotacion_EnDias = False
        _PromedioVentaDiaria = 0.0
        _Sugerido = 0.0
        _Cantidad = 0.0
        _Cantidad_Minima = 0.0
        _Factor_Empaque = 0.0
        _Bonificado = 0
        _Costo = 0.0
        _ProntoPago = 0.0
        _Descuento = 0.0
        ' Together with the reset of _Articulo_ID, this is the only step where the state after
        ' Initialize differs from that of a freshly constructed instance.
        _ABC = ""

    End Sub

End Class
End Namespace
