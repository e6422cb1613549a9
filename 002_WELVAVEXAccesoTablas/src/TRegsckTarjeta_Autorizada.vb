' Holds one record of card data and its reply. It carries the document keys (Emp_Id, TipoDoc_id,
' Suc_Id, Caja_Id, Factura_Id, Detalle_Id), card and holder text, a date, an amount and taxes. It
' also carries the reply fields Autorizacion, CodigoRespuesta, ErrorRespuesta, Transaccion and
' Tags, and the Sincroniza and Facturado flags. Every value except Modo_Entrada is a private field
' declared at the top with a pass-through property; Modo_Entrada is auto-implemented at the end.
' Initialize gives each field a fixed default that does not depend on the clock, and it leaves
' Modo_Entrada untouched.
Namespace WELVAVEX.AccesoTablas
Public Class TRegsckTarjeta_Autorizada
    ''' <summary>
    ''' Backing fields for the properties below; none is validated on set, so each property returns
    ''' exactly what was last assigned.
    ''' </summary>
    Private _Entidad As String
    Private _Emp_Id As Integer
    ''' <summary>
    ''' Typed as TTipoDoc, not Integer; a new instance holds that type's default until Initialize
    ''' assigns Factura_Contado.
    ''' </summary>
    Private _TipoDoc_id As TTipoDoc
    Private _Suc_Id As Integer
    Private _Caja_Id As Integer
    ''' <summary>
    ''' Factura_Id and Cierre_Id are Long while the other ids are Integer, so these two accept
    ''' values above 2,147,483,647. Copying such a value into an Integer can overflow.
    ''' </summary>
    Private _Factura_Id As Long
    Private _Detalle_Id As Integer
    Private _Trans_id As String
    ''' <summary>
    ''' Card text and expiry are stored as Strings, so nothing here masks them, checks their length
    ''' or parses a date, and Fecha_expira is not converted to a Date.
    ''' </summary>
    Private _Tarjeta As String
    Private _Fecha_expira As String
    Private _Nombre As String
    Private _Fecha As Date
    Private _Total As Double
    Private _Referencia As String
    Private _Autorizacion As String
    Private _Estado As String
    Private _Tarjeta_Id As Integer
    Private _Cierre_Id As Long
    Private _Usuario_Id As Integer
    ''' <summary>
    ''' Sincroniza and Facturado are False both on a new instance and after Initialize, since False
    ''' is also the Boolean default.
    ''' </summary>
    Private _Sincroniza As Boolean
    Private _Facturado As Boolean
    Private _Invoice As String
    Private _Autorizador_Id As Integer
    Private _Operacion_Id As Integer
    Private _Guid As String
    Private _CodigoRespuesta As String
    Private _ErrorRespuesta As String
    Private _Transaccion As String
    Private _Tags As String
    Private _Caja_Terminal As String
    ''' <summary>
    ''' Tax amounts are Doubles like Total; Initialize assigns the Integer 0, which widens to 0.0.
    ''' </summary>
    Private _Impuesto_Venta As Double
    Private _Impuesto_Descuento As Double
    Private _MerchantID As String
    Private _NumeroMerchantID As String
    Public Property Entidad() As String
        Get
            Return _Entidad
        End Get
        Set(value As String)
            _Entidad = value
        End Set
    End Property
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Public Property TipoDoc_id() As TTipoDoc
        Get
            Return _TipoDoc_id
        End Get
        Set(value As TTipoDoc)
            _TipoDoc_id = value
        End Set
    End Property
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(value As Integer)
            _Suc_Id = value
        End Set
    End Property
    Public Property Caja_Id() As Integer
        Get
            Return _Caja_Id
        End Get
        Set(value As Integer)
            _Caja_Id = value
        End Set
    End Property
    Public Property Factura_Id() As Long
        Get
            Return _Factura_Id
        End Get
        Set(value As Long)
            _Factura_Id = value
        End Set
    End Property
    Public Property Detalle_Id() As Integer
        Get
            Return _Detalle_Id
        End Get
        Set(value As Integer)
            _Detalle_Id = value
        End Set
    End Property
    Public Property Trans_id() As String
        Get
            Return _Trans_id
        End Get
        Set(value As String)
            _Trans_id = value
        End Set
    End Property
    Public Property Tarjeta() As String
        Get
            Return _Tarjeta
        End Get
        Set(value As String)
            _Tarjeta = value
        End Set
    End Property
    Public Property Fecha_expira() As String
        Get
            Return _Fecha_expira
        End Get
        Set(value As String)
            _Fecha_expira = value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            _Nombre = value
        End Set
    End Property
    Public Property Fecha() As Date
        Get
            Return _Fecha
        End Get
        Set(value As Date)
            _Fecha = value
        End Set
    End Property
    Public Property Total() As Double
        Get
            Return _Total
        End Get
        Set(value As Double)
            _Total = value
        End Set
    End Property
    Public Property Referencia() As String
        Get
            Return _Referencia
        End Get
        Set(value As String)
            _Referencia = value
        End Set
    End Property
    Public Property Autorizacion() As String
        Get
            Return _Autorizacion
        End Get
        Set(value As String)
            _Autorizacion = value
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
    Public Property Tarjeta_Id() As Integer
        Get
            Return _Tarjeta_Id
        End Get
        Set(value As Integer)
            _Tarjeta_Id = value
        End Set
    End Property
    Public Property Cierre_Id() As Long
        Get
            Return _Cierre_Id
        End Get
        Set(value As Long)
            _Cierre_Id = value
        End Set
    End Property
    Public Property Usuario_id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(value As Integer)
            _Usuario_Id = value
        End Set
    End Property
    Public Property Sincroniza() As Boolean
        Get
            Return _Sincroniza
        End Get
        Set(value As Boolean)
            _Sincroniza = value
        End Set
    End Property
    Public Property Facturado() As Boolean
        Get
            Return _Facturado
        End Get
        Set(value As Boolean)
            _Facturado = value
        End Set
    End Property
    Public Property Invoice() As String
        Get
            Return _Invoice
        End Get
        Set(value As String)
            _Invoice = value
        End Set
    End Property
    Public Property Autorizador_Id() As Integer
        Get
            Return _Autorizador_Id
        End Get
        Set(value As Integer)
            _Autorizador_Id = value
        End Set
    End Property
    Public Property Operacion_Id() As Integer
        Get
            Return _Operacion_Id
        End Get
        Set(value As Integer)
            _Operacion_Id = value
        End Set
    End Property
    ''' <summary>
    ''' Guid is kept as text, so no format check is made, and Initialize leaves it empty rather than
    ''' generating a value.
    ''' </summary>
    Public Property Guid() As String
        Get
            Return _Guid
        End Get
        Set(value As String)
            _Guid = value
        End Set
    End Property
    Public Property CodigoRespuesta() As String
        Get
            Return _CodigoRespuesta
        End Get
        Set(value As String)
            _CodigoRespuesta = value
        End Set
    End Property
    Public Property ErrorRespuesta() As String
        Get
            Return _ErrorRespuesta
        End Get
        Set(value As String)
            _ErrorRespuesta = value
        End Set
    End Property
    Public Property Transaccion() As String
        Get
            Return _Transaccion
        End Get
        Set(value As String)
            _Transaccion = value
        End Set
    End Property
    Public Property Tags() As String
        Get
            Return _Tags
        End Get
        Set(value As String)
            _Tags = value
        End Set
    End Property
    Public Property Caja_Terminal() As String
        Get
            Return _Caja_Terminal
        End Get
        Set(value As String)
            _Caja_Terminal = value
        End Set
    End Property
    Public Property Impuesto_Venta() As Double
        Get
            Return _Impuesto_Venta
        End Get
        Set(value As Double)
            _Impuesto_Venta = value
        End Set
    End Property
    Public Property Impuesto_Descuento() As Double
        Get
            Return _Impuesto_Descuento
        End Get
        Set(value As Double)
            _Impuesto_Descuento = value
        End Set
    End Property
    Public Property MerchantID() As String
        Get
            Return _MerchantID
        End Get
        Set(value As String)
            _MerchantID = value
        End Set
    End Property
    Public Property NumeroMerchantID() As String
        Get
            Return _NumeroMerchantID
        End Get
        Set(value As String)
            _NumeroMerchantID = value
        End Set
    End Property
    ''' <summary>
    ''' Resets every field except Modo_Entrada, which keeps its previous value (0 on a new
    ''' instance). Strings become String.Empty instead of Nothing, ids and amounts become 0 and both
    ''' flags become False.
    ''' </summary>
    Public Sub Initialize()
        _Entidad = String.Empty
        _Emp_Id = 0
        ' A reset record is set to TTipoDoc.Factura_Contado, so callers that need another document
        ' type must assign it after Initialize.
        _TipoDoc_id = TTipoDoc.Factura_Contado
        _Suc_Id = 0
        _Caja_Id = 0
        _Factura_Id = 0
        _Detalle_Id = 0
        _Trans_id = String.Empty
        _Tarjeta = String.Empty
        _Fecha_expira = String.Empty
        _Nombre = String.Empty
        ' Builds the 1 January 1900 default with the Date constructor, so it needs no implicit
        ' conversion and compiles under Option Strict On. TRegBarrio, TRegCanton and TRegDistrito
        ' use a string literal for the same date.
        _Fecha = New Date(1900, 1, 1)
        _Total = 0.0
        _Referencia = String.Empty
        _Autorizacion = String.Empty
        ' Estado is the only string field that resets to a non-empty value, the single character
        ' "P". Code that treats an empty Estado as unset will not see one after Initialize.
        _Estado = "P"
        _Tarjeta_Id = 0
        _Cierre_Id = 0
        _Usuario_Id = 0
        _Sincroniza = False
        _Facturado = False
        _Invoice = String.Empty
        _Autorizador_Id = 0
        _Operacion_Id = 0
        _Guid = String.Empty
        _CodigoRespuesta = String.Empty
        _ErrorRespuesta = String.Empty
        _Transaccion = String.Empty
        _Tags = String.Empty
        _Caja_Terminal = String.Empty
        _Impuesto_Venta = 0
        _Impuesto_Descuento = 0
        _MerchantID = String.Empty
        _NumeroMerchantID = String.Empty
    End Sub
    ' Members part 011 (TsckTarjeta_Autorizada) reads and writes.
    Public Property Modo_Entrada As Integer
End Class
End Namespace
