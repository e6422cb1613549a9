' Holds one attribute attached to an article, keyed by company and article ids, with flags for
' variation and image representation and a list of TRegArticuloAtributoDetalle records. All values
' sit in private fields behind pass-through properties with no validation. Initialize resets the
' scalar fields to zero, empty or False but never touches the detail list.
Namespace WELVAVEX.AccesoTablas
Public Class TRegArticuloAtributo
    Private _Id As Integer
    Private _Emp_Id As Integer
    Private _Articulo_Id As String
    Private _Tipo_Atributo As String
    Private _Atributo_Nombre As String
    Private _Atributo_Id As Integer
    Private _Variacion As Boolean
    Private _Representa_Imagen As Boolean
    ''' <summary>
    ''' The AtributosDetalle getter returns this same list reference, so a caller that changes the
    ''' returned list changes this record's details.
    ''' </summary>
    Private _AtributosDetalles As List(Of TRegArticuloAtributoDetalle)
    Private _ValorDetalle As String

    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(value As Integer)
            _Id = value
        End Set
    End Property

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Articulo_Id() As String
        Get
            Return _Articulo_Id
        End Get
        Set(value As String)
            _Articulo_Id = value
        End Set
    End Property

    Public Property Atributo_Nombre() As String
        Get
            Return _Atributo_Nombre
        End Get
        Set(value As String)
            _Atributo_Nombre = value
        End Set
    End Property
    Public Property Tipo_Atributo() As String
        Get
            Return _Tipo_Atributo
        End Get
        Set(value As String)
            _Tipo_Atributo = value
        End Set
    End Property

    Public Property Atributo_Id() As Integer
        Get
            Return _Atributo_Id
        End Get
        Set(value As Integer)
            _Atributo_Id = value
        End Set
    End Property

    Public Property Variacion() As Boolean
        Get
            Return _Variacion
        End Get
        Set(value As Boolean)
            _Variacion = value
        End Set
    End Property
    Public Property Representa_Imagen() As Boolean
        Get
            Return _Representa_Imagen
        End Get
        Set(value As Boolean)
            _Representa_Imagen = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as Nothing on a new instance and stays so after Initialize, so a caller must assign a
    ''' list before adding details to it.
    ''' </summary>
    Public Property AtributosDetalle() As List(Of TRegArticuloAtributoDetalle)
        Get
            Return _AtributosDetalles
        End Get
        Set(value As List(Of TRegArticuloAtributoDetalle))
            _AtributosDetalles = value
        End Set
    End Property
    Public Property ValorDetalle() As String
        Get
            Return _ValorDetalle
        End Get
        Set(value As String)
            _ValorDetalle = value
        End Set
    End Property

    ''' <summary>
    ''' Resets scalars only. A list assigned earlier survives this call, so a reused instance keeps
    ''' the previous article's details unless the list is also replaced or cleared.
    ''' </summary>
    Public Sub Initialize()
        _Id = 0
        _Emp_Id = 0
        _Articulo_Id = ""
        _Tipo_Atributo = ""
        _Atributo_Nombre = ""
        _ValorDetalle = ""
        _Atributo_Id = 0
        _Variacion = False
        _Representa_Imagen = False
    End Sub
End Class
End Namespace
