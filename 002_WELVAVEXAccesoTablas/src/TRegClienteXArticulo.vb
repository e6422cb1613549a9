' Holds a link between a customer and an article within a company, with both display names
' alongside the ids. The article id is text while the customer id is an Integer.
Namespace WELVAVEX.AccesoTablas
Public Class TRegClienteXArticulo

    Dim _Emp_Id As Integer
    Dim _Cliente_Id As Integer
    Dim _Articulo_id As String
    Dim _Cliente_Nombre As String
    Dim _Articulo_Nombre As String

    Public Property Emp_Id() As Integer
        Get
            Emp_Id = _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property

    Public Property Articulo_Nombre() As String
        Get
            Articulo_Nombre = _Articulo_Nombre
        End Get
        Set(ByVal Value As String)
            _Articulo_Nombre = Value
        End Set
    End Property

    Public Property Cliente_Nombre() As String
        Get
            Cliente_Nombre = _Cliente_Nombre
        End Get
        Set(ByVal Value As String)
            _Cliente_Nombre = Value
        End Set
    End Property

    Public Property Cliente_Id() As Integer
        Get
            Cliente_Id = _Cliente_Id
        End Get
        Set(ByVal Value As Integer)
            _Cliente_Id = Value
        End Set
    End Property

    Public Property Articulo_id() As String
        Get
            Articulo_id = _Articulo_id
        End Get
        Set(ByVal Value As String)
            _Articulo_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets only the three ids. Cliente_Nombre and Articulo_Nombre keep whatever they held
    ''' before, so set them again when reusing the instance.
    ''' </summary>
    Public Sub Initialize()

        _Emp_Id = 0
        _Cliente_Id = 0
        _Articulo_id = ""

    End Sub
End Class
End Namespace
