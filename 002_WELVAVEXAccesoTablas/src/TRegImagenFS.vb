' Holds three Int32 values, a byte array and a name; the properties give direct access, and
' Initialize clears them.
Namespace WELVAVEX.AccesoTablas
Public Class TRegImagenFS
    Private _Consecutivo As Int32
    Private _Emp_Id As Int32
    Private _Usuario_Id As Int32
    Private _Imagen As Byte()
    Private _Nombre As String

    Public Property Consecutivo() As Int32
        Get
            Return _Consecutivo
        End Get
        Set(value As Int32)
            _Consecutivo = value
        End Set
    End Property

    Public Property Emp_Id As Int32
        Get
            Return _Emp_Id
        End Get
        Set(value As Int32)
            _Emp_Id = value
        End Set
    End Property

    Public Property Usuario_Id As Int32
        Get
            Return _Usuario_Id
        End Get
        Set(value As Int32)
            _Usuario_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Get returns the stored array itself and Set keeps the caller's array, so changing its bytes
    ''' later also changes this record.
    ''' </summary>
    Public Property Imagen() As Byte()
        Get
            Return _Imagen
        End Get
        Set(value As Byte())
            _Imagen = value
        End Set
    End Property

    Public Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            _Nombre = value
        End Set
    End Property

    Sub Initialize()
        _Consecutivo = 0
        _Emp_Id = 0
        _Usuario_Id = 0
        ' The image is cleared to Nothing, not to an empty array, so code that reads Imagen must
        ' check for Nothing before using its Length.
        _Imagen = Nothing
        _Nombre = String.Empty
    End Sub
End Class
End Namespace
