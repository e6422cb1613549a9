' Holds three Integer identifiers, Emp_id, CC_id and Zona_id, each behind a property with no
' validation; Initialize sets all three to 0, which is also what a new instance starts with.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCallCenter_X_ZonaEntrega
#Region "Variables"
    Private _Emp_id As Integer
    Private _CC_id As Integer
    Private _Zona_id As Integer
#End Region

#Region "Propiedades"

    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(ByVal Value As Integer)
            _Emp_id = Value
        End Set
    End Property
    Public Property CC_id() As Integer
        Get
            Return _CC_id
        End Get
        Set(ByVal Value As Integer)
            _CC_id = Value
        End Set
    End Property
    Public Property Zona_id() As Integer
        Get
            Return _Zona_id
        End Get
        Set(ByVal Value As Integer)
            _Zona_id = Value
        End Set
    End Property
#End Region

#Region "Metodos"
    ''' <summary>
    ''' On a fresh instance this changes nothing, since Integer fields already default to 0; it
    ''' matters only when an instance is reused.
    ''' </summary>
    Public Sub Initialize()
        _Emp_id = 0
        _CC_id = 0
        _Zona_id = 0
    End Sub
#End Region
End Class
End Namespace
