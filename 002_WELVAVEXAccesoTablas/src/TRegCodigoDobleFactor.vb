' Holds one result as five read-write properties, each a plain pass-through to its private field:
' a string identifier, a Short response code with its description, a Short validity time and an
' error message. Initialize brings an instance back to empty strings and zeros. The class does no
' validation, so callers fill every property themselves.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCodigoDobleFactor
    Private _DF_Id As String
    Private _Respuesta_Id As Short
    Private _Respuesta_Descripcion As String
    Private _Tiempo_Valido As Short
    Private _Mensaje_Error As String


    Public Property DF_Id() As String
        Get
            Return _DF_Id
        End Get
        Set(value As String)
            _DF_Id = value
        End Set
    End Property

    Public Property Respuesta_Id() As Short
        Get
            Return _Respuesta_Id
        End Get
        Set(value As Short)
            _Respuesta_Id = value
        End Set
    End Property

    Public Property Respuesta_Descripcion() As String
        Get
            Return _Respuesta_Descripcion
        End Get
        Set(value As String)
            _Respuesta_Descripcion = value
        End Set
    End Property

    Public Property Tiempo_Valido() As Short
        Get
            Return _Tiempo_Valido
        End Get
        Set(value As Short)
            _Tiempo_Valido = value
        End Set
    End Property

    Public Property Mensaje_Error() As String
        Get
            Return _Mensaje_Error
        End Get
        Set(value As String)
            _Mensaje_Error = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the three strings to empty rather than Nothing. A new instance holds Nothing in them
    ''' until this is called.
    ''' </summary>
    Public Sub Initialize()
        _DF_Id = ""
        _Respuesta_Id = 0
        _Respuesta_Descripcion = ""
        _Tiempo_Valido = 0
        _Mensaje_Error = ""
    End Sub

End Class
End Namespace
