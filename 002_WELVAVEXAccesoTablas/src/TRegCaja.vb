' Holds one caja record in private fields, each with a property that returns or stores the value
' unchanged. The fields cover identifiers, Long document counters, per-line and accumulated amount
' limits, flags, two closing dates and a TRegCajaAutonoma value. Initialize resets every named
' field to a default so the instance can be cleared before it is refilled. The two auto-properties
' at the end are outside that reset. No method here computes or checks anything: the limits and
' counters are only stored.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCaja
	
#Region "Variables"
	''' <summary>
	''' The three Integer identifiers start at 0 on a new instance and after Initialize; no property
	''' validates or links them.
	''' </summary>
	Private _Emp_Id As Integer
	Private _Suc_Id As Integer
	Private _Caja_Id As Integer
	
	''' <summary>
	''' The document counters _Factura, _Devolucion, _Recibo, _Caja_Apartado and _Recibo_Servicio
	''' are Long, exposed as Int64, which is the same type. They can therefore pass Integer's
	''' 2,147,483,647 limit, for example reaching 3,000,000,000.
	''' </summary>
	Private _Factura As Long
	Private _Devolucion As Long
	''' <summary>
	''' _Operacion_id is Long, but its property is Int32: Set widens an Int32 into the field, and
	''' Get narrows it back. Initialize stores 0 and the setter can only store Int32 values, so the
	''' narrowing in Get never goes out of range as long as the field is filled only through these
	''' two paths.
	''' </summary>
	Private _Operacion_id As Long	
	
	Private _Cliente_Id As Integer
    Private _Cliente_Nombre As String

	Private _Tipo_Id As Integer
	Private _SubDoc_Id As Integer
	Private _SubDoc_Nombre As String
	Private _Vendedor_Id As Integer
	Private _Nombre As String
	Private _Bodega_Factura As Integer
	
	Private _Recibo As Long
	
	''' <summary>
	''' Each Boolean in this block is False on a new instance and after Initialize.
	''' </summary>
	Private _Muestra_Error As Boolean
	Private _Utilizada As Boolean
    Private _Host As String
	Private _Apartado_Pago As String
	Private _Facturacion_Negativa As Boolean
	Private _Facturacion_Pago As String
	
	'Seguridad en Facturas hasta X Cantidad o Monto en Lineas
    Private _Cantidad_Maxima_Linea As Integer
    ''' <summary>
    ''' These limits are Double, so amounts carry binary floating-point rounding. Initialize sets
    ''' all four amount limits, and the line quantity limit above, to 0.
    ''' </summary>
    Private _Monto_Maximo_Linea As Double
    Private _Monto_Maximo_Facturado As Double
    Private _Monto_Maximo_Acumulado As Double
    Private _Monto_Maximo_Acumulado_Bloqueo As Double
	
	Private _Caja_Express As Boolean
	Private _Caja_Retiro As Integer
	Private _Caja_Apartado As Long
    Private _Recibo_Servicio As Long

    Private _Enviar_Facturas_MonitorDesp As Boolean

    ''' <summary>
    ''' Both closing dates are Date values and cannot be Nothing; Initialize moves them from 1
    ''' January 0001 to 1 January 1900.
    ''' </summary>
    Private _Fec_Ult_Cierre_Z As Date
    Private _Fec_Ult_Cierre_Z_Mensual As Date

    Private _Caja_Journal As Boolean
    Private _Terminal As String

    ''' <summary>
    ''' Apart from the strings, _Autonoma is the only field Initialize resets to Nothing. Code that
    ''' reads through Autonoma after a reset needs a Nothing check first.
    ''' </summary>
    Private _Autonoma As TRegCajaAutonoma
#End Region

