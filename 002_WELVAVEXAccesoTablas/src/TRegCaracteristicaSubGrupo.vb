' Holds one characteristic-subgroup row. It has its own Id, a CaracterGrupo_Id, name and
' description text, a multiple-choice flag, image text, display order and user. The properties
' only store values. Initialize resets numbers to 0, text to an empty string and the flag to False
' so one instance can be refilled.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCaracteristicaSubGrupo


    '*************************************************************************************************
    '*** DATOS GENERADOS PARA LA TABLA: GLBC020 ( SUBGRUPO DE LAS CARACTERISTICAS DE LOS ARTICULOS )  ***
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
    ''' CaracterGrupo_Id is a plain integer. Nothing here checks it against any
    ''' TRegCaracteristicaGrupo.Id, so a dangling value is stored without complaint.
    ''' </summary>
    Private _CaracterGrupo_Id As Integer
    Public Property CaracterGrupo_Id() As Integer
        Get
            Return Me._CaracterGrupo_Id
        End Get
        Set(ByVal Value As Integer)
            Me._CaracterGrupo_Id = Value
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
    ''' ElegirMultiple reads False both on a new instance and after Initialize. It becomes True only
    ''' when a caller sets it.
    ''' </summary>
    Private _ElegirMultiple As Boolean
    Public Property ElegirMultiple() As Boolean
        Get
            Return Me._ElegirMultiple
        End Get
        Set(ByVal Value As Boolean)
            Me._ElegirMultiple = Value
        End Set
    End Property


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
    ''' Orden accepts any Integer, including duplicates, so equal values leave ordering to whoever
    ''' sorts.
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
    ''' Text fields become empty strings here. On an instance never passed through Initialize they
    ''' are Nothing.
    ''' </summary>
    Public Sub Initialize()
        _Id = 0
        _CaracterGrupo_Id = 0
        _Nombre = ""
        _Descripcion = ""
        _ElegirMultiple = False
        _Imagen = ""
        _Orden = 0
        _Usuario_Id = 0

    End Sub

End Class
End Namespace
