' Describes a named, ordered section of a layout for a company and branch, with an integer type
' and the user id. Each property maps straight onto its field, with no checks.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoEsquemaSeccion
    Private _Id As Integer
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Nombre As String
    ''' <summary>
    ''' Orden accepts any integer, and duplicates between sections are not prevented here.
    ''' </summary>
    Private _Orden As Integer
    ''' <summary>
    ''' The type is a plain Integer code, and no set of allowed values is enforced in this class.
    ''' </summary>
    Private _Tipo As Integer
    Private _Usuario_Id As Integer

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
    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Suc_Id = Value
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
    Public Property Orden() As Integer
        Get
            Return Me._Orden
        End Get
        Set(ByVal Value As Integer)
            Me._Orden = Value
        End Set
    End Property
    Public Property Tipo() As Integer
        Get
            Return Me._Tipo
        End Get
        Set(ByVal Value As Integer)
            Me._Tipo = Value
        End Set
    End Property
    Public Property Usuario_Id() As Integer
        Get
            Return Me._Usuario_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Usuario_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets all six integer fields to zero and the name to empty.
    ''' </summary>
    Public Sub Initialize()
        Me._Id = 0
        Me._Emp_Id = 0
        Me._Suc_Id = 0
        Me._Nombre = ""
        Me._Orden = 0
        Me._Tipo = 0
        Me._Usuario_Id = 0

    End Sub
End Class
End Namespace
