' Describes one fault type of a company, placed under a category, subcategory and brand, with a
' name and an update date. Properties store values unchanged. Initialize sets all identifiers to
' zero, the name to an empty string and the date to a fixed 1900 value.
Namespace WELVAVEX.AccesoTablas
Public Class TRegTallerDesperfecto
    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property

    Private _Categoria_Id As Integer
    Public Property Categoria_Id() As Integer
        Get
            Return Me._Categoria_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Categoria_Id = Value
        End Set
    End Property

    Private _Subcategoria_Id As Integer
    Public Property Subcategoria_Id() As Integer
        Get
            Return Me._Subcategoria_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Subcategoria_Id = Value
        End Set
    End Property

    Private _Marca_Id As Integer
    Public Property Marca_Id() As Integer
        Get
            Return Me._Marca_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Marca_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing here checks Desperfecto_Id, Categoria_Id, Subcategoria_Id and Marca_Id against each
    ''' other. Any combination is stored as given, so keeping them consistent is up to the caller.
    ''' </summary>
    Private _Desperfecto_Id As Integer
    Public Property Desperfecto_Id() As Integer
        Get
            Return Me._Desperfecto_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Desperfecto_Id = Value
        End Set
    End Property

    Private _Nombre As String
    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal Value As String)
            Me._Nombre = Value
        End Set
    End Property

    Private _Fec_Actualizacion As DateTime
    Public Property Fec_Actualizacion() As DateTime
        Get
            Return Me._Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            Me._Fec_Actualizacion = Value
        End Set
    End Property

    Public Sub Initialize()
        _Emp_Id = 0
        _Categoria_Id = 0
        _Subcategoria_Id = 0
        _Marca_Id = 0
        _Desperfecto_Id = 0
        _Nombre = ""
        ' Assigning a string to a DateTime field relies on implicit conversion at run time, which
        ' is allowed only with Option Strict Off.
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
