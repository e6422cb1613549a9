' Holds a named entry with a status for a company, keyed by Casa_Id, as plain get/set pairs. Call
' Initialize to get empty strings instead of Nothing.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoCasa
    Private _Emp_Id As Integer
    Private _Casa_Id As Integer
    Private _Nombre As String
    Private _Estado As String
    Private _Fec_Actualizacion As Date

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property
    Public Property Casa_Id() As Integer
        Get
            Return Me._Casa_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Casa_Id = Value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal Value As String)
            Me._Nombre = Value
        End Set
    End Property

    Public Property Estado() As String
        Get
            Return Me._Estado
        End Get
        Set(ByVal Value As String)
            Me._Estado = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets both ids to zero and the name and status to empty.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Casa_Id = 0
        Me._Nombre = ""
        Me._Estado = ""
    End Sub
End Class
End Namespace
