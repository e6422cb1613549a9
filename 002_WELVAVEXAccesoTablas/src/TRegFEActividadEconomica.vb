' Holds one economic-activity entry for a company as a mutable record with a sequence number, a
' text code and a name. Initialize resets it to zero and empty strings.
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
Public Class TRegFEActividadEconomica

    Private _Consecutivo As Integer
    Private _Emp_id As Integer
    ''' <summary>
    ''' Actividad_Id is a String, so a code such as "0123" keeps its leading zero and must be
    ''' compared as text, not as a number.
    ''' </summary>
    Private _Actividad_Id As String
    Private _Actividad_Nombre As String

    Public Property Consecutivo() As Integer
        Get
            Return _Consecutivo
        End Get
        Set(ByVal Value As Integer)
            _Consecutivo = Value
        End Set
    End Property
    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(ByVal Value As Integer)
            _Emp_id = Value
        End Set
    End Property
    Public Property Actividad_Id() As String
        Get
            Return _Actividad_Id
        End Get
        Set(ByVal Value As String)
            _Actividad_Id = Value
        End Set
    End Property
    Public Property Actividad_Nombre() As String
        Get
            Return _Actividad_Nombre
        End Get
        Set(ByVal Value As String)
            _Actividad_Nombre = Value
        End Set
    End Property


    ''' <summary>
    ''' Resets all four fields. Before this runs, both strings are Nothing rather than empty.
    ''' </summary>
    Public Sub Initialize()

        _Consecutivo = 0
        _Emp_id = 0
        _Actividad_Id = ""
        _Actividad_Nombre = ""

    End Sub

End Class
End Namespace
