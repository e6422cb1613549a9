' Holds one line of a stock count: the company, branch, warehouse, type and count keys, the item
' id and name, three stock figures, the current cost, a status, a movement id and two item flags.
' Each property is a pass-through, so Existencia_Final is not computed from Existencia_Inicio and
' Existencia_Conteo here; it holds whatever the caller stores. Initialize resets numbers to 0,
' flags to False and strings to empty.
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
Public Class TRegConteoProductoDetalle
    'Declaraciones Locales
    Private _Emp_id As Integer
    ''' <summary>
    ''' The key fields mirror the fields of the same names in TRegConteoProducto. Nothing here links
    ''' a line to its header object, so the caller has to copy the keys across.
    ''' </summary>
    Private _Suc_id As Integer
    Private _Bodega_id As Integer
    Private _Tipo As Integer 'Se utiliza para diferenciar si es un conteo de producto en existencia o producto faltante y sobrante
    Private _Conteo_id As Integer
    Private _Articulo_id As String
    Private _Articulo_Nombre As String
    ''' <summary>
    ''' The three stock figures are Doubles, so fractional counts are kept. They are not checked
    ''' against _Articulo_Decimales, which is stored separately.
    ''' </summary>
    Private _Existencia_Inicio As Double
    Private _Existencia_Conteo As Double
    Private _Existencia_Final As Double
    ''' <summary>
    ''' _Costo_Actual is stored as given, and nothing in this class multiplies it by any stock
    ''' figure.
    ''' </summary>
    Private _Costo_Actual As Double
    Private _Estado As String
    Private _Mov_id As Integer
    ''' <summary>
    ''' _Articulo_Decimales and _Articulo_Aplica_Lote are stored flags only; the class applies
    ''' neither of them itself.
    ''' </summary>
    Private _Articulo_Decimales As Boolean
    Private _Articulo_Aplica_Lote As Boolean


    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(value As Integer)
            _Emp_id = value
        End Set
    End Property
    Public Property Suc_id() As Integer
        Get
            Return _Suc_id
        End Get
        Set(value As Integer)
            _Suc_id = value
        End Set
    End Property
    Public Property Bodega_id() As Integer
        Get
            Return _Bodega_id
        End Get
        Set(value As Integer)
            _Bodega_id = value
        End Set
    End Property
    Public Property Tipo() As Integer
        Get
            Return _Tipo
        End Get
        Set(value As Integer)
            _Tipo = value
        End Set
    End Property
    Public Property Conteo_id() As Integer
        Get
            Return _Conteo_id
        End Get
        Set(value As Integer)
            _Conteo_id = value
        End Set
    End Property
    Public Property Articulo_id() As String
        Get
            Return _Articulo_id
        End Get
        Set(value As String)
            _Articulo_id = value
        End Set
    End Property
    Public Property Articulo_Nombre() As String
        Get
            Return _Articulo_Nombre
        End Get
        Set(value As String)
            _Articulo_Nombre = value
        End Set
    End Property
    Public Property Existencia_Inicio() As Double
        Get
            Return _Existencia_Inicio
        End Get
        Set(value As Double)
            _Existencia_Inicio = value
        End Set
    End Property
    Public Property Existencia_Conteo() As Double
        Get
            Return _Existencia_Conteo
        End Get
        Set(value As Double)
            _Existencia_Conteo = value
        End Set
    End Property
    Public Property Existencia_Final() As Double
        Get
            Return _Existencia_Final
        End Get
        Set(value As Double)
            _Existencia_Final = value
        End Set
    End Property
    Public Property Costo_Actual() As Double
        Get
            Return _Costo_Actual
        End Get
        Set(value As Double)
            _Costo_Actual = value
        End Set
    End Property
    Public Property Estado() As String
        Get
            Return _Estado
        End Get
        Set(value As String)
            _Estado = value
        End Set
    End Property
    Public Property Mov_id() As Integer
        Get
            Return _Mov_id
        End Get
        Set(value As Integer)
            _Mov_id = value
        End Set
    End Property
    Public Property Articulo_Decimales() As Boolean
        Get
            Return _Articulo_Decimales
        End Get
        Set(value As Boolean)
            _Articulo_Decimales = value
        End Set
    End Property
    Public Property Articulo_Aplica_Lote() As Boolean
        Get
            Return _Articulo_Aplica_Lote
        End Get
        Set(value As Boolean)
            _Articulo_Aplica_Lote = value
        End Set
    End Property
    ''' <summary>
    ''' This record has no date fields, so there is no 1900 marker here. Every numeric field becomes
    ''' 0, both flags become False and the three strings become empty.
    ''' </summary>
    Public Sub Initialize()
        _Emp_id = Nothing
        _Suc_id = Nothing
        _Bodega_id = Nothing
        _Tipo = Nothing
        _Conteo_id = Nothing
        _Articulo_id = ""
        _Articulo_Nombre = ""
        _Existencia_Inicio = Nothing
        _Existencia_Conteo = Nothing
        _Existencia_Final = Nothing
        _Costo_Actual = Nothing
        _Estado = ""
        _Mov_id = Nothing
        _Articulo_Decimales = Nothing
        _Articulo_Aplica_Lote = Nothing
    End Sub
End Class
End Namespace
