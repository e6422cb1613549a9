' Holds one node of a four-level hierarchy for a company: the ids of levels 1 to 4, the node name
' and a title string for each level. The ids and titles are independent fields, and nothing in the
' class checks that they agree with each other.
Namespace WELVAVEX.AccesoTablas
Public Class TRegNivel4
    Private _Emp_id As Integer
    Private _Nivel1_id As Integer
    Private _Nivel2_id As Integer
    Private _Nivel3_id As Integer
    Private _Nivel4_id As Integer
    Private _Nombre As String
    Private _Titulo_Nivel1 As String
    Private _Titulo_Nivel2 As String
    Private _Titulo_Nivel3 As String
    Private _Titulo_Nivel4 As String
    ''' <summary>
    ''' The property Emp_id matches the field _Emp_id apart from the underscore. VB is
    ''' case-insensitive, so callers may also write Emp_Id.
    ''' </summary>
    Public Property Emp_id() As Integer
        Get
            Return Me._Emp_id
        End Get
        Set(ByVal value As Integer)
            _Emp_id = value
        End Set
    End Property

    Public Property Nivel1_id() As Integer
        Get
            Return Me._Nivel1_id
        End Get
        Set(ByVal value As Integer)
            _Nivel1_id = value
        End Set
    End Property

    Public Property Nivel2_id() As Integer
        Get
            Return Me._Nivel2_id
        End Get
        Set(ByVal value As Integer)
            _Nivel2_id = value
        End Set
    End Property

    Public Property Nivel3_id() As Integer
        Get
            Return Me._Nivel3_id
        End Get
        Set(ByVal value As Integer)
            _Nivel3_id = value
        End Set
    End Property

    Public Property Nivel4_id() As Integer
        Get
            Return Me._Nivel4_id
        End Get
        Set(ByVal value As Integer)
            _Nivel4_id = value
        End Set
    End Property


    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
        End Set
    End Property
    ''' <summary>
    ''' The title properties are Nothing on a new instance. They become empty strings only after
    ''' Initialize runs.
    ''' </summary>
    Public Property Titulo_Nivel1() As String
        Get
            Return Me._Titulo_Nivel1
        End Get
        Set(ByVal value As String)
            _Titulo_Nivel1 = value
        End Set
    End Property
    Public Property Titulo_Nivel2() As String
        Get
            Return Me._Titulo_Nivel2
        End Get
        Set(ByVal value As String)
            _Titulo_Nivel2 = value
        End Set
    End Property
    Public Property Titulo_Nivel3() As String
        Get
            Return Me._Titulo_Nivel3
        End Get
        Set(ByVal value As String)
            _Titulo_Nivel3 = value
        End Set
    End Property
    Public Property Titulo_Nivel4() As String
        Get
            Return Me._Titulo_Nivel4
        End Get
        Set(ByVal value As String)
            _Titulo_Nivel4 = value
        End Set
    End Property


    ''' <summary>
    ''' Sets all four ids to 0 and all five strings to "". A reset record therefore has every level
    ''' present but empty.
    ''' </summary>
    Public Sub Initialize()

        _Emp_id = 0
        _Nivel1_id = 0
        _Nivel2_id = 0
        _Nivel3_id = 0
        _Nivel4_id = 0
        _Nombre = ""
        _Titulo_Nivel1 = ""
        _Titulo_Nivel2 = ""
        _Titulo_Nivel3 = ""
        _Titulo_Nivel4 = ""
    End Sub
End Class
End Namespace
