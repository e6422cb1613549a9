' Holds one video record, made up of company and video keys, a name, a file string and the Activo
' and Mute flags, each stored through a plain property.
Namespace WELVAVEX.AccesoTablas
Public Class TRegVideo
    Private _Emp_Id As Integer
    Private _Video_Id As Integer
    Private _Nombre As String
    ''' <summary>
    ''' _Archivo is only stored, and nothing here checks that it names an existing file.
    ''' </summary>
    Private _Archivo As String
    Private _Activo As Boolean
    Private _Mute As Boolean

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property

    Public Property Video_Id As Integer
        Get
            Return _Video_Id
        End Get
        Set(ByVal Value As Integer)
            _Video_Id = Value
        End Set
    End Property

    Public Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property

    Public Property Archivo As String
        Get
            Return _Archivo
        End Get
        Set(ByVal Value As String)
            _Archivo = Value
        End Set
    End Property

    Public Property Activo As Boolean
        Get
            Return _Activo
        End Get
        Set(ByVal Value As Boolean)
            _Activo = Value
        End Set
    End Property

    Public Property Mute As Boolean
        Get
            Return _Mute
        End Get
        Set(ByVal Value As Boolean)
            _Mute = Value
        End Set
    End Property

    Public Sub Initialize()
        _Emp_Id = 0
        _Video_Id = 0
        _Nombre = ""
        _Archivo = ""
        ' Initialize sets both flags to True, so a reset video is active and muted until a caller
        ' changes them.
        _Activo = True
        _Mute = True
    End Sub

End Class
End Namespace
