' Carries one invoice-calculation row from the code that fills it to the code that reads it. The
' row holds identifiers, a currency and a supplier id, a Boolean flag, taxed and exempt subtotals
' and discounts, tax and total amounts, and a date. Every property passes straight through to its
' field. No member computes total from the subtotals, discounts or tax, so those amounts agree
' only if the caller writes them that way. Initialize resets all sixteen fields to zero, an empty
' string, False or 1 January 1900.
Option Strict On
Option Explicit On

Namespace WELVAVEX.AccesoTablas
Public Class TRegCalculoFactura

#Region "mEncabezado"
#Region "Declaraciones"
    Private _Emp_id As Integer
    Private _Suc_id As Integer
    ''' <summary>
    ''' Calculo_id is a Long while the other ids are Integer; an Integer source widens into it with
    ''' no conversion needed.
    ''' </summary>
    Private _Calculo_id As Long
    Private _Detalle_id As Integer
    ''' <summary>
    ''' The invoice id is a string, not a number. After Initialize it is "", while on an instance
    ''' never initialized it is Nothing; Visual Basic's = treats the two as equal.
    ''' </summary>
    Private _Factura_id As String
    Private _Moneda_id As Integer
    Private _Prov_id As Integer
    Private _tipo_id As Integer
    ''' <summary>
    ''' A Boolean that is False both on a new instance and after Initialize, so False cannot tell
    ''' "not set" apart from an explicit False.
    ''' </summary>
    Private _cxp As Boolean
    Private _subtotal_gravado As Double
    Private _subtotal_exento As Double
    Private _desc_gravado As Double
    Private _desc_exento As Double
    Private _impuesto As Double
    ''' <summary>
    ''' Stored as given. Setting subtotal_gravado, desc_gravado or impuesto does not change total,
    ''' and reading total does not recompute it.
    ''' </summary>
    Private _total As Double
    Private _fecha As Date
#End Region
#Region "Propiedades"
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
    Public Property Calculo_id() As Long
        Get
            Return Me._Calculo_id
        End Get
        Set(ByVal Value As Long)
            Me._Calculo_id = Value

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
    ''' <summary>
    ''' The property is declared DateTime over a Date field. In Visual Basic these are the same
    ''' type, so no conversion takes place.
    ''' </summary>
    Public Property fecha() As DateTime
        Get
            Return Me._fecha
        End Get
        Set(ByVal Value As DateTime)
            Me._fecha = Value

        End Set
    End Property
#End Region

    ''' <summary>
    ''' Writes a known default into each of the sixteen fields, so a reused instance carries nothing
    ''' over from the previous invoice.
    ''' </summary>
    Public Sub Initialize()
        _Emp_id = 0
        _Suc_id = 0
        _Calculo_id = 0
        _Detalle_id = 0
        _Factura_id = ""
        _Moneda_id = 0
        _Prov_id = 0
        _tipo_id = 0
        _cxp = False
        _subtotal_gravado = 0
        _subtotal_exento = 0
        _desc_gravado = 0
        _desc_exento = 0
        _impuesto = 0
        _total = 0
        ' The 1 January 1900 value set here is the only default date a caller can test for after
        ' Initialize; before Initialize the field reads Date.MinValue.
        _fecha = CDate("1900/01/01")
    End Sub
#End Region
End Class
End Namespace
