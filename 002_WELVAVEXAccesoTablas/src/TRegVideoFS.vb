' Carries one video record: a Consecutivo, company and video ids, the video as a byte array, and
' its name. The properties only read and write fields. Initialize clears them all.
Namespace WELVAVEX.AccesoTablas
Public Class TRegVideoFS

    Private _Consecutivo As Integer     ''int
    Private _Emp_Id As Integer     ''int
    Private _Video_Id As Integer     ''int
    ''' <summary>
    ''' The Video property hands out and keeps the same array reference, so writes into the returned
    ''' array change this record's bytes.
    ''' </summary>
    Private _Video As Byte()     '' Bytes Encriptado
    Private _Nombre As String     ''varchar(150)
    Public Property Consecutivo() As Integer
        Get
            Consecutivo = _Consecutivo
        End Get
        Set(ByVal value As Integer)
            _Consecutivo = value
        End Set
    End Property
    Public Property Emp_Id() As Integer
        Get
            Emp_Id = _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Public Property Video_Id() As Integer
        Get
            Video_Id = _Video_Id
        End Get
        Set(ByVal value As Integer)
            _Video_Id = value
        End Set
    End Property
    Public Property Video() As Byte()
        Get
            Video = _Video
        End Get
        Set(ByVal value() As Byte)
            _Video = value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Nombre = _Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
        End Set
    End Property

    ''' <summary>
    ''' Video starts as Nothing, so its length cannot be read until bytes are assigned. Nombre
    ''' starts as String.Empty.
    ''' </summary>
    Public Sub Initialize()
        _Consecutivo = 0
        _Emp_Id = 0
        _Video_Id = 0
        _Video = Nothing
        _Nombre = String.Empty
    End Sub

End Class
End Namespace
