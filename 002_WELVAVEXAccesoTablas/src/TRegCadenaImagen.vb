' Holds one document-image link row: company, chain and image identifiers, a path and an update
' timestamp. All are exposed as pass-through properties. Initialize clears the numbers and the
' path and stamps the timestamp with the current time, so one instance can be reused per row.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCadenaImagen

    '*************************************************************************************************
    '*** DATOS GENERADOS PARA LA TABLA: GLBE041 ( Cadenas Documentos Imágenes) DMS             ***
    '*************************************************************************************************

    '*************************************************************************************************
    '*** DEFINICION DE ATRIBUTOS                                                                     ***.
    '*************************************************************************************************

    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property

    Private _Cadena_Id As String
    Public Property Cadena_Id() As Integer
        Get
            Return Me._Cadena_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Cadena_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' Imagen_Id is a 64-bit Long, so it accepts values above 2147483647, which the Integer
    ''' identifiers here cannot hold.
    ''' </summary>
    Private _Imagen_Id As Long
    Public Property Imagen_Id() As Long
        Get
            Return Me._Imagen_Id
        End Get
        Set(ByVal Value As Long)
            Me._Imagen_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' The path text is stored as given. Nothing checks that it exists or is well formed.
    ''' </summary>
    Private _Path As String
    Public Property Path() As String
        Get
            Return Me._Path
        End Get
        Set(ByVal Value As String)
            Me._Path = Value
        End Set
    End Property

    Private _Fec_Actualizacion As Date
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
        _Cadena_Id = 0
        _Imagen_Id = 0
        _Path = ""
        ' Now reads the local clock when Initialize runs. Two resets moments apart give different
        ' timestamps, unlike records here that reset dates to a fixed 1900 value.
        _Fec_Actualizacion = Now

    End Sub

End Class
End Namespace
