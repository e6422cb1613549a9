' Holds one group row behind pass-through properties: a system id, a group id, a name, an integer
' license type and the id of the user who last changed it. Each property name drops one of its
' field's two leading underscores.
Namespace WELVAVEX.AccesoTablas
Public Class TRegLicGrupo
    Private __Grupo_sis_id As Integer
    Private __Grupo_id As Integer
    Private __Grupo_nombre As String
    Private __Grupo_tipo_lic As Integer
    Private __Grupo_usuario_id_actualiza As Integer

    Public Property _Grupo_sis_id() As Integer
        Get
            Return __Grupo_sis_id
        End Get
        Set(ByVal Value As Integer)
            __Grupo_sis_id = Value
        End Set
    End Property
    Public Property _Grupo_id() As Integer
        Get
            Return __Grupo_id
        End Get
        Set(ByVal Value As Integer)
            __Grupo_id = Value
        End Set
    End Property
    Public Property _Grupo_nombre() As String
        Get
            Return __Grupo_nombre
        End Get
        Set(ByVal Value As String)
            __Grupo_nombre = Value
        End Set
    End Property
    Public Property _Grupo_tipo_lic() As Integer
        Get
            Return __Grupo_tipo_lic
        End Get
        Set(ByVal Value As Integer)
            __Grupo_tipo_lic = Value
        End Set
    End Property
    Public Property _Grupo_usuario_id_actualiza() As Integer
        Get
            Return __Grupo_usuario_id_actualiza
        End Get
        Set(ByVal Value As Integer)
            __Grupo_usuario_id_actualiza = Value
        End Set
    End Property
    ''' <summary>
    ''' Resets four of the five values through their properties. The order does not matter because
    ''' no setter depends on another field. _Grupo_usuario_id_actualiza keeps its earlier value.
    ''' </summary>
    Public Sub Initialize()
        _Grupo_id = 0
        _Grupo_sis_id = 0
        _Grupo_nombre = ""
        _Grupo_tipo_lic = 0
    End Sub
End Class
End Namespace
