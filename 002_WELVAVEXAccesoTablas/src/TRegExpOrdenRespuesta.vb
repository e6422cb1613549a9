' Carries the reply to an order request: a response code, a message text and the order id.
' Initialize sets both strings to empty text and Orden_Id to 0; without that call the strings stay
' Nothing.
Imports System
Namespace WELVAVEX.AccesoTablas
Public Class TRegExpOrdenRespuesta
    Private _Respuesta_Codigo As String
    Private _Respuesta_Mensaje As String
    Private _Orden_Id As Integer

    Public Property Respuesta_Codigo() As String
        Get
            Return _Respuesta_Codigo
        End Get
        Set(value As String)
            _Respuesta_Codigo = value
        End Set
    End Property

    Public Property Respuesta_Mensaje() As String
        Get
            Return _Respuesta_Mensaje
        End Get
        Set(value As String)
            _Respuesta_Mensaje = value
        End Set
    End Property

    Public Property Orden_Id() As Integer
        Get
            Return _Orden_Id
        End Get
        Set(value As Integer)
            _Orden_Id = value
        End Set
    End Property

    Public Sub Initialize()
        _Respuesta_Codigo = ""
        _Respuesta_Mensaje = ""
        _Orden_Id = 0

    End Sub
End Class
End Namespace
