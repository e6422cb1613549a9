' Holds one assignment of a price list to a client for a company, using explicit private fields
' and pass-through properties. Initialize zeroes the ids.
Namespace WELVAVEX.AccesoTablas
Public Class TRegListaPreciosCliente

  Private _Emp_Id As Integer
  Private _ListaP_Id As Integer
  Private _Cliente_Id As Integer
  Private _Cliente_Estado As Char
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
  Public Property Cliente_Id() As Integer
    Get
      Return Me._Cliente_Id
    End Get
    Set(ByVal value As Integer)
      Me._Cliente_Id = value
    End Set
  End Property
  Public Property Cliente_Estado() As Char
    Get
      Return Me._Cliente_Estado
    End Get
    Set(ByVal value As Char)
      Me._Cliente_Estado = value
    End Set
  End Property
  Public Sub Initialize()
    _Emp_Id = 0
    _ListaP_Id = 0
    _Cliente_Id = 0
    ' Assigning Nothing to a Char gives its default value, the character with code 0, not a space
    ' or an empty string.
    _Cliente_Estado = Nothing
  End Sub
End Class
End Namespace
