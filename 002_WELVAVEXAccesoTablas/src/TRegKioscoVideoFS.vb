' Carries one Kiosco video entry: a Consecutivo, the kiosk id and name, the video as a byte array,
' its name and a duration. The properties only read and write fields. Initialize clears them all.
Namespace WELVAVEX.AccesoTablas
Public Class TRegKioscoVideoFS

    Private _Consecutivo As Integer     ''int
    Private _Kiosco_Id As Integer     ''int
    ''' <summary>
    ''' The property returns and keeps the same array reference, so writing into an array obtained
    ''' from Video changes the bytes this record holds.
    ''' </summary>
    Private _Video As Byte()     '' Bytes Encriptado
    Private _Nombre As String     ''varchar(150)
    Private _Nombre_Kiosco As String     ''varchar(150)
    Private _Video_Duracion As Integer  ''int
    Public Property Consecutivo() As Integer
        Get
            Consecutivo = _Consecutivo
        End Get
        Set(ByVal value As Integer)
            _Consecutivo = value
        End Set
    End Property
    Public Property Kiosco_Id() As Integer
        Get
            Kiosco_Id = _Kiosco_Id
        End Get
        Set(ByVal value As Integer)
            _Kiosco_Id = value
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
    Public Property Nombre_kiosco() As String
        Get
            Nombre_kiosco = _Nombre_Kiosco
        End Get
        Set(ByVal value As String)
            _Nombre_Kiosco = value
        End Set
    End Property

    Public Property Video_Duracion() As Integer
        Get
            Return _Video_Duracion
        End Get
        Set(ByVal value As Integer)
            _Video_Duracion = value
        End Set
    End Property

    ''' <summary>
    ''' Video starts as Nothing, so reading Video.Length fails until bytes are assigned. The names
    ''' start as String.Empty and the numbers at 0.
    ''' </summary>
    Public Sub Initialize()
        _Consecutivo = 0
        _Kiosco_Id = 0
        _Video = Nothing
        _Nombre = String.Empty
        _Nombre_Kiosco = String.Empty
        _Video_Duracion = 0
    End Sub

End Class
End Namespace
