' Stores one named, described feature of an article for a company, with an integer position, as
' plain properties over private fields. No check is applied to what is stored. Callers need
' Initialize to replace Nothing strings with empty ones.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoArticuloCaracteristicas
    Private _Emp_Id As Integer
    Private _Articulo_Id As String
    Private _Caract_Id As Integer
    Private _Nombre As String
    Private _Descripcion As String
    Private _Orden As Integer
    Private _Fec_Actualizacion As Date
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property
    ''' <summary>
    ''' The public name Caracteristica_Id differs from its backing field _Caract_Id, so a text
    ''' search for one name will not find the other.
    ''' </summary>
    Public Property Caracteristica_Id() As Integer
        Get
            Return Me._Caract_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Caract_Id = Value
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
    Public Property Descripcion() As String
        Get
            Return Me._Descripcion
        End Get
        Set(ByVal Value As String)
            Me._Descripcion = Value
        End Set
    End Property

    ''' <summary>
    ''' Orden accepts any integer, including negatives and duplicates. Initialize sets it to 0.
    ''' </summary>
    Public Property Orden() As Integer

        Get
            Return Me._Orden
        End Get
        Set(ByVal Value As Integer)
            Me._Orden = Value
        End Set
    End Property

    ''' <summary>
    ''' Zeroes the company, characteristic id and position, and empties the article key, name and
    ''' description.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Caract_Id = 0
        Me._Articulo_Id = ""
        Me._Nombre = ""
        Me._Descripcion = ""
        Me._Orden = 0
    End Sub
End Class
End Namespace
