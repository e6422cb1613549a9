' Carries one validation result: a response id and description, the approving user, an approval
' type and flag, and an error message. Initialize sets the defaults a caller sees until something
' assigns them. Before Initialize, the strings are Nothing, the numbers 0 and the flag False.
Namespace WELVAVEX.AccesoTablas
Public Class TRegValidacionDobleFactor
    ''' <summary>
    ''' Int16, so Respuesta_Id only holds -32768 to 32767, a narrower range than the Integer fields
    ''' beside it.
    ''' </summary>
    Private _Respuesta_Id As Int16
    Private _Respuesta_Descripcion As String
    Private _Usuario_Id_Aprueba As Integer
    Private _Tipo_Aprobacion_Uso As Integer
    Private _Aprobacion_Uso As Boolean
    Private _Mensaje_Error As String


    Public Property Respuesta_Id() As Int16
        Get
            Return _Respuesta_Id
        End Get
        Set(value As Int16)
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
    Public Property Usuario_Id_Aprueba() As Integer
        Get
            Return _Usuario_Id_Aprueba
        End Get
        Set(value As Integer)
            _Usuario_Id_Aprueba = value
        End Set
    End Property

    Public Property Tipo_Aprobacion_Uso() As Integer
        Get
            Return _Tipo_Aprobacion_Uso
        End Get
        Set(value As Integer)
            _Tipo_Aprobacion_Uso = value
        End Set
    End Property

    Public Property Aprobacion_Uso() As Boolean
        Get
            Return _Aprobacion_Uso
        End Get
        Set(value As Boolean)
            _Aprobacion_Uso = value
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

    Public Sub Initialize()
        _Respuesta_Id = 0
        _Respuesta_Descripcion = ""
        _Usuario_Id_Aprueba = 0
        ' After Initialize the record reads as approved, with Aprobacion_Uso True,
        ' Tipo_Aprobacion_Uso 1 and Respuesta_Id 0, not as a refusal.
        _Tipo_Aprobacion_Uso = 1
        _Aprobacion_Uso = True
        _Mensaje_Error = ""
    End Sub
End Class
End Namespace
