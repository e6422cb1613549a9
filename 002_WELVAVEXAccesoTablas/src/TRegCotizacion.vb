' Holds one header record made of four integer ids (Emp_Id, CC_Id, Cotizacion_Id, Suc_Id), a
' Double total, six text fields and an entry Date. Every property is a direct read or write of its
' backing field, with no validation or derived values, so whatever a caller assigns is returned
' unchanged. Emp_Id, CC_Id and Cotizacion_Id also appear with the same names and types on
' TRegCotizacionDetalle, which lets a detail line carry the same three values as its header.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCotizacion
    ''' <summary>
    ''' Until Initialize is called, the backing fields hold the .NET defaults: 0 for numbers,
    ''' Nothing for strings and 1 January 0001 for the date. On a fresh instance, the text
    ''' properties therefore return Nothing rather than an empty string.
    ''' </summary>
    Private _Emp_Id As Integer
    Private _CC_Id As Integer
    Private _Cotizacion_Id As Integer
    Private _Suc_Id As Integer
    ''' <summary>
    ''' Double is binary floating point, so a total built as 0.1 + 0.2 is held as
    ''' 0.30000000000000004 rather than exactly 0.3. Round before comparing or displaying it.
    ''' </summary>
    Private _Cotizacion_Precio_total As Double
    Private _Cotizacion_Usuario As String
    Private _Cotizacion_Cliente As String
    Private _Cotizacion_Contacto As String
    Private _Cotizacion_Direccion As String
    Private _Cotizacion_Email As String
    Private _Cotizacion_Telefono As String
    ''' <summary>
    ''' Kept as a Date with no time-zone information; the setter stores whatever Kind the caller's
    ''' value carries.
    ''' </summary>
    Private _Cotizacion_Fec_ingreso As Date

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property

    Public Property CC_Id() As Integer
        Get
            Return Me._CC_Id
        End Get
        Set(ByVal Value As Integer)
            Me._CC_Id = Value
        End Set
    End Property

    Public Property Cotizacion_Id() As Integer
        Get
            Return Me._Cotizacion_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Cotizacion_Id = Value
        End Set
    End Property

    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Suc_Id = Value
        End Set
    End Property

    Public Property Cotizacion_Precio_total() As Double
        Get
            Return Me._Cotizacion_Precio_total
        End Get
        Set(ByVal Value As Double)
            Me._Cotizacion_Precio_total = Value
        End Set
    End Property

    Public Property Cotizacion_Usuario() As String
        Get
            Return Me._Cotizacion_Usuario
        End Get
        Set(ByVal Value As String)
            Me._Cotizacion_Usuario = Value
        End Set
    End Property

    Public Property Cotizacion_Cliente() As String
        Get
            Return Me._Cotizacion_Cliente
        End Get
        Set(ByVal Value As String)
            Me._Cotizacion_Cliente = Value
        End Set
    End Property

    Public Property Cotizacion_Contacto() As String
        Get
            Return Me._Cotizacion_Contacto
        End Get
        Set(ByVal Value As String)
            Me._Cotizacion_Contacto = Value
        End Set
    End Property

    Public Property Cotizacion_Direccion() As String
        Get
            Return Me._Cotizacion_Direccion
        End Get
        Set(ByVal Value As String)
            Me._Cotizacion_Direccion = Value
        End Set
    End Property


    Public Property Cotizacion_Email() As String
        Get
            Return Me._Cotizacion_Email
        End Get
        Set(ByVal Value As String)
            Me._Cotizacion_Email = Value
        End Set
    End Property

    Public Property Cotizacion_Telefono() As String
        Get
            Return Me._Cotizacion_Telefono
        End Get
        Set(ByVal Value As String)
            Me._Cotizacion_Telefono = Value
        End Set
    End Property

    Public Property Cotizacion_Fec_ingreso() As Date
        Get
            Return Me._Cotizacion_Fec_ingreso
        End Get
        Set(ByVal Value As Date)
            Me._Cotizacion_Fec_ingreso = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets every id and the total to 0, every text field to an empty string and the entry date
    ''' to 1 January 1900. The date is parsed from text by CDate each time this runs.
    ''' </summary>
    Sub Initialize()
        Me._Emp_Id = 0
        Me._CC_Id = 0
        Me._Cotizacion_Id = 0
        Me._Suc_Id = 0
        Me._Cotizacion_Precio_total = 0
        Me._Cotizacion_Usuario = ""
        Me._Cotizacion_Cliente = ""
        Me._Cotizacion_Contacto = ""
        Me._Cotizacion_Direccion = ""
        Me._Cotizacion_Email = ""
        Me._Cotizacion_Telefono = ""
        Me._Cotizacion_Fec_ingreso = CDate("1900-01-01")
    End Sub
End Class
End Namespace
