' Carries one document record between callers as plain read/write properties, each returning or
' overwriting its private backing field with no validation or derived values. The record groups
' numeric ids, customer, seller and user ids with their display names, two dates plus an update
' stamp, three Double amounts and a DataSet reference in Detalle. Initialize is the only method.
' Calling it before filling the properties gives the fields it touches a known value, including
' the document type, which would otherwise hold its type's default value.
Namespace WELVAVEX.AccesoTablas
Public Class TRegApartado

#Region "Propiedades/Campos"

    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property
    ''' <summary>
    ''' The field is typed as TTipoDoc rather than an integer, so only values of that type can be
    ''' assigned; Initialize sets it to TTipoDoc.Apartado.
    ''' </summary>
    Private _TipoDoc_id As TTipoDoc
    Public Property TipoDoc_id() As TTipoDoc
        Get
            Return _TipoDoc_id
        End Get
        Set(ByVal value As TTipoDoc)
            _TipoDoc_id = value
        End Set
    End Property
    Private _Suc_Id As Integer
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property
    Private _Caja_Id As Integer
    Public Property Caja_Id() As Integer
        Get
            Return _Caja_Id
        End Get
        Set(ByVal value As Integer)
            _Caja_Id = value
        End Set
    End Property
    Private _Cierre_Id As Integer
    Public Property Cierre_Id() As Integer
        Get
            Return _Cierre_Id
        End Get
        Set(ByVal value As Integer)
            _Cierre_Id = value
        End Set
    End Property
    Private _Operacion_Id As Integer
    Public Property Operacion_Id() As Integer
        Get
            Return _Operacion_Id
        End Get
        Set(ByVal value As Integer)
            _Operacion_Id = value
        End Set
    End Property
    ''' <summary>
    ''' Factura_Id and Apdo_Factura_Id are Long while the other ids are Integer, so values above
    ''' Integer.MaxValue (2,147,483,647) fit only in these two.
    ''' </summary>
    Private _Factura_Id As Long
    Public Property Factura_Id() As Long
        Get
            Return _Factura_Id
        End Get
        Set(ByVal value As Long)
            _Factura_Id = value
        End Set
    End Property
    Private _Cliente_Id As Integer
    Public Property Cliente_Id() As Integer
        Get
            Return _Cliente_Id
        End Get
        Set(ByVal value As Integer)
            _Cliente_Id = value
        End Set
    End Property
    Private _Cliente_Nombre As String
    Public Property Cliente_Nombre() As String
        Get
            Return _Cliente_Nombre
        End Get
        Set(ByVal value As String)
            _Cliente_Nombre = value
        End Set
    End Property
    Private _Vendedor_Id As Integer
    Public Property Vendedor_id() As Integer
        Get
            Return _Vendedor_Id
        End Get
        Set(ByVal value As Integer)
            _Vendedor_Id = value
        End Set
    End Property
    Private _Vendedor_Nombre As String
    Public Property Vendedor_Nombre() As String
        Get
            Return _Vendedor_Nombre
        End Get
        Set(ByVal value As String)
            _Vendedor_Nombre = value
        End Set
    End Property
    Private _Usuario_Id As Integer
    Public Property Usuario_id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal value As Integer)
            _Usuario_Id = value
        End Set
    End Property
    Private _Usuario_Nombre As String
    Public Property Usuario_Nombre() As String
        Get
            Return _Usuario_Nombre
        End Get
        Set(ByVal value As String)
            _Usuario_Nombre = value
        End Set
    End Property
    ''' <summary>
    ''' Fecha, Vencimiento and Fecha_Act are value-type Dates, so an unset one cannot be Nothing;
    ''' after Initialize all three hold the same sentinel date, which callers can test for.
    ''' </summary>
    Private _Fecha As Date
    Public Property Fecha() As Date
        Get
            Return _Fecha
        End Get
        Set(ByVal value As Date)
            _Fecha = value
        End Set
    End Property
    Private _Vencimiento As Date
    Public Property Vencimiento() As Date
        Get
            Return _Vencimiento
        End Get
        Set(ByVal value As Date)
            _Vencimiento = value
        End Set
    End Property
    Private _Estado As String
    Public Property Estado() As String
        Get
            Return _Estado
        End Get
        Set(ByVal value As String)
            _Estado = value
        End Set
    End Property
    ''' <summary>
    ''' Total, Saldo and Cancelado are Double, so amounts are binary floating point and a sum such
    ''' as 0.1 + 0.2 may not compare exactly equal to 0.3; the class itself never relates the three
    ''' values to each other.
    ''' </summary>
    Private _Total As Double
    Public Property Total() As Double
        Get
            Return _Total
        End Get
        Set(ByVal value As Double)
            _Total = value
        End Set
    End Property
    Private _Saldo As Double
    Public Property Saldo() As Double
        Get
            Return _Saldo
        End Get
        Set(ByVal value As Double)
            _Saldo = value
        End Set
    End Property
    Private _Cancelado As Double
    Public Property Cancelado() As Double
        Get
            Return _Cancelado
        End Get
        Set(ByVal value As Double)
            _Cancelado = value
        End Set
    End Property
    ''' <summary>
    ''' Detalle stores the DataSet reference as given, and the getter returns that same object, so
    ''' any change a caller makes to its tables is seen by every holder of this record.
    ''' </summary>
    Private _Detalle As DataSet
    Public Property Detalle() As DataSet
        Get
            Return _Detalle
        End Get
        Set(ByVal value As DataSet)
            _Detalle = value
        End Set
    End Property
    Private _Fecha_Act As Date
    Public Property Fecha_Act() As Date
        Get
            Return _Fecha_Act
        End Get
        Set(ByVal value As Date)
            _Fecha_Act = value
        End Set
    End Property
    Private _Apdo_Factura_Id As Long
    Public Property Apdo_Factura_Id() As Long
        Get
            Return _Apdo_Factura_Id
        End Get
        Set(ByVal value As Long)
            _Apdo_Factura_Id = value
        End Set
    End Property

#End Region

#Region "Métodos"

    ''' <summary>
    ''' Resets the record to defaults: Emp_Id, Suc_Id, Caja_Id, Factura_Id, Apdo_Factura_Id and the
    ''' customer, seller and user ids become zero, the amounts become 0.0, names and Estado become
    ''' empty strings, the document type becomes TTipoDoc.Apartado, the three dates take the same
    ''' sentinel parsed by CDate, and Detalle becomes Nothing, so a caller must assign a new DataSet
    ''' before reading Detalle's tables.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _TipoDoc_id = TTipoDoc.Apartado
        _Suc_Id = 0
        _Caja_Id = 0
        _Factura_Id = 0
        _Cliente_Id = 0
        _Vendedor_Id = 0
        _Usuario_Id = 0
        _Cliente_Nombre = ""
        _Vendedor_Nombre = ""
        _Usuario_Nombre = ""
        _Fecha = CDate("1900/01/01")
        _Vencimiento = CDate("1900/01/01")
        _Estado = ""
        _Total = 0.0
        _Saldo = 0.0
        _Cancelado = 0.0
        _Fecha_Act = CDate("1900/01/01")
        _Detalle = Nothing
        _Apdo_Factura_Id = 0
    End Sub

#End Region

End Class
End Namespace
