' Four plain record classes each hold an Emp_id, a run of Nivel ids with matching Titulo_Nivel
' texts, and a Nombre. Class N holds ids and titles for positions 1 through N. The classes share
' no base type, so each one declares its own copy of the common members, and a change to a shared
' field or to Initialize has to be repeated in every class that has it. Every property passes
' values straight to its backing field with no check. Initialize is the only logic, and nothing
' forces callers to run it before reading.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' TRegNivel1_PL is the smallest record: one Nivel id and one Titulo_Nivel, with no position 2 or
''' later members.
''' </summary>
Public Class TRegNivel1_PL

    ''' <summary>
    ''' Integer fields are 0 by language default even before Initialize runs, so a value of 0 cannot
    ''' tell a field that was set to 0 from one never set.
    ''' </summary>
    Private _Emp_id As Integer
    Private _Nivel1_id As Integer
    ''' <summary>
    ''' String fields are Nothing rather than "" until Initialize or a setter assigns them, so
    ''' calling a string method on one before then throws a NullReferenceException.
    ''' </summary>
    Private _Nombre As String
    Private _Titulo_Nivel1 As String

#Region "Accessors"

    ''' <summary>
    ''' The setter stores any Integer, including zero or negatives, with no range or uniqueness
    ''' check, and the same holds for every property in these classes.
    ''' </summary>
    Public Property Emp_id() As Integer
        Get
            Return Me._Emp_id
        End Get

        Set(value As Integer)
            Me._Emp_id = value
        End Set
    End Property

    Public Property Nivel1_id() As Integer
        Get
            Return Me._Nivel1_id
        End Get

        Set(value As Integer)
            Me._Nivel1_id = value
        End Set
    End Property

    ''' <summary>
    ''' A Nothing passed here is stored as Nothing; only Initialize turns the strings into "".
    ''' </summary>
    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get

        Set(value As String)
            Me._Nombre = value
        End Set
    End Property

    Public Property Titulo_Nivel1() As String
        Get
            Return Me._Titulo_Nivel1
        End Get

        Set(value As String)
            Me._Titulo_Nivel1 = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Initialize sets every field to 0 or "", replacing the Nothing default of the strings.
    ''' Because it overwrites all fields, a caller that sets properties first and then calls
    ''' Initialize loses them.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_id = 0
        Me._Nivel1_id = 0
        Me._Nombre = ""
        Me._Titulo_Nivel1 = ""
    End Sub

End Class

''' <summary>
''' TRegNivel2_PL repeats every TRegNivel1_PL member and adds Nivel2_id and Titulo_Nivel2. It does
''' not inherit, so an instance cannot be passed where a TRegNivel1_PL is expected.
''' </summary>
Public Class TRegNivel2_PL

    Private _Emp_id As Integer
    Private _Nivel1_id As Integer
    ''' <summary>
    ''' Nothing ties Nivel2_id to Nivel1_id here, and any pair of values is accepted.
    ''' </summary>
    Private _Nivel2_id As Integer
    Private _Nombre As String
    Private _Titulo_Nivel1 As String
    Private _Titulo_Nivel2 As String

#Region "Accessors"

    Public Property Emp_id() As Integer
        Get
            Return Me._Emp_id
        End Get

        Set(value As Integer)
            Me._Emp_id = value
        End Set
    End Property

    Public Property Nivel1_id() As Integer
        Get
            Return Me._Nivel1_id
        End Get

        Set(value As Integer)
            Me._Nivel1_id = value
        End Set
    End Property

    Public Property Nivel2_id() As Integer
        Get
            Return Me._Nivel2_id
        End Get

        Set(value As Integer)
            Me._Nivel2_id = value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get

        Set(value As String)
            Me._Nombre = value
        End Set
    End Property

    Public Property Titulo_Nivel1() As String
        Get
            Return Me._Titulo_Nivel1
        End Get

        Set(value As String)
            Me._Titulo_Nivel1 = value
        End Set
    End Property

    Public Property Titulo_Nivel2() As String
        Get
            Return Me._Titulo_Nivel2
        End Get

        Set(value As String)
            Me._Titulo_Nivel2 = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' This is the same reset as in TRegNivel1_PL, extended to position 2. For example, an instance
    ''' holding Nivel1_id 5 and Nivel2_id 7 ends with both at 0, Emp_id at 0 and all three strings
    ''' "".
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

''' <summary>
''' TRegNivel3_PL carries positions 1 to 3, eight fields in all, and is again a standalone copy
''' rather than an extension of TRegNivel2_PL.
''' </summary>
Public Class TRegNivel3_PL

    Private _Emp_id As Integer
    Private _Nivel1_id As Integer
    Private _Nivel2_id As Integer
    Private _Nivel3_id As Integer
    Private _Nombre As String
    Private _Titulo_Nivel1 As String
    Private _Titulo_Nivel2 As String
    Private _Titulo_Nivel3 As String

