' Holds an event type for a company: its Integer id, a name and a last-update date. The id matches
' the Evento_Tipo_id field that TRegEvento carries.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEventoTipo

    Dim _Emp_id As Integer
    Dim _Evento_Tipo_id As Integer
    Dim _Nombre As String
    Dim _Ultima_Actualizacion As Date

    Public Property Emp_id() As Integer
        Get
            Emp_id = _Emp_id
        End Get
        Set(ByVal Value As Integer)
            _Emp_id = Value
        End Set
    End Property

    Public Property Evento_Tipo_id() As Integer
        Get
            Evento_Tipo_id = _Evento_Tipo_id
        End Get
        Set(ByVal Value As Integer)
            _Evento_Tipo_id = Value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Nombre = _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property

    Public Property Ultima_Actualizacion() As Date
        Get
            Ultima_Actualizacion = _Ultima_Actualizacion
        End Get
        Set(ByVal Value As Date)
            _Ultima_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' The 1900/01/01 string converts to the same empty date that TRegEvento uses after its own
    ''' reset.
    ''' </summary>
    Public Sub Initialize()

        _Emp_id = 0
        _Evento_Tipo_id = 0
        _Nombre = ""
        _Ultima_Actualizacion = "1900/01/01"

    End Sub
End Class
End Namespace
