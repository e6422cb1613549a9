' Holds one kinship record with an id, a name, a titular flag and an update date behind
' pass-through properties. New resets nothing, so until Initialize runs the name is Nothing and
' the date is Date.MinValue. Callers that want the empty defaults must call Initialize after New.
Namespace WELVAVEX.AccesoTablas
Public Class TRegAfiliadoParentesco
    Private _Id As Integer
    Private _Nombre As String
    Private _Titular As Boolean
    Private _Fec_Actualizacion As Date

    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(value As Integer)
            _Id = value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            _Nombre = value
        End Set
    End Property

    Public Property Titular() As Boolean
        Get
            Return _Titular
        End Get
        Set(value As Boolean)
            _Titular = value
        End Set
    End Property

    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property

    Public Sub Initialize()
        _Id = 0
        _Nombre = ""
        _Titular = False
        ' The string literal becomes a Date through VB's implicit conversion at run time.
        _Fec_Actualizacion = "1900/01/01"

    End Sub

End Class
End Namespace
