' Holds one Kiosco image entry with a Long Imagen_Id, a Kiosco_Id, a Path string, an Activa flag,
' an Imagen_Uso text and an update time, each behind a pass-through property. Initialize resets it
' to an inactive entry with empty texts.
Namespace WELVAVEX.AccesoTablas
Public Class TRegKioscoImagen

    Private _Imagen_Id As Long
    Public Property Imagen_Id As Long
        Get
            Return _Imagen_Id
        End Get
        Set(value As Long)
            _Imagen_Id = value
        End Set
    End Property

    Private _Kiosco_Id As Integer
    Public Property Kiosco_Id As Integer
        Get
            Return _Kiosco_Id
        End Get
        Set(value As Integer)
            _Kiosco_Id = value
        End Set
    End Property

    Private _Path As String
    Public Property Path As String
        Get
            Return _Path
        End Get
        Set(value As String)
            _Path = value
        End Set
    End Property

    Private _Activa As Boolean
    Public Property Activa As Boolean
        Get
            Return _Activa
        End Get
        Set(value As Boolean)
            _Activa = value
        End Set
    End Property

    Private _Imagen_Uso As String
    Public Property Imagen_Uso As String
        Get
            Return _Imagen_Uso
        End Get
        Set(value As String)
            _Imagen_Uso = value
        End Set
    End Property

    Private _Fec_Actualizacion As Date
    Public Property Fec_Actualizacion As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property

    Sub Initialize()

        _Imagen_Id = 0
        _Kiosco_Id = 0
        _Path = ""
        _Activa = False
        _Imagen_Uso = ""
        ' Unlike the fixed 1900 date used by other records here, Fec_Actualizacion is set to the
        ' current local time at the moment Initialize runs.
        _Fec_Actualizacion = Now

    End Sub

End Class
End Namespace
