' Links one commercial brand to a chain and a client as a mutable record, with its own id and the
' user and time of the last change. Initialize resets all six fields.
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
Public Class TRegMarcaComercialxCadena

    Private _Id As Integer
    ''' <summary>
    ''' Marca_Comercial_Id here is an Integer, while TRegMarcaComercial.Id is a Long. A brand id
    ''' above 2,147,483,647 cannot be assigned to this property without an overflow.
    ''' </summary>
    Private _Marca_Comercial_Id As Integer
    Private _Cadena_Id As Integer
    Private _Cliente_Id As Integer
    Private _Usuario_Id As Integer
    Private _Fec_Actualizacion As DateTime

    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal Value As Integer)
            _Id = Value
        End Set
    End Property
    Public Property Marca_Comercial_Id() As Integer
        Get
            Return _Marca_Comercial_Id
        End Get
        Set(ByVal Value As Integer)
            _Marca_Comercial_Id = Value
        End Set
    End Property
    Public Property Cadena_Id() As Integer
        Get
            Return _Cadena_Id
        End Get
        Set(ByVal Value As Integer)
            _Cadena_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' Cadena_Id and Cliente_Id are stored independently. Nothing here requires exactly one of them
    ''' to be set.
    ''' </summary>
    Public Property Cliente_Id() As Integer
        Get
            Return _Cliente_Id
        End Get
        Set(ByVal Value As Integer)
            _Cliente_Id = Value
        End Set
    End Property

    Public Property Usuario_Id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal Value As Integer)
            _Usuario_Id = Value
        End Set
    End Property

    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property
    Public Sub Initialize()

        _Id = 0
        _Marca_Comercial_Id = 0
        _Cadena_Id = 0
        _Cliente_Id = 0
        _Usuario_Id = 0
        ' The reset date becomes 1 January 1900 through string conversion, not the Date default.
        _Fec_Actualizacion = "1900/01/01"

    End Sub

End Class
End Namespace
