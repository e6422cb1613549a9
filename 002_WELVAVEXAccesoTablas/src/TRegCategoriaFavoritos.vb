' Holds one favourite-category row: company, category number, name, display order, update
' timestamp, user number and image text. All are plain properties over private fields. Initialize
' resets the numeric fields to 0, the image text to empty and the timestamp to the current time,
' so an instance can be reused between rows.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCategoriaFavoritos

    '****************************************************************************************************
    '*** DATOS GENERADOS PARA LA TABLA: VNTAC042 ( CATEGORIAS DE PRODUCTOS FAVORITOS ***
    '****************************************************************************************************

    '****************************************************************************************************
    '*** DEFINICION DE ATRIBUTOS                                                                      ***
    '****************************************************************************************************

    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property

    Private _Categoria_Id As Integer
    Public Property Categoria_Id() As Integer
        Get
            Return Me._Categoria_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Categoria_Id = Value
        End Set
    End Property

    Private _Categoria_Nombre As String
    Public Property Categoria_Nombre() As String
        Get
            Return Me._Categoria_Nombre
        End Get
        Set(ByVal Value As String)
            Me._Categoria_Nombre = Value
        End Set
    End Property

    ''' <summary>
    ''' Categoria_Orden accepts any Integer, including duplicates, so ties in ordering are left to
    ''' whoever sorts.
    ''' </summary>
    Private _Categoria_Orden As Integer
    Public Property Categoria_Orden() As Integer
        Get
            Return Me._Categoria_Orden
        End Get
        Set(ByVal Value As Integer)
            Me._Categoria_Orden = Value
        End Set
    End Property

    Private _Categoria_Fec_Actualizacion As Date
    Public Property Categoria_Fec_Actualizacion() As Date
        Get
            Return Me._Categoria_Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            Me._Categoria_Fec_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Usuario is a plain integer, not a user object. Nothing here resolves it to a name.
    ''' </summary>
    Private _Usuario As Integer
    Public Property Usuario() As Integer
        Get
            Return Me._Usuario
        End Get
        Set(ByVal Value As Integer)
            Me._Usuario = Value
        End Set
    End Property

    ''' <summary>
    ''' Imagen holds text only. Nothing checks what it refers to.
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

    Public Sub Initialize()
        _Emp_Id = 0
        _Categoria_Id = 0
        _Categoria_Orden = 0
        ' Now takes the local clock at the moment Initialize runs, so each reset gives a different
        ' timestamp instead of a fixed blank date.
        _Categoria_Fec_Actualizacion = Now
        _Usuario = 0
        _Imagen = ""

    End Sub

End Class
End Namespace