#Region "Accessors"

    Public Property Emp_id() As Integer
        Get
            Return Me._Emp_id
        End Get

        Set(value As Integer)
            Me._Emp_id = value
        End Set
    End Property

    Public Property Nivel1_id() As Integer
        Get
            Return Me._Nivel1_id
        End Get

        Set(value As Integer)
            Me._Nivel1_id = value
        End Set
    End Property

    Public Property Nivel2_id() As Integer
        Get
            Return Me._Nivel2_id
        End Get

        Set(value As Integer)
            Me._Nivel2_id = value
        End Set
    End Property

    Public Property Nivel3_id() As Integer
        Get
            Return Me._Nivel3_id
        End Get

        Set(value As Integer)
            Me._Nivel3_id = value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get

        Set(value As String)
            Me._Nombre = value
        End Set
    End Property

    Public Property Titulo_Nivel1() As String
        Get
            Return Me._Titulo_Nivel1
        End Get

        Set(value As String)
            Me._Titulo_Nivel1 = value
        End Set
    End Property

    Public Property Titulo_Nivel2() As String
        Get
            Return Me._Titulo_Nivel2
        End Get

        Set(value As String)
            Me._Titulo_Nivel2 = value
        End Set
    End Property

    Public Property Titulo_Nivel3() As String
        Get
            Return Me._Titulo_Nivel3
        End Get

        Set(value As String)
            Me._Titulo_Nivel3 = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The reset covers all eight fields. A field added to this class without a matching line here
    ''' keeps its previous value after Initialize, instead of returning to 0 or "".
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_id = 0
        Me._Nivel1_id = 0
        Me._Nivel2_id = 0
        Me._Nivel3_id = 0
        Me._Nombre = ""
        Me._Titulo_Nivel1 = ""
        Me._Titulo_Nivel2 = ""
        Me._Titulo_Nivel3 = ""

    End Sub

End Class

''' <summary>
''' TRegNivel4_PL is the largest record, with ten fields covering Nivel ids and Titulo_Nivel texts
''' for positions 1 through 4.
''' </summary>
Public Class TRegNivel4_PL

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


#Region "Accessors"

    Public Property Emp_id() As Integer
        Get
            Return Me._Emp_id
        End Get

        Set(value As Integer)
            Me._Emp_id = value
        End Set
    End Property

    Public Property Nivel1_id() As Integer
        Get
            Return Me._Nivel1_id
        End Get

        Set(value As Integer)
            Me._Nivel1_id = value
        End Set
    End Property

    Public Property Nivel2_id() As Integer
        Get
            Return Me._Nivel2_id
        End Get

        Set(value As Integer)
            Me._Nivel2_id = value
        End Set
    End Property

    Public Property Nivel3_id() As Integer
        Get
            Return Me._Nivel3_id
        End Get

        Set(value As Integer)
            Me._Nivel3_id = value
        End Set
    End Property

    ''' <summary>
    ''' Like the other ids, Nivel4_id is independent of Nivel1_id to Nivel3_id, and nothing requires
    ''' the lower positions to be set first.
    ''' </summary>
    Public Property Nivel4_id() As Integer
        Get
            Return Me._Nivel4_id
        End Get

        Set(value As Integer)
            Me._Nivel4_id = value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get

        Set(value As String)
            Me._Nombre = value
        End Set
    End Property

    Public Property Titulo_Nivel1() As String
        Get
            Return Me._Titulo_Nivel1
        End Get

        Set(value As String)
            Me._Titulo_Nivel1 = value
        End Set
    End Property

    Public Property Titulo_Nivel2() As String
        Get
            Return Me._Titulo_Nivel2
        End Get

        Set(value As String)
            Me._Titulo_Nivel2 = value
        End Set
    End Property

    Public Property Titulo_Nivel3() As String
        Get
            Return Me._Titulo_Nivel3
        End Get

        Set(value As String)
            Me._Titulo_Nivel3 = value
        End Set
    End Property

    Public Property Titulo_Nivel4() As String
        Get
            Return Me._Titulo_Nivel4
        End Get

        Set(value As String)
            Me._Titulo_Nivel4 = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Initialize clears all ten fields in one pass. Calling it on an instance whose Titulo_Nivel4
    ''' is Nothing leaves it as "", so callers can read every string without a Nothing check
    ''' afterwards.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_id = 0
        Me._Nivel1_id = 0
        Me._Nivel2_id = 0
        Me._Nivel3_id = 0
        Me._Nivel4_id = 0
        Me._Nombre = ""
        Me._Titulo_Nivel1 = ""
        Me._Titulo_Nivel2 = ""
        Me._Titulo_Nivel3 = ""
        Me._Titulo_Nivel4 = ""

    End Sub

End Class

End Namespace
