' Holds one sales-quote header as private fields behind pass-through properties, with no
' validation and no collection of its lines, which live in separate TRegProformaDetalle records.
' Articulos, the cost amounts and the totals are therefore whatever the caller last stored, and
' changing a line does not reach them. Initialize puts every field into a blank state so an
' instance can be reused; before that call a new instance has Nothing strings and Date's default
' value instead of 1900.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Header of a sales quote. Subtotal, Descuento, Impuesto and Total are stored as given; nothing
''' here derives one from another, so callers keep them in step with the lines.
''' </summary>
Public Class TRegProforma
    Dim _Emp_Id As Integer
    Dim _Suc_Id As Integer
    ''' <summary>
    ''' Long, matching TRegProformaDetalle.Proforma_Id, so header and lines can share keys without
    ''' narrowing.
    ''' </summary>
    Dim _Proforma_Id As Long
    ''' <summary>
    ''' _Cliente_Id, _Usuario_Id and _Vendedor_Id are independent Integers; none is checked against
    ''' anything, and 0 is the reset value.
    ''' </summary>
    Dim _Cliente_Id As Integer
    Dim _Usuario_Id As Integer
    Dim _Vendedor_Id As Integer
    Dim _Fecha As Date
    ''' <summary>
    ''' Not derived from _Fecha, and no order between the two is enforced, so a due date earlier
    ''' than the quote date is stored as given.
    ''' </summary>
    Dim _Fecha_Vencimiento As Date
    Dim _Observacion As String
    ''' <summary>
    ''' _NotaEncabezado and _NotaPie are free text with no length limit here; they are Nothing until
    ''' Initialize sets them to "".
    ''' </summary>
    Dim _NotaEncabezado As String
    Dim _NotaPie As String
    ''' <summary>
    ''' A Double, so the article count can hold fractional quantities summed from the lines.
    ''' </summary>
    Dim _Articulos As Double
    Dim _Costo As Double
    ''' <summary>
    ''' Exento and Gravado are stored apart from Subtotal; if a caller keeps Subtotal as their sum,
    ''' 40 exento plus 60 gravado still needs Subtotal set to 100 separately.
    ''' </summary>
    Dim _Exento As Double
    Dim _Gravado As Double
    Dim _Subtotal As Double
    Dim _Descuento As Double
    Dim _Impuesto As Double
    Dim _Total As Double
    ''' <summary>
    ''' Kept apart from _Costo and _Total; no property combines it with either.
    ''' </summary>
    Dim _Costo_Bonificacion As Double

    Public Property Emp_Id As Integer
        Get
            Emp_Id = _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Suc_Id As Integer
        Get
            Suc_Id = _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Public Property Proforma_Id As Long
        Get
            Proforma_Id = _Proforma_Id
        End Get
        Set(ByVal value As Long)
            _Proforma_Id = value
        End Set
    End Property

    Public Property Cliente_Id As Integer
        Get
            Cliente_Id = _Cliente_Id
        End Get
        Set(ByVal value As Integer)
            _Cliente_Id = value
        End Set
    End Property

    Public Property Usuario_Id As Integer
        Get
            Usuario_Id = _Usuario_Id
        End Get
        Set(ByVal value As Integer)
            _Usuario_Id = value
        End Set
    End Property

    Public Property Vendedor_Id As Integer
        Get
            Vendedor_Id = _Vendedor_Id
        End Get
        Set(ByVal value As Integer)
            _Vendedor_Id = value
        End Set
    End Property

    Public Property Fecha As Date
        Get
            Fecha = _Fecha
        End Get
        Set(ByVal value As Date)
            _Fecha = value
        End Set
    End Property

    Public Property Fecha_Vencimiento As Date
        Get
            Fecha_Vencimiento = _Fecha_Vencimiento
        End Get
        Set(ByVal value As Date)
            _Fecha_Vencimiento = value
        End Set
    End Property

    Public Property Observacion As String
        Get
            Observacion = _Observacion
        End Get
        Set(ByVal value As String)
            _Observacion = value
        End Set
    End Property

    Public Property NotaEncabezado As String
        Get
            NotaEncabezado = _NotaEncabezado
        End Get
        Set(ByVal value As String)
            _NotaEncabezado = value
        End Set
    End Property

    Public Property NotaPie As String
        Get
            NotaPie = _NotaPie
        End Get
        Set(ByVal value As String)
            _NotaPie = value
        End Set
    End Property

    Public Property Articulos As Double
        Get
            Articulos = _Articulos
        End Get
        Set(ByVal value As Double)
            _Articulos = value
        End Set
    End Property

    Public Property Costo As Double
        Get
            Costo = _Costo
        End Get
        Set(ByVal value As Double)
            _Costo = value
        End Set
    End Property

    Public Property Exento As Double
        Get
            Exento = _Exento
        End Get
        Set(ByVal value As Double)
            _Exento = value
        End Set
    End Property

    Public Property Gravado As Double
        Get
            Gravado = _Gravado
        End Get
        Set(ByVal value As Double)
            _Gravado = value
        End Set
    End Property

    Public Property Subtotal As Double
        Get
            Subtotal = _Subtotal
        End Get
        Set(ByVal value As Double)
            _Subtotal = value
        End Set
    End Property

    Public Property Descuento As Double
        Get
            Descuento = _Descuento
        End Get
        Set(ByVal value As Double)
            _Descuento = value
        End Set
    End Property

    Public Property Impuesto As Double
        Get
            Impuesto = _Impuesto
        End Get
        Set(ByVal value As Double)
            _Impuesto = value
        End Set
    End Property

    Public Property Total As Double
        Get
            Total = _Total
        End Get
        Set(ByVal value As Double)
            _Total = value
        End Set
    End Property
    Public Property Costo_Bonificacion As Double
        Get
            Costo_Bonificacion = _Costo_Bonificacion
        End Get
        Set(ByVal value As Double)
            _Costo_Bonificacion = value
        End Set
    End Property

    ''' <summary>
    ''' Resets every header field; dates go to 1 January 1900 and strings to "".
    ''' </summary>
    Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Proforma_Id = 0
        _Cliente_Id = 0
        _Usuario_Id = 0
        _Vendedor_Id = 0
        ' Both dates go through Visual Basic's implicit String-to-Date conversion and get the same
        ' 1900 value as the order header, so a single check for that value covers both record
        ' types.
        _Fecha = "1900/01/01"
        _Fecha_Vencimiento = "1900/01/01"
        _Observacion = ""
        _NotaEncabezado = ""
        _NotaPie = ""
        ' Quantities and amounts reset to 0, which matches a new instance; the reset matters when
        ' a record is reused.
        _Articulos = 0
        _Costo = 0
        _Exento = 0
        _Gravado = 0
        _Subtotal = 0
        _Descuento = 0
        _Impuesto = 0
        _Total = 0
        _Costo_Bonificacion = 0
    End Sub
End Class
End Namespace
