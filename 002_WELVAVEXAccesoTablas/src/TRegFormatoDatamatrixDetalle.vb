' Describes one element of a format. It holds an identifier, content text, a character count, an
' order, flags for left zero padding and for an exact character count, a following identifier, and
' the format's name. Emp_Id and Id_Formato match the fields of the same names on
' TRegFormatoDataMatrix. The class only stores these settings and does not pad, trim or order
' Contenido itself. Initialize resets every field.
Namespace WELVAVEX.AccesoTablas
Public Class TRegFormatoDatamatrixDetalle
    Private _Emp_Id As Integer
    Private _Id_Formato As Integer
    Private _Identificador As String
    Private _Contenido As String
    ''' <summary>
    ''' A plain count. Zero after Initialize, and nothing here compares it with the length of
    ''' Contenido.
    ''' </summary>
    Private _Cantidad_Caracteres As Integer
    Private _Orden As Integer
    ''' <summary>
    ''' Both flags are plain Booleans, and this class does not apply them to Contenido.
    ''' </summary>
    Private _Rellenar_Ceros_Izquierda As Boolean
    Private _Cantidad_Caracteres_Exacta As Boolean
    ''' <summary>
    ''' Stored as free text. Nothing here checks that it names an existing row.
    ''' </summary>
    Private _Identificador_Siguiente As String
    Private _Nombre_Formato As String

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Id_Formato As Integer
        Get
            Return _Id_Formato
        End Get
        Set(value As Integer)
            _Id_Formato = value
        End Set
    End Property

    Public Property Identificador As String
        Get
            Return _Identificador
        End Get
        Set(value As String)
            _Identificador = value
        End Set
    End Property

    Public Property Contenido As String
        Get
            Return _Contenido
        End Get
        Set(value As String)
            _Contenido = value
        End Set
    End Property

    Public Property Cantidad_Caracteres As Integer
        Get
            Return _Cantidad_Caracteres
        End Get
        Set(value As Integer)
            _Cantidad_Caracteres = value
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

    Public Property Rellenar_Ceros_Izquierda As Boolean
        Get
            Return _Rellenar_Ceros_Izquierda
        End Get
        Set(value As Boolean)
            _Rellenar_Ceros_Izquierda = value
        End Set
    End Property

    Public Property Cantidad_Caracteres_Exacta As Boolean
        Get
            Return _Cantidad_Caracteres_Exacta
        End Get
        Set(value As Boolean)
            _Cantidad_Caracteres_Exacta = value
        End Set
    End Property

    Public Property Identificador_Siguiente As String
        Get
            Return _Identificador_Siguiente
        End Get
        Set(value As String)
            _Identificador_Siguiente = value
        End Set
    End Property

    Public Property Nombre_Formato As String
        Get
            Return _Nombre_Formato
        End Get
        Set(value As String)
            _Nombre_Formato = value
        End Set
    End Property

    Public Sub Initialize()
        _Emp_Id = 0
        _Id_Formato = 0
        _Identificador = ""
        _Contenido = ""
        _Cantidad_Caracteres = 0
        _Orden = 0
        _Rellenar_Ceros_Izquierda = False
        _Cantidad_Caracteres_Exacta = False
        _Identificador_Siguiente = ""
        ' Unlike the other text fields, this resets to the literal "INDEFINIDO", so a reset row
        ' shows that name instead of an empty string.
        _Nombre_Formato = "INDEFINIDO"
    End Sub
End Class
End Namespace
