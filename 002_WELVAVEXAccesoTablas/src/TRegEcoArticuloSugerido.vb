' Represents an article offered as a suggestion, carrying its display name, image, category, a
' price and an upper price, as plain properties over private fields. Values are stored exactly as
' given, with no range or consistency checks. For example, nothing stops Precio from exceeding
' PrecioMaximo. Initialize must be called to turn Nothing strings into empty ones and to clear
' every field, including those set by previous use.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoArticuloSugerido

    Private _Emp_Id As Integer
    Private _Articulo_Id As String
    Private _Articulo_Nombre As String
    ''' <summary>
    ''' The substitute key is a String here, while the substitute records elsewhere in this
    ''' namespace use an Integer key, so matching the two needs a conversion.
    ''' </summary>
    Private _Sustituto_Id As String
    Private _Imagen As String
    Private _Categoria_Id As Integer
    Private _Categoria_Nombre As String
    ''' <summary>
    ''' Both prices are Double, which is binary floating point. Amounts such as 0.1 are not stored
    ''' exactly, so equality tests on prices can fail by tiny margins.
    ''' </summary>
    Private _Precio As Double
    Private _Precio_Maximo As Double
    Private _Fec_Actualizacion As Date
    Private _EsPadre As Integer
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property

    Public Property Articulo_Id() As String
        Get
            Return Me._Articulo_Id
        End Get
        Set(ByVal Value As String)
            Me._Articulo_Id = Value
        End Set
    End Property

    Public Property Articulo_Nombre() As String
        Get
            Return Me._Articulo_Nombre
        End Get
        Set(ByVal Value As String)
            Me._Articulo_Nombre = Value
        End Set
    End Property

    Public Property Sustituto_Id() As String
        Get
            Return Me._Sustituto_Id
        End Get
        Set(ByVal Value As String)
            Me._Sustituto_Id = Value
        End Set
    End Property

    Public Property Imagen() As String
        Get
            Return Me._Imagen
        End Get
        Set(ByVal Value As String)
            Me._Imagen = Value
        End Set
    End Property

    Public Property Categoria_Id() As Integer
        Get
            Return Me._Categoria_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Categoria_Id = Value
        End Set
    End Property

    Public Property Categoria_Nombre() As String
        Get
            Return Me._Categoria_Nombre
        End Get
        Set(ByVal Value As String)
            Me._Categoria_Nombre = Value
        End Set
    End Property

    Public Property Precio() As Double
        Get
            Return Me._Precio
        End Get
        Set(ByVal Value As Double)
            Me._Precio = Value
        End Set
    End Property

    ''' <summary>
    ''' The public name PrecioMaximo drops the underscore used in its field _Precio_Maximo.
    ''' </summary>
    Public Property PrecioMaximo() As Double
        Get
            Return Me._Precio_Maximo
        End Get
        Set(ByVal Value As Double)
            Me._Precio_Maximo = Value
        End Set
    End Property
    ''' <summary>
    ''' Stored as Integer rather than Boolean. Initialize sets it to 0, and nothing here limits it
    ''' to 0 or 1.
    ''' </summary>
    Public Property EsPadre() As Integer
        Get
            Return Me._EsPadre
        End Get
        Set(ByVal Value As Integer)
            Me._EsPadre = Value
        End Set
    End Property

    ''' <summary>
    ''' Clears all exposed fields to zero or empty string, and resets the date field as well.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Articulo_Id = ""
        Me._Sustituto_Id = ""
        Me._Articulo_Nombre = ""
        Me._Imagen = ""
        Me._Categoria_Id = 0
        Me._Categoria_Nombre = ""
        Me._Precio = 0.0
        Me._Precio_Maximo = 0.0
        Me._EsPadre = 0
        ' The string literal is converted implicitly to the Date 1 January 1900.
        Me._Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
