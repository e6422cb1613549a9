' Holds one location record as a plain mutable object. It carries a text location id and name,
' four numbered level ids, locality, neighbourhood and side text, a colour id, call-center and
' zone ids, observations, the last-order date, and the last CI and RFC strings. It also stores
' latitude, longitude and an Integer telephone. Every field is exposed through a read/write
' property that stores and returns the value unchanged, and Initialize resets all twenty-two
' fields for reuse.
Imports System
Imports System.Data.SqlClient

Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas

Public Class TRegUbicacion

#Region " Atributos "

    Private _Emp_id As Integer
    ''' <summary>
    ''' A String, so ids with letters or leading zeros are kept exactly. For example, "007" stays
    ''' "007" instead of becoming 7.
    ''' </summary>
    Private _Ubicacion_Id As String
    Private _Ubicacion_Nombre As String
    ''' <summary>
    ''' Four separate level ids with no link enforced between them; each is set and read
    ''' independently and is 0 after Initialize.
    ''' </summary>
    Private _Nivel1_Id As Integer
    Private _Nivel2_Id As Integer
    Private _Nivel3_Id As Integer
    Private _Nivel4_Id As Integer
    Private _Ubicacion_Localidad As String
    ''' <summary>
    ''' Kept as String even though it is named a number, so any formatting supplied by the caller is
    ''' preserved.
    ''' </summary>
    Private _Ubicacion_Num_Localidad As String
    Private _Ubicacion_Barrio As String
    Private _Color_Id As Integer
    Private _Ubicacion_Lado As String
    Private _Ubicacion_Senas As String
    Private _CC_Id As Integer
    Private _Zona_Id As Integer
    Private _Ubicacion_Observaciones As String
    ''' <summary>
    ''' Set to 1900-01-01 by Initialize; a record that skips Initialize reads 1 January 0001.
    ''' </summary>
    Private _Ubicacion_Ultima_Orden As Date
    ''' <summary>
    ''' Both last-document fields are plain text with no format check. Whatever is assigned,
    ''' including Nothing, is returned as is.
    ''' </summary>
    Private _Ubicacion_Ultimo_CI As String
    Private _Ubicacion_Ultimo_RFC As String
    ''' <summary>
    ''' Latitude and longitude are Double, giving about 15 to 17 significant digits. Decimal input
    ''' is stored as the nearest binary value, so 19.1 may not round-trip exactly when printed with
    ''' full precision.
    ''' </summary>
    Private _Latitud As Double
    Private _Longitud As Double
    ''' <summary>
    ''' Integer holds at most 2,147,483,647, so a phone number with ten or more digits above that
    ''' value cannot be assigned, and leading zeros are not preserved.
    ''' </summary>
    Private _Ubicacion_Telefono As Integer

#End Region

