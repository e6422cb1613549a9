' Holds one second-level entry: the company id, a Nivel1_id, its own Nivel2_id and name, and title
' strings for both levels. Initialize sets every field to 0 or an empty string.
Namespace WELVAVEX.AccesoTablas
Public Class TRegNivel2Dash
    Private _Emp_id As Integer
    ''' <summary>
    ''' Nivel1_id is stored with no check against any TRegNivel1Dash, so this class cannot tell
    ''' whether the id matches an existing first-level record.
    ''' </summary>
    Private _Nivel1_id As Integer
    Private _Nivel2_id As Integer
    Private _Nombre As String
    ''' <summary>
    ''' Titulo_Nivel1 is copied into each second-level instance rather than read from a first-level
    ''' record, so changing one record does not update the other.
    ''' </summary>
    Private _Titulo_Nivel1 As String
    Private _Titulo_Nivel2 As String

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

    Public Property Nivel2_id As Integer
        Get
            Return _Nivel2_id
        End Get
        Set(value As Integer)
            _Nivel2_id = value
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

    Public Property Titulo_Nivel2 As String
        Get
            Return _Titulo_Nivel2
        End Get
        Set(value As String)
            _Titulo_Nivel2 = value
        End Set
    End Property

    ''' <summary>
    ''' Initialize has to list every field; a field added to the class but left out here keeps its
    ''' previous value when an instance is reused.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_id = 0
        Me._Nivel1_id = 0
        Me._Nivel2_id = 0
        Me._Nombre = ""
        Me._Titulo_Nivel1 = ""
        Me._Titulo_Nivel2 = ""
    End Sub
End Class
End Namespace
