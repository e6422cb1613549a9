' Holds the header of a prefactura as a mutable record. It carries company, branch and document
' keys, the linked proforma, client, user and seller ids, issue and due dates, note texts, and the
' document's figures for articles, cost, exempt and taxed amounts, subtotal, discount, tax, total,
' amount to invoice, services and bonus cost. Properties are plain read/write pass-throughs with
' no validation or calculation, so the relation between Subtotal, Descuento, Impuesto and Total is
' kept by whatever code fills the record. Initialize returns the record to a blank state whose
' status is "GU" rather than empty.
Namespace WELVAVEX.AccesoTablas
Public Class TRegPrefactura

    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    ''' <summary>
    ''' _Prefactura_Id is Long, like the Prefactura_Id of the two detail classes, while _Proforma_Id
    ''' is only Integer.
    ''' </summary>
    Private _Prefactura_Id As Long
    Private _Proforma_Id As Integer
    Private _Cliente_Id As Integer
    Private _Usuario_Id As Integer
    Private _Vendedor_Id As Integer
    ''' <summary>
    ''' Both dates are value types, so they hold Date.MinValue until Initialize or a setter replaces
    ''' them.
    ''' </summary>
    Private _Fecha As Date
    Private _Fecha_Vencimiento As Date
    Private _Observacion As String
    Private _NotaEncabezado As String
    Private _NotaPie As String
    ''' <summary>
    ''' _Articulos is a Double rather than an Integer, so whatever it totals can be fractional.
    ''' </summary>
    Private _Articulos As Double
    Private _Porc_Descuento As Double
    Private _Costo As Double
    ''' <summary>
    ''' _Exento and _Gravado are stored independently. Nothing in this class adds them into
    ''' _Subtotal or checks that they agree with it.
    ''' </summary>
    Private _Exento As Double
    Private _Gravado As Double
    Private _Subtotal As Double
    Private _Descuento As Double
    Private _Impuesto As Double
    Private _Total As Double
    ''' <summary>
    ''' _Estado is free text, so any string is accepted by its setter, and Initialize is the only
    ''' place this class gives it a value.
    ''' </summary>
    Private _Estado As String
    Private _Monto_Facturar As Double
    Private _Servicios As Double
    Private _Costo_Bonificacion As Double
    Private _Transporte As Boolean

    Public Property Emp_Id() As Integer

        Get

            ' Each getter returns its field by assigning to the property name, the VB form for
            ' setting a property's return value.
            Emp_Id = _Emp_Id

        End Get

        Set(value As Integer)

            _Emp_Id = value

        End Set

    End Property

    Public Property Suc_Id() As Integer

        Get

            Suc_Id = _Suc_Id

        End Get

        Set(value As Integer)

            _Suc_Id = value

        End Set

    End Property

    Public Property Prefactura_Id() As Long

        Get

            Prefactura_Id = _Prefactura_Id

        End Get

        Set(value As Long)

            _Prefactura_Id = value

        End Set

    End Property

    Public Property Proforma_Id() As Integer

        Get

            Proforma_Id = _Proforma_Id

        End Get

        Set(value As Integer)

            _Proforma_Id = value

        End Set

    End Property

    Public Property Cliente_Id() As Integer

        Get

            Cliente_Id = _Cliente_Id

        End Get

        Set(value As Integer)

            _Cliente_Id = value

        End Set

    End Property

    Public Property Usuario_Id() As Integer

        Get

            Usuario_Id = _Usuario_Id

        End Get

        Set(value As Integer)

            _Usuario_Id = value

        End Set

    End Property

    Public Property Vendedor_Id() As Integer

        Get

            Vendedor_Id = _Vendedor_Id

        End Get

        Set(value As Integer)

            _Vendedor_Id = value

        End Set

    End Property

    Public Property Fecha() As Date

        Get

            Fecha = _Fecha

        End Get

        Set(value As Date)

            _Fecha = value

        End Set

    End Property

    Public Property Fecha_Vencimiento() As Date

        Get

            Fecha_Vencimiento = _Fecha_Vencimiento

        End Get

        Set(value As Date)

            _Fecha_Vencimiento = value

        End Set

    End Property

    Public Property Observacion() As String

        Get

            Observacion = _Observacion

        End Get

        Set(value As String)

            _Observacion = value

        End Set

    End Property

    Public Property NotaEncabezado() As String

        Get

            NotaEncabezado = _NotaEncabezado

        End Get

        Set(value As String)

            _NotaEncabezado = value

        End Set

    End Property

    Public Property NotaPie() As String

        Get

            NotaPie = _NotaPie

        End Get

        Set(value As String)

            _NotaPie = value

        End Set

    End Property

    Public Property Porc_Descuento() As Double

        Get

            Porc_Descuento = _Porc_Descuento

        End Get

        Set(value As Double)

            _Porc_Descuento = value

        End Set

    End Property

    Public Property Articulos() As Double

        Get

            Articulos = _Articulos

        End Get

        Set(value As Double)

            _Articulos = value

        End Set

    End Property

    Public Property Costo() As Double

        Get

            Costo = _Costo

        End Get

        Set(value As Double)

            _Costo = value

        End Set

    End Property

    Public Property Exento() As Double

        Get

            Exento = _Exento

        End Get

        Set(value As Double)

            _Exento = value

        End Set

    End Property

    Public Property Gravado() As Double

        Get

            Gravado = _Gravado

        End Get

        Set(value As Double)

            _Gravado = value

        End Set

    End Property

    Public Property Subtotal() As Double

        Get

            Subtotal = _Subtotal

        End Get

        Set(value As Double)

            _Subtotal = value

        End Set

    End Property

    Public Property Descuento() As Double

        Get

            Descuento = _Descuento

        End Get

        Set(value As Double)

            _Descuento = value

        End Set

    End Property

    Public Property Impuesto() As Double

        Get

            Impuesto = _Impuesto

        End Get

        Set(value As Double)

            _Impuesto = value

        End Set

    End Property

    Public Property Total() As Double

        Get

            Total = _Total

        End Get

        Set(value As Double)

            _Total = value

        End Set

    End Property

    Public Property Estado() As String

        Get

            Estado = _Estado

        End Get

        Set(value As String)

            _Estado = value

        End Set

    End Property


    Public Property Monto_Facturar() As Double

        Get

            Monto_Facturar = _Monto_Facturar

        End Get

        Set(value As Double)

            _Monto_Facturar = value

        End Set

    End Property

    Public Property Servicios() As Double

        Get

            Servicios = _Servicios

        End Get

        Set(value As Double)

            _Servicios = value

        End Set

    End Property

    Public Property Costo_Bonificacion() As Double

        Get

            Costo_Bonificacion = _Costo_Bonificacion

        End Get

        Set(value As Double)

            _Costo_Bonificacion = value

        End Set

    End Property

    Public Property Transporte() As Boolean

        Get

            Transporte = _Transporte

        End Get

        Set(value As Boolean)

            _Transporte = value

        End Set

    End Property

    ''' <summary>
    ''' Initialize overwrites all 26 fields, so a header reused for another document keeps none of
    ''' the previous document's ids, dates, notes or amounts.
    ''' </summary>
    Public Sub Initialize()

        _Emp_Id = 0
        _Suc_Id = 0
        _Prefactura_Id = 0
        _Proforma_Id = 0
        _Cliente_Id = 0
        _Usuario_Id = 0
        _Vendedor_Id = 0
        ' Both date fields get the same String literal, converted to Date implicitly, which
        ' requires Option Strict Off. An initialized header therefore has equal issue and due
        ' dates until a caller sets them.
        _Fecha = "1900/01/01"
        _Fecha_Vencimiento = "1900/01/01"
        _Observacion = ""
        _NotaEncabezado = ""
        _NotaPie = ""
        _Articulos = 0
        _Costo = 0
        _Exento = 0
        _Gravado = 0
        _Subtotal = 0
        _Descuento = 0
        _Impuesto = 0
        _Total = 0
        ' _Porc_Descuento is reset after _Total, out of declaration order, but every field is
        ' still covered.
        _Porc_Descuento = 0
        ' _Estado starts as "GU", the only default in this method that is not zero, False or
        ' empty, so a freshly initialized header already carries that status code.
        _Estado = "GU"
        _Monto_Facturar = 0
        _Servicios = 0
        _Costo_Bonificacion = 0
        _Transporte = False

    End Sub


End Class
End Namespace
