Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Links a role id to a menu by module and menu ids, with no option id, plus the date of the last
''' update.
''' </summary>
Public Class TRegSegMenuXRol
    'Menues que no tienen definida las opciones del menu y que se usan para definir permisos de menu

    'Campos de la tabla

    '001  Modulo_Id int(11) Yes
    '002  Menu_Id int(11) Yes
    '003  Rol_Id int(11) Yes
    '004  Fec_Actualizacion datetime Yes

    Private _Modulo_Id As Integer
    Private _Menu_Id As Integer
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
    ' 003  Rol_Id int(11) Yes
    Public Property Rol_Id() As Integer
        Get
            Return _Rol_Id
        End Get
        Set(ByVal Value As Integer)
            _Rol_Id = Value
        End Set
    End Property
    ' 004  Fec_Actualizacion datetime Yes
    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets the three ids to 0 and the date to 1 January 1900, converted from the string on
    ''' assignment.
    ''' </summary>
    Public Sub Initialize()
        _Modulo_Id = 0
        _Menu_Id = 0
        _Rol_Id = 0
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