#Region " Propiedades "

    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(ByVal valor As Integer)
            _Emp_id = valor
        End Set
    End Property
    Public Property Ubicacion_Id() As String
        Get
            Return _Ubicacion_Id
        End Get
        Set(ByVal valor As String)
            _Ubicacion_Id = valor
        End Set
    End Property
    Public Property Ubicacion_Nombre() As String
        Get
            Return _Ubicacion_Nombre
        End Get
        Set(ByVal valor As String)
            _Ubicacion_Nombre = valor
        End Set
    End Property
    Public Property Nivel1_Id() As Integer
        Get
            Return _Nivel1_Id
        End Get
        Set(ByVal valor As Integer)
            _Nivel1_Id = valor
        End Set
    End Property
    Public Property Nivel2_Id() As Integer
        Get
            Return _Nivel2_Id
        End Get
        Set(ByVal valor As Integer)
            _Nivel2_Id = valor
        End Set
    End Property
    Public Property Nivel3_Id() As Integer
        Get
            Return _Nivel3_Id
        End Get
        Set(ByVal valor As Integer)
            _Nivel3_Id = valor
        End Set
    End Property
    Public Property Nivel4_Id() As Integer
        Get
            Return _Nivel4_Id
        End Get
        Set(ByVal valor As Integer)
            _Nivel4_Id = valor
        End Set
    End Property
    Public Property Ubicacion_Localidad() As String
        Get
            Return _Ubicacion_Localidad
        End Get
        Set(ByVal valor As String)
            _Ubicacion_Localidad = valor
        End Set
    End Property
    Public Property Ubicacion_Num_Localidad() As String
        Get
            Return _Ubicacion_Num_Localidad
        End Get
        Set(ByVal valor As String)
            _Ubicacion_Num_Localidad = valor
        End Set
    End Property
    Public Property Ubicacion_Barrio() As String
        Get
            Return _Ubicacion_Barrio
        End Get
        Set(ByVal valor As String)
            _Ubicacion_Barrio = valor
        End Set
    End Property
    ''' <summary>
    ''' Declared without the empty parentheses used above; in Visual Basic both forms declare the
    ''' same parameterless property.
    ''' </summary>
    Public Property Color_Id As Integer
        Get
            Return _Color_Id
        End Get
        Set(ByVal valor As Integer)
            _Color_Id = valor
        End Set
    End Property
    Public Property Ubicacion_Lado As String
        Get
            Return _Ubicacion_Lado
        End Get
        Set(ByVal valor As String)
            _Ubicacion_Lado = valor
        End Set
    End Property
    Public Property Ubicacion_Senas As String
        Get
            Return _Ubicacion_Senas
        End Get
        Set(ByVal valor As String)
            _Ubicacion_Senas = valor
        End Set
    End Property

    Public Property CC_Id As Integer
        Get
            Return _CC_Id
        End Get
        Set(ByVal valor As Integer)
            _CC_Id = valor
        End Set
    End Property
    Public Property Zona_Id As Integer
        Get
            Return _Zona_Id
        End Get
        Set(ByVal valor As Integer)
            _Zona_Id = valor
        End Set
    End Property
    Public Property Ubicacion_Observaciones As String
        Get
            Return _Ubicacion_Observaciones
        End Get
        Set(ByVal valor As String)
            _Ubicacion_Observaciones = valor
        End Set
    End Property
    Public Property Ubicacion_Ultima_Orden As Date
        Get
            Return _Ubicacion_Ultima_Orden
        End Get
        Set(ByVal valor As Date)
            _Ubicacion_Ultima_Orden = valor
        End Set
    End Property
    Public Property Ubicacion_Ultimo_CI As String
        Get
            Return _Ubicacion_Ultimo_CI
        End Get
        Set(ByVal valor As String)
            _Ubicacion_Ultimo_CI = valor
        End Set
    End Property
    Public Property Ubicacion_Ultimo_RFC As String
        Get
            Return _Ubicacion_Ultimo_RFC
        End Get
        Set(ByVal valor As String)
            _Ubicacion_Ultimo_RFC = valor
        End Set
    End Property


    Public Property Latitud As Double
        Get
            Return _Latitud
        End Get
        Set(ByVal valor As Double)
            _Latitud = valor
        End Set
    End Property
    Public Property Longitud As Double
        Get
            Return _Longitud
        End Get
        Set(ByVal valor As Double)
            _Longitud = valor
        End Set
    End Property
    ''' <summary>
    ''' Pass-through of the Integer telephone field; assigning a String here relies on implicit
    ''' conversion and fails at run time if the text is not a number within Integer range.
    ''' </summary>
    Public Property Ubicacion_Telefono As Integer
        Get
            Return _Ubicacion_Telefono
        End Get
        Set(ByVal valor As Integer)
            _Ubicacion_Telefono = valor
        End Set
    End Property

#End Region

#Region " Funciones Publicas "

    ''' <summary>
    ''' Resets all twenty-two fields: text to empty strings, ids, coordinates and telephone to 0,
    ''' and the last-order date to 1900-01-01.
    ''' </summary>
    Public Sub Initialize()

        _Emp_id = 0
        _Ubicacion_Id = ""
        _Ubicacion_Nombre = ""
        _Nivel1_Id = 0
        _Nivel2_Id = 0
        _Nivel3_Id = 0
        _Nivel4_Id = 0
        _Ubicacion_Localidad = ""
        _Ubicacion_Num_Localidad = ""
        _Ubicacion_Barrio = ""
        _Color_Id = 0
        _Ubicacion_Lado = ""
        _Ubicacion_Senas = ""
        _CC_Id = 0
        _Zona_Id = 0
        _Ubicacion_Observaciones = ""
        ' The dash-separated literal is converted to Date at run time, giving 1900-01-01 00:00:00
        ' as the reset value for the last-order date.
        _Ubicacion_Ultima_Orden = "1900-01-01"
        _Ubicacion_Ultimo_CI = ""
        _Ubicacion_Ultimo_RFC = ""
        ' A reset location sits at coordinates (0, 0), the same value an uninitialised Double
        ' would hold.
        _Latitud = 0
        _Longitud = 0
        _Ubicacion_Telefono = 0

    End Sub

#End Region

End Class

End Namespace
