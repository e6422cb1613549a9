' Holds one location detail row for a company. It carries the location and detail ids, a name,
' four level ids, several address texts, color and zone ids, notes, the last order date with two
' last-used identifiers, an e-commerce flag and a latitude/longitude pair. Properties read and
' write their fields with no validation, so empty, zero or negative values pass through.
' Initialize is the one method with logic and resets the fields so an instance can hold another
' row.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Delivery location detail with four level ids, address texts, the last order date and a position.
''' </summary>
Public Class TRegUbicacion_Detalle
    ''' <summary>
    ''' Spelled Emp_id with a lower-case d, unlike the Emp_Id of the other records. VB itself
    ''' ignores the difference in case.
    ''' </summary>
    Private _Emp_id As Integer
    ''' <summary>
    ''' Stored as a String while the other ids are Integer.
    ''' </summary>
    Private _Ubicacion_Id As String
    ''' <summary>
    ''' Detail number within the location. It is Integer while Ubicacion_Id is text.
    ''' </summary>
    Private _Detalle_Id As Integer
    Private _Ubicacion_Nombre As String
    ''' <summary>
    ''' First of four level ids. Each is a plain Integer, and no link between levels is enforced, so
    ''' Nivel2_Id can be set while Nivel1_Id stays 0.
    ''' </summary>
    Private _Nivel1_Id As Integer
    Private _Nivel2_Id As Integer
    Private _Nivel3_Id As Integer
    Private _Nivel4_Id As Integer
    Private _Ubicacion_Localidad As String
    ''' <summary>
    ''' Kept as text, so a number with letters or dashes such as "12-B" fits.
    ''' </summary>
    Private _Ubicacion_Num_Localidad As String
    Private _Ubicacion_Barrio As String
    ''' <summary>
    ''' Integer id, 0 after Initialize, with no check against any list of colors.
    ''' </summary>
    Private _Color_Id As Integer
    Private _Ubicacion_Lado As String
    Private _Ubicacion_Senas As String
    Private _CC_Id As Integer
    Private _Zona_Id As Integer
    Private _Ubicacion_Observaciones As String
    ''' <summary>
    ''' Declared as Date, the VB alias of the DateTime used in the other records, so the same values
    ''' fit. It is 0001-01-01 on a new instance and 1900-01-01 after Initialize.
    ''' </summary>
    Private _Ubicacion_Ultima_Orden As Date
    ''' <summary>
    ''' Text, so the identifier keeps any letters, dashes or leading zeros exactly as given.
    ''' </summary>
    Private _Ubicacion_Ultimo_CI As String
    ''' <summary>
    ''' Stored alongside Ubicacion_Ultimo_CI; neither is checked against the other.
    ''' </summary>
    Private _Ubicacion_Ultimo_RFC As String
    ''' <summary>
    ''' False both on a new instance and after Initialize.
    ''' </summary>
    Private _Ubicacion_Ecommerce As Boolean
    ''' <summary>
    ''' 0.0 for both Latitud and Longitud is also a valid coordinate, so these values alone cannot
    ''' mark a location without a position.
    ''' </summary>
    Private _Latitud As Double
    ''' <summary>
    ''' Paired with Latitud. Both are Doubles with no range check, so values outside -90..90 or
    ''' -180..180 are stored as given.
    ''' </summary>
    Private _Longitud As Double

    Public Property Emp_id() As Integer
        Get
            Return Me._Emp_id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_id = value
        End Set
    End Property

    Public Property Detalle_Id() As Integer
        Get
            Return Me._Detalle_Id
        End Get
        Set(ByVal value As Integer)
            Me._Detalle_Id = value
        End Set
    End Property

    Public Property Ubicacion_Id() As String
        Get
            Return Me._Ubicacion_Id
        End Get
        Set(ByVal value As String)
            Me._Ubicacion_Id = value
        End Set
    End Property

    Public Property Ubicacion_Nombre() As String
        Get
            Return Me._Ubicacion_Nombre
        End Get
        Set(ByVal value As String)
            Me._Ubicacion_Nombre = value
        End Set
    End Property

    Public Property Nivel1_Id() As Integer
        Get
            Return Me._Nivel1_Id
        End Get
        Set(ByVal value As Integer)
            Me._Nivel1_Id = value
        End Set
    End Property

    Public Property Nivel2_Id() As Integer
        Get
            Return Me._Nivel2_Id
        End Get
        Set(ByVal value As Integer)
            Me._Nivel2_Id = value
        End Set
    End Property

    Public Property Nivel3_Id() As Integer
        Get
            Return Me._Nivel3_Id
        End Get
        Set(ByVal value As Integer)
            Me._Nivel3_Id = value
        End Set
    End Property

    Public Property Nivel4_Id() As Integer
        Get
            Return Me._Nivel4_Id
        End Get
        Set(ByVal value As Integer)
            Me._Nivel4_Id = value
        End Set
    End Property

    Public Property Ubicacion_Localidad() As String
        Get
            Return Me._Ubicacion_Localidad
        End Get
        Set(ByVal value As String)
            Me._Ubicacion_Localidad = value
        End Set
    End Property

    Public Property Ubicacion_Num_Localidad() As String
        Get
            Return Me._Ubicacion_Num_Localidad
        End Get
        Set(ByVal value As String)
            Me._Ubicacion_Num_Localidad = value
        End Set
    End Property

    Public Property Ubicacion_Barrio() As String
        Get
            Return Me._Ubicacion_Barrio
        End Get
        Set(ByVal value As String)
            Me._Ubicacion_Barrio = value
        End Set
    End Property

    Public Property Color_Id() As Integer
        Get
            Return Me._Color_Id
        End Get
        Set(ByVal value As Integer)
            Me._Color_Id = value
        End Set
    End Property

    Public Property Ubicacion_Lado() As String
        Get
            Return Me._Ubicacion_Lado
        End Get
        Set(ByVal value As String)
            Me._Ubicacion_Lado = value
        End Set
    End Property

    Public Property Ubicacion_Senas() As String
        Get
            Return Me._Ubicacion_Senas
        End Get
        Set(ByVal value As String)
            Me._Ubicacion_Senas = value
        End Set
    End Property

    Public Property CC_Id() As Integer
        Get
            Return Me._CC_Id
        End Get
        Set(ByVal value As Integer)
            Me._CC_Id = value
        End Set
    End Property

    Public Property Zona_Id() As Integer
        Get
            Return Me._Zona_Id
        End Get
        Set(ByVal value As Integer)
            Me._Zona_Id = value
        End Set
    End Property

    Public Property Ubicacion_Observaciones() As String
        Get
            Return Me._Ubicacion_Observaciones
        End Get
        Set(ByVal value As String)
            Me._Ubicacion_Observaciones = value
        End Set
    End Property

    Public Property Ubicacion_Ultima_Orden() As Date
        Get
            Return Me._Ubicacion_Ultima_Orden
        End Get
        Set(ByVal value As Date)
            Me._Ubicacion_Ultima_Orden = value
        End Set
    End Property

    Public Property Ubicacion_Ultimo_CI() As String
        Get
            Return Me._Ubicacion_Ultimo_CI
        End Get
        Set(ByVal value As String)
            Me._Ubicacion_Ultimo_CI = value
        End Set
    End Property

    Public Property Ubicacion_Ultimo_RFC() As String
        Get
            Return Me._Ubicacion_Ultimo_RFC
        End Get
        Set(ByVal value As String)
            Me._Ubicacion_Ultimo_RFC = value
        End Set
    End Property

    Public Property Ubicacion_Ecommerce() As Boolean
        Get
            Return Me._Ubicacion_Ecommerce
        End Get
        Set(ByVal value As Boolean)
            Me._Ubicacion_Ecommerce = value
        End Set
    End Property

    Public Property Latitud() As Double
        Get
            Return Me._Latitud
        End Get
        Set(ByVal value As Double)
            Me._Latitud = value
        End Set
    End Property

    Public Property Longitud() As Double
        Get
            Return Me._Longitud
        End Get
        Set(ByVal value As Double)
            Me._Longitud = value
        End Set
    End Property

    ''' <summary>
    ''' Call before reuse; every field listed here goes back to its default.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_id = 0
        ' Ubicacion_Id is a String, so assigning 0 stores the text "0", not an empty string.
        Me._Ubicacion_Id = 0
        Me._Detalle_Id = 0
        ' Name and address texts become empty, not Nothing, so string methods can be called on
        ' them after a reset.
        Me._Ubicacion_Nombre = ""
        ' The four level ids all reset to 0 together.
        Me._Nivel1_Id = 0
        Me._Nivel2_Id = 0
        Me._Nivel3_Id = 0
        Me._Nivel4_Id = 0
        Me._Ubicacion_Localidad = ""
        Me._Ubicacion_Num_Localidad = ""
        Me._Ubicacion_Barrio = ""
        Me._Color_Id = 0
        Me._Ubicacion_Lado = ""
        Me._Ubicacion_Senas = ""
        Me._CC_Id = 0
        Me._Zona_Id = 0
        Me._Ubicacion_Observaciones = ""
        ' The string is converted to a Date at run time; dashes here and slashes in the other
        ' records give the same 1900-01-01.
        Me._Ubicacion_Ultima_Orden = "1900-01-01"
        ' The two last-used identifiers become empty alongside the reset order date.
        Me._Ubicacion_Ultimo_CI = ""
        Me._Ubicacion_Ultimo_RFC = ""
        ' After this line and the two below, a reset record reads as not e-commerce and positioned
        ' at 0.0, 0.0.
        Me._Ubicacion_Ecommerce = False
        Me._Latitud = 0.0
        Me._Longitud = 0.0
    End Sub
End Class
End Namespace
