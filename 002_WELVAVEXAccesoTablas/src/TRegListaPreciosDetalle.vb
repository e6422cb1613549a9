' Holds one article line of a price list for a company: the article id, name, EAN code, alternate
' description, two prices and a state character. Each property reads and writes its private field
' directly with no checks, so Precio and Precio_Final are not tied to each other here.
Namespace WELVAVEX.AccesoTablas
Public Class TRegListaPreciosDetalle
  Private _Emp_Id As Integer
  Private _ListaP_Id As Integer
  Private _Articulo_Id As String
  Private _Articulo_Nombre As String
  Private _Codigo_EAN As String
  Private _Desc_Alterna As String
  Private _Precio As Double
  Private _Precio_Final As Double
  Private _Estado As Char
  Public Property Emp_Id() As Integer
    Get
      Return Me._Emp_Id
    End Get
    Set(ByVal value As Integer)
      Me._Emp_Id = value
    End Set
  End Property
  Public Property ListaP_Id() As Integer
    Get
      Return Me._ListaP_Id
    End Get
    Set(ByVal value As Integer)
      Me._ListaP_Id = value
    End Set
  End Property
  Public Property Articulo_Id() As String
    Get
      Return Me._Articulo_Id
    End Get
    Set(ByVal value As String)
      Me._Articulo_Id = value
    End Set
  End Property
  Public Property Articulo_Nombre() As String
    Get
      Return Me._Articulo_Nombre
    End Get
    Set(ByVal value As String)
      Me._Articulo_Nombre = value
    End Set
  End Property
  Public Property Codigo_EAN() As String
    Get
      Return Me._Codigo_EAN
    End Get
    Set(ByVal value As String)
      Me._Codigo_EAN = value
    End Set
  End Property
  Public Property Desc_Alterna() As String
    Get
      Return Me._Desc_Alterna
    End Get
    Set(ByVal value As String)
      Me._Desc_Alterna = value
    End Set
  End Property
  Public Property Precio() As Double
    Get
      Return Me._Precio
    End Get
    Set(ByVal value As Double)
      Me._Precio = value
    End Set
  End Property 
Public Property Precio_Final() As Double
    Get
      Return Me._Precio_Final
    End Get
    Set(ByVal value As Double)
      Me._Precio_Final = value
    End Set
  End Property
  Public Property Estado() As Char
    Get
      Return Me._Estado
    End Get
    Set(ByVal value As Char)
      Me._Estado = value
    End Set
  End Property
  ''' <summary>
  ''' String fields are Nothing on a new instance. Initialize sets them to empty strings, so code
  ''' that calls it first can use the string members without null checks. Estado becomes the Char
  ''' with code 0.
  ''' </summary>
  Public Sub Initialize()
    _Emp_Id = 0
    _ListaP_Id = 0
    _Articulo_Id = ""
    _Articulo_Nombre = ""
    _Codigo_EAN = ""
    _Desc_Alterna = ""
    _Precio = 0
    _Precio_Final = 0
    _Estado = Nothing
  End Sub
End Class
End Namespace
