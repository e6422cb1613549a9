' Links an article, with its name, to a substitute id within a company, as four plain get/set
' pairs. The substitute key is an Integer here. The string fields are Nothing until Initialize
' sets them to empty.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoArticuloSustitutoDetalle

    Private _Emp_Id As Integer
    Private _Sustituto_Id As Integer
    Private _Articulo_Id As String
    Private _Articulo_Nombre As String
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property

    Public Property Sustituto_Id() As Integer
        Get
            Return Me._Sustituto_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Sustituto_Id = Value
        End Set
    End Property
    Public Property Articulo_Id() As String
        Get
            Return Me._Articulo_Id
        End Get
        Set(ByVal Value As String)
            Me._Articulo_Id = Value
        End Set
    End Property

    Public Property Articulo_Nombre() As String
        Get
            Return Me._Articulo_Nombre
        End Get
        Set(ByVal Value As String)
            Me._Articulo_Nombre = Value
        End Set
    End Property

    ''' <summary>
    ''' Zeroes both integer keys and empties the article key and name.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Sustituto_Id = 0
        Me._Articulo_Id = ""
        Me._Articulo_Nombre = ""
    End Sub
End Class
End Namespace
