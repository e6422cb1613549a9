' Represents one named option under an attribute, keyed by its own id and the parent attribute id.
' Call Initialize to replace the Nothing name with an empty string.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoAtributoDetalle
    Private _Id As Integer
    Private _Atributo_Id As Integer
    Private _Nombre As String

    Public Property Id() As Integer
        Get
            Return Me._Id
        End Get
        Set(ByVal Value As Integer)
            Me._Id = Value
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
    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal Value As String)
            Me._Nombre = Value
        End Set
    End Property
    ''' <summary>
    ''' Sets both ids to zero and the name to empty.
    ''' </summary>
    Public Sub Initialize()
        Me._Id = 0
        Me._Atributo_Id = 0
        Me._Nombre = ""
    End Sub
End Class
End Namespace
