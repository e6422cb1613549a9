' Holds one characteristic-detail row. It has its own Id, a CaracterSubGrupo_Id, name and
' description text, image text, display order and user. All are simple properties over private
' fields. Initialize resets numbers to 0 and text to an empty string for reuse.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCaracteristicaSubGrupoDetalle


    '*************************************************************************************************
    '*** DATOS GENERADOS PARA LA TABLA: GLBC030 ( DETALLE DE LAS CARACTERISTICAS DE LOS ARTICULOS )  ***
    '*************************************************************************************************

    Private _Id As Integer
    Public Property Id() As Integer
        Get
            Return Me._Id
        End Get
        Set(ByVal Value As Integer)
            Me._Id = Value
        End Set
    End Property

    ''' <summary>
    ''' CaracterSubGrupo_Id is stored as a plain integer. Nothing here verifies it against any
    ''' TRegCaracteristicaSubGrupo.Id.
    ''' </summary>
    Private _CaracterSubGrupo_Id As Integer
    Public Property CaracterSubGrupo_Id() As Integer
        Get
            Return Me._CaracterSubGrupo_Id
        End Get
        Set(ByVal Value As Integer)
            Me._CaracterSubGrupo_Id = Value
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

    Private _Descripcion As String
    Public Property Descripcion() As String
        Get
            Return Me._Descripcion
        End Get
        Set(ByVal Value As String)
            Me._Descripcion = Value
        End Set
    End Property

    ''' <summary>
    ''' Imagen is a text value only. It holds no image data and is not checked.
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
    ''' Orden accepts any Integer. Duplicate or negative values are stored as given.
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
    ''' Before this runs, Nombre, Descripcion and Imagen are Nothing rather than empty. Callers that
    ''' read text fields should reset first or handle Nothing.
    ''' </summary>
    Public Sub Initialize()
        _Id = 0
        _CaracterSubGrupo_Id = 0
        _Nombre = ""
        _Descripcion = ""
        _Imagen = ""
        _Orden = 0
        _Usuario_Id = 0

    End Sub

End Class
End Namespace
