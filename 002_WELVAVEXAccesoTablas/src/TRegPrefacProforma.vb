' Holds a prefactura or proforma header as plain properties. It covers identifying ids, client and
' seller data, dates, notes, and a set of money amounts (Costo, Exento, Gravado, Subtotal,
' Descuento, Gasto, Impuesto, Total, Monto_Facturar, Servicios, Costo_Bonificacion). It also holds
' a Tipo of type tipoFactura, in-use tracking fields and exoneration details. No amount is
' computed from another, so callers set each total and must keep the totals consistent themselves.
' Initialize is the only method.
Namespace WELVAVEX.AccesoTablas
Public Class TRegPrefacProforma
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    ''' <summary>
    ''' Prefactura_Id is Long while Proforma_Id and Cliente_Id are Integer. Assigning a Long such as
    ''' 3,000,000,000 to either Integer property throws an OverflowException.
    ''' </summary>
    Private _Prefactura_Id As Long
    Private _Proforma_Id As Integer
    Private _Cliente_Id As Integer

    ''' <summary>
    ''' Cliente is a text stored apart from Cliente_Id, and the class does not check that the two
    ''' refer to the same client.
    ''' </summary>
    Private _Cliente As String
    Private _Usuario_Id As Integer
    Private _Vendedor_Id As Integer
    Private _Fecha As DateTime
    ''' <summary>
    ''' Fecha_Vencimiento is not derived from Fecha. No ordering between the two is enforced, so a
    ''' due date earlier than the document date is stored as given.
    ''' </summary>
    Private _Fecha_Vencimiento As DateTime
    Private _Observacion As String
    Private _NotaEncabezado As String
    Private _NotaPie As String
    ''' <summary>
    ''' Articulos is held as a Double like the money amounts, so it accepts fractional values and is
    ''' never rounded here.
    ''' </summary>
    Private _Articulos As Double
    ''' <summary>
    ''' Porc_Descuento and Descuento are separate values. Setting the percentage does not recompute
    ''' the amount, and setting the amount does not change the percentage.
    ''' </summary>
    Private _Porc_Descuento As Double
    Private _Costo As Double
    ''' <summary>
    ''' Exento and Gravado are stored as given, and their sum is not checked against Subtotal. Total
    ''' is not derived from Subtotal, Descuento, Gasto and Impuesto either.
    ''' </summary>
    Private _Exento As Double
    Private _Gravado As Double
    Private _Subtotal As Double
    Private _Descuento As Double
    Private _Gasto As Double
    Private _Impuesto As Double
    Private _Total As Double
    Private _Estado As String
    ''' <summary>
    ''' Monto_Facturar is independent of Total, so the two may differ and nothing here links them.
    ''' </summary>
    Private _Monto_Facturar As Double
    Private _Servicios As Double
    ''' <summary>
    ''' Costo_Bonificacion is kept apart from Costo, and neither is added into the other here.
    ''' </summary>
    Private _Costo_Bonificacion As Double

    Private _Transporte As Boolean
    ''' <summary>
    ''' Because Initialize skips this field, a new instance holds the default value of tipoFactura
    ''' until a caller assigns one.
    ''' </summary>
    Private _Tipo As tipoFactura
    Private _Taller_Id As Integer

    Private _Reparacion_Id As Integer
    Private _Cliente_Ruta As Integer
    ''' <summary>
    ''' En_Uso, Usuario_Usa and Fecha_Uso are set separately. Turning En_Uso on or off does not fill
    ''' in or clear the user or the date.
    ''' </summary>
    Private _En_Uso As Boolean
    Private _Usuario_Usa As Integer
    Private _Fecha_Uso As Date
    Private _Bodega_Id As Integer
    ''' <summary>
    ''' Identificacion_Id is text, so leading zeros survive and "0123" and "123" stay different
    ''' values.
    ''' </summary>
    Private _Identificacion_Id As String

    ''' <summary>
    ''' The five Exonera fields are independent of Impuesto. Storing Exonera_Porcentaje does not
    ''' lower the tax amount inside this class.
    ''' </summary>
    Private _Exonera_Tipo As String
    Private _Exonera_NumDoc As String
    Private _Exonera_Nombre As String
    ''' <summary>
    ''' Exonera_Fecha is kept apart from Fecha, and no check compares it with the document date or
    ''' with Fecha_Vencimiento.
    ''' </summary>
    Private _Exonera_Fecha As Date
    Private _Exonera_Porcentaje As Double


    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Valor As Integer)
            Me._Emp_Id = Valor
        End Set
    End Property

    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal Valor As Integer)
            Me._Suc_Id = Valor
        End Set
    End Property

    Public Property Prefactura_Id() As Long
        Get
            Return Me._Prefactura_Id
        End Get
        Set(ByVal Valor As Long)
            Me._Prefactura_Id = Valor
        End Set
    End Property

    Public Property Proforma_Id() As Integer
        Get
            Return Me._Proforma_Id
        End Get
        Set(ByVal Valor As Integer)
            Me._Proforma_Id = Valor
        End Set
    End Property

    Public Property Cliente_Id() As Integer
        Get
            Return Me._Cliente_Id
        End Get
        Set(ByVal Valor As Integer)
            Me._Cliente_Id = Valor
        End Set
    End Property

    Public Property Usuario_Id() As Integer
        Get
            Return Me._Usuario_Id
        End Get
        Set(ByVal Valor As Integer)
            Me._Usuario_Id = Valor
        End Set
    End Property

    Public Property Vendedor_Id() As Integer
        Get
            Return Me._Vendedor_Id
        End Get
        Set(ByVal Valor As Integer)
            Me._Vendedor_Id = Valor
        End Set
    End Property

    Public Property Identificacion_Id() As String
        Get
            Return Me._Identificacion_Id
        End Get
        Set(ByVal Valor As String)
            Me._Identificacion_Id = Valor
        End Set
    End Property

    Public Property Fecha() As DateTime
        Get
            Return Me._Fecha
        End Get
        Set(ByVal Valor As DateTime)
            Me._Fecha = Valor
        End Set
    End Property

    Public Property Fecha_Vencimiento() As DateTime
        Get
            Return Me._Fecha_Vencimiento
        End Get
        Set(ByVal Valor As DateTime)
            Me._Fecha_Vencimiento = Valor
        End Set
    End Property

    Public Property Observacion() As String
        Get
            Return Me._Observacion
        End Get
        Set(ByVal Valor As String)
            Me._Observacion = Valor
        End Set
    End Property

    Public Property NotaEncabezado() As String
        Get
            Return Me._NotaEncabezado
        End Get
        Set(ByVal Valor As String)
            Me._NotaEncabezado = Valor
        End Set
    End Property

    Public Property NotaPie() As String
        Get
            Return Me._NotaPie
        End Get
        Set(ByVal Valor As String)
            Me._NotaPie = Valor
        End Set
    End Property

    Public Property Porc_Descuento() As Double
        Get
            Return Me._Porc_Descuento
        End Get
        Set(ByVal Valor As Double)
            Me._Porc_Descuento = Valor
        End Set
    End Property

    Public Property Articulos() As Double
        Get
            Return Me._Articulos
        End Get
        Set(ByVal Valor As Double)
            Me._Articulos = Valor
        End Set
    End Property

    Public Property Costo() As Double
        Get
            Return Me._Costo
        End Get
        Set(ByVal Valor As Double)
            Me._Costo = Valor
        End Set
    End Property

    Public Property Exento() As Double
        Get
            Return Me._Exento
        End Get
        Set(ByVal Valor As Double)
            Me._Exento = Valor
        End Set
    End Property

    Public Property Gravado() As Double
        Get
            Return Me._Gravado
        End Get
        Set(ByVal Valor As Double)
            Me._Gravado = Valor
        End Set
    End Property

    Public Property Subtotal() As Double
        Get
            Return Me._Subtotal
        End Get
        Set(ByVal Valor As Double)
            Me._Subtotal = Valor
        End Set
    End Property


    Public Property Descuento() As Double
        Get
            Return Me._Descuento
        End Get
        Set(ByVal Valor As Double)
            Me._Descuento = Valor
        End Set
    End Property

    Public Property Gasto() As Double
        Get
            Return Me._Gasto
        End Get
        Set(ByVal Valor As Double)
            Me._Gasto = Valor
        End Set
    End Property

    Public Property Impuesto() As Double
        Get
            Return Me._Impuesto
        End Get
        Set(ByVal Valor As Double)
            Me._Impuesto = Valor
        End Set
    End Property

    Public Property Total() As Double
        Get
            Return Me._Total
        End Get
        Set(ByVal Valor As Double)
            Me._Total = Valor
        End Set
    End Property

    Public Property Estado() As String
        Get
            Return Me._Estado
        End Get
        Set(ByVal Valor As String)
            Me._Estado = Valor
        End Set
    End Property

    Public Property Monto_Facturar() As Double
        Get
            Return Me._Monto_Facturar
        End Get
        Set(ByVal Valor As Double)
            Me._Monto_Facturar = Valor
        End Set
    End Property

    Public Property Servicios() As Double
        Get
            Return Me._Servicios
        End Get
        Set(ByVal Valor As Double)
            Me._Servicios = Valor
        End Set
    End Property

    Public Property Costo_Bonificacion() As Double
        Get
            Return Me._Costo_Bonificacion
        End Get
        Set(ByVal Valor As Double)
            Me._Costo_Bonificacion = Valor
        End Set
    End Property

    Public Property Transporte() As Boolean
        Get
            Return Me._Transporte
        End Get
        Set(ByVal Valor As Boolean)
            Me._Transporte = Valor
        End Set
    End Property

    Public Property Tipo() As tipoFactura
        Get
            Return Me._Tipo
        End Get
        Set(ByVal Valor As tipoFactura)
            Me._Tipo = Valor
        End Set
    End Property


    Public Property Cliente() As String
        Get
            Return Me._Cliente
        End Get
        Set(ByVal Valor As String)
            Me._Cliente = Valor
        End Set
    End Property

    Public Property Taller_Id() As Integer
        Get
            Return Me._Taller_Id
        End Get
        Set(ByVal Valor As Integer)
            Me._Taller_Id = Valor
        End Set
    End Property


    Public Property Reparacion_Id() As Integer
        Get
            Return Me._Reparacion_Id
        End Get
        Set(ByVal Valor As Integer)
            Me._Reparacion_Id = Valor
        End Set
    End Property

    Public Property Cliente_Ruta() As Integer
        Get
            Return Me._Cliente_Ruta
        End Get
        Set(ByVal Valor As Integer)
            Me._Cliente_Ruta = Valor
        End Set
    End Property

    Public Property En_Uso() As Boolean
        Get
            Return Me._En_Uso
        End Get
        Set(ByVal Valor As Boolean)
            Me._En_Uso = Valor
        End Set
    End Property

    Public Property Usuario_Usa() As Integer
        Get
            Return Me._Usuario_Usa
        End Get
        Set(ByVal Valor As Integer)
            Me._Usuario_Usa = Valor
        End Set
    End Property

    Public Property Fecha_Uso() As Date
        Get
            Return Me._Fecha_Uso
        End Get
        Set(ByVal Valor As Date)
            Me._Fecha_Uso = Valor
        End Set
    End Property

    Public Property Bodega_Id() As Integer
        Get
            Return Me._Bodega_Id
        End Get
        Set(ByVal Valor As Integer)
            Me._Bodega_Id = Valor
        End Set
    End Property

    Public Property Exonera_Tipo() As String
        Get
            Return Me._Exonera_Tipo
        End Get
        Set(ByVal Valor As String)
            Me._Exonera_Tipo = Valor
        End Set
    End Property

    Public Property Exonera_NumDoc() As String
        Get
            Return Me._Exonera_NumDoc
        End Get
        Set(ByVal Valor As String)
            Me._Exonera_NumDoc = Valor
        End Set
    End Property

    Public Property Exonera_Nombre() As String
        Get
            Return Me._Exonera_Nombre
        End Get
        Set(ByVal Valor As String)
            Me._Exonera_Nombre = Valor
        End Set
    End Property

    Public Property Exonera_Fecha() As Date
        Get
            Return Me._Exonera_Fecha
        End Get
        Set(ByVal Valor As Date)
            Me._Exonera_Fecha = Valor
        End Set
    End Property

    Public Property Exonera_Porcentaje() As Double
        Get
            Return Me._Exonera_Porcentaje
        End Get
        Set(ByVal Valor As Double)
            Me._Exonera_Porcentaje = Valor
        End Set
    End Property

    ''' <summary>
    ''' Resets ids and amounts to 0, texts to empty, flags to False and dates to 1 Jan 1900. Only
    ''' Estado gets a non-empty default. Tipo keeps its value, as it picks the tables that Record_Load
    ''' reads after the reset.
    ''' </summary>
    Public Sub Initialize()

        Me._Emp_Id = 0
        Me._Suc_Id = 0
        Me._Prefactura_Id = 0
        Me._Proforma_Id = 0
        Me._Cliente_Id = 0
        Me._Usuario_Id = 0
        Me._Vendedor_Id = 0
        ' Fecha and Fecha_Vencimiento get their 1 Jan 1900 from a string converted to DateTime at
        ' run time under the current culture. Fecha_Uso and Exonera_Fecha below use the #1/1/1900#
        ' literal, which is fixed at compile time.
        Me._Fecha = "1900/01/01"
        Me._Fecha_Vencimiento = "1900/01/01"
        Me._Observacion = ""
        Me._NotaEncabezado = ""
        Me._NotaPie = ""
        Me._Articulos = 0
        Me._Costo = 0
        Me._Exento = 0
        Me._Gravado = 0
        Me._Subtotal = 0
        Me._Descuento = 0
        Me._Gasto = 0
        Me._Impuesto = 0
        ' The amounts are reset one by one. Initialize does not loop over fields, so a field added
        ' to the money group needs its own line here.
        Me._Total = 0
        Me._Porc_Descuento = 0
        ' This "GU" differs from the Estado reset in TRegDistribucion1 and
        ' TRegPedidos_Esp_Encabezado, where Estado goes to an empty string.
        Me._Estado = "GU"
        Me._Monto_Facturar = 0
        Me._Servicios = 0
        Me._Costo_Bonificacion = 0
        Me._Transporte = False
        ' Cliente is cleared along with Cliente_Id and Cliente_Ruta, so no part of the previous
        ' client survives a reset.
        Me._Cliente = ""
        Me._Taller_Id = 0
        Me._Reparacion_Id = 0
        Me._Cliente_Ruta = 0
        ' Clearing En_Uso together with Usuario_Usa and Fecha_Uso leaves no user or time behind
        ' from a previous record that was marked in use.
        Me._En_Uso = False
        Me._Usuario_Usa = 0
        Me._Fecha_Uso = #1/1/1900#
        Me._Exonera_Tipo = ""
        Me._Exonera_NumDoc = ""
        Me._Exonera_Nombre = ""
        Me._Exonera_Fecha = #1/1/1900#
        Me._Exonera_Porcentaje = 0
        ' Bodega_Id and Identificacion_Id are reset last, after the Exonera group. The order of
        ' these assignments has no effect, since none of them reads another field.
        Me._Bodega_Id = 0
        Me._Identificacion_Id = ""
    End Sub


End Class
End Namespace
