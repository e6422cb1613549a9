' Carries one value of an attribute for a specific article-attribute link, as plain get/set pairs
' over private fields. Two integer keys tie the value to other records, and nothing here checks
' that those records exist. String fields stay Nothing until Initialize runs.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoArticuloAtributoDetalle
    Private _Id As Integer
    Private _Atributo_Detalle_Id As Integer
    Private _Articulo_Atributo_Id As Integer
    Private _Valor As String
    Private _Atributo_Nombre As String
    Private _Base As Boolean

    Public Property Id() As Integer
        Get
            Return Me._Id
        End Get
        Set(ByVal Value As Integer)
            Me._Id = Value
        End Set
    End Property
    Public Property Articulo_Atributo_Id() As Integer
        Get
            Return Me._Articulo_Atributo_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Articulo_Atributo_Id = Value
        End Set
    End Property
    Public Property Atributo_Detalle_Id() As Integer
        Get
            Return Me._Atributo_Detalle_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Atributo_Detalle_Id = Value
        End Set
    End Property
    Public Property Valor() As String
        Get
            Return Me._Valor
        End Get
        Set(ByVal Value As String)
            Me._Valor = Value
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

    Public Property Base() As Boolean
        Get
            Return Me._Base
        End Get
        Set(ByVal Value As Boolean)
            Me._Base = Value
        End Set
    End Property
    ''' <summary>
    ''' Sets the ids to zero, the text to empty and Base to False. After this, a reset instance can
    ''' be told apart from a loaded one only by its zero keys.
    ''' </summary>
    Public Sub Initialize()
        Me._Id = 0
        Me._Atributo_Detalle_Id = 0
        Me._Articulo_Atributo_Id = 0
        Me._Valor = ""
        Me._Atributo_Nombre = ""
        Me._Base = False
    End Sub
End Class
End Namespace
