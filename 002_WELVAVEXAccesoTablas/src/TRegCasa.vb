' Holds two integer keys and a name behind pass-through properties; Initialize sets them to 0, 0
' and "".
Namespace WELVAVEX.AccesoTablas
Public Class TRegCasa
    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property
    Private _Casa_Id As Integer
    Public Property Casa_Id() As Integer
        Get
            Return Me._Casa_Id
        End Get
        Set(ByVal value As Integer)
            Me._Casa_Id = value
        End Set
    End Property
    Private _Nombre As String
    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal value As String)
            Me._Nombre = value
        End Set
    End Property
    ''' <summary>
    ''' Until this runs, Nombre is Nothing rather than "", so callers needing an empty string must
    ''' call it first.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Casa_Id = 0
        Me._Nombre = ""
    End Sub
End Class
End Namespace
