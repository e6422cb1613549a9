' Describes one column of a table record as data. It holds the database and table ids, table and
' sheet names, a description, an order, a load flag, two type strings, a length, default and
' validation text, and a key flag. TRegCXTabla keeps a list of these in Columnas. Nothing here
' points back to that parent except the BD_Id and Tabla_Id values a caller copies in. All
' properties are unchecked get/set wrappers, and Initialize returns every field to zero, an empty
' string or False.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCXTablaColumna
    ''' <summary>
    ''' TRegCXTabla has fields with the same names, but nothing here checks that they agree with the
    ''' parent record that lists this column.
    ''' </summary>
    Private _BD_Id As Integer
    Private _Tabla_Id As Integer
    Private _Nombre_Tabla As String
    Private _Nombre_XLS As String
    Private _Descripcion As String
    Private _Orden As Integer
    Private _Cargar As Boolean
    ''' <summary>
    ''' The type is held as free text, so this class cannot tell whether Largo, ValorPorDefecto or
    ''' ValidarContenido make sense for it.
    ''' </summary>
    Private _Tipo_Dato As String
    Private _Tipo_Usuario As String
    ''' <summary>
    ''' Largo is stored exactly as given, including zero or a negative value. Zero is what
    ''' Initialize leaves.
    ''' </summary>
    Private _Largo As Integer
    ''' <summary>
    ''' Held as text whatever Tipo_Dato says. This class neither converts the value to the column
    ''' type nor checks it.
    ''' </summary>
    Private _ValorPorDefecto As String
    Private _ValidarContenido As String
    Private _Llave As Boolean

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

    Public Property Nombre_Tabla As String
        Get
            Return _Nombre_Tabla
        End Get
        Set(value As String)
            _Nombre_Tabla = value
        End Set
    End Property

    Public Property Nombre_XLS As String
        Get
            Return _Nombre_XLS
        End Get
        Set(value As String)
            _Nombre_XLS = value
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

    Public Property Orden As Integer
        Get
            Return _Orden
        End Get
        Set(value As Integer)
            _Orden = value
        End Set
    End Property

    Public Property Cargar As Boolean
        Get
            Return _Cargar
        End Get
        Set(value As Boolean)
            _Cargar = value
        End Set
    End Property

    Public Property Tipo_Dato As String
        Get
            Return _Tipo_Dato
        End Get
        Set(value As String)
            _Tipo_Dato = value
        End Set
    End Property

    Public Property Tipo_Usuario As String
        Get
            Return _Tipo_Usuario
        End Get
        Set(value As String)
            _Tipo_Usuario = value
        End Set
    End Property

    Public Property Largo As Integer
        Get
            Return _Largo
        End Get
        Set(value As Integer)
            _Largo = value
        End Set
    End Property

    Public Property ValorPorDefecto As String
        Get
            Return _ValorPorDefecto
        End Get
        Set(value As String)
            _ValorPorDefecto = value
        End Set
    End Property

    Public Property ValidarContenido As String
        Get
            Return _ValidarContenido
        End Get
        Set(value As String)
            _ValidarContenido = value
        End Set
    End Property

    Public Property Llave As Boolean
        Get
            Return _Llave
        End Get
        Set(value As Boolean)
            _Llave = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike TRegCXTabla.Initialize, this also resets BD_Id. After the call, none of the thirteen
    ''' fields keeps an earlier value.
    ''' </summary>
    Public Sub Initialize()
        _BD_Id = 0
        _Tabla_Id = 0
        _Nombre_Tabla = String.Empty
        _Nombre_XLS = String.Empty
        _Descripcion = String.Empty
        _Orden = 0
        _Cargar = False
        _Tipo_Dato = String.Empty
        _Tipo_Usuario = String.Empty
        _Largo = 0
        _ValorPorDefecto = String.Empty
        _ValidarContenido = String.Empty
        _Llave = False
    End Sub

End Class
End Namespace
