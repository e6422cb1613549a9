' Links a module, a menu and a role through three integer ids plus an update timestamp, with
' Initialize resetting them to a fixed empty state.
Namespace WELVAVEX.AccesoTablas
Public Class TRegMenuXRolDash
    Private _Modulo_Id As Integer
    Private _Menu_Id As Integer
    Private _Rol_Id As Integer
    Private _Fec_Actualizacion As DateTime
    Public Property Modulo_Id() As Integer
        Get
            Return Me._Modulo_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Modulo_Id = Value
        End Set
    End Property
    Public Property Menu_Id() As Integer
        Get
            Return Me._Menu_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Menu_Id = Value
        End Set
    End Property
    Public Property Rol_Id() As Integer
        Get
            Return Me._Rol_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Rol_Id = Value
        End Set
    End Property
    Public Property Fec_Actualizacion() As DateTime
        Get
            Return Me._Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            Me._Fec_Actualizacion = Value
        End Set
    End Property
    Public Sub Initialize()
        Me._Modulo_Id = 0
        Me._Menu_Id = 0
        Me._Rol_Id = 0
        ' The ids reset to 0, but the timestamp resets to 1 January 1900 rather than the Date
        ' default of 1 January 0001; CDate parses this string literal each time Initialize runs,
        ' using the current culture's date rules.
        Me._Fec_Actualizacion = CDate("1900/01/01")
    End Sub
End Class
End Namespace