#Region "Propiedades"
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property

    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal Value As Integer)
            _Suc_Id = Value
        End Set
    End Property

    Public Property Caja_Id() As Integer
        Get
            Return _Caja_Id
        End Get
        Set(ByVal Value As Integer)
            _Caja_Id = Value
        End Set
    End Property
	
	Public Property Bodega_Factura() As Integer
		Get
			Return _Bodega_Factura
		End Get
		Set(ByVal Value As Integer)
			_Bodega_Factura = Value
		End Set
	End Property
	
	
	''' <summary>
	''' int32 is the same type as Integer, so the getter and setter make no conversion between the
	''' property and _Cliente_Id; the same holds for SubDoc_Id.
	''' </summary>
	Public Property Cliente_Id() As int32
		Get
			Return _Cliente_Id
		End Get
		Set(ByVal Value As int32)
			_Cliente_Id = Value
		End Set
	End Property
	
    Public Property Cliente_Nombre() As String
        Get
            Return _Cliente_Nombre
        End Get
        Set(ByVal Value As String)
            _Cliente_Nombre = Value
        End Set
    End Property


    Public Property Tipo_Id() As Integer
        Get
            Return _Tipo_Id
        End Get
        Set(ByVal Value As Integer)
            _Tipo_Id = Value
        End Set
    End Property
	
    Public Property SubDoc_Id() As int32
		Get
			Return _SubDoc_Id
		End Get
		Set(ByVal Value As int32)
			_SubDoc_Id = Value
		End Set
	End Property
	
	Public Property SubDoc_Nombre() As String
		Get
			Return _SubDoc_Nombre
		End Get
		Set(ByVal Value As String)
			_SubDoc_Nombre = Value
		End Set
	End Property
	
	Public Property Vendedor_Id() As Integer
		Get
			Return _Vendedor_Id
		End Get
		Set(ByVal Value As Integer)
			_Vendedor_Id = Value
		End Set
	End Property

	Public Property Nombre() As String
		Get
			Return _Nombre
		End Get
		Set(ByVal Value As String)
			_Nombre = Value
		End Set
	End Property

	Public Property Factura() As int64
		Get
			Return _Factura
		End Get
		Set(ByVal value As int64)
			_Factura = value
		End Set
	End Property
	
	Public Property Devolucion() As int64
		Get
			Return _Devolucion
		End Get
		Set(ByVal value As int64)
			_Devolucion = value
		End Set
	End Property
	
	Public Property Recibo() As int64
		Get
			Return _Recibo
		End Get
		Set(ByVal value As int64)
			_Recibo = value
		End Set
	End Property
	
	Public Property Operacion_id() As int32
		Get
			' Returning the Long field as Int32 is an implicit narrowing conversion. It would
			' throw OverflowException only if the field held a value outside the Int32 range.
			Return _Operacion_id
		End Get
		Set(ByVal value As int32)
			_Operacion_id = value
		End Set
	End Property

	Public Property Muestra_Error() As Boolean
		Get
			Return _Muestra_Error
		End Get
		Set(ByVal Value As Boolean)
			_Muestra_Error = Value
		End Set
	End Property
	
	Public Property Utilizada() As Boolean
		Get
			Return _Utilizada
		End Get
		Set(ByVal Value As Boolean)
			_Utilizada = Value
		End Set
	End Property
	
    Public Property Host() As String
        Get
            Return _Host
        End Get
        Set(ByVal Value As String)
            _Host = Value
        End Set
    End Property
	
	Public Property Apartado_Pago() As String
		Get
			Return _Apartado_Pago
		End Get
		Set(ByVal Value As String)
			_Apartado_Pago = Value
		End Set
	End Property
	

	
	Public Property Facturacion_Negativa() As Boolean
		Get
			Return _Facturacion_Negativa
		End Get
		Set(ByVal Value As Boolean)
			_Facturacion_Negativa = Value
		End Set
	End Property
	
	Public Property Facturacion_Pago() As String
		Get
			Return _Facturacion_Pago
		End Get
		Set(ByVal Value As String)
			_Facturacion_Pago = Value
		End Set
	End Property

    'Seguridad en Facturas hasta X Cantidad o Monto en Lineas
    Public Property Cantidad_Maxima_Linea() As integer
		Get
			Return _Cantidad_Maxima_Linea
		End Get
		Set(ByVal Value As integer)
			_Cantidad_Maxima_Linea = Value
		End Set
	End Property
	
	Public Property Monto_Maximo_Linea() As Double
		Get
			Return _Monto_Maximo_Linea
		End Get
		Set(ByVal Value As Double)
			_Monto_Maximo_Linea = Value
		End Set
	End Property
	
    Public Property Monto_Maximo_Facturado() As Double
        Get
            Return _Monto_Maximo_Facturado
        End Get
        Set(ByVal Value As Double)
            _Monto_Maximo_Facturado = Value
        End Set
    End Property
	
	Public Property Monto_Maximo_Acumulado() As Double
		Get
			Return _Monto_Maximo_Acumulado
		End Get
		Set(ByVal Value As Double)
			_Monto_Maximo_Acumulado = Value
		End Set
	End Property
	
	Public Property Monto_Maximo_Acumulado_Bloqueo() As Double
		Get
			Return _Monto_Maximo_Acumulado_Bloqueo
		End Get
		Set(ByVal Value As Double)
			_Monto_Maximo_Acumulado_Bloqueo = Value
		End Set
	End Property
	

	
	Public Property Caja_Express() As Boolean
		Get
			Return _Caja_Express
		End Get
		Set(ByVal Value As Boolean)
			_Caja_Express= Value
		End Set
	End Property  
	
	Public Property Caja_Retiro() As Integer
		Get
			Return _Caja_Retiro
		End Get
		Set(ByVal Value As Integer)
			_Caja_Retiro = Value
		End Set
	End Property
	
	Public Property Caja_Apartado() As int64
		Get
			Return _Caja_Apartado
		End Get
		Set(ByVal value As int64)
			_Caja_Apartado = value
		End Set
	End Property

    Public Property Recibo_Servicio() As Int64
        Get
            Return _Recibo_Servicio
        End Get
        Set(ByVal value As Int64)
            _Recibo_Servicio = value
        End Set
    End Property

    Public Property Enviar_Facturas_MonitorDesp() As Boolean
        Get
            Return _Enviar_Facturas_MonitorDesp
        End Get
        Set(ByVal value As Boolean)
            _Enviar_Facturas_MonitorDesp = value
        End Set
    End Property

    Public Property Fec_Ult_Cierre_Z() As Date
        Get
            Return _Fec_Ult_Cierre_Z
        End Get
        Set(ByVal Value As Date)
            _Fec_Ult_Cierre_Z = Value
        End Set
    End Property

    Public Property Fec_Ult_Cierre_Z_Mensual() As Date
        Get
            Return _Fec_Ult_Cierre_Z_Mensual
        End Get
        Set(ByVal Value As Date)
            _Fec_Ult_Cierre_Z_Mensual = Value
        End Set
    End Property

    Public Property Caja_Journal() As Boolean
        Get
            Return _Caja_Journal
        End Get
        Set(ByVal value As Boolean)
            _Caja_Journal = value
        End Set
    End Property

    Public Property Terminal() As String
        Get
            Return _Terminal
        End Get
        Set(ByVal value As String)
            _Terminal = value
        End Set
    End Property

    Public Property Autonoma() As TRegCajaAutonoma
        Get
            Return _Autonoma
        End Get
        Set(ByVal value As TRegCajaAutonoma)
            _Autonoma = value
        End Set
    End Property

