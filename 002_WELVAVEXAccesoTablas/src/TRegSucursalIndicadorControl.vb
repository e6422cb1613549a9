' Holds an Id, a Fecha_Envio date, a Tipo string and a MensajeError.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSucursalIndicadorControl

    Private _Id As Integer
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    Private _Fecha_Envio As Date
    Public Property Fecha_Envio() As Date
        Get
            Return _Fecha_Envio
        End Get
        Set(value As Date)
            _Fecha_Envio = value
        End Set
    End Property

    Private _Tipo As String
    Public Property Tipo() As String
        Get
            Return _Tipo
        End Get
        Set(value As String)
            _Tipo = value
        End Set
    End Property

    Private _MensajeError As String
    Public Property MensajeError() As String
        Get
            Return _MensajeError
        End Get
        Set(value As String)
            _MensajeError = value
        End Set
    End Property

    ''' <summary>
    ''' Sets only Id and Fecha_Envio, the date to the current time. Tipo and MensajeError keep their
    ''' previous values, which are Nothing on a new instance.
    ''' </summary>
    Public Sub Initialize()
        _Id = 0
        _Fecha_Envio = DateTime.Now

    End Sub
End Class
End Namespace
