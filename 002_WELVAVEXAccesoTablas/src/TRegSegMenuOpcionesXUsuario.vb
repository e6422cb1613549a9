Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Links a user id to a menu option given by module, menu and option ids. Unlike the per-role
''' record it carries no update date.
''' </summary>
Public Class TRegSegMenuOpcionesXUsuario
    'Opciones flexibles por Usuario

    'Campos de la tabla

    '001  Modulo_Id int(11) Yes
    '002  Menu_Id int(11) Yes
    '003  Opcion_Id int(11) Yes
    '004  Usuario_Id int(11) Yes

    Private _Modulo_Id As Integer
    Private _Menu_Id As Integer
    Private _Opcion_Id As Integer
    Private _Usuario_Id As Integer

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
    ' 004  Usuario_Id int(11) Yes
    Public Property Usuario_Id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal Value As Integer)
            _Usuario_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets all four ids to 0. There are no string or date fields to reset.
    ''' </summary>
    Public Sub Initialize()
        _Modulo_Id = 0
        _Menu_Id = 0
        _Opcion_Id = 0
        _Usuario_Id = 0
    End Sub
End Class
End Namespace
