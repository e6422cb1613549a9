' Holds one article entry tied to an Emp_Id, a Suc_Id and a Socio_Id, with the article's id, name,
' image string and two prices, grouped into Socio and Articulo regions. Properties store and
' return values unchanged, and Initialize resets them all.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoHistorialSocioArticulo
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    ''' <summary>
    ''' Socio_Id is an Int64, unlike the Integer ids beside it. Values above 2,147,483,647 fit here
    ''' but overflow if copied into an Integer field.
    ''' </summary>
    Private _Socio_Id As Int64
    Private _Articulo_Id As String
    Private _Articulo_Nombre As String
    Private _Articulo_Imagen As String
    ''' <summary>
    ''' Nothing in the class relates Articulo_Precio to Articulo_Precio_Maximo. Either one may be
    ''' the larger, and both read 0 after Initialize.
    ''' </summary>
    Private _Articulo_Precio As Double
    Private _Articulo_Precio_Maximo As Double

#Region "Socio"
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Public Property Socio_Id() As Int64
        Get
            Return _Socio_Id
        End Get
        Set(ByVal value As Int64)
            _Socio_Id = value
        End Set
    End Property
#End Region

#Region "Articulo"
    Public Property Articulo_Id() As String
        Get
            Return _Articulo_Id
        End Get
        Set(ByVal value As String)
            _Articulo_Id = value
        End Set
    End Property

    Public Property Articulo_Nombre() As String
        Get
            Return _Articulo_Nombre
        End Get
        Set(ByVal value As String)
            _Articulo_Nombre = value
        End Set
    End Property

    Public Property Articulo_Imagen() As String
        Get
            Return _Articulo_Imagen
        End Get
        Set(ByVal value As String)
            _Articulo_Imagen = value
        End Set
    End Property

    Public Property Articulo_Precio() As Double
        Get
            Return _Articulo_Precio
        End Get
        Set(ByVal value As Double)
            _Articulo_Precio = value
        End Set
    End Property

    Public Property Articulo_Precio_Maximo() As Double
        Get
            Return _Articulo_Precio_Maximo
        End Get
        Set(ByVal value As Double)
            _Articulo_Precio_Maximo = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Gives every field a known empty value: 0 for the ids and prices, and the empty string for
    ''' the three article strings.
    ''' </summary>
    Sub Initialize()
		_Emp_Id = 0
		_Suc_Id = 0
        _Socio_Id = 0
        _Articulo_Id = ""
        _Articulo_Nombre = ""
        _Articulo_Imagen = ""
        _Articulo_Precio = 0
        _Articulo_Precio_Maximo = 0
    End Sub

End Class
End Namespace
