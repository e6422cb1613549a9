' Holds one detail line of a boleta as a mutable record. It carries the keys that place the line
' (company, branch, warehouse, boleta, line number), the article, several quantities, cost,
' discount and tax figures, inventory costs in local and dollar terms, and an exchange rate. Every
' property reads or writes its private backing field directly, with no validation, rounding or
' calculation between fields. Any relation among Cantidad, Costo_Neto, Impuesto, SubTotal_Neto and
' Total must therefore be kept by the code that fills the record. Initialize is the only method
' with behaviour, and nothing in this file calls it, so callers run it before filling or reusing
' an instance.
Namespace WELVAVEX.AccesoTablas
Public Class TRegBoletaExteriorDetalle

    ''' <summary>
    ''' The five key fields from _Emp_Id to _Detalle_Id are all Integer, so none of them can hold a
    ''' value above Integer.MaxValue, unlike the Long document numbers used by the prefactura
    ''' classes.
    ''' </summary>
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Bodega_Id As Integer
    Private _Boleta_Id As Integer
    Private _Detalle_Id As Integer
    Private _Articulo_Id As String
    Private _Articulo_Nombre As String
    ''' <summary>
    ''' _Fecha is a value type, so on an instance that has not been through Initialize it holds
    ''' Date.MinValue rather than the date Initialize assigns.
    ''' </summary>
    Private _Fecha As Date
    Private _Transito As Boolean
    ''' <summary>
    ''' Quantity and money fields are binary Double values, so amounts such as 0.1 are stored
    ''' approximately and sums built from them can carry small residues.
    ''' </summary>
    Private _Bulto As Double
    Private _Cantidad As Double
    Private _Cantidad_Scan As Double
    Private _Cantidad_Calculo As Double
    Private _Bonificacion As Double
    Private _Costo_Bruto As Double
    Private _Porc_Descuento As Double
    Private _Descuento As Double
    Private _Costo_Neto As Double
    Private _Porc_Impuesto As Double
    Private _Impuesto As Double
    Private _SubTotal_Bruto As Double
    Private _SubTotal_Neto As Double
    Private _Total As Double
    Private _Costo_Promedio_Inv As Double
    Private _Ultimo_Costo_Inv As Double
    Private _Costo_Neto_Dolar As Double
    Private _Ultimo_Costo_Inv_Dolar As Double
    Private _Tipo_Cambio As Double
    ''' <summary>
    ''' _Factor_Empaque is Integer while the quantities are Double, so a packing factor cannot be
    ''' fractional, and multiplying it by a Double quantity yields a Double.
    ''' </summary>
    Private _Factor_Empaque As Integer
    Private _Pedido_Esp As Double
    Private _Articulo_Decimales As Boolean
    Private _Consolidado_Id As Integer

    Public Property Emp_Id() As Integer

        Get

            ' Assigning to the property name inside Get sets the return value. Every getter in
            ' this file uses this form and returns its field unchanged.
            Emp_Id = _Emp_Id

        End Get

        Set(value As Integer)

            ' Setters store the value exactly as given, so negative ids, negative quantities or
            ' any other out-of-range value are accepted without complaint.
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

    Public Property Bodega_Id() As Integer

        Get

            Bodega_Id = _Bodega_Id

        End Get

        Set(value As Integer)

            _Bodega_Id = value

        End Set

    End Property

    Public Property Boleta_Id() As Integer

        Get

            Boleta_Id = _Boleta_Id

        End Get

        Set(value As Integer)

            _Boleta_Id = value

        End Set

    End Property

    Public Property Detalle_Id() As Integer

        Get

            Detalle_Id = _Detalle_Id

        End Get

        Set(value As Integer)

            _Detalle_Id = value

        End Set

    End Property

    Public Property Articulo_Id() As String

        Get

            Articulo_Id = _Articulo_Id

        End Get

        Set(value As String)

            _Articulo_Id = value

        End Set

    End Property

    Public Property Articulo_Nombre() As String

        Get

            Articulo_Nombre = _Articulo_Nombre

        End Get

        Set(value As String)

            _Articulo_Nombre = value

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

    Public Property Transito() As Boolean

        Get

            Transito = _Transito

        End Get

        Set(value As Boolean)

            _Transito = value

        End Set

    End Property

    Public Property Bulto() As Double

        Get

            Bulto = _Bulto

        End Get

        Set(value As Double)

            _Bulto = value

        End Set

    End Property


    Public Property Cantidad() As Double

        Get

            Cantidad = _Cantidad

        End Get

        Set(value As Double)

            _Cantidad = value

        End Set

    End Property

    Public Property Cantidad_Scan() As Double

        Get

            Cantidad_Scan = _Cantidad_Scan

        End Get

        Set(value As Double)

            _Cantidad_Scan = value

        End Set

    End Property

    Public Property Cantidad_Calculo() As Double

        Get

            Cantidad_Calculo = _Cantidad_Calculo

        End Get

        Set(value As Double)

            _Cantidad_Calculo = value

        End Set

    End Property

    Public Property Bonificacion() As Double

        Get

            Bonificacion = _Bonificacion

        End Get

        Set(value As Double)

            _Bonificacion = value

        End Set

    End Property

    Public Property Costo_Bruto() As Double

        Get

            Costo_Bruto = _Costo_Bruto

        End Get

        Set(value As Double)

            _Costo_Bruto = value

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

    Public Property Descuento() As Double

        Get

            Descuento = _Descuento

        End Get

        Set(value As Double)

            _Descuento = value

        End Set

    End Property

    Public Property Costo_Neto() As Double

        Get

            Costo_Neto = _Costo_Neto

        End Get

        Set(value As Double)

            _Costo_Neto = value

        End Set

    End Property

    Public Property Porc_Impuesto() As Double

        Get

            Porc_Impuesto = _Porc_Impuesto

        End Get

        Set(value As Double)

            _Porc_Impuesto = value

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

    Public Property SubTotal_Bruto() As Double

        Get

            SubTotal_Bruto = _SubTotal_Bruto

        End Get

        Set(value As Double)

            _SubTotal_Bruto = value

        End Set

    End Property

    Public Property SubTotal_Neto() As Double

        Get

            SubTotal_Neto = _SubTotal_Neto

        End Get

        Set(value As Double)

            _SubTotal_Neto = value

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

    Public Property Costo_Promedio_Inv() As Double

        Get

            Costo_Promedio_Inv = _Costo_Promedio_Inv

        End Get

        Set(value As Double)

            _Costo_Promedio_Inv = value

        End Set

    End Property

    Public Property Ultimo_Costo_Inv() As Double

        Get

            Ultimo_Costo_Inv = _Ultimo_Costo_Inv

        End Get

        Set(value As Double)

            _Ultimo_Costo_Inv = value

        End Set

    End Property

    Public Property Costo_Neto_Dolar() As Double

        Get

            Costo_Neto_Dolar = _Costo_Neto_Dolar

        End Get

        Set(value As Double)

            _Costo_Neto_Dolar = value

        End Set

    End Property

    Public Property Ultimo_Costo_Inv_Dolar() As Double

        Get

            Ultimo_Costo_Inv_Dolar = _Ultimo_Costo_Inv_Dolar

        End Get

        Set(value As Double)

            _Ultimo_Costo_Inv_Dolar = value

        End Set

    End Property

    Public Property Tipo_Cambio() As Double

        Get

            Tipo_Cambio = _Tipo_Cambio

        End Get

        Set(value As Double)

            _Tipo_Cambio = value

        End Set

    End Property

    Public Property Factor_Empaque() As Integer

        Get

            Factor_Empaque = _Factor_Empaque

        End Get

        Set(value As Integer)

            _Factor_Empaque = value

        End Set

    End Property

    Public Property Pedido_Esp() As Double

        Get

            Pedido_Esp = _Pedido_Esp

        End Get

        Set(value As Double)

            _Pedido_Esp = value

        End Set

    End Property

    ''' <summary>
    ''' Articulo_Decimales is only a stored flag. Nothing in this class uses it to round or restrict
    ''' Cantidad or any other quantity.
    ''' </summary>
    Public Property Articulo_Decimales() As Boolean

        Get

            Articulo_Decimales = _Articulo_Decimales

        End Get

        Set(value As Boolean)

            _Articulo_Decimales = value

        End Set

    End Property

    Public Property Consolidado_Id() As Integer

        Get

            Consolidado_Id = _Consolidado_Id

        End Get

        Set(value As Integer)

            _Consolidado_Id = value

        End Set

    End Property

    ''' <summary>
    ''' Initialize overwrites all 32 fields, so a reused instance keeps nothing from the previous
    ''' line. For a brand-new instance the numeric and Boolean resets repeat the defaults it already
    ''' has, but strings change from Nothing to empty and the date changes from Date.MinValue.
    ''' </summary>
    Public Sub Initialize()

        _Emp_Id = 0
        _Suc_Id = 0
        _Bodega_Id = 0
        _Boleta_Id = 0
        _Detalle_Id = 0
        ' The article id and name become empty strings rather than Nothing, so calling string
        ' members such as Trim or Length on them after Initialize does not throw a
        ' NullReferenceException.
        _Articulo_Id = ""
        _Articulo_Nombre = ""
        ' The String literal is converted to Date implicitly at run time, which compiles only with
        ' Option Strict Off. An initialized but unfilled Fecha therefore differs from the
        ' Date.MinValue held by a record never initialized.
        _Fecha = "1900/01/01"
        _Transito = False
        _Bulto = 0
        _Cantidad = 0
        _Cantidad_Scan = 0
        _Cantidad_Calculo = 0
        _Bonificacion = 0
        _Costo_Bruto = 0
        _Porc_Descuento = 0
        _Descuento = 0
        _Costo_Neto = 0
        _Porc_Impuesto = 0
        _Impuesto = 0
        _SubTotal_Bruto = 0
        _SubTotal_Neto = 0
        _Total = 0
        _Costo_Promedio_Inv = 0
        _Ultimo_Costo_Inv = 0
        _Costo_Neto_Dolar = 0
        _Ultimo_Costo_Inv_Dolar = 0
        ' _Tipo_Cambio returns to 0. In Double arithmetic, dividing by it before it is set gives
        ' Infinity or NaN instead of raising an exception.
        _Tipo_Cambio = 0
        _Factor_Empaque = 0
        _Pedido_Esp = 0
        _Articulo_Decimales = False
        ' _Consolidado_Id resets to 0 like the key fields, so 0 is what a line carries when no
        ' consolidation id has been assigned.
        _Consolidado_Id = 0
    End Sub

End Class
End Namespace
