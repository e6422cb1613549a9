' Defines an attribute for a company, with an id, a name, a type and an ordering setting, all as
' plain get/set pairs. Strings stay Nothing until Initialize runs.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoAtributo
    Private _Id As Integer
    Private _Emp_Id As Integer
    Private _Nombre As String
    Private _Tipo As String
    ''' <summary>
    ''' Tipo_Orden is held as text, not as a number. Comparing it as a string orders "10" before
    ''' "9".
    ''' </summary>
    Private _Tipo_Orden As String

    Public Property Id() As Integer
        Get
            Return Me._Id
        End Get
        Set(ByVal Value As Integer)
            Me._Id = Value
        End Set
    End Property
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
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
    Public Property Tipo() As String
        Get
            Return Me._Tipo
        End Get
        Set(ByVal Value As String)
            Me._Tipo = Value
        End Set
    End Property
    Public Property Tipo_Orden() As String
        Get
            Return Me._Tipo_Orden
        End Get
        Set(ByVal Value As String)
            Me._Tipo_Orden = Value
        End Set
    End Property
    ''' <summary>
    ''' Zeroes both ids and empties the name, type and ordering text.
    ''' </summary>
    Public Sub Initialize()
        Me._Id = 0
        Me._Emp_Id = 0
        Me._Nombre = ""
        Me._Tipo = ""
        Me._Tipo_Orden = ""
    End Sub
End Class
End Namespace
