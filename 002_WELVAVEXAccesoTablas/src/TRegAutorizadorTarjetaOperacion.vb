' Holds one record that links an authorizer to a card operation within a company. Alongside the
' ids it keeps the operation's name, an order number, two on/off flags and a terminal string. Each
' property reads or writes its private field directly, with no checks. Initialize puts every field
' back to a blank state so one instance can be filled again.
Namespace WELVAVEX.AccesoTablas
Public Class TRegAutorizadorTarjetaOperacion

    Dim _Emp_id As Integer
    Dim _Autorizador_Id As Integer
    Dim _Tarjeta_Operacion_id As String
    Dim _Tarjeta_Operacion_Nombre As String
    Dim _Orden As Integer
    Dim _Activo As Boolean
    Dim _Ejecucion_Automatica As Boolean
    Dim _Terminal As String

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
    ''' The public name is TarjetaOperacion_id, without the inner underscore that the field and the
    ''' Nombre property keep, so code that binds values by property name must use this spelling.
    ''' </summary>
    Public Property TarjetaOperacion_id() As String
        Get
            TarjetaOperacion_id = _Tarjeta_Operacion_id
        End Get
        Set(ByVal Value As String)
            _Tarjeta_Operacion_id = Value
        End Set
    End Property

    Public Property Tarjeta_Operacion_Nombre() As String
        Get
            Tarjeta_Operacion_Nombre = _Tarjeta_Operacion_Nombre
        End Get
        Set(ByVal Value As String)
            _Tarjeta_Operacion_Nombre = Value
        End Set
    End Property

    Public Property Orden() As Integer
        Get
            Orden = _Orden
        End Get
        Set(ByVal Value As Integer)
            _Orden = Value
        End Set
    End Property

    Public Property Activo() As Boolean
        Get
            Activo = _Activo
        End Get
        Set(ByVal Value As Boolean)
            _Activo = Value
        End Set
    End Property

    Public Property Ejecucion_Automatica() As Boolean
        Get
            Ejecucion_Automatica = _Ejecucion_Automatica
        End Get
        Set(ByVal Value As Boolean)
            _Ejecucion_Automatica = Value
        End Set
    End Property

    Public Property Terminal() As String
        Get
            Terminal = _Terminal
        End Get
        Set(ByVal Value As String)
            _Terminal = Value
        End Set
    End Property

    ''' <summary>
    ''' Numbers go to 0, the name and terminal to empty strings, and both flags to False. A reset
    ''' record is therefore inactive and not set for automatic execution until a caller changes
    ''' them.
    ''' </summary>
    Public Sub Initialize()
        _Emp_id = 0
        _Autorizador_Id = 0
        _Tarjeta_Operacion_id = 0
        _Tarjeta_Operacion_Nombre = ""
        _Orden = 0
        _Activo = False
        _Ejecucion_Automatica = False
        _Terminal = ""
    End Sub
End Class
End Namespace
