Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Links a role id to a menu option given by module, menu and option ids, with the date of the last
''' update.
''' </summary>
Public Class TRegSegMenuOpcionesXRol
    'Opciones flexibles por rol

    'Campos de la tabla

    '001  Modulo_Id int(11) Yes
    '002  Menu_Id int(11) Yes
    '003  Opcion_Id int(11) Yes
    '004  Rol_Id int(11) Yes
    '005  Fec_Actualizacion datetime Yes

    Private _Modulo_Id As Integer
    Private _Menu_Id As Integer
    Private _Opcion_Id As Integer
    Private _Rol_Id As Integer
    Private _Fec_Actualizacion As DateTime

    'Propiedades de la tabla

    ' 001  Modulo_Id int(11) Yes
    Public Property Modulo_Id() As Integer
        Get
            Return _Modulo_Id
        End Get
        Set(ByVal Value As Integer)
            _Modulo_Id = Value
        End Set
    End Property
    ' 002  Menu_Id int(11) Yes
    Public Property Menu_Id() As Integer
        Get
            Return _Menu_Id
        End Get
        Set(ByVal Value As Integer)
            _Menu_Id = Value
        End Set
    End Property
    ' 003  Opcion_Id int(11) Yes
    Public Property Opcion_Id() As Integer
        Get
            Return _Opcion_Id
        End Get
        Set(ByVal Value As Integer)
            _Opcion_Id = Value
        End Set
    End Property
    ' 004  Rol_Id int(11) Yes
    Public Property Rol_Id() As Integer
        Get
            Return _Rol_Id
        End Get
        Set(ByVal Value As Integer)
            _Rol_Id = Value
        End Set
    End Property
    ' 005  Fec_Actualizacion datetime Yes
    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets all four ids to 0 and the date to 1 January 1900. The date string is converted to
    ''' DateTime on assignment.
    ''' </summary>
    Public Sub Initialize()
        _Modulo_Id = 0
        _Menu_Id = 0
        _Opcion_Id = 0
        _Rol_Id = 0
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
