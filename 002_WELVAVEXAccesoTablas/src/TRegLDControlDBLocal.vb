' Holds one SQL command text with an id, a version number and an order, all plain Integers. No
' property checks the text or runs it.
Namespace WELVAVEX.AccesoTablas
Public Class TRegLDControlDBLocal
    Dim _Control_Id As Integer                      'Version 
    Dim _Control_Version As Integer
    Dim _Control_Orden As Integer                   'Orden del comando
    Dim _Control_SQL As String                      'Texto del comando

    Public Property Control_Id As Integer
        Get
            Control_Id = _Control_Id
        End Get
        Set(ByVal Value As Integer)
            _Control_Id = Value
        End Set
    End Property

    Public Property Control_Version As Integer
        Get
            Control_Version = _Control_Version
        End Get
        Set(ByVal Value As Integer)
            _Control_Version = Value
        End Set
    End Property

    Public Property Control_Orden As Integer
        Get
            Control_Orden = _Control_Orden
        End Get
        Set(ByVal Value As Integer)
            _Control_Orden = Value
        End Set
    End Property

    Public Property Control_SQL As String
        Get
            Control_SQL = _Control_SQL
        End Get
        Set(ByVal Value As String)
            _Control_SQL = Value
        End Set
    End Property

    ''' <summary>
    ''' The command text is cleared to an empty string rather than Nothing, so code that reads
    ''' Control_SQL after a reset gets a zero-length string.
    ''' </summary>
    Public Sub Initialize()
        _Control_Id = 0
        _Control_Version = 0
        _Control_Orden = 0
        _Control_SQL = ""

    End Sub

End Class
End Namespace
