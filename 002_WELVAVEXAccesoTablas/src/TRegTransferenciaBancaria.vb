' Holds one record with a Guid id, many Integer ids, text fields, three Double amounts, five
' dates, a state string and a byte array. Every property simply stores and returns its field. No
' amount is derived from another, and no date order or state value is checked. Fields and
' properties are grouped into regions, and Initialize gives a reset instance zeros, empty text,
' the Guid default and 1 January 1900 for each date.
Namespace WELVAVEX.AccesoTablas
Public Class TRegTransferenciaBancaria
    Private _Id As Guid
    ''' <summary>
    ''' Integer (32-bit), so it cannot hold values above 2,147,483,647.
    ''' </summary>
    Private _Consecutivo As Integer
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Venta_Id As Integer
    Private _CC_Id As Integer
    Private _Orden_Id As Integer
    Private _Socio_Nombre As String
    Private _Socio_Correo As String
    Private _Socio_Telefono As String
    Private _Banco_Id As Integer
    Private _Cuenta_Id As Integer
    Private _Cuenta_Numero As String
    Private _Transferencia_Numero As String
    ''' <summary>
    ''' Sits beside the three totals below, but nothing in this class uses Moneda_Id to decide which
    ''' total is filled.
    ''' </summary>
    Private _Moneda_Id As Integer

    ''' <summary>
    ''' Monto de la transferencia en moneda local (Colon)
    ''' </summary>
    Private _Transferencia_Total As Double

    ''' <summary>
    ''' Monto de la transferencia en moneda extranjera (Dolar)
    ''' </summary>
    Private _Transferencia_Total_Moneda As Double

    ''' <summary>
    ''' Tipo de cambio de la moneda de la transferencia
    ''' </summary>
    Private _Transferencia_Total_Tipo_Cambio As Double
    ''' <summary>
    ''' Text, unlike the Integer Cuenta_Id, so values with letters or leading zeros can be stored;
    ''' Initialize sets it to empty text.
    ''' </summary>
    Private _Cuenta_Id_Interfaz As String
    Private _Transferencia_Numero_Confirmacion As String
    Private _Transferencia_Fecha As Date
    Private _Transferencia_Fecha_Aplicacion As Date
    Private _Transferencia_Fecha_Facturacion As Date
    Private _Transferencia_Fecha_Rechazo As Date
    ''' <summary>
    ''' Free-text state. No set of allowed values or changes between values is enforced, and
    ''' Initialize sets it to empty text.
    ''' </summary>
    Private _Transferencia_Estado As String
    ''' <summary>
    ''' Usuario_Id_Aplica, Usuario_Id_Factura and Usuario_Id_Rechaza line up by name with the
    ''' Aplicacion, Facturacion and Rechazo dates. Each field is set on its own, though, and nothing
    ''' keeps a user id and its date filled together.
    ''' </summary>
    Private _Usuario_Id_Aplica As Integer
    Private _Usuario_Id_Factura As Integer
    Private _Usuario_Id_Rechaza As Integer
    ''' <summary>
    ''' The four _Ref fields are independent Integers; no check ties them to an existing record, and
    ''' each resets to 0.
    ''' </summary>
    Private _TipoDoc_Id_Ref As Integer
    Private _Suc_Id_Ref As Integer
    Private _Caja_Id_Ref As Integer
    Private _Factura_Id_Ref As Integer
    Private _Cierre_Id As Integer
    Private _Transferencia_Fec_Actualizacion As Date
    Private _Cuenta_Nombre As String
    Private _EcoExp As String
    Private _Banco As String
    Private _Comprobante As Byte()

#Region "Propiedades"
    ''' <summary>
    ''' Text kept beside the numeric user ids; setting Usuario_Id_Aplica does not fill
    ''' Usuario_Aplica_Nombre, and setting the name does not fill the id.
    ''' </summary>
    Private _Usuario_Aplica_Nombre As String
    Private _Usuario_Rechazo_Nombre As String
    Private _Usuario_Factura_Nombre As String

    Public Property Cuenta_Id_Interfaz As String
        Get
            Return _Cuenta_Id_Interfaz
        End Get
        Set(ByVal value As String)
            _Cuenta_Id_Interfaz = value
        End Set
    End Property
    ''' <summary>
    ''' A separate string from Transferencia_Numero; nothing checks that the two differ or that
    ''' either is set.
    ''' </summary>
    Public Property Transferencia_Numero_Confirmacion As String
        Get
            Return _Transferencia_Numero_Confirmacion
        End Get
        Set(ByVal value As String)
            _Transferencia_Numero_Confirmacion = value
        End Set
    End Property

    Public Property Usuario_Aplica_Nombre As String
        Get
            Return _Usuario_Aplica_Nombre
        End Get
        Set(ByVal value As String)
            _Usuario_Aplica_Nombre = value
        End Set
    End Property

    Public Property Usuario_Rechazo_Nombre As String
        Get
            Return _Usuario_Rechazo_Nombre
        End Get
        Set(ByVal value As String)
            _Usuario_Rechazo_Nombre = value
        End Set
    End Property

    Public Property Usuario_Factura_Nombre As String
        Get
            Return _Usuario_Factura_Nombre
        End Get
        Set(ByVal value As String)
            _Usuario_Factura_Nombre = value
        End Set
    End Property

#End Region
#Region "Variables No tablas"
    Public Property Cuenta_Nombre() As String
        Get
            Return _Cuenta_Nombre
        End Get
        Set(ByVal Value As String)
            _Cuenta_Nombre = Value
        End Set
    End Property

    Public Property EcoExp() As String
        Get
            Return _EcoExp
        End Get
        Set(ByVal Value As String)
            _EcoExp = Value
        End Set
    End Property

    Public Property Banco() As String
        Get
            Return _Banco
        End Get
        Set(ByVal Value As String)
            _Banco = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the same array object, and the setter keeps the caller's array, so later
    ''' edits to those bytes show through this record.
    ''' </summary>
    Public Property Comprobante() As Byte()
        Get
            Return _Comprobante
        End Get
        Set(ByVal Value As Byte())
            _Comprobante = Value
        End Set
    End Property
#End Region

    Public Property Id() As Guid
        Get
            Return _Id
        End Get
        Set(ByVal Value As Guid)
            _Id = Value
        End Set
    End Property
    Public Property Consecutivo() As Integer
        Get
            Return _Consecutivo
        End Get
        Set(ByVal Value As Integer)
            _Consecutivo = Value
        End Set
    End Property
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
    Public Property Venta_Id() As Integer
        Get
            Return _Venta_Id
        End Get
        Set(ByVal Value As Integer)
            _Venta_Id = Value
        End Set
    End Property
    Public Property CC_Id() As Integer
        Get
            Return _CC_Id
        End Get
        Set(ByVal Value As Integer)
            _CC_Id = Value
        End Set
    End Property
    Public Property Orden_Id() As Integer
        Get
            Return _Orden_Id
        End Get
        Set(ByVal Value As Integer)
            _Orden_Id = Value
        End Set
    End Property
    ''' <summary>
    ''' Socio_Nombre, Socio_Correo and Socio_Telefono are plain strings reset to empty text, with no
    ''' format checked.
    ''' </summary>
    Public Property Socio_Nombre() As String
        Get
            Return _Socio_Nombre
        End Get
        Set(ByVal Value As String)
            _Socio_Nombre = Value
        End Set
    End Property
    Public Property Socio_Correo() As String
        Get
            Return _Socio_Correo
        End Get
        Set(ByVal Value As String)
            _Socio_Correo = Value
        End Set
    End Property
    Public Property Socio_Telefono() As String
        Get
            Return _Socio_Telefono
        End Get
        Set(ByVal Value As String)
            _Socio_Telefono = Value
        End Set
    End Property
    Public Property Banco_Id() As Integer
        Get
            Return _Banco_Id
        End Get
        Set(ByVal Value As Integer)
            _Banco_Id = Value
        End Set
    End Property
    Public Property Cuenta_Id() As Integer
        Get
            Return _Cuenta_Id
        End Get
        Set(ByVal Value As Integer)
            _Cuenta_Id = Value
        End Set
    End Property
    Public Property Cuenta_Numero() As String
        Get
            Return _Cuenta_Numero
        End Get
        Set(ByVal Value As String)
            _Cuenta_Numero = Value
        End Set
    End Property
    Public Property Transferencia_Numero() As String
        Get
            Return _Transferencia_Numero
        End Get
        Set(ByVal Value As String)
            _Transferencia_Numero = Value
        End Set
    End Property
    Public Property Moneda_Id() As Integer
        Get
            Return _Moneda_Id
        End Get
        Set(ByVal Value As Integer)
            _Moneda_Id = Value
        End Set
    End Property
    ''' <summary>
    ''' The three totals are stored exactly as assigned, and the class never multiplies
    ''' Transferencia_Total_Moneda by the rate. For example, with 100 and 520 set,
    ''' Transferencia_Total stays whatever was assigned, not 52000, unless the caller sets it.
    ''' </summary>
    Public Property Transferencia_Total() As Double
        Get
            Return _Transferencia_Total
        End Get
        Set(ByVal Value As Double)
            _Transferencia_Total = Value
        End Set
    End Property

    Public Property Transferencia_Total_Moneda() As Double
        Get
            Return _Transferencia_Total_Moneda
        End Get
        Set(ByVal Value As Double)
            _Transferencia_Total_Moneda = Value
        End Set
    End Property

    Public Property Transferencia_Total_Tipo_Cambio() As Double
        Get
            Return _Transferencia_Total_Tipo_Cambio
        End Get
        Set(ByVal Value As Double)
            _Transferencia_Total_Tipo_Cambio = Value
        End Set
    End Property

    ''' <summary>
    ''' The five dates accept any value, and Initialize sets each to New Date(1900, 1, 1). For
    ''' example, if only Transferencia_Fecha is assigned after a reset, the other four still read
    ''' 1900-01-01.
    ''' </summary>
    Public Property Transferencia_Fecha() As Date
        Get
            Return _Transferencia_Fecha
        End Get
        Set(ByVal Value As Date)
            _Transferencia_Fecha = Value
        End Set
    End Property
    Public Property Transferencia_Fecha_Aplicacion() As Date
        Get
            Return _Transferencia_Fecha_Aplicacion
        End Get
        Set(ByVal Value As Date)
            _Transferencia_Fecha_Aplicacion = Value
        End Set
    End Property
    Public Property Transferencia_Fecha_Facturacion() As Date
        Get
            Return _Transferencia_Fecha_Facturacion
        End Get
        Set(ByVal Value As Date)
            _Transferencia_Fecha_Facturacion = Value
        End Set
    End Property
    Public Property Transferencia_Fecha_Rechazo() As Date
        Get
            Return _Transferencia_Fecha_Rechazo
        End Get
        Set(ByVal Value As Date)
            _Transferencia_Fecha_Rechazo = Value
        End Set
    End Property
    Public Property Transferencia_Estado() As String
        Get
            Return _Transferencia_Estado
        End Get
        Set(ByVal Value As String)
            _Transferencia_Estado = Value
        End Set
    End Property
    Public Property Usuario_Id_Aplica() As Integer
        Get
            Return _Usuario_Id_Aplica
        End Get
        Set(ByVal Value As Integer)
            _Usuario_Id_Aplica = Value
        End Set
    End Property
    Public Property Usuario_Id_Factura() As Integer
        Get
            Return _Usuario_Id_Factura
        End Get
        Set(ByVal Value As Integer)
            _Usuario_Id_Factura = Value
        End Set
    End Property
    Public Property Usuario_Id_Rechaza() As Integer
        Get
            Return _Usuario_Id_Rechaza
        End Get
        Set(ByVal Value As Integer)
            _Usuario_Id_Rechaza = Value
        End Set
    End Property
    Public Property TipoDoc_Id_Ref() As Integer
        Get
            Return _TipoDoc_Id_Ref
        End Get
        Set(ByVal Value As Integer)
            _TipoDoc_Id_Ref = Value
        End Set
    End Property
    Public Property Suc_Id_Ref() As Integer
        Get
            Return _Suc_Id_Ref
        End Get
        Set(ByVal Value As Integer)
            _Suc_Id_Ref = Value
        End Set
    End Property
    Public Property Caja_Id_Ref() As Integer
        Get
            Return _Caja_Id_Ref
        End Get
        Set(ByVal Value As Integer)
            _Caja_Id_Ref = Value
        End Set
    End Property
    Public Property Factura_Id_Ref() As Integer
        Get
            Return _Factura_Id_Ref
        End Get
        Set(ByVal Value As Integer)
            _Factura_Id_Ref = Value
        End Set
    End Property
    ''' <summary>
    ''' Initialize resets this to 0, so a reset record cannot be told apart from one that was
    ''' assigned 0.
    ''' </summary>
    Public Property Cierre_Id() As Integer
        Get
            Return _Cierre_Id
        End Get
        Set(ByVal Value As Integer)
            _Cierre_Id = Value
        End Set
    End Property


    Public Property Transferencia_Fec_Actualizacion() As Date
        Get
            Return _Transferencia_Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            _Transferencia_Fec_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets 34 fields in one pass: numbers to 0, text to empty strings, the Guid to its default and
    ''' each date to 1 January 1900. Cuenta_Id_Interfaz and Transferencia_Numero_Confirmacion are
    ''' reset last, after the dates and ids.
    ''' </summary>
    Sub Initialize()
        ' Assigning Nothing to a Guid stores its default value rather than a null reference. No
        ' new Guid is generated here, so Id must be assigned before one reset record can be told
        ' apart from another.
        _Id = Nothing
        _Consecutivo = 0
        _Emp_Id = 0
        _Suc_Id = 0
        _Venta_Id = 0
        _CC_Id = 0
        _Orden_Id = 0
        _Socio_Nombre = ""
        _Socio_Correo = ""
        _Socio_Telefono = ""
        _Banco_Id = 0
        _Cuenta_Id = 0
        _Cuenta_Numero = ""
        _Transferencia_Numero = ""
        _Moneda_Id = 0
        _Transferencia_Total = 0
        _Transferencia_Total_Moneda = 0
        ' Zeroed along with the two totals. Dividing a Double by this 0 gives Infinity, or NaN
        ' when the dividend is also 0.
        _Transferencia_Total_Tipo_Cambio = 0

        ' Dates here are built with New Date(1900, 1, 1) rather than the CDate text form used by
        ' several other records, but the resulting day is the same.
        _Transferencia_Fecha = New Date(1900, 1, 1)
        _Transferencia_Fecha_Aplicacion = New Date(1900, 1, 1)
        _Transferencia_Fecha_Facturacion = New Date(1900, 1, 1)
        _Transferencia_Fecha_Rechazo = New Date(1900, 1, 1)
        _Transferencia_Estado = ""
        _Usuario_Id_Aplica = 0
        _Usuario_Id_Factura = 0
        _Usuario_Id_Rechaza = 0
        _TipoDoc_Id_Ref = 0
        _Suc_Id_Ref = 0
        _Caja_Id_Ref = 0
        _Factura_Id_Ref = 0
        _Cierre_Id = 0
        _Transferencia_Fec_Actualizacion = New Date(1900, 1, 1)
        ' Reset last, after the dates and ids, to empty text rather than Nothing.
        _Cuenta_Id_Interfaz = ""
        _Transferencia_Numero_Confirmacion = ""
    End Sub
End Class
End Namespace
