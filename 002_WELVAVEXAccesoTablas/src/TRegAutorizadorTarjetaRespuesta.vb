' Holds a company and authorizer pair with one card-response id and its name. The properties pass
' values straight through, and Initialize clears all four fields so the object can be reused.
Namespace WELVAVEX.AccesoTablas
Public Class TRegAutorizadorTarjetaRespuesta

    Dim _Emp_id As Integer
    Dim _Autorizador_Id As Integer
    Dim _Tarjeta_Respuesta_id As String
    Dim _Tarjeta_Respuesta_Nombre As String

    Public Property Emp_id() As Integer
        Get
            Emp_id = _Emp_id
        End Get
        Set(ByVal Value As Integer)
            _Emp_id = Value
        End Set
    End Property

    Public Property Autorizador_Id() As Integer
        Get
            Autorizador_Id = _Autorizador_Id
        End Get
        Set(ByVal Value As Integer)
            _Autorizador_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' The property is spelled TarjetaRespuesta_id, without the underscore its field has, so
    ''' name-based binding must use this form.
    ''' </summary>
    Public Property TarjetaRespuesta_id() As String
        Get
            TarjetaRespuesta_id = _Tarjeta_Respuesta_id
        End Get
        Set(ByVal Value As String)
            _Tarjeta_Respuesta_id = Value
        End Set
    End Property

    Public Property Tarjeta_Respuesta_Nombre() As String
        Get
            Tarjeta_Respuesta_Nombre = _Tarjeta_Respuesta_Nombre
        End Get
        Set(ByVal Value As String)
            _Tarjeta_Respuesta_Nombre = Value
        End Set
    End Property

    Public Sub Initialize()
        _Emp_id = 0
        _Autorizador_Id = 0
        _Tarjeta_Respuesta_id = 0
        _Tarjeta_Respuesta_Nombre = ""
    End Sub
End Class
End Namespace
