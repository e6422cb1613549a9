' Holds two integer keys and a name behind pass-through properties that check nothing; Initialize
' resets them to 0, 0 and "".
Namespace WELVAVEX.AccesoTablas
Public Class TRegCategoriaProveedor
    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property
    Private _Categoria_Id As Integer
    Public Property Categoria_Id() As Integer
        Get
            Return Me._Categoria_Id
        End Get
        Set(ByVal value As Integer)
            Me._Categoria_Id = value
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
    ''' Sets Nombre to "" instead of the Nothing a new instance starts with, and zeroes both keys.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Categoria_Id = 0
        Me._Nombre = ""
    End Sub
End Class
End Namespace
