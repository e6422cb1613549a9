' Holds one order as a plain data record: company, call-center, branch and customer ids, totals, a
' list of detail lines, a delivery location, payment fields, notes and invoice and sub-document
' settings. Each property reads or writes its private field directly, with no validation and no
' derived values, so keeping Total, Monto_Envio and the detail lines consistent is up to callers.
' The constructor resets nothing, so callers that want known defaults must call Initialize. Even
' after Initialize, DetalleOrden and Ubicacion are Nothing and must be assigned before use.
Imports System
Namespace WELVAVEX.AccesoTablas
Public Class TRegExpOrden
    Private _Emp_Id As Integer
    Private _CallCenter_Id As Integer
    Private _Suc_Id As Integer
    Private _Cliente_Id As Integer
    Private _Cliente_Nombre As String
    ''' <summary>
    ''' Amounts are Double, so sums of prices are binary floating-point values: for example, 0.1 +
    ''' 0.2 gives 0.30000000000000004, which matters wherever totals are compared exactly.
    ''' </summary>
    Private _Total As Double
    Private _Monto_Envio As Double
    ''' <summary>
    ''' The getter hands back this same list instance, so items added or removed through it change
    ''' this record directly.
    ''' </summary>
    Private _DetalleOrden As List(Of TRegExpOrdenDetalle)
    ''' <summary>
    ''' The delivery location object is also held by reference, and Initialize leaves it as Nothing.
    ''' </summary>
    Private _Ubicacion As TRegExpOrdenUbicacion
    Private _Pago_Tipo_Id As Integer
    Private _Pago_Tarjeta_Id As Integer
    Private _Pago_NumTarjeta As String
    Private _Observacion As String
    ''' <summary>
    ''' This id is Long rather than Integer, unlike the other ids here, so it can hold values above
    ''' 2,147,483,647.
    ''' </summary>
    Private _Eco_Venta_Id As Long
    Private _Orden_Suc_Factura As Integer
    Private _Orden_Tipo_Entrega As String
    ''' <summary>
    ''' Reads False by default and after Initialize, until a caller sets it.
    ''' </summary>
    Private _Venta_Tarjeta_Valida As Boolean
    Private _Identificacion_Id As String
    Private _SubDocumento_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property CallCenter_Id() As Integer
        Get
            Return _CallCenter_Id
        End Get
        Set(value As Integer)
            _CallCenter_Id = value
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

    Public Property Cliente_Id() As Integer
        Get
            Return _Cliente_Id
        End Get
        Set(value As Integer)
            _Cliente_Id = value
        End Set
    End Property

    Public Property Cliente_Nombre() As String
        Get
            Return _Cliente_Nombre
        End Get
        Set(value As String)
            _Cliente_Nombre = value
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

    Public Property Monto_Envio() As Double
        Get
            Return _Monto_Envio
        End Get
        Set(value As Double)
            _Monto_Envio = value
        End Set
    End Property

    ''' <summary>
    ''' The setter replaces the whole list reference, and it accepts Nothing, which later readers
    ''' then have to handle.
    ''' </summary>
    Public Property DetalleOrden As List(Of TRegExpOrdenDetalle)
        Get
            Return _DetalleOrden
        End Get
        Set(value As List(Of TRegExpOrdenDetalle))
            _DetalleOrden = value
        End Set
    End Property

    Public Property Ubicacion() As TRegExpOrdenUbicacion
        Get
            Return _Ubicacion
        End Get
        Set(value As TRegExpOrdenUbicacion)
            _Ubicacion = value
        End Set
    End Property

    Public Property Pago_Tipo_Id() As Integer
        Get
            Return _Pago_Tipo_Id
        End Get
        Set(value As Integer)
            _Pago_Tipo_Id = value
        End Set
    End Property

    Public Property Pago_Tarjeta_Id() As Integer
        Get
            Return _Pago_Tarjeta_Id
        End Get
        Set(value As Integer)
            _Pago_Tarjeta_Id = value
        End Set
    End Property

    Public Property Pago_NumTarjeta() As String
        Get
            Return _Pago_NumTarjeta
        End Get
        Set(value As String)
            _Pago_NumTarjeta = value
        End Set
    End Property

    Public Property Observacion() As String
        Get
            Return _Observacion
        End Get
        Set(value As String)
            _Observacion = value
        End Set
    End Property

    Public Property Eco_Venta_Id() As Long
        Get
            Return _Eco_Venta_Id
        End Get
        Set(value As Long)
            _Eco_Venta_Id = value
        End Set
    End Property

    Public Property Orden_Suc_Factura() As Integer
        Get
            Return _Orden_Suc_Factura
        End Get
        Set(value As Integer)
            _Orden_Suc_Factura = value
        End Set
    End Property

    Public Property Orden_Tipo_Entrega() As String
        Get
            Return _Orden_Tipo_Entrega
        End Get
        Set(value As String)
            _Orden_Tipo_Entrega = value
        End Set
    End Property

    Public Property Venta_Tarjeta_Valida() As Boolean
        Get
            Return _Venta_Tarjeta_Valida
        End Get
        Set(value As Boolean)
            _Venta_Tarjeta_Valida = value
        End Set
    End Property


    Public Property Identificacion_Id() As String
        Get
            Return _Identificacion_Id
        End Get
        Set(value As String)
            _Identificacion_Id = value
        End Set
    End Property

    Public Property SubDocumento_Id() As Integer
        Get
            Return _SubDocumento_Id
        End Get
        Set(value As Integer)
            _SubDocumento_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Resets every field to a fixed default: numbers to 0, strings to empty text, the flag to
    ''' False and both object references to Nothing. It does not create a detail list, so code that
    ''' appends lines afterwards must assign DetalleOrden first.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _CallCenter_Id = 0
        _Suc_Id = 0
        _Cliente_Id = 0
        _Cliente_Nombre = ""
        _Total = 0.0
        _Monto_Envio = 0.0
        _DetalleOrden = Nothing
        _Ubicacion = Nothing
        _Pago_Tipo_Id = 0
        _Pago_Tarjeta_Id = 0
        _Pago_NumTarjeta = ""
        _Observacion = ""
        _Eco_Venta_Id = 0
        _Orden_Suc_Factura = 0
        _Orden_Tipo_Entrega = ""
        _Venta_Tarjeta_Valida = False
        _Identificacion_Id = ""
        ' SubDocumento_Id is the only numeric field whose reset value is 1 rather than 0, so a
        ' freshly initialized order already carries sub-document 1.
        _SubDocumento_Id = 1

    End Sub
End Class
End Namespace
