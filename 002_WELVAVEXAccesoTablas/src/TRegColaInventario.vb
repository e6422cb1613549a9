' Holds one row of the inventory queue table. It carries company, branch, warehouse, till and item
' keys, an operation kind and a quantity. It also carries a cost breakdown from gross cost through
' discount, prompt payment, net cost, tax and total, plus document, related branch and warehouse,
' lot, authorisation, agency and affiliate data. Every property is a plain pass-through, so none
' of the money values is computed here; each holds whatever the caller stores. Initialize resets
' every field to zero, an empty string, 1 January 1900 or a fixed operation, while the
' auto-property Precio_con_Descuento stays outside it and keeps its value across resets.
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
Public Class TRegColaInventario

    'Declaraciones tabla tbColaInventario
    Private _Cola_id As Integer
    Private _Emp_id As Integer
    Private _Suc_id As Integer
    Private _Bodega_id As Integer
    Private _Caja_id As Integer
    Private _Articulo_id As String
    Private _Fecha As Date
    ''' <summary>
    ''' _Operacion uses the TTipo_Operacion enumeration, and Initialize sets it explicitly to
    ''' SoloExistencias rather than leaving it to Nothing.
    ''' </summary>
    Private _Operacion As TTipo_Operacion
    Private _Cantidad As Double
    Private _Costo_Bruto As Double
    ''' <summary>
    ''' Amounts and percentages come in pairs: Descuento with Porc_Descuento, Pronto_Pago with
    ''' Porc_Pronto_Pago, and Impuesto with Porc_Impuesto. The class stores each side independently
    ''' and never derives one from the other, so changing a percentage leaves its amount untouched.
    ''' </summary>
    Private _Descuento As Double
    Private _Porc_Descuento As Double
    Private _Pronto_Pago As Double
    Private _Porc_Pronto_Pago As Double
    Private _Costo_Neto As Double
    Private _Impuesto As Double
    Private _Porc_Impuesto As Double
    Private _Total As Double
    Private _Prov_id As Integer
    ''' <summary>
    ''' _Tipo is exposed through the property Documento_Tipo, not through a property named Tipo, so
    ''' the field and its public name differ.
    ''' </summary>
    Private _Tipo As String
    Private _Documento_id As Integer
    Private _Suc_Id_Relacion As Integer
    Private _Bodega_Id_Relacion As Integer
    Private _Cliente_Id As Integer
    Private _Usuario_Id_Aplica As Integer
    Private _Lote_Numero As String
    Private _Usuario_Autoriza_Entrada As Integer
    Private _Fecha_Autoriza_Entrada As Date
    Private _Fecha_Autoriza_Salida As Date
    Private _Articulo_Fecha_Vence As Date
    Private _Agencia_Id As Integer
    Private _Afiliado_id As Integer
    Private _SubDocumento_Id As Integer
    Private _TipoDocumento_Id As Integer
    ''' <summary>
    ''' TipoDocumento_Id is an Integer and is a separate field from the string Documento_Tipo;
    ''' setting one does not change the other.
    ''' </summary>
    Public Property TipoDocumento_Id() As Integer
        Get
            Return (_TipoDocumento_Id)
        End Get
        Set(value As Integer)
            _TipoDocumento_Id = value
        End Set
    End Property
    Public Property Cola_id() As Integer
        Get
            Return (_Cola_id)
        End Get
        Set(value As Integer)
            _Cola_id = value
        End Set
    End Property
    Public Property Emp_id() As Integer
        Get
            Return (_Emp_id)
        End Get
        Set(value As Integer)
            _Emp_id = value
        End Set
    End Property
    Public Property Suc_id() As Integer
        Get
            Return (_Suc_id)
        End Get
        Set(value As Integer)
            _Suc_id = value
        End Set
    End Property
    Public Property Cliente_Id() As Integer
        Get
            Return (_Cliente_Id)
        End Get
        Set(value As Integer)
            _Cliente_Id = value
        End Set
    End Property
    Public Property Usuario_Id_Aplica() As Integer
        Get
            Return (_Usuario_Id_Aplica)
        End Get
        Set(value As Integer)
            _Usuario_Id_Aplica = value
        End Set
    End Property
    Public Property Bodega_id() As Integer
        Get
            Return (_Bodega_id)
        End Get
        Set(value As Integer)
            _Bodega_id = value
        End Set
    End Property
    Public Property Caja_id() As Integer
        Get
            Return (_Caja_id)
        End Get
        Set(value As Integer)
            _Caja_id = value
        End Set
    End Property
    Public Property Articulo_id() As String
        Get
            Return (_Articulo_id)
        End Get
        Set(value As String)
            _Articulo_id = value
        End Set
    End Property
    Public Property Fecha() As Date
        Get
            Return (_Fecha)
        End Get
        Set(value As Date)
            _Fecha = value
        End Set
    End Property
    Public Property Operacion() As TTipo_Operacion
        Get
            Return (_Operacion)
        End Get
        Set(value As TTipo_Operacion)
            _Operacion = value
        End Set
    End Property
    ''' <summary>
    ''' Cantidad is a Double, so fractional quantities pass through unchanged, and no property
    ''' rejects zero or negative amounts.
    ''' </summary>
    Public Property Cantidad() As Double
        Get
            Return (_Cantidad)
        End Get
        Set(value As Double)
            _Cantidad = value
        End Set
    End Property
    Public Property Costo_Bruto() As Double
        Get
            Return (_Costo_Bruto)
        End Get
        Set(value As Double)
            _Costo_Bruto = value
        End Set
    End Property
    Public Property Descuento() As Double
        Get
            Return (_Descuento)
        End Get
        Set(value As Double)
            _Descuento = value
        End Set
    End Property
    Public Property Porc_Descuento() As Double
        Get
            Return (_Porc_Descuento)
        End Get
        Set(value As Double)
            _Porc_Descuento = value
        End Set
    End Property
    Public Property Pronto_Pago() As Double
        Get
            Return (_Pronto_Pago)
        End Get
        Set(value As Double)
            _Pronto_Pago = value
        End Set
    End Property
    Public Property Porc_Pronto_Pago() As Double
        Get
            Return (_Porc_Pronto_Pago)
        End Get
        Set(value As Double)
            _Porc_Pronto_Pago = value
        End Set
    End Property
    Public Property Costo_Neto() As Double
        Get
            Return (_Costo_Neto)
        End Get
        Set(value As Double)
            _Costo_Neto = value
        End Set
    End Property
    Public Property Impuesto() As Double
        Get
            Return (_Impuesto)
        End Get
        Set(value As Double)
            _Impuesto = value
        End Set
    End Property
    Public Property Porc_Impuesto() As Double
        Get
            Return (_Porc_Impuesto)
        End Get
        Set(value As Double)
            _Porc_Impuesto = value
        End Set
    End Property
    Public Property Total() As Double
        Get
            Return (_Total)
        End Get
        Set(value As Double)
            _Total = value
        End Set
    End Property
    Public Property Prov_id() As Integer
        Get
            Return (_Prov_id)
        End Get
        Set(value As Integer)
            _Prov_id = value
        End Set
    End Property
    ''' <summary>
    ''' Reads and writes _Tipo. After Initialize it is an empty string, but on a fresh instance that
    ''' was never initialized it is Nothing.
    ''' </summary>
    Public Property Documento_Tipo() As String
        Get
            Return (_Tipo)
        End Get
        Set(value As String)
            _Tipo = value
        End Set
    End Property
    Public Property Documento_id() As Integer
        Get
            Return (_Documento_id)
        End Get
        Set(value As Integer)
            _Documento_id = value
        End Set
    End Property
    Public Property Suc_Id_Relacion() As Integer
        Get
            Return (_Suc_Id_Relacion)
        End Get
        Set(value As Integer)
            _Suc_Id_Relacion = value
        End Set
    End Property
    Public Property Bodega_Id_Relacion() As Integer
        Get
            Return (_Bodega_Id_Relacion)
        End Get
        Set(value As Integer)
            _Bodega_Id_Relacion = value
        End Set
    End Property
    Public Property Lote_Numero() As String
        Get
            Return (_Lote_Numero)
        End Get
        Set(value As String)
            _Lote_Numero = value
        End Set
    End Property
    Public Property Usuario_Autoriza_Entrada() As Integer
        Get
            Return (_Usuario_Autoriza_Entrada)
        End Get
        Set(value As Integer)
            _Usuario_Autoriza_Entrada = value
        End Set
    End Property
    Public Property Fecha_Autoriza_Entrada() As Date
        Get
            Return (_Fecha_Autoriza_Entrada)
        End Get
        Set(value As Date)
            _Fecha_Autoriza_Entrada = value
        End Set
    End Property
    Public Property Fecha_Autoriza_Salida() As Date
        Get
            Return (_Fecha_Autoriza_Salida)
        End Get
        Set(value As Date)
            _Fecha_Autoriza_Salida = value
        End Set
    End Property
    Public Property Articulo_Fecha_Vence() As Date
        Get
            Return (_Articulo_Fecha_Vence)
        End Get
        Set(value As Date)
            _Articulo_Fecha_Vence = value
        End Set
    End Property
    Public Property Agencia_Id() As Integer
        Get
            Return (_Agencia_Id)
        End Get
        Set(value As Integer)
            _Agencia_Id = value
        End Set
    End Property
    Public Property Afiliado_id() As Integer
        Get
            Return (_Afiliado_id)
        End Get
        Set(value As Integer)
            _Afiliado_id = value
        End Set
    End Property
    Public Property SubDocumento_Id() As Integer
        Get
            Return (_SubDocumento_Id)
        End Get
        Set(value As Integer)
            _SubDocumento_Id = value
        End Set
    End Property
    ''' <summary>
    ''' Numeric fields get 0 through Nothing, the three strings get an empty string, and all four
    ''' dates get 1 January 1900: Fecha, both authorisation dates and Articulo_Fecha_Vence. Because
    ''' _Articulo_id and _Lote_Numero become empty strings rather than Nothing, string methods can
    ''' be called on them right after a reset.
    ''' </summary>
    Public Sub Initialize()
        _Cola_id = Nothing
        _Emp_id = Nothing
        _Suc_id = Nothing
        _Bodega_id = Nothing
        _Caja_id = Nothing
        _Articulo_id = ""
        _Fecha = CDate("1900/01/01")
        _Fecha_Autoriza_Entrada = CDate("1900/01/01")
        _Fecha_Autoriza_Salida = CDate("1900/01/01")
        _Operacion = TTipo_Operacion.SoloExistencias
        _Cantidad = Nothing
        _Costo_Bruto = Nothing
        _Descuento = Nothing
        _Porc_Descuento = Nothing
        _Pronto_Pago = Nothing
        _Porc_Pronto_Pago = Nothing
        _Costo_Neto = Nothing
        _Impuesto = Nothing
        _Porc_Impuesto = Nothing
        _Total = Nothing
        _Prov_id = Nothing
        _Tipo = ""
        _Documento_id = Nothing
        _Suc_Id_Relacion = Nothing
        _Bodega_Id_Relacion = Nothing
        _Cliente_Id = Nothing
        _Usuario_Id_Aplica = Nothing
        _Lote_Numero = ""
        _Usuario_Autoriza_Entrada = Nothing
        _Agencia_Id = Nothing
        _Afiliado_id = Nothing
        ' Articulo_Fecha_Vence shares the 1900 marker, so an expiry date of exactly 1 January 1900
        ' cannot be told apart from an unset one.
        _Articulo_Fecha_Vence = CDate("1900/01/01")
        _SubDocumento_Id = Nothing
        _TipoDocumento_Id = Nothing
    End Sub
    ' Part 020: the unit price less its discount.
    Public Property Precio_con_Descuento As Double
End Class
End Namespace
