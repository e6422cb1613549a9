' Holds one image record for an article as a set of fields, each behind a read/write property that
' stores the value as given with no checks. Initialize resets every field to an empty state. Until
' it is called, the strings are Nothing rather than empty.
Namespace WELVAVEX.AccesoTablas
Public Class TRegArticuloImagen
    Private _Emp_Id As Integer
    Private _Articulo_Id As String
    Private _Imagen_Id As Long
    Private _Path As String
    Private _Principal As Boolean
    Private _Fec_Actualizacion As Date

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

    Public Property Imagen_Id() As Long
        Get
            Return Me._Imagen_Id
        End Get
        Set(ByVal Value As Long)
            Me._Imagen_Id = Value
        End Set
    End Property

    Public Property Path() As String
        Get
            Return Me._Path
        End Get
        Set(ByVal Value As String)
            Me._Path = Value
        End Set
    End Property

    Public Property Principal() As Boolean
        Get
            Return Me._Principal
        End Get
        Set(ByVal Value As Boolean)
            Me._Principal = Value
        End Set
    End Property

    Public Property Fec_Actualizacion() As Date
        Get
            Return Me._Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            Me._Fec_Actualizacion = Value
        End Set
    End Property

    Public Sub Initialize()
        _Emp_Id = 0
        _Articulo_Id = ""
        _Imagen_Id = 0
        _Path = ""
        _Principal = False
        ' Unlike the other record classes, which reset their dates to a fixed 1900 value, this
        ' stamps the current local date and time, so two calls give different values.
        _Fec_Actualizacion = Now
    End Sub

End Class
End Namespace
