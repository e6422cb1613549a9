' Holds the header of one sale as plain data: company and branch, sale and customer ids, a
' delivery address, a shipping charge, order and delivery details, and invoice data. Each property
' reads and writes one private field with no checks, so any value is stored as given, including
' Nothing for strings and negative numbers. Initialize gives every field a known value, which
' matters when an instance is reused. On a new instance, numbers start at 0, Booleans at False and
' strings at Nothing.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Sale header: company, branch, sale and customer ids, delivery location, shipping charge, call
''' center, order and delivery type, pickup branch, card check flag and invoice data.
''' </summary>
Public Class TRegEcoVentaEncabezado

    ''' <summary>
    ''' Emp_id and Suc_id spell "id" in lowercase, unlike Socio_Id and Suc_Id_PUP. VB names are
    ''' case-insensitive, so either spelling reaches the same member.
    ''' </summary>
    Private _Emp_id As Integer
    Private _Suc_id As Integer
    ''' <summary>
    ''' Id and Socio_Id are Long, while the other ids are Integer. TRegEcoVentaDetalle.Venta_Id and
    ''' TRegEcoVentaPago.Venta_Id are Long too, so they can hold any header Id.
    ''' </summary>
    Private _Id As Long
    ''' <summary>
    ''' Because Socio_Id is a Long, converting it with CInt throws OverflowException once it passes
    ''' 2,147,483,647. For example, 3,000,000,000 does not fit in an Integer.
    ''' </summary>
    Private _Socio_Id As Long

    ''' <summary>
    ''' The fields from here to the postal code describe one delivery address. Nothing links the ids
    ''' to the text parts, so a caller can set values that disagree with each other.
    ''' </summary>
    Private _Ubicacion_Id As Integer
    Private _Ubicacion_Direccion_Id As Integer
    Private _Ubicacion_Nombre As String
    ''' <summary>
    ''' Four level ids here, where TRegEcoSucursal carries three.
    ''' </summary>
    Private _Nivel1_Id As Integer
    Private _Nivel2_Id As Integer
    Private _Nivel3_Id As Integer
    Private _Nivel4_Id As Integer
    Private _Ubicacion_Localidad As String
    Private _Ubicacion_Num_Localidad As String
    Private _Ubicacion_Barrio As String
    Private _Ubicacion_Lado As String
    Private _Ubicacion_Senas As String
    Private _Ubicacion_Observaciones As String
    Private _Ubicacion_Compania As String
    ''' <summary>
    ''' Postal code and locality number are strings, so leading zeros such as "01000" survive.
    ''' </summary>
    Private _Ubicacion_Codigo_Postal As String

    Private _Gasto_Id As Integer
    ''' <summary>
    ''' Double, so the charge is a binary approximation: 0.1 + 0.2 gives 0.30000000000000004.
    ''' </summary>
    Private _Gasto_Monto As Double
    ''' <summary>
    ''' CallCenter is an Integer, not a Boolean, so it can hold any value, not only 0 and 1.
    ''' Initialize sets it to 0.
    ''' </summary>
    Private _CallCenter As Integer
    Private _Orden_Id As Integer
    ''' <summary>
    ''' The delivery type is free text. Nothing here ties it to Suc_Id_PUP, so a header can carry a
    ''' pickup branch under any delivery type.
    ''' </summary>
    Private _Orden_Tipo_Entrega As String
    ''' <summary>
    ''' Branch id separate from Suc_id; the two may hold different values.
    ''' </summary>
    Private _Suc_Id_PUP As Integer

    ''' <summary>
    ''' As a Boolean it starts as False whether or not Initialize runs.
    ''' </summary>
    Private _Venta_Tarjeta_Valida As Boolean
    ''' <summary>
    ''' String, so identifiers with letters or leading zeros are kept as typed.
    ''' </summary>
    Private _Identificacion_Id As String
    ''' <summary>
    ''' The invoice flag and the invoice strings are independent. Setting Factura_Formato_Extranjero
    ''' to True does not require a name or e-mail, and the e-mail is stored without any format
    ''' check.
    ''' </summary>
    Private _Factura_Formato_Extranjero As Boolean
    Private _Factura_Nombre As String
    Private _Factura_Correo_Electronico As String


    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(ByVal Value As Integer)
            _Emp_id = Value
        End Set
    End Property

    Public Property Suc_id() As Integer
        Get
            Return _Suc_id
        End Get
        Set(ByVal Value As Integer)
            _Suc_id = Value
        End Set
    End Property

    Public Property Id() As Long
        Get
            Return _Id
        End Get
        Set(value As Long)
            _Id = value
        End Set
    End Property

    Public Property Socio_Id() As Long
        Get
            Return _Socio_Id
        End Get
        Set(value As Long)
            _Socio_Id = value
        End Set
    End Property

    ''' <summary>
    ''' The properties expose Ubicacion_Direccion_Id before Ubicacion_Id, the reverse of the field
    ''' order. Each property still maps to its own field.
    ''' </summary>
    Public Property Ubicacion_Direccion_Id() As Integer
        Get
            Return _Ubicacion_Direccion_Id
        End Get
        Set(value As Integer)
            _Ubicacion_Direccion_Id = value
        End Set
    End Property

    Public Property Ubicacion_Id() As Integer
        Get
            Return _Ubicacion_Id
        End Get
        Set(value As Integer)
            _Ubicacion_Id = value
        End Set
    End Property

    Public Property Ubicacion_Nombre() As String
        Get
            Return _Ubicacion_Nombre
        End Get
        Set(ByVal value As String)
            _Ubicacion_Nombre = value
        End Set
    End Property

    Public Property Nivel1_Id() As Integer
        Get
            Return _Nivel1_Id
        End Get
        Set(value As Integer)
            _Nivel1_Id = value
        End Set
    End Property

    Public Property Nivel2_Id() As Integer
        Get
            Return _Nivel2_Id
        End Get
        Set(value As Integer)
            _Nivel2_Id = value
        End Set
    End Property

    Public Property Nivel3_Id() As Integer
        Get
            Return _Nivel3_Id
        End Get
        Set(value As Integer)
            _Nivel3_Id = value
        End Set
    End Property

    Public Property Nivel4_Id() As Integer
        Get
            Return _Nivel4_Id
        End Get
        Set(value As Integer)
            _Nivel4_Id = value
        End Set
    End Property

    Public Property Ubicacion_Localidad() As String
        Get
            Return _Ubicacion_Localidad
        End Get
        Set(value As String)
            _Ubicacion_Localidad = value
        End Set
    End Property

    Public Property Ubicacion_Num_Localidad() As String
        Get
            Return _Ubicacion_Num_Localidad
        End Get
        Set(value As String)
            _Ubicacion_Num_Localidad = value
        End Set
    End Property

    Public Property Ubicacion_Barrio() As String
        Get
            Return _Ubicacion_Barrio
        End Get
        Set(value As String)
            _Ubicacion_Barrio = value
        End Set
    End Property

    Public Property Ubicacion_Lado() As String
        Get
            Return _Ubicacion_Lado
        End Get
        Set(value As String)
            _Ubicacion_Lado = value
        End Set
    End Property

    Public Property Ubicacion_Senas() As String
        Get
            Return _Ubicacion_Senas
        End Get
        Set(value As String)
            _Ubicacion_Senas = value
        End Set
    End Property

    Public Property Ubicacion_Observaciones() As String
        Get
            Return _Ubicacion_Observaciones
        End Get
        Set(value As String)
            _Ubicacion_Observaciones = value
        End Set
    End Property

    Public Property Ubicacion_Compania() As String
        Get
            Return _Ubicacion_Compania
        End Get
        Set(value As String)
            _Ubicacion_Compania = value
        End Set
    End Property


    Public Property Ubicacion_Codigo_Postal() As String
        Get
            Return _Ubicacion_Codigo_Postal
        End Get
        Set(value As String)
            _Ubicacion_Codigo_Postal = value
        End Set
    End Property

    Public Property Gasto_Id() As Integer
        Get
            Return _Gasto_Id
        End Get

        Set(ByVal Value As Integer)
            _Gasto_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter takes any Double, including negative values, NaN and infinities. Nothing here
    ''' rounds to cents, so 12.345 is stored as given.
    ''' </summary>
    Public Property Gasto_Monto() As Double
        Get
            Return _Gasto_Monto
        End Get
        Set(ByVal value As Double)
            _Gasto_Monto = value
        End Set
    End Property

    Public Property CallCenter() As Integer
        Get
            Return _CallCenter
        End Get
        Set(ByVal Value As Integer)
            _CallCenter = Value
        End Set
    End Property

    ''' <summary>
    ''' Property is named Orden but reads and writes _Orden_Id.
    ''' </summary>
    Public Property Orden() As Integer
        Get
            Return _Orden_Id
        End Get
        Set(ByVal Value As Integer)
            _Orden_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' Orden_Tipo_Entrega keeps the field's full name, while the id property beside it is just
    ''' Orden.
    ''' </summary>
    Public Property Orden_Tipo_Entrega() As String
        Get
            Return _Orden_Tipo_Entrega
        End Get
        Set(ByVal Value As String)
            _Orden_Tipo_Entrega = Value
        End Set
    End Property

    Public Property Suc_Id_PUP() As Integer
        Get
            Return _Suc_Id_PUP
        End Get
        Set(ByVal Value As Integer)
            _Suc_Id_PUP = Value
        End Set
    End Property

    Public Property Venta_Tarjeta_Valida() As Boolean
        Get
            Return _Venta_Tarjeta_Valida
        End Get
        Set(ByVal value As Boolean)
            _Venta_Tarjeta_Valida = value
        End Set
    End Property

    Public Property Identificacion_Id() As String
        Get
            Return _Identificacion_Id
        End Get
        Set(ByVal value As String)
            _Identificacion_Id = value
        End Set
    End Property

    Public Property Factura_Formato_Extranjero() As Boolean
        Get
            Return _Factura_Formato_Extranjero
        End Get
        Set(ByVal value As Boolean)
            _Factura_Formato_Extranjero = value
        End Set
    End Property

    Public Property Factura_Nombre() As String
        Get
            Return _Factura_Nombre
        End Get
        Set(ByVal value As String)
            _Factura_Nombre = value
        End Set
    End Property

    Public Property Factura_Correo_Electronico() As String
        Get
            Return _Factura_Correo_Electronico
        End Get
        Set(ByVal value As String)
            _Factura_Correo_Electronico = value
        End Set
    End Property

    ''' <summary>
    ''' Resets the ids and Gasto_Monto to 0, the address, delivery type and invoice strings to empty, and
    ''' Factura_Formato_Extranjero and Venta_Tarjeta_Valida to False.
    ''' </summary>
    Public Sub Initialize()
        ' Initialize rewrites every field in declaration order. Numbers return to 0, matching a
        ' new instance, so a zero Id after Initialize looks the same as a header that was never
        ' given one.
        _Emp_id = 0
        _Suc_id = 0
        _Id = 0
        _Socio_Id = 0
        _Ubicacion_Id = 0
        _Ubicacion_Direccion_Id = 0
        ' Address strings become "", while on a new instance they are Nothing. Code that tests
        ' with Is Nothing sees a difference depending on whether Initialize has run.
        _Ubicacion_Nombre = ""
        _Nivel1_Id = 0
        _Nivel2_Id = 0
        _Nivel3_Id = 0
        _Nivel4_Id = 0
        _Ubicacion_Localidad = ""
        _Ubicacion_Num_Localidad = ""
        _Ubicacion_Barrio = ""
        _Ubicacion_Lado = ""
        _Ubicacion_Senas = ""
        _Ubicacion_Observaciones = ""
        _Ubicacion_Compania = ""
        _Ubicacion_Codigo_Postal = ""
        _Gasto_Id = 0
        ' Assigning the Integer literal 0 to a Double widens it exactly to 0.0, so a comparison
        ' with 0 after Initialize is True.
        _Gasto_Monto = 0
        _CallCenter = 0
        _Orden_Id = 0
        _Orden_Tipo_Entrega = ""
        _Suc_Id_PUP = 0
        ' Booleans are reset to False, which is also their default. These resets only have an
        ' effect when an instance is reused after being filled.
        _Venta_Tarjeta_Valida = False
        _Identificacion_Id = ""
        _Factura_Formato_Extranjero = False
        _Factura_Nombre = ""
        _Factura_Correo_Electronico = ""
    End Sub

End Class
End Namespace
