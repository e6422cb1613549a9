' Holds a draw record for a company, keyed by CF and Sorteo ids held as Long. It also keeps a
' name, an action value, a points-initialization flag, a date, a last-update date and the user id.
' Properties pass values straight through, and Initialize resets all nine fields.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCFSorteo

    Dim _Emp_Id As Integer
    Dim _CF_Id As Long
    Dim _Sorteo_Id As Long
    Dim _Nombre As String
    ''' <summary>
    ''' Valor_Accion is a Long, so only whole numbers fit; a fractional value assigned here is
    ''' rounded on conversion.
    ''' </summary>
    Dim _Valor_Accion As Long
    Dim _Inicializa_Puntos As Boolean

    Dim _Fecha As Date
    Dim _Ult_Fecha_Actualizacion As Date
    Dim _Usuario_Id As Integer

    Public Property Emp_Id() As Integer
        Get
            Emp_Id = _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property

    Public Property CF_Id() As Long
        Get
            CF_Id = _CF_Id
        End Get
        Set(ByVal Value As Long)
            _CF_Id = Value
        End Set
    End Property

    Public Property Sorteo_Id() As Long
        Get
            Sorteo_Id = _Sorteo_Id
        End Get
        Set(ByVal Value As Long)
            _Sorteo_Id = Value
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

    Public Property Valor_Accion() As Long
        Get
            Valor_Accion = _Valor_Accion
        End Get
        Set(ByVal Value As Long)
            _Valor_Accion = Value
        End Set
    End Property

    Public Property Inicializa_Puntos() As Boolean
        Get
            Inicializa_Puntos = _Inicializa_Puntos
        End Get
        Set(ByVal Value As Boolean)
            _Inicializa_Puntos = Value
        End Set
    End Property

    Public Property Fecha() As Date
        Get
            Fecha = _Fecha
        End Get
        Set(ByVal Value As Date)
            _Fecha = Value
        End Set
    End Property


    Public Property Ult_Fecha_Actualizacion() As Date
        Get
            Ult_Fecha_Actualizacion = _Ult_Fecha_Actualizacion
        End Get
        Set(ByVal Value As Date)
            _Ult_Fecha_Actualizacion = Value
        End Set
    End Property

    Public Property Usuario_Id() As Integer
        Get
            Usuario_Id = _Usuario_Id
        End Get
        Set(ByVal Value As Integer)
            _Usuario_Id = Value
        End Set
    End Property

    Public Sub Initialize()

        _Emp_Id = 0
        _CF_Id = 0
        _Sorteo_Id = 0
        _Nombre = ""
        _Valor_Accion = 0
        _Inicializa_Puntos = False
        ' The literal is a String that Visual Basic converts to a Date, giving 1 January 1900
        ' rather than Date's default of year 1. Code that tests for an unset date must compare
        ' against this value.
        _Fecha = "1900/01/01"
        _Ult_Fecha_Actualizacion = "1900/01/01"
        _Usuario_Id = 0

    End Sub

End Class
End Namespace
