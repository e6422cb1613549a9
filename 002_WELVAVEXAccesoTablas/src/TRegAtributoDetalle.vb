' Pairs an Id and an Atributo_Id with a Nombre through pass-through properties. Initialize zeroes
' both numbers and sets Nombre to an empty string, which a fresh instance would otherwise leave as
' Nothing.
Namespace WELVAVEX.AccesoTablas
Public Class TRegAtributoDetalle
    Private _Id As Integer
    Public Property Id As Integer
        Set(ByVal Value As Integer)
            _Id = Value
        End Set
        Get
            Return _Id
        End Get
    End Property
    Private _Atributo_Id As Integer
    Public Property Atributo_Id As Integer
        Set(ByVal Value As Integer)
            _Atributo_Id = Value
        End Set
        Get
            Return _Atributo_Id
        End Get
    End Property
    Private _Nombre As String
    Public Property Nombre As String
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
        Get
            Return _Nombre
        End Get
    End Property
    Sub Initialize()
        _Id = 0
        _Atributo_Id = 0
        _Nombre = ""
    End Sub
End Class
End Namespace
