' Carries one MotivoSalidaReserva record: company, motivo id, creating user, a name and an active
' flag. The properties pass values through, and Initialize clears them.
Namespace WELVAVEX.AccesoTablas
'MOTIVO DE SALIDA Y MOVIMIENTO EN NOMINA
Public Class TRegMotivoSalidaReserva

    Private _Emp_Id As Integer        '' int NO NULL,
    Private _Motivo_id As Integer        '' int NO NULL,
    Private _Usuario_Crea_id As Integer        '' int NO NULL,
    Private _Nombre As String        '' varchar(50) NO NULL,
    ''' <summary>
    ''' _Motivo_Activo is a plain Boolean, and nothing here changes it apart from its setter and
    ''' Initialize.
    ''' </summary>
    Private _Motivo_Activo As Boolean        '' bit NO NULL,

    Public Property Emp_id() As Integer      'int
        Get
            Emp_id = _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Motivo_id() As Integer      'int
        Get
            Motivo_id = _Motivo_id
        End Get
        Set(ByVal value As Integer)
            _Motivo_id = value
        End Set
    End Property

    Public Property Usuario_Crea_id() As Integer      'int
        Get
            Usuario_Crea_id = _Usuario_Crea_id
        End Get
        Set(ByVal value As Integer)
            _Usuario_Crea_id = value
        End Set
    End Property

    Public Property Nombre() As String      'varchar(50)
        Get
            Nombre = _Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
        End Set
    End Property

    Public Property Motivo_Activo() As Boolean      'bit
        Get
            Motivo_Activo = _Motivo_Activo
        End Get
        Set(ByVal value As Boolean)
            _Motivo_Activo = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the ids to 0, the name to empty and Motivo_Activo to False. Before it runs, Nombre is
    ''' Nothing.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Motivo_id = 0
        _Usuario_Crea_id = 0
        _Nombre = ""
        _Motivo_Activo = False
    End Sub

End Class
End Namespace
