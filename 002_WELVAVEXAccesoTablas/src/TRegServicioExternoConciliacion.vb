' Holds one row of reconciliation data for an external service. It carries the ids Emp_Id, Suc_Id,
' Caja_Id, Factura_Id, Autorizador_Id and Servicio_Id, the Conciliacion_* values, and a few dates
' and texts. Consecutivo is auto-implemented; every other value lives in a private field declared
' at the top and exposed by a pass-through property. Initialize resets all of them in one place,
' but it must be called explicitly. It stamps both dates with the current clock, so its result
' depends on when it runs.
Namespace WELVAVEX.AccesoTablas
Public Class TRegServicioExternoConciliacion
    ''' <summary>
    ''' Auto-implemented, so its backing field is implicit and Initialize resets it through the
    ''' property rather than through a named field.
    ''' </summary>
    Public Property Consecutivo As Integer
    ''' <summary>
    ''' Backing fields for every other property. On a new instance, before Initialize runs, the
    ''' Integer and Double fields are 0, the Strings are Nothing and the Dates are #1/1/0001#.
    ''' </summary>
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Caja_Id As Integer
    Private _Factura_Id As Integer
    Private _Autorizador_Id As Integer
    Private _Servicio_Id As Integer
    Private _Tipo_Documento As Integer
    Private _Conciliacion_Estado As Integer
    Private _Conciliacion_FechaHora As Date
    Private _Conciliacion_Llave As String
    Private _Conciliacion_Periodo As Integer
    Private _Conciliacion_Recaudador As Integer
    Private _Conciliacion_Referencia As String
    Private _Conciliacion_Servicio As Integer
    ''' <summary>
    ''' Total and commission are Double values, and no rounding is applied when they are stored.
    ''' </summary>
    Private _Conciliacion_Total As Double
    Private _Conciliacion_Comision As Double
    Private _Servicio_Fec_Actualizacion As Date
    Private _Conciliacion_Recibo As String
    Private _Conciliacion_Trans_Proveedor As String
    Private _Conciliacion_Factura_Autorizador As String
    Private _Factura_Servicio_Externo As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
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
    Public Property Factura_Id() As Integer
        Get
            Return _Factura_Id
        End Get
        Set(value As Integer)
            _Factura_Id = value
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
    Public Property Servicio_Id() As Integer
        Get
            Return _Servicio_Id
        End Get
        Set(value As Integer)
            _Servicio_Id = value
        End Set
    End Property
    Public Property Tipo_Documento() As Integer
        Get
            Return _Tipo_Documento
        End Get
        Set(value As Integer)
            _Tipo_Documento = value
        End Set
    End Property
    Public Property Conciliacion_Estado() As Integer
        Get
            Return _Conciliacion_Estado
        End Get
        Set(value As Integer)
            _Conciliacion_Estado = value
        End Set
    End Property
    Public Property Conciliacion_FechaHora() As Date
        Get
            Return _Conciliacion_FechaHora
        End Get
        Set(value As Date)
            _Conciliacion_FechaHora = value
        End Set
    End Property
    Public Property Conciliacion_Llave() As String
        Get
            Return _Conciliacion_Llave
        End Get
        Set(value As String)
            _Conciliacion_Llave = value
        End Set
    End Property
    Public Property Conciliacion_Periodo() As Integer
        Get
            Return _Conciliacion_Periodo
        End Get
        Set(value As Integer)
            _Conciliacion_Periodo = value
        End Set
    End Property
    Public Property Conciliacion_Recaudador() As Integer
        Get
            Return _Conciliacion_Recaudador
        End Get
        Set(value As Integer)
            _Conciliacion_Recaudador = value
        End Set
    End Property
    Public Property Conciliacion_Referencia() As String
        Get
            Return _Conciliacion_Referencia
        End Get
        Set(value As String)
            _Conciliacion_Referencia = value
        End Set
    End Property
    Public Property Conciliacion_Servicio() As Integer
        Get
            Return _Conciliacion_Servicio
        End Get
        Set(value As Integer)
            _Conciliacion_Servicio = value
        End Set
    End Property
    Public Property Conciliacion_Total() As Double
        Get
            Return _Conciliacion_Total
        End Get
        Set(value As Double)
            _Conciliacion_Total = value
        End Set
    End Property
    Public Property Conciliacion_Comision() As Double
        Get
            Return _Conciliacion_Comision
        End Get
        Set(value As Double)
            _Conciliacion_Comision = value
        End Set
    End Property
    Public Property Servicio_Fec_Actualizacion() As Date
        Get
            Return _Servicio_Fec_Actualizacion
        End Get
        Set(value As Date)
            _Servicio_Fec_Actualizacion = value
        End Set
    End Property
    Public Property Conciliacion_Recibo() As String
        Get
            Return _Conciliacion_Recibo
        End Get
        Set(value As String)
            _Conciliacion_Recibo = value
        End Set
    End Property
    Public Property Conciliacion_Trans_Proveedor() As String
        Get
            Return _Conciliacion_Trans_Proveedor
        End Get
        Set(value As String)
            _Conciliacion_Trans_Proveedor = value
        End Set
    End Property
    Public Property Conciliacion_Factura_Autorizador() As String
        Get
            Return _Conciliacion_Factura_Autorizador
        End Get
        Set(value As String)
            _Conciliacion_Factura_Autorizador = value
        End Set
    End Property
    Public Property Factura_Servicio_Externo() As Integer
        Get
            Return _Factura_Servicio_Externo
        End Get
        Set(value As Integer)
            _Factura_Servicio_Externo = value
        End Set
    End Property
    ''' <summary>
    ''' Sets every value, Consecutivo included, to a neutral default: numbers to 0, most strings to
    ''' String.Empty and both dates to the current local time.
    ''' </summary>
    Public Sub Initialize()
        Consecutivo = 0
        _Emp_Id = 0
        _Suc_Id = 0
        _Caja_Id = 0
        _Factura_Id = 0
        _Autorizador_Id = 0
        _Servicio_Id = 0
        _Tipo_Documento = 0
        _Conciliacion_Estado = 0
        ' DateAndTime.Now is read separately here and again below, so the two dates can differ by
        ' a few ticks. Neither uses the 1 January 1900 default of the TRegBarrio family.
        _Conciliacion_FechaHora = DateAndTime.Now
        _Conciliacion_Llave = String.Empty
        _Conciliacion_Periodo = 0
        _Conciliacion_Recaudador = 0
        ' The Integer 0 is implicitly converted to a String, so after Initialize this property
        ' returns "0". It does not return an empty string like Conciliacion_Llave or
        ' Conciliacion_Recibo, so code that tests for String.Empty will see a value here.
        _Conciliacion_Referencia = 0
        _Conciliacion_Servicio = 0
        _Conciliacion_Total = 0.0
        _Conciliacion_Comision = 0.0
        _Servicio_Fec_Actualizacion = DateAndTime.Now
        _Conciliacion_Recibo = String.Empty
        _Conciliacion_Trans_Proveedor = String.Empty
        _Conciliacion_Factura_Autorizador = String.Empty
        ' Factura_Servicio_Externo is an Integer and resets to 0 like the other ids, while
        ' Conciliacion_Factura_Autorizador just above is a String and resets to String.Empty.
        _Factura_Servicio_Externo = 0
    End Sub
End Class
End Namespace
