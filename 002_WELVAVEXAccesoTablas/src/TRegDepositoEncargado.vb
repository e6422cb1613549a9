' Holds a record for a person in charge of deposits within a company: id, name, type,
' identification, a last-update date and an active flag. Properties are direct pass-throughs, and
' Initialize prepares a blank record ready to fill.
Namespace WELVAVEX.AccesoTablas
Public Class TRegDepositoEncargado

    Dim _Emp_Id As Integer                     'Numero de empresa
    Dim _Encargado_Id As Integer                  'Codigo del Encargado
    Dim _Encargado_Nombre As String             'Nombre del Encargado
    Dim _Encargado_Tipo As String                 'Tipo de Encargado
    Dim _Encargado_Identificacion As String             'Numero de identificacion del encargado
    Dim _Fec_Actualizacion As Date               'Fecha de actualización del registro
    Dim _Activo As Boolean

    Public Property Emp_Id() As Integer
        Get
            Emp_Id = _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property

    Public Property Encargado_Id() As Integer
        Get
            Encargado_Id = _Encargado_Id
        End Get
        Set(ByVal Value As Integer)
            _Encargado_Id = Value
        End Set
    End Property

    Public Property Encargado_Nombre() As String
        Get
            Encargado_Nombre = _Encargado_Nombre
        End Get
        Set(ByVal Value As String)
            _Encargado_Nombre = Value
        End Set
    End Property

    Public Property Encargado_Tipo() As String
        Get
            Encargado_Tipo = _Encargado_Tipo
        End Get
        Set(ByVal Value As String)
            _Encargado_Tipo = Value
        End Set
    End Property

    Public Property Encargado_Identificacion() As String
        Get
            Encargado_Identificacion = _Encargado_Identificacion
        End Get
        Set(ByVal Value As String)
            _Encargado_Identificacion = Value
        End Set
    End Property

    Public Property Fec_Actualizacion() As Date
        Get
            Fec_Actualizacion = _Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            _Fec_Actualizacion = Value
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

    ''' <summary>
    ''' Activo starts as True here, so a freshly reset person in charge counts as active. The update
    ''' date becomes 1 January 1900 through String-to-Date conversion, and the remaining fields
    ''' become 0 or empty text.
    ''' </summary>
    Public Sub Initialize()

        _Emp_Id = 0
        _Encargado_Id = 0
        _Encargado_Nombre = ""
        _Encargado_Tipo = ""
        _Encargado_Identificacion = ""
        _Fec_Actualizacion = "1900/01/01"
        _Activo = True

    End Sub

End Class
End Namespace
