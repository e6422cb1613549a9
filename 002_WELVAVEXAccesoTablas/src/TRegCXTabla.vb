' Holds the description of one table as an in-memory record. It stores ids, names, a sheet name, a
' load flag, a set number and key and title strings, plus lists of TRegCXTablaColumna and
' TRegCXTablaDependencia records. Every property is a direct get/set over a private field, with no
' validation or conversion. Initialize resets the scalar fields to zero, empty or False. The two
' lists are assigned only through their properties, so building a complete record takes Initialize
' plus separate assignments of Columnas and Dependencias.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCXTabla


    ''' <summary>
    ''' BD_Id is the only scalar field that Initialize does not reset, so it keeps its value across
    ''' a reset.
    ''' </summary>
    Private _BD_Id As Integer

    Private _Tabla_Id As Integer
    Private _Orden As Integer
    Private _Nombre As String
    Private _Descripcion As String
    Private _Nombre_Hoja_XLS As String
    Private _Cargar As Boolean
    Private _Conjunto As Integer
    Private _Inactiva_Identity As Boolean
    Private _Tabla_Llave As String
    Private _Tabla_Titulo As String

    ''' <summary>
    ''' On a new instance this list and _Dependencias are Nothing until a caller assigns them, so
    ''' adding to Columnas before that throws a NullReferenceException.
    ''' </summary>
    Private _Columnas As List(Of TRegCXTablaColumna)
    Private _Dependencias As List(Of TRegCXTablaDependencia)
    Public Property BD_Id As Integer
        Get
            Return _BD_Id
        End Get
        Set(value As Integer)
            _BD_Id = value
        End Set
    End Property

    Public Property Tabla_Id As Integer
        Get
            Return _Tabla_Id
        End Get
        Set(value As Integer)
            _Tabla_Id = value
        End Set
    End Property


    Public Property Orden As Integer
        Get
            Return _Orden
        End Get
        Set(value As Integer)
            _Orden = value
        End Set
    End Property

    Public Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            _Nombre = value
        End Set
    End Property

    Public Property Descripcion As String
        Get
            Return _Descripcion
        End Get
        Set(value As String)
            _Descripcion = value
        End Set
    End Property

    Public Property Nombre_Hoja_XLS As String
        Get
            Return _Nombre_Hoja_XLS
        End Get
        Set(value As String)
            _Nombre_Hoja_XLS = value
        End Set
    End Property
    Public Property Cargar() As Boolean
        Get
            Return _Cargar
        End Get
        Set(ByVal value As Boolean)
            _Cargar = value
        End Set
    End Property
    Public Property Conjunto() As Integer
        Get
            Return _Conjunto
        End Get
        Set(ByVal value As Integer)
            _Conjunto = value
        End Set
    End Property

    Public Property Inactiva_Identity() As Boolean
        Get
            Return _Inactiva_Identity
        End Get
        Set(ByVal value As Boolean)
            _Inactiva_Identity = value
        End Set
    End Property

    Public Property Tabla_Llave As String
        Get
            Return _Tabla_Llave
        End Get
        Set(value As String)
            _Tabla_Llave = value
        End Set
    End Property

    Public Property Tabla_Titulo As String
        Get
            Return _Tabla_Titulo
        End Get
        Set(value As String)
            _Tabla_Titulo = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored list object itself, so items a caller adds or removes through this
    ''' property change this record's columns directly.
    ''' </summary>
    Public Property Columnas As List(Of TRegCXTablaColumna)
        Get
            Return _Columnas
        End Get
        Set(value As List(Of TRegCXTablaColumna))
            _Columnas = value
        End Set
    End Property

    ''' <summary>
    ''' Same sharing as Columnas: the getter hands out the stored list, and the setter replaces it
    ''' without copying.
    ''' </summary>
    Public Property Dependencias As List(Of TRegCXTablaDependencia)
        Get
            Return _Dependencias
        End Get
        Set(value As List(Of TRegCXTablaDependencia))
            _Dependencias = value
        End Set
    End Property

    ''' <summary>
    ''' Resets the scalar fields apart from BD_Id. BD_Id, Columnas and Dependencias keep whatever
    ''' they held, so a record's lists survive a call to Initialize.
    ''' </summary>
    Public Sub Initialize()

        _Tabla_Id = 0
        _Orden = 0
        _Nombre = String.Empty
        _Descripcion = String.Empty
        _Nombre_Hoja_XLS = String.Empty
        _Cargar = False
        _Conjunto = 0
        _Inactiva_Identity = False
        _Tabla_Llave = ""
        _Tabla_Titulo = ""
    End Sub

    ''' <summary>
    ''' Nested enum, referenced from outside as TRegCXTabla.ETablas, with a single member whose
    ''' value is 1.
    ''' </summary>
    Public Enum ETablas
        Precio_Futuro_Det = 1
    End Enum

End Class
End Namespace
