' Holds one row that links an article to an attribute within a company, as a mutable record whose
' properties each read and write one private field with no validation. Since there is no
' constructor, the String fields start as Nothing. Callers should call Initialize after New (or
' before reusing an instance) when they need empty strings and zeros instead of Nothing.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoArticuloAtributo
    Private _Id As Integer
    Private _Emp_Id As Integer
    ''' <summary>
    ''' The article key is text, while the record's own Id and the attribute key are integers, so
    ''' lookups by article compare strings, not numbers.
    ''' </summary>
    Private _Articulo_Id As String
    Private _Tipo_Atributo As String
    Private _Atributo_Nombre As String
    Private _Atributo_Id As Integer
    Private _Variacion As Boolean
    Private _Representa_Imagen As Boolean

    Public Property Id() As Integer
        Get
            Return Me._Id
        End Get
        Set(ByVal Value As Integer)
            Me._Id = Value
        End Set
    End Property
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
    Public Property Atributo_Nombre() As String
        Get
            Return Me._Atributo_Nombre
        End Get
        Set(ByVal Value As String)
            Me._Atributo_Nombre = Value
        End Set
    End Property
    Public Property Tipo_Atributo() As String
        Get
            Return Me._Tipo_Atributo
        End Get
        Set(ByVal Value As String)
            Me._Tipo_Atributo = Value
        End Set
    End Property
    Public Property Atributo_Id() As Integer
        Get
            Return Me._Atributo_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Atributo_Id = Value
        End Set
    End Property
    Public Property Variacion() As Boolean
        Get
            Return Me._Variacion
        End Get
        Set(ByVal Value As Boolean)
            Me._Variacion = Value
        End Set
    End Property
    Public Property Representa_Imagen() As Boolean
        Get
            Return Me._Representa_Imagen
        End Get
        Set(ByVal Value As Boolean)
            Me._Representa_Imagen = Value
        End Set
    End Property


    ''' <summary>
    ''' Resets every field to a neutral value: zero for the integer keys, empty string for the text
    ''' fields and False for both flags. On a reused instance, this wipes all data left from the
    ''' previous row.
    ''' </summary>
    Public Sub Initialize()

        Me._Id = 0
        Me._Emp_Id = 0
        Me._Articulo_Id = ""
        Me._Tipo_Atributo = ""
        Me._Atributo_Nombre = ""
        Me._Atributo_Id = 0
        Me._Variacion = False
        Me._Representa_Imagen = False
    End Sub
End Class
End Namespace
