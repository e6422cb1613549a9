' Holds one payment-service log entry as a plain record: each private field backs one public
' property whose Set stores the value and whose Get returns it, with no checks or conversions in
' between. Initialize is the only method with logic; it puts most fields back to zero or
' String.Empty and stamps two dates with the current time. A new instance starts with Nothing in
' every String field until Initialize runs or the properties are set, so calling Initialize first
' spares later code a null check.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' One log entry for a payment-service transaction. It records the branch, register and invoice,
''' the authorizer and service, the amount, the reply code, the authorization and the printed ticket
''' text.
''' </summary>
Public Class TRegAutorizadorServicioBitacora 

    ''' <summary>
    ''' Initialize never assigns this field, so the log id set before a reset is still there
    ''' afterwards and must be changed by the caller if a new entry is meant.
    ''' </summary>
    Private _Bitacora_Id As Long

    Private _Emp_Id As Integer

    Private _Suc_id As Integer

    Private _Caja_id As Integer

    ''' <summary>
    ''' Factura_Id is a Long, while Factura_Servicio_Externo is an Integer, so it has a smaller
    ''' range.
    ''' </summary>
    Private _Factura_Id As Long

    Private _Autorizador_Id As Integer

    Private _Referencia As String

    Private _Servicio_Id As Integer

    ''' <summary>
    ''' Usuario and Operador are separate text fields; nothing in this class copies one into the
    ''' other or checks that they agree.
    ''' </summary>
    Private _Usuario As String

    Private _CodigoInterno As String

    ''' <summary>
    ''' Monto is a Double, a binary floating-point value. For example, 0.1 + 0.2 gives
    ''' 0.30000000000000004 rather than 0.3, so an exact comparison of amounts can fail.
    ''' </summary>
    Private _Monto As Double

    ''' <summary>
    ''' Reply code and authorization are held as String, so a code such as 007 keeps its leading
    ''' zeros, and comparing two codes is an ordinal text comparison unless the caller chooses
    ''' otherwise.
    ''' </summary>
    Private _CodigoRespuesta As String

    Private _Autorizacion As String

    Private _ImpresionTicket As String

    Private _Operador As String

    Private _Mensaje1 As String

    Private _Mensaje2 As String

    Private _Estado As String

    ''' <summary>
    ''' Date is a value type, so these date fields can never be Nothing; one that was never assigned
    ''' reads back as Date.MinValue.
    ''' </summary>
    Private _Fecha As Date

    Private _Fecha_Respuesta As Date

    Private _Servicio_Codigo_Externo As String

    ''' <summary>
    ''' Caja_Id_Inicial is kept apart from Caja_id, so a log entry can carry two register numbers.
    ''' </summary>
    Private _Caja_Id_Inicial As Integer
    ''' <summary>
    ''' Unlike Factura_Id, this is 32-bit, so the largest value it holds is 2147483647; converting a
    ''' Long such as 3000000000 with CInt for this property throws an OverflowException.
    ''' </summary>
    Private _Factura_Servicio_Externo As Integer
    Private _Origen_Transaccion As String
    ''' <summary>
    ''' Initialize does not assign this field, so after a reset it keeps its last value, or
    ''' Date.MinValue on an instance where it was never set.
    ''' </summary>
    Private _Fecha_Respuesta_Autorizador As Date

    ''' <summary>
    ''' Each property below stores and returns its value as given, so Nothing, negative numbers or
    ''' any Date pass through unchanged.
    ''' </summary>
    Public Property Bitacora_Id As Long
        Set(ByVal Value As Long)
            _Bitacora_Id = Value
        End Set
        Get
            Return _Bitacora_Id
        End Get
    End Property

    Public Property Emp_Id As Integer
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
        Get
            Return _Emp_Id
        End Get
    End Property

    Public Property Suc_id As Integer
        Set(ByVal Value As Integer)
            _Suc_id = Value
        End Set
        Get
            Return _Suc_id
        End Get
    End Property

    Public Property Caja_id As Integer
        Set(ByVal Value As Integer)
            _Caja_id = Value
        End Set
        Get
            Return _Caja_id
        End Get
    End Property

    Public Property Factura_Id As Long
        Set(ByVal Value As Long)
            _Factura_Id = Value
        End Set
        Get
            Return _Factura_Id
        End Get
    End Property

    Public Property Autorizador_Id As Integer
        Set(ByVal Value As Integer)
            _Autorizador_Id = Value
        End Set
        Get
            Return _Autorizador_Id
        End Get
    End Property

    Public Property Referencia As String
        Set(ByVal Value As String)
            _Referencia = Value
        End Set
        Get
            Return _Referencia
        End Get
    End Property

    Public Property Servicio_Id As Integer
        Set(ByVal Value As Integer)
            _Servicio_Id = Value
        End Set
        Get
            Return _Servicio_Id
        End Get
    End Property

    Public Property Usuario As String
        Set(ByVal Value As String)
            _Usuario = Value
        End Set
        Get
            Return _Usuario
        End Get
    End Property

    Public Property CodigoInterno As String
        Set(ByVal Value As String)
            _CodigoInterno = Value
        End Set
        Get
            Return _CodigoInterno
        End Get
    End Property

    ''' <summary>
    ''' The setter takes any Double, including negative values, NaN or infinity, and applies no
    ''' rounding to two decimal places.
    ''' </summary>
    Public Property Monto As Double
        Set(ByVal Value As Double)
            _Monto = Value
        End Set
        Get
            Return _Monto
        End Get
    End Property

    Public Property CodigoRespuesta As String
        Set(ByVal Value As String)
            _CodigoRespuesta = Value
        End Set
        Get
            Return _CodigoRespuesta
        End Get
    End Property

    Public Property Autorizacion As String
        Set(ByVal Value As String)
            _Autorizacion = Value
        End Set
        Get
            Return _Autorizacion
        End Get
    End Property

    ''' <summary>
    ''' The ticket text is stored whole, with no trimming or length limit applied here.
    ''' </summary>
    Public Property ImpresionTicket As String
        Set(ByVal Value As String)
            _ImpresionTicket = Value
        End Set
        Get
            Return _ImpresionTicket
        End Get
    End Property

    Public Property Operador As String
        Set(ByVal Value As String)
            _Operador = Value
        End Set
        Get
            Return _Operador
        End Get
    End Property

    Public Property Mensaje1 As String
        Set(ByVal Value As String)
            _Mensaje1 = Value
        End Set
        Get
            Return _Mensaje1
        End Get
    End Property

    Public Property Mensaje2 As String
        Set(ByVal Value As String)
            _Mensaje2 = Value
        End Set
        Get
            Return _Mensaje2
        End Get
    End Property

    Public Property Estado As String
        Set(ByVal Value As String)
            _Estado = Value
        End Set
        Get
            Return _Estado
        End Get
    End Property

    Public Property Fecha As Date
        Set(ByVal Value As Date)
            _Fecha = Value
        End Set
        Get
            Return _Fecha
        End Get
    End Property

    Public Property Fecha_Respuesta As Date
        Set(ByVal Value As Date)
            _Fecha_Respuesta = Value
        End Set
        Get
            Return _Fecha_Respuesta
        End Get
    End Property

    Public Property Servicio_Codigo_Externo As String
        Set(ByVal Value As String)
            _Servicio_Codigo_Externo = Value
        End Set
        Get
            Return _Servicio_Codigo_Externo
        End Get
    End Property

    ''' <summary>
    ''' Neither this setter nor the Caja_id setter touches the other field, so changing one register
    ''' number never updates the other.
    ''' </summary>
    Public Property Caja_Id_Inicial As Integer
        Set(ByVal Value As Integer)
            _Caja_Id_Inicial = Value
        End Set
        Get
            Return _Caja_Id_Inicial
        End Get
    End Property

    Public Property Factura_Servicio_Externo As Integer
        Set(ByVal Value As Integer)
            _Factura_Servicio_Externo = Value
        End Set
        Get
            Return _Factura_Servicio_Externo
        End Get
    End Property

    Public Property Origen_Transaccion As String
        Set(ByVal Value As String)
            _Origen_Transaccion = Value
        End Set
        Get
            Return _Origen_Transaccion
        End Get
    End Property

    Public Property Fecha_Respuesta_Autorizador As Date
        Set(ByVal Value As Date)
            _Fecha_Respuesta_Autorizador = Value
        End Set
        Get
            Return _Fecha_Respuesta_Autorizador
        End Get
    End Property

    ''' <summary>
    ''' Resets the entry. Text fields become String.Empty, numbers become 0, and both Fecha and
    ''' Fecha_Respuesta take the current local time instead of the 1900 default.
    ''' </summary>
    Public Sub Initialize()
        ' Numeric fields become 0 and String fields become String.Empty rather than Nothing, so
        ' right after a reset callers can read Length or concatenate any text field without a null
        ' check.
        _Emp_Id = 0
        _Suc_id = 0
        _Caja_id = 0
        _Factura_Id = 0
        _Autorizador_Id = 0
        _Referencia = String.Empty
        _Servicio_Id = 0
        _Usuario = String.Empty
        _CodigoInterno = String.Empty
        _Monto = 0.0
        _CodigoRespuesta = String.Empty
        _Autorizacion = String.Empty
        _ImpresionTicket = String.Empty
        _Operador = String.Empty
        _Mensaje1 = String.Empty
        _Mensaje2 = String.Empty
        _Estado = String.Empty
        ' Each use of Now reads the clock on its own, so Fecha and Fecha_Respuesta can differ by a
        ' few ticks after a reset.
        _Fecha = Now
        ' Both stamps come from Now, so they carry local time with DateTimeKind.Local; comparing
        ' them with UTC values needs a conversion first.
        _Fecha_Respuesta = Now
        _Servicio_Codigo_Externo = String.Empty
        _Caja_Id_Inicial = 0
        _Factura_Servicio_Externo = 0
        ' This is the last assignment, and Fecha_Respuesta_Autorizador is left out of the reset,
        ' unlike Fecha and Fecha_Respuesta.
        _Origen_Transaccion = String.Empty
    End Sub

End Class
End Namespace
