' Stores one article type of a company: a numeric identifier, a name, an update date and an
' interface code, each behind a property that keeps the value unchanged. Initialize sets the
' numbers to zero, the strings to empty and the date to a fixed 1900 value.
Namespace WELVAVEX.AccesoTablas
Public Class TRegTipo_Articulo
    Private _Emp_id As Integer
    ''' <summary>
    ''' Visual Basic identifiers are case-insensitive, so callers may write Emp_id or Emp_Id for
    ''' this property.
    ''' </summary>
    Public Property Emp_id() As Integer
        Get
            Return Me._Emp_id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_id = Value
        End Set
    End Property

    Private _Tipo_Articulo_Id As Integer
    Public Property Tipo_Articulo_Id() As Integer
        Get
            Return Me._Tipo_Articulo_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Tipo_Articulo_Id = Value
        End Set
    End Property

    Private _Articulo_Nombre As String
    Public Property Articulo_Nombre() As String
        Get
            Return Me._Articulo_Nombre
        End Get
        Set(ByVal Value As String)
            Me._Articulo_Nombre = Value
        End Set
    End Property

    Private _Articulo_Fec_Actualizacion As DateTime
    Public Property Articulo_Fec_Actualizacion() As DateTime
        Get
            Return Me._Articulo_Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            Me._Articulo_Fec_Actualizacion = Value
        End Set
    End Property

    Private _Codigo_Interfaz As String
    Public Property Codigo_Interfaz() As String
        Get
            Return Me._Codigo_Interfaz
        End Get
        Set(ByVal Value As String)
            Me._Codigo_Interfaz = Value
        End Set
    End Property

    Public Sub Initialize()
        _Emp_id = 0
        _Tipo_Articulo_Id = 0
        _Articulo_Nombre = ""
        ' The date comes from implicit run-time conversion of a string, which requires Option
        ' Strict Off.
        _Articulo_Fec_Actualizacion = "1900/01/01"
        _Codigo_Interfaz = ""
    End Sub
End Class
End Namespace
