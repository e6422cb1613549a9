' Holds one pre-sale record in memory: ids, customer and affiliate data, user and seller, amount
' totals, invoice and cash-close references, exemption data and the detail tables, each exposed as
' a read/write property over a private field. Most properties pass values straight through with no
' checks. The exemption percentage is the exception: it takes text and parses it into a Double.
' The class declares no constructor, so a new instance holds language defaults (Nothing strings,
' zero numbers, Date.MinValue dates) until Initialize is called. Callers fill the properties, and
' Initialize returns the object to a reset state so it can be reused.
Imports System.Globalization
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Pre-sale header: company, branch, document type, customer and affiliate, user and seller, amount
''' totals, invoice fields, exemption data, and its line detail held as ADO.NET tables.
''' </summary>
Public Class TRegPreventa
    '-------------------------------------------- VARIABLES PRIVADAS
    Private _Emp_Id As Integer
    ''' <summary>
    ''' On a new instance this holds the enum's zero value. Only after Initialize does it become
    ''' TTipoDoc.Factura_Credito, so the two starting states differ.
    ''' </summary>
    Private _TipoDoc_id As TTipoDoc
    Private _Suc_Id As Integer
    ''' <summary>
    ''' Pre-sale and invoice numbers are Long while the other ids are Integer. Keep them Long
    ''' wherever they are read or written, or large numbers overflow.
    ''' </summary>
    Private _Preventa_Id As Long
    Private _Tipo_Id As Integer
    Private _SubDoc_id As Integer
    Private _Bodega_Id As Integer
    Private _Cliente_Id As Integer
    Private _Afiliado_Id As Integer
    ''' <summary>
    ''' Text fields are Nothing on a new instance and empty strings after Initialize. A check that
    ''' treats only one of these as blank behaves differently before and after a reset.
    ''' </summary>
    Private _Afiliado_Nombre As String
    Private _Afiliado_Parentesco As String
    Private _Afiliado_CodigoInterno As String
    Private _Usuario_Id As Integer
    Private _Usuario As String
    Private _Vendedor_Id As Integer
    Private _Vendedor As String
    ''' <summary>
    ''' Starts as Date.MinValue on a new instance and becomes 1900-01-01 only after Initialize. A
    ''' test for an unset date must allow for both values.
    ''' </summary>
    Private _Preventa_Fecha As Date
    ''' <summary>
    ''' A Double, so the article count can hold non-whole quantities.
    ''' </summary>
    Private _Articulos As Double
    Private _Cliente As String
    Private _Cliente_Cedula As String
    Private _Cliente_Direccion As String
    Private _Cliente_Telefono As String
    ''' <summary>
    ''' Every amount is a Double, so sums can carry binary rounding error. Round before comparing
    ''' totals or printing them.
    ''' </summary>
    Private _Costo As Double
    Private _Exento As Double
    Private _Exento_Bruto As Double
    Private _Gravado As Double
    Private _Gravado_Bruto As Double
    Private _Subtotal As Double
    Private _Descuento As Double
    Private _Descuento_Exento As Double
    Private _Descuento_Gravado As Double
    Private _Gasto As Double
    Private _Impuesto As Double
    Private _Servicio As Double
    Private _Total As Double
    Private _Porc_Desc_Global As Double
    Private _Operacion_id As Integer
    Private _Cierre_id As Integer
    Private _Caja_Id As Integer
    Private _Factura_Id As Long
    Private _Factura_Fecha As Date
    ''' <summary>
    ''' Estado is Long, unlike the Integer ids around it, and Initialize resets it to 0.
    ''' </summary>
    Private _Estado As Long
    Private _Es_Proforma As Boolean
    ''' <summary>
    ''' Setting Detalle, Servicios or Pendiente_Entrega stores the caller's object itself. Later
    ''' changes to that table show through this record.
    ''' </summary>
    Private _Detalle As DataSet
    Private _Servicios As DataTable
    Private _Pendiente_Entrega As DataTable
    ''' <summary>
    ''' Numero is text kept apart from the numeric Preventa_Id and Factura_Id. Initialize sets it to
    ''' String.Empty, the same value as "".
    ''' </summary>
    Private _Numero As String
    Private _Preventa_Exonera_Tipo As String
    Private _Preventa_Exonera_NumDoc As String
    Private _Preventa_Exonera_Nombre As String
    Private _Preventa_Exonera_Fecha As Date
    ''' <summary>
    ''' Stored as a Double even though its property reads and writes text. The property setter turns
    ''' the text into this number.
    ''' </summary>
    Private _Preventa_Exonera_Porcentaje As Double
    '-------------------------------------------- PROPIEDADES PUBLICAS
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Public Property TipoDoc_id() As TTipoDoc
        Get
            Return _TipoDoc_id
        End Get
        Set(ByVal value As TTipoDoc)
            _TipoDoc_id = value
        End Set
    End Property
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property
    Public Property Preventa_Id() As Long
        Get
            Return _Preventa_Id
        End Get
        Set(ByVal value As Long)
            _Preventa_Id = value
        End Set
    End Property
    Public Property Tipo_Id() As Integer
        Get
            Return _Tipo_Id
        End Get
        Set(ByVal value As Integer)
            _Tipo_Id = value
        End Set
    End Property
    Public Property SubDoc_id() As Integer
        Get
            Return _SubDoc_id
        End Get
        Set(ByVal value As Integer)
            _SubDoc_id = value
        End Set
    End Property
    Public Property Bodega_Id() As Integer
        Get
            Return _Bodega_Id
        End Get
        Set(ByVal value As Integer)
            _Bodega_Id = value
        End Set
    End Property
    Public Property Cliente_Id() As Integer
        Get
            Return _Cliente_Id
        End Get
        Set(ByVal value As Integer)
            _Cliente_Id = value
        End Set
    End Property
    Public Property Afiliado_Id() As Integer
        Get
            Return _Afiliado_Id
        End Get
        Set(ByVal value As Integer)
            _Afiliado_Id = value
        End Set
    End Property
    Public Property Afiliado_Nombre() As String
        Get
            Return _Afiliado_Nombre
        End Get
        Set(ByVal value As String)
            _Afiliado_Nombre = value
        End Set
    End Property
    Public Property Afiliado_Parentesco() As Integer
        Get
            Return _Afiliado_Parentesco
        End Get
        Set(ByVal value As Integer)
            _Afiliado_Parentesco = value
        End Set
    End Property
    Public Property Afiliado_CodigoInterno() As String
        Get
            Return _Afiliado_CodigoInterno
        End Get
        Set(ByVal value As String)
            _Afiliado_CodigoInterno = value
        End Set
    End Property
    Public Property Usuario_Id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal value As Integer)
            _Usuario_Id = value
        End Set
    End Property
    Public Property Usuario() As String
        Get
            Return _Usuario
        End Get
        Set(ByVal value As String)
            _Usuario = value
        End Set
    End Property
    Public Property Vendedor_Id() As Integer
        Get
            Return _Vendedor_Id
        End Get
        Set(ByVal value As Integer)
            _Vendedor_Id = value
        End Set
    End Property
    Public Property Vendedor() As String
        Get
            Return _Vendedor
        End Get
        Set(ByVal value As String)
            _Vendedor = value
        End Set
    End Property
    Public Property Preventa_Fecha() As Date
        Get
            Return _Preventa_Fecha
        End Get
        Set(ByVal value As Date)
            _Preventa_Fecha = value
        End Set
    End Property
    Public Property Articulos() As Double
        Get
            Return _Articulos
        End Get
        Set(ByVal value As Double)
            _Articulos = value
        End Set
    End Property
    Public Property Cliente() As String
        Get
            Return _Cliente
        End Get
        Set(ByVal value As String)
            _Cliente = value
        End Set
    End Property
    Public Property Cliente_Cedula() As String
        Get
            Return _Cliente_Cedula
        End Get
        Set(ByVal value As String)
            _Cliente_Cedula = value
        End Set
    End Property
    Public Property Cliente_Direccion() As String
        Get
            Return _Cliente_Direccion
        End Get
        Set(ByVal value As String)
            _Cliente_Direccion = value
        End Set
    End Property
    Public Property Cliente_Telefono() As String
        Get
            Return _Cliente_Telefono
        End Get
        Set(ByVal value As String)
            _Cliente_Telefono = value
        End Set
    End Property
    Public Property Costo() As Double
        Get
            Return _Costo
        End Get
        Set(ByVal value As Double)
            _Costo = value
        End Set
    End Property
    Public Property Exento() As Double
        Get
            Return _Exento
        End Get
        Set(ByVal value As Double)
            _Exento = value
        End Set
    End Property
    Public Property Exento_Bruto() As Double
        Get
            Return _Exento_Bruto
        End Get
        Set(ByVal value As Double)
            _Exento_Bruto = value
        End Set
    End Property
    Public Property Gravado() As Double
        Get
            Return _Gravado
        End Get
        Set(ByVal value As Double)
            _Gravado = value
        End Set
    End Property
    Public Property Gravado_Bruto() As Double
        Get
            Return _Gravado_Bruto
        End Get
        Set(ByVal value As Double)
            _Gravado_Bruto = value
        End Set
    End Property
    Public Property Subtotal() As Double
        Get
            Return _Subtotal
        End Get
        Set(ByVal value As Double)
            _Subtotal = value
        End Set
    End Property
    Public Property Descuento() As Double
        Get
            Return _Descuento
        End Get
        Set(ByVal value As Double)
            _Descuento = value
        End Set
    End Property
    Public Property Descuento_Exento() As Double
        Get
            Return _Descuento_Exento
        End Get
        Set(ByVal value As Double)
            _Descuento_Exento = value
        End Set
    End Property
    Public Property Descuento_Gravado() As Double
        Get
            Return _Descuento_Gravado
        End Get
        Set(ByVal Value As Double)
            _Descuento_Gravado = Value
        End Set
    End Property
    Public Property Gasto() As Double
        Get
            Return _Gasto
        End Get
        Set(ByVal value As Double)
            _Gasto = value
        End Set
    End Property
    Public Property Impuesto() As Double
        Get
            Return _Impuesto
        End Get
        Set(ByVal value As Double)
            _Impuesto = value
        End Set
    End Property
    Public Property Servicio() As Double
        Get
            Return _Servicio
        End Get
        Set(ByVal value As Double)
            _Servicio = value
        End Set
    End Property
    ''' <summary>
    ''' Returns whatever table was last set, or Nothing after Initialize. The getter never creates a
    ''' table.
    ''' </summary>
    Public Property Servicios() As DataTable
        Get
            Return _Servicios
        End Get
        Set(ByVal value As DataTable)
            _Servicios = value
        End Set
    End Property

    Public Property Pendiente_Entrega() As DataTable
        Get
            Return _Pendiente_Entrega
        End Get
        Set(ByVal value As DataTable)
            _Pendiente_Entrega = value
        End Set
    End Property
    Public Property Total() As Double
        Get
            Return _Total
        End Get
        Set(ByVal value As Double)
            _Total = value
        End Set
    End Property
    Public Property Porc_Desc_Global() As Double
        Get
            Return _Porc_Desc_Global
        End Get
        Set(ByVal value As Double)
            _Porc_Desc_Global = value
        End Set
    End Property
    Public Property Operacion_id() As Integer
        Get
            Return _Operacion_id
        End Get
        Set(ByVal value As Integer)
            _Operacion_id = value
        End Set
    End Property
    Public Property Cierre_id() As Integer
        Get
            Return _Cierre_id
        End Get
        Set(ByVal Value As Integer)
            _Cierre_id = Value
        End Set
    End Property
    Public Property Caja_Id() As Integer
        Get
            Return _Caja_Id
        End Get
        Set(ByVal value As Integer)
            _Caja_Id = value
        End Set
    End Property
    Public Property Factura_Id() As Long
        Get
            Return _Factura_Id
        End Get
        Set(ByVal value As Long)
            _Factura_Id = value
        End Set
    End Property
    ''' <summary>
    ''' Like Preventa_Fecha, this reads Date.MinValue until Initialize sets it to 1900-01-01.
    ''' </summary>
    Public Property Factura_Fecha() As Date
        Get
            Return _Factura_Fecha
        End Get
        Set(ByVal value As Date)
            _Factura_Fecha = value
        End Set
    End Property
    Public Property Estado() As Long
        Get
            Return _Estado
        End Get
        Set(ByVal value As Long)
            _Estado = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the stored DataSet itself, so a caller that edits its tables changes this record's
    ''' detail directly.
    ''' </summary>
    Public Property Detalle() As DataSet
        Get
            Return _Detalle
        End Get
        Set(ByVal value As DataSet)
            _Detalle = value
        End Set
    End Property
    Public Property Es_Proforma() As Boolean
        Get
            Return _Es_Proforma
        End Get
        Set(ByVal value As Boolean)
            _Es_Proforma = value
        End Set
    End Property
    Public Property Numero() As String
        Get
            Return _Numero
        End Get
        Set(value As String)
            _Numero = value
        End Set
    End Property

    Public Property Preventa_Exonera_Tipo() As String
        Get
            Return _Preventa_Exonera_Tipo
        End Get
        Set(value As String)
            _Preventa_Exonera_Tipo = value
        End Set
    End Property

    Public Property Preventa_Exonera_NumDoc() As String
        Get
            Return _Preventa_Exonera_NumDoc
        End Get
        Set(value As String)
            _Preventa_Exonera_NumDoc = value
        End Set
    End Property

    Public Property Preventa_Exonera_Nombre() As String
        Get
            Return _Preventa_Exonera_Nombre
        End Get
        Set(value As String)
            _Preventa_Exonera_Nombre = value
        End Set
    End Property

    Public Property Preventa_Exonera_Fecha() As Date
        Get
            Return _Preventa_Exonera_Fecha
        End Get
        Set(value As Date)
            _Preventa_Exonera_Fecha = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes a Double field as text. Reading converts the number to a string with the current
    ''' culture, so 12.5 reads as "12,5" under a culture whose decimal separator is a comma.
    ''' </summary>
    Public Property Preventa_Exonera_Porcentaje() As String
        Get
            Return _Preventa_Exonera_Porcentaje
        End Get
        Set(value As String)
            ' Invariant culture is tried first, so "12.5" gives 12.5 under any culture.
            ' NumberStyles.Float accepts no group separator, so "12,5" fails the invariant parse
            ' and falls through to the current culture. Under a comma-decimal culture that gives
            ' 12.5. TryParse writes its result into the field even when it fails, leaving 0 there.
            If Not Double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, _Preventa_Exonera_Porcentaje) Then
                ' The result of this second attempt is not checked. If it also fails, TryParse has
                ' already written 0 into the field, so unparsable text or Nothing sets the
                ' percentage to 0 instead of keeping the old value. Under a dot-decimal current
                ' culture, "12,5" fails both attempts and ends as 0.
                Double.TryParse(value, NumberStyles.Float, CultureInfo.CurrentCulture, _Preventa_Exonera_Porcentaje)
            End If
        End Set
    End Property

    '-------------------------------------------- METODOS PUBLICOS
    Public Sub Initialize()
        ' Resets the header for reuse. Gasto, Afiliado_Parentesco, Afiliado_CodigoInterno and
        ' Pendiente_Entrega are not assigned here and keep their earlier values.
        _Emp_Id = 0
        ' The document type does not fall back to a zero value. A reset pre-sale is
        ' TTipoDoc.Factura_Credito until it is set otherwise.
        _TipoDoc_id = TTipoDoc.Factura_Credito
        _Suc_Id = 0
        ' Preventa_Id is a Long, so it is reset with the same literal 0 as the Integer ids around
        ' it.
        _Preventa_Id = 0
        _Tipo_Id = 0
        _SubDoc_id = 0
        _Bodega_Id = 0
        _Cliente_Id = 0
        _Afiliado_Id = 0
        _Afiliado_Nombre = ""
        _Usuario_Id = 0
        _Usuario = ""
        _Vendedor_Id = 0
        _Vendedor = ""
        ' Text assigned to a Date field is converted at run time. Both this date and Factura_Fecha
        ' end as 1900-01-01, the same value the exemption date gets from New DateTime below.
        _Preventa_Fecha = "1900/01/01"
        ' Articulos and every amount from here through Porc_Desc_Global go back to 0, leaving the
        ' totals empty for the next pre-sale.
        _Articulos = 0
        _Cliente = ""
        _Cliente_Cedula = ""
        _Cliente_Direccion = ""
        _Cliente_Telefono = ""
        _Costo = 0
        _Exento = 0
        _Exento_Bruto = 0
        _Gravado = 0
        _Gravado_Bruto = 0
        _Subtotal = 0
        _Descuento = 0
        _Descuento_Exento = 0
        _Descuento_Gravado = 0
        _Impuesto = 0
        _Servicio = 0
        _Total = 0
        _Porc_Desc_Global = 0
        ' Operation, cash-close, cash-register and invoice references go to 0, so a reused record
        ' keeps no link to an earlier close or invoice.
        _Operacion_id = 0
        _Cierre_id = 0
        _Caja_Id = 0
        _Factura_Id = 0
        _Factura_Fecha = "1900/01/01"
        _Estado = 0
        _Es_Proforma = False
        ' Detail and services become Nothing, not empty tables. Code reading them after a reset
        ' must check for Nothing first.
        _Detalle = Nothing
        _Servicios = Nothing
        ' String.Empty here and "" elsewhere are the same value, so Numero is blank like the other
        ' text fields after a reset.
        _Numero = String.Empty
        ' All exemption data is cleared: the texts are emptied, the date is 1900-01-01 and the
        ' percentage is 0.
        _Preventa_Exonera_Tipo = ""
        _Preventa_Exonera_NumDoc = ""
        _Preventa_Exonera_Nombre = ""
        _Preventa_Exonera_Fecha = New DateTime(1900, 1, 1)
        _Preventa_Exonera_Porcentaje = 0
    End Sub
    ' Withholding and perception amounts part 020 reads into the pre-sale.
    Public Property Monto_Retencion As Double
    ''' <summary>
    ''' Initialize does not assign either of these auto-properties. Both keep their previous values
    ''' across a reset and start at 0 only on a new instance.
    ''' </summary>
    Public Property Monto_Percepcion As Double
End Class
End Namespace
