' Holds one first-level entry for a company: its company id, level id, name and a title string,
' with Initialize setting the ids to 0 and both strings to empty.
Namespace WELVAVEX.AccesoTablas
Public Class TRegNivel1Dash
    Private _Emp_id As Integer
    Private _Nivel1_id As Integer
    ''' <summary>
    ''' Nombre and Titulo_Nivel1 are separate strings that the class neither links nor validates;
    ''' both are Nothing until set or until Initialize runs.
    ''' </summary>
    Private _Nombre As String
    Private _Titulo_Nivel1 As String

    Public Property Emp_id As Integer
        Get
            Return _Emp_id
        End Get
        Set(value As Integer)
            _Emp_id = value
        End Set
    End Property

    Public Property Nivel1_id As Integer
        Get
            Return _Nivel1_id
        End Get
        Set(value As Integer)
            _Nivel1_id = value
        End Set
    End Property

    Public Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            _Nombre = value
        End Set
    End Property

    Public Property Titulo_Nivel1 As String
        Get
            Return _Titulo_Nivel1
        End Get
        Set(value As String)
            _Titulo_Nivel1 = value
        End Set
    End Property

    Public Sub Initialize()
        Me._Emp_id = 0
        Me._Nivel1_id = 0
        Me._Nombre = ""
        Me._Titulo_Nivel1 = ""
    End Sub
End Class
End Namespace