#End Region

#Region "Metodos"
	''' <summary>
	''' Initialize assigns a default to every named field: 0 for numbers, empty strings for text,
	''' False for flags, 1 January 1900 for dates and Nothing for Autonoma. Fields left unset after
	''' a reset therefore show defaults, not the previous record's data.
	''' </summary>
	Public Sub Initialize
		_Emp_Id = 0
		_Suc_Id = 0
		_Caja_Id = 0
		
		_Factura = 0
		_Devolucion = 0
		_Cliente_Id = 0
		_Cliente_Nombre = ""
		_Tipo_Id = 0
		_SubDoc_Id = 0
		_SubDoc_Nombre = ""
		_Vendedor_Id = 0
		_Nombre = ""
		_Bodega_Factura = 0
		
		_Recibo = 0
		_Operacion_id = 0
		
		_Muestra_Error = False
		_Utilizada = False
        _Host = ""
		_Apartado_Pago = ""
		_Facturacion_Negativa = False
		_Facturacion_Pago = ""
		
		'Seguridad en Facturas hasta X Cantidad o Monto en Lineas
        _Cantidad_Maxima_Linea = 0
        _Monto_Maximo_Linea = 0
        _Monto_Maximo_Facturado = 0
        _Monto_Maximo_Acumulado = 0
        _Monto_Maximo_Acumulado_Bloqueo = 0
		
		_Caja_Express = False
		_Caja_Retiro = 0
		_Caja_Apartado = 0

        _Recibo_Servicio = 0
        _Enviar_Facturas_MonitorDesp = False
		
		' This uses the same implicit string-to-Date conversion as TRegCadena, so both closing
		' dates become 1 January 1900.
		_Fec_Ult_Cierre_Z = "1900/01/01"
        _Fec_Ult_Cierre_Z_Mensual = "1900/01/01"

        _Caja_Journal = False
        _Terminal = ""

        ' Clearing the field here means a reused instance does not keep the previous record's
        ' Autonoma value.
        _Autonoma = Nothing
    End Sub
#End Region

    ' Members part 011 (TCaja) reads and writes.
    Public Property Bodega_Apartado As Integer
    ''' <summary>
    ''' Like Bodega_Apartado above, this auto-property has no named field and is outside Initialize.
    ''' It starts at False, and a reset leaves its current value in place.
    ''' </summary>
    Public Property Transaccion_Ficohsa As Boolean
End Class
End Namespace
