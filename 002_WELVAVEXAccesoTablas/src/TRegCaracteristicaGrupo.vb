' Holds one characteristic-group row: identifier, company, name, image text, display order and
' user. All are pass-through properties. Initialize sets numbers to 0 and text to an empty string
' so the instance can be reused.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCaracteristicaGrupo


    '*************************************************************************************************
    '*** DATOS GENERADOS PARA LA TABLA: GLBC010 ( GRUPO DE LAS CARACTERISTICAS DE LOS ARTICULOS )  ***
    '*************************************************************************************************

    Private _Id As Integer
    ''' <summary>
    ''' Id and Emp_Id are stored independently. Nothing here enforces uniqueness of Id within a
    ''' company.
    ''' </summary>
    Public Property Id() As Integer
        Get
            Return Me._Id
        End Get
        Set(ByVal Value As Integer)
            Me._Id = Value
        End Set
    End Property

    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property

    Private _Nombre As String
    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal Value As String)
            Me._Nombre = Value
        End Set
    End Property

    ''' <summary>
    ''' Imagen holds text, not image bytes. Whatever the string names is resolved elsewhere.
    ''' </summary>
    Private _Imagen As String
    Public Property Imagen() As String
        Get
            Return Me._Imagen
        End Get
        Set(ByVal Value As String)
            Me._Imagen = Value
        End Set
    End Property

    ''' <summary>
    ''' Orden is a plain Integer. Duplicates and negatives are accepted, so ties in ordering are
    ''' left to whoever sorts.
    ''' </summary>
    Private _Orden As Integer
    Public Property Orden() As Integer
        Get
            Return Me._Orden
        End Get
        Set(ByVal Value As Integer)
            Me._Orden = Value
        End Set
    End Property

    Private _Usuario_Id As Integer
    Public Property Usuario_Id() As Integer
        Get
            Return Me._Usuario_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Usuario_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' Before this runs, Nombre and Imagen are Nothing rather than empty strings.
    ''' </summary>
    Public Sub Initialize()
        _Id = 0
        _Emp_Id = 0
        _Nombre = ""
        _Imagen = ""
        _Orden = 0
        _Usuario_Id = 0

    End Sub

End Class
End Namespace
