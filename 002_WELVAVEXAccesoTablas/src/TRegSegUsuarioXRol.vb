' Holds one Rol_Id–Usuario_Id link with its update date. Initialize blanks it to zeros and 1 Jan
' 1900.
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
Public Class TRegSegUsuarioXRol
    Private _Rol_Id As Integer
    Private _Usuario_Id As Integer
    Private _Fec_Actualizacion As Date

    Public Property Rol_Id() As Integer
        Get
            Return _Rol_Id
        End Get
        Set(ByVal value As Integer)
            _Rol_Id = value
        End Set
    End Property
    Public Property Usuario_Id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal value As Integer)
            _Usuario_Id = value
        End Set
    End Property
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property

    ''' <summary>
    ''' Call this to get the 1900 blank date. A new instance otherwise holds Date.MinValue, which
    ''' code testing for 1900 would not recognise as blank.
    ''' </summary>
    Public Sub Initialize()
        _Rol_Id = 0
        _Usuario_Id = 0
        _Fec_Actualizacion = CDate("1900/01/01")
    End Sub

End Class
End Namespace
