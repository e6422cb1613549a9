' Holds a custom value type within an observation group of a company: the group id, the custom id
' and its name, an active flag and an update time. Properties read and write their fields
' directly, and Initialize blanks most of them.
Namespace WELVAVEX.AccesoTablas
Public Class TRegFacturaObservacionCustom

    Dim _Emp_Id As Integer                                 'Número de empresa al que pertenece este grupo
    Dim _Observ_Id As Integer                              'Código del grupo de observaciones
    Dim _Observ_Custom_Id As Integer                       'Código del tipo de valor
    Dim _Observ_Custom_Nombre As String                    'Nombre del tipo de valor
    Dim _Activo As Boolean                                 'Estado
    ''' <summary>
    ''' In Visual Basic, DateTime and Date are the same type, so this field holds the same kind of
    ''' value as the Date fields in the other records.
    ''' </summary>
    Dim _Fec_Actualizacion As DateTime


    Public Property Emp_Id As Integer
        Get
            Emp_Id = _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property
    Public Property Observ_Id As Integer
        Get
            Observ_Id = _Observ_Id
        End Get
        Set(ByVal Value As Integer)
            _Observ_Id = Value
        End Set
    End Property
    Public Property Observ_Custom_Id As Integer
        Get
            Observ_Custom_Id = _Observ_Custom_Id
        End Get
        Set(ByVal Value As Integer)
            _Observ_Custom_Id = Value
        End Set
    End Property
    Public Property Observ_Custom_Nombre As String
        Get
            Observ_Custom_Nombre = _Observ_Custom_Nombre
        End Get
        Set(ByVal Value As String)
            _Observ_Custom_Nombre = Value
        End Set
    End Property
    Public Property Activo As Boolean
        Get
            Activo = _Activo
        End Get
        Set(ByVal Value As Boolean)
            _Activo = Value
        End Set
    End Property
    Public Property Fec_Actualizacion As DateTime
        Get
            Fec_Actualizacion = _Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Observ_Custom_Id keeps its old value, so a reused instance still carries the previous custom
    ''' id. Activo turns False and the update time goes to midnight on 1 January 1900.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Observ_Id = 0
        _Observ_Custom_Nombre = ""
        _Fec_Actualizacion = "1900/01/01"
        _Activo = False

    End Sub

End Class
End Namespace
