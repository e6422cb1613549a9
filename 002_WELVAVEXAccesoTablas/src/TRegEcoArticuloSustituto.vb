' Models a substitute entry for an article within a company: its own integer key, a name, a
' status, the article with its name and price, the category with its name, and a user id. Each
' property reads or writes one private field, with no validation. The category id is stored as
' text but exposed as Integer, so it is converted on every access. Call Initialize after New so
' the text fields hold empty strings rather than Nothing.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoArticuloSustituto

    Private _Emp_Id As Integer
    Private _Sustituto_Id As Integer
    Private _Articulo_Id As String
    Private _Articulo_Nombre As String
    ''' <summary>
    ''' The article price is a Double, so values like 19.99 are held as the nearest binary
    ''' approximation.
    ''' </summary>
    Private _Articulo_Precio As Double
    ''' <summary>
    ''' The backing field is a String, while the Categoria_Id property is Integer. Writing 5 stores
    ''' the text "5", and reading "5" returns the Integer 5.
    ''' </summary>
    Private _Categoria_Id As String
    Private _Categoria_Nombre As String
    Private _Nombre As String
    ''' <summary>
    ''' Estado is free text, and nothing restricts it to a set of codes. It is an empty string after
    ''' Initialize.
    ''' </summary>
    Private _Estado As String
    Private _Usuario_Id As Integer
    Private _Fec_Actualizacion As Date
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property

    Public Property Sustituto_Id() As Integer
        Get
            Return Me._Sustituto_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Sustituto_Id = Value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal Value As String)
            Me._Nombre = Value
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

    Public Property Articulo_Precio() As Double
        Get
            Return Me._Articulo_Precio
        End Get
        Set(ByVal Value As Double)
            Me._Articulo_Precio = Value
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
    Public Property Articulo_Nombre() As String
        Get
            Return Me._Articulo_Nombre
        End Get
        Set(ByVal Value As String)
            Me._Articulo_Nombre = Value
        End Set
    End Property
    Public Property Estado() As String
        Get
            Return Me._Estado
        End Get
        Set(ByVal Value As String)
            Me._Estado = Value
        End Set
    End Property
    Public Property Usuario_Id() As Integer
        Get
            Return Me._Usuario_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Usuario_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets the keys, price and user to zero and the text to empty. Assigning 0 to _Categoria_Id
    ''' stores the text "0", which reads back through the property as 0.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Sustituto_Id = 0
        Me._Articulo_Id = ""
        Me._Articulo_Nombre = ""
        Me._Articulo_Precio = 0.0
        Me._Categoria_Id = 0
        Me._Categoria_Nombre = ""
        Me._Nombre = ""
        Me._Estado = ""
        Me._Usuario_Id = 0
    End Sub
End Class
End Namespace
