' Holds one gallery image record of an article: ids for the record, company and article, an image
' name, and flags for main image, automatic association and active state. Properties pass values
' straight to private fields. Initialize, which New does not call, resets ids to 0, names to empty
' and all flags to False.
Namespace WELVAVEX.AccesoTablas
Public Class TRegArticuloGaleria
    Private _Id As Integer
    Private _Emp_Id As Integer
    Private _Articulo_Id As String
    Private _Nombre As String
    Private _Principal As Boolean
    Private _Auto_Asocia As Boolean
    Private _Activa As Boolean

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

    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            _Nombre = value
        End Set
    End Property

    ''' <summary>
    ''' No check here keeps Principal set on only one image per article. Setting it on one record
    ''' leaves other records unchanged.
    ''' </summary>
    Public Property Principal() As Boolean
        Get
            Return _Principal
        End Get
        Set(value As Boolean)
            _Principal = value
        End Set
    End Property
    Public Property Auto_Asocia() As Boolean
        Get
            Return _Auto_Asocia
        End Get
        Set(value As Boolean)
            _Auto_Asocia = value
        End Set
    End Property
    Public Property Activa() As Boolean
        Get
            Return _Activa
        End Get
        Set(value As Boolean)
            _Activa = value
        End Set
    End Property


    ''' <summary>
    ''' A reset record is inactive, because Activa also becomes False.
    ''' </summary>
    Public Sub Initialize()
        _Id = 0
        _Emp_Id = 0
        _Articulo_Id = ""
        _Nombre = ""
        _Principal = False
        _Auto_Asocia = False
        _Activa = False
    End Sub

End Class
End Namespace
