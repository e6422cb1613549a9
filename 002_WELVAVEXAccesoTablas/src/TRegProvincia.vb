' Holds an IdProvincia integer together with its Descripcion and update time.
Namespace WELVAVEX.AccesoTablas
Public Class TRegProvincia
    Private _IdProvincia As Integer
    Public Property IdProvincia() As Integer
        Get
            Return _IdProvincia
        End Get
        Set(ByVal value As Integer)
            _IdProvincia = value
        End Set
    End Property

    Private _Descripcion As String
    Public Property Descripcion() As String
        Get
            Return _Descripcion
        End Get
        Set(ByVal value As String)
            _Descripcion = value
        End Set
    End Property

    Private _FechaActualizacion As DateTime
    Public Property FechaActualizacion() As DateTime
        Get
            Return _FechaActualizacion
        End Get
        Set(ByVal value As DateTime)
            _FechaActualizacion = value
        End Set
    End Property

    ''' <summary>
    ''' IdProvincia resets to 1, not 0, so an initialized record already carries a nonzero id. The
    ''' date parses from dash-separated text to January 1, 1900.
    ''' </summary>
    Public Sub Initialize()
        _IdProvincia = 1
        _Descripcion = ""
        _FechaActualizacion = CDate("1900-01-01")
    End Sub

End Class
End Namespace
