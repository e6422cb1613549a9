' Holds one alert record in private fields, each exposed through a plain read/write property that
' stores and returns the value without checking it. Initialize puts every named field back to a
' fixed default: zero ids, empty strings, False flags, "AMARILLO" for the color and 1 January 1900
' for the three dates. Callers are expected to call Initialize and then fill the properties. The
' auto property Tipo_Alerta_Id at the end is not part of that reset.
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas

Public Class TRegPVAlerta
    '-------------------------------------------- VARIABLES PRIVADAS
    Private _Emp_Id As Integer
    Private _Alerta_Id As Integer
    Private _Nombre As String
    Private _Descripcion As String
    ''' <summary>
    ''' Fecha_Inicio and Fecha_Final are independent fields, and neither setter checks that the
    ''' final date falls on or after the start date, so any range check has to happen in the caller.
    ''' </summary>
    Private _Fecha_Inicio As DateTime
    Private _Fecha_Final As DateTime
    Private _Fecha_Actualizacion As DateTime
    Private _Activa As Boolean
    ''' <summary>
    ''' Color is free text; the class supplies only "AMARILLO" from Initialize, and no setter limits
    ''' it to a list of values.
    ''' </summary>
    Private _Color As String
    ''' <summary>
    ''' Busqueda_Articulo and Escaneo_Articulo are separate flags and are both False after
    ''' Initialize.
    ''' </summary>
    Private _Busqueda_Articulo As Boolean
    Private _Escaneo_Articulo As Boolean
    Private _Mensaje As String
    Private _Incluir_Bitacora_Venta As Boolean
    '-------------------------------------------- PROPIEDADES PUBLICAS
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Public Property Alerta_Id() As Integer
        Get
            Return _Alerta_Id
        End Get
        Set(ByVal value As Integer)
            _Alerta_Id = value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
        End Set
    End Property
    Public Property Descripcion() As String
        Get
            Return _Descripcion
        End Get
        Set(ByVal value As String)
            _Descripcion = value
        End Set
    End Property
    Public Property Fecha_Inicio() As DateTime
        Get
            Return _Fecha_Inicio
        End Get
        Set(ByVal value As DateTime)
            _Fecha_Inicio = value
        End Set
    End Property
    Public Property Fecha_Final() As DateTime
        Get
            Return _Fecha_Final
        End Get
        Set(ByVal value As DateTime)
            _Fecha_Final = value
        End Set
    End Property
    Public Property Activa() As Boolean
        Get
            Return _Activa
        End Get
        Set(ByVal value As Boolean)
            _Activa = value
        End Set
    End Property
    Public Property Color() As String
        Get
            Return _Color
        End Get
        Set(ByVal value As String)
            _Color = value
        End Set
    End Property
    Public Property Busqueda_Articulo() As Boolean
        Get
            Return _Busqueda_Articulo
        End Get
        Set(ByVal value As Boolean)
            _Busqueda_Articulo = value
        End Set
    End Property
    Public Property Escaneo_Articulo() As Boolean
        Get
            Return _Escaneo_Articulo
        End Get
        Set(ByVal value As Boolean)
            _Escaneo_Articulo = value
        End Set
    End Property
    Public Property Mensaje() As String
        Get
            Return _Mensaje
        End Get
        Set(value As String)
            _Mensaje = value
        End Set
    End Property
    ''' <summary>
    ''' The property is declared As Date while its field is DateTime; in VB these name the same
    ''' type, so nothing is converted.
    ''' </summary>
    Public Property Fecha_Actualizacion() As Date
        Get
            Return _Fecha_Actualizacion
        End Get
        Set(value As Date)
            _Fecha_Actualizacion = value
        End Set
    End Property
    Public Property Incluir_Bitacora_Venta() As Boolean
        Get
            Return _Incluir_Bitacora_Venta
        End Get
        Set(value As Boolean)
            _Incluir_Bitacora_Venta = value
        End Set
    End Property
    '-------------------------------------------- METODOS PUBLICOS
    Public Sub Initialize()
        ' Initialize resets every private field but not Tipo_Alerta_Id, which has no named field
        ' here; a new instance starts that property at 0, while a reused one keeps its previous
        ' value.
        _Emp_Id = 0
        _Alerta_Id = 0
        _Nombre = ""
        _Descripcion = ""
        ' CType from a string runs VB's string-to-date conversion at run time; the year-first text
        ' "1900/01/01" gives midnight on 1 January 1900. That default differs from Date.MinValue,
        ' which these fields hold until Initialize is called.
        _Fecha_Inicio = CType("1900/01/01", DateTime)
        _Fecha_Final = CType("1900/01/01", DateTime)
        _Fecha_Actualizacion = CType("1900/01/01", DateTime)
        _Activa = False
        _Color = "AMARILLO"
        _Busqueda_Articulo = False
        _Escaneo_Articulo = False
        _Mensaje = ""
        _Incluir_Bitacora_Venta = False
    End Sub
    ' Members part 011 (TPVAlerta) reads and writes.
    Public Property Tipo_Alerta_Id As Integer
End Class


End Namespace
