' Holds one set of invoice-calculation values as plain fields behind read/write properties:
' company, branch, warehouse, document and line ids, supplier, currency and type, two flags, taxed
' and exempt subtotals and discounts, tax, total and a date. No property checks or derives
' anything; each getter returns its field and each setter overwrites it. Initialize resets every
' field to a fixed baseline. A fresh instance that skips it starts from the language defaults
' instead: Nothing for Factura_id and 1 January 0001 for fecha.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCalculoFactura_Locales

    Private _Emp_id As Integer
    Private _Suc_id As Integer
    Private _Bodega_id As Integer
    ''' <summary>
    ''' Boleta_id is Long, unlike the Integer ids around it, so it can hold values above
    ''' 2,147,483,647; copying it into an Integer overflows past that.
    ''' </summary>
    Private _Boleta_id As Long
    Private _Detalle_id As Integer
    Private _Moneda_id As Integer
    ''' <summary>
    ''' Prov_id is Integer here, while TRegCompraDirigida and TRegCompraDirigidaDetalle store a
    ''' Prov_id as Long. Moving a supplier id from those records into this one overflows for values
    ''' above 2,147,483,647.
    ''' </summary>
    Private _Prov_id As Integer
    Private _tipo_id As Integer
    ''' <summary>
    ''' Factura_id is text rather than a number, so leading zeros or letters in the document number
    ''' are kept exactly as assigned.
    ''' </summary>
    Private _Factura_id As String
    Private _cxp As Boolean
    Private _Gasto As Boolean
    ''' <summary>
    ''' The money fields are Double, which is binary floating point: 0.1 + 0.2 is not exactly 0.3,
    ''' so round before comparing totals for equality.
    ''' </summary>
    Private _subtotal_gravado As Double
    Private _subtotal_exento As Double
    Private _desc_gravado As Double
    Private _desc_exento As Double
    Private _impuesto As Double
    Private _total As Double
    Private _fecha As Date

    Public Property Emp_id() As Integer
        Get
            Return Me._Emp_id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_id = Value
        End Set
    End Property
    Public Property Suc_id() As Integer
        Get
            Return Me._Suc_id
        End Get
        Set(ByVal Value As Integer)
            Me._Suc_id = Value
        End Set
    End Property
    Public Property Bodega_id() As Integer
        Get
            Return Me._Bodega_id
        End Get
        Set(ByVal Value As Integer)
            Me._Bodega_id = Value
        End Set
    End Property
    Public Property Boleta_id() As Long
        Get
            Return Me._Boleta_id
        End Get
        Set(ByVal Value As Long)
            Me._Boleta_id = Value
        End Set
    End Property
    Public Property Factura_id() As String
        Get
            Return Me._Factura_id
        End Get
        Set(ByVal Value As String)
            Me._Factura_id = Value
        End Set
    End Property
    Public Property Detalle_id() As Integer
        Get
            Return Me._Detalle_id
        End Get
        Set(ByVal Value As Integer)
            Me._Detalle_id = Value
        End Set
    End Property
    Public Property Moneda_id() As Integer
        Get
            Return Me._Moneda_id
        End Get
        Set(ByVal Value As Integer)
            Me._Moneda_id = Value
        End Set
    End Property
    Public Property Prov_id() As Integer
        Get
            Return Me._Prov_id
        End Get
        Set(ByVal Value As Integer)
            Me._Prov_id = Value
        End Set
    End Property
    Public Property tipo_id() As Integer
        Get
            Return Me._tipo_id
        End Get
        Set(ByVal Value As Integer)
            Me._tipo_id = Value
        End Set
    End Property
    Public Property cxp() As Boolean
        Get
            Return Me._cxp
        End Get
        Set(ByVal Value As Boolean)
            Me._cxp = Value
        End Set
    End Property
    Public Property Gasto() As Boolean
        Get
            Return Me._Gasto
        End Get
        Set(ByVal Value As Boolean)
            Me._Gasto = Value
        End Set
    End Property
    Public Property subtotal_gravado() As Double
        Get
            Return Me._subtotal_gravado
        End Get
        Set(ByVal Value As Double)
            Me._subtotal_gravado = Value
        End Set
    End Property
    Public Property subtotal_exento() As Double
        Get
            Return Me._subtotal_exento
        End Get
        Set(ByVal Value As Double)
            Me._subtotal_exento = Value
        End Set
    End Property
    Public Property desc_gravado() As Double
        Get
            Return Me._desc_gravado
        End Get
        Set(ByVal Value As Double)
            Me._desc_gravado = Value
        End Set
    End Property
    Public Property desc_exento() As Double
        Get
            Return Me._desc_exento
        End Get
        Set(ByVal Value As Double)
            Me._desc_exento = Value
        End Set
    End Property
    Public Property impuesto() As Double
        Get
            Return Me._impuesto
        End Get
        Set(ByVal Value As Double)
            Me._impuesto = Value
        End Set
    End Property
    Public Property total() As Double
        Get
            Return Me._total
        End Get
        Set(ByVal Value As Double)
            Me._total = Value
        End Set
    End Property
    Public Property fecha() As Date
        Get
            Return Me._fecha
        End Get
        Set(ByVal Value As Date)
            Me._fecha = Value
        End Set
    End Property
    ''' <summary>
    ''' Initialize writes every field, even those a new instance already holds at zero, so one
    ''' object can be reset and reused between rows. Strings become "" rather than Nothing, so
    ''' readers can call string methods on them right after a reset.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_id = 0
        Me._Suc_id = 0
        Me._Bodega_id = 0
        Me._Boleta_id = 0
        Me._Factura_id = ""
        Me._Detalle_id = 0
        Me._Moneda_id = 0
        Me._Prov_id = 0
        Me._tipo_id = 0
        Me._cxp = False
        Me._Gasto = False
        Me._subtotal_gravado = 0
        Me._subtotal_exento = 0
        Me._desc_gravado = 0
        Me._desc_exento = 0
        Me._impuesto = 0
        Me._total = 0
        ' Visual Basic converts the "1900/01/01" literal to a Date at run time, giving a baseline
        ' of 1 January 1900 instead of the 1 January 0001 default.
        Me._fecha = "1900/01/01"
    End Sub

End Class
End Namespace
