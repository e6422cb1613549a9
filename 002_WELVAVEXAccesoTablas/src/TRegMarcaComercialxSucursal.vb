' Links one commercial brand to one branch as a mutable record, with a flag marking the principal
' brand. Initialize resets all four fields.
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
Public Class TRegMarcaComercialxSucursal

    Private _Id As Long
    Private _Marca_Comercial_Id As Long
    Private _Suc_Id As Integer
    ''' <summary>
    ''' Principal is stored per row. Nothing in this record stops two rows for the same branch from
    ''' both being marked principal.
    ''' </summary>
    Private _Principal As Boolean

    Public Property Id() As Long
        Get
            Return _Id
        End Get
        Set(ByVal Value As Long)
            _Id = Value
        End Set
    End Property
    Public Property Marca_Comercial_Id() As Long
        Get
            Return _Marca_Comercial_Id
        End Get
        Set(ByVal Value As Long)
            _Marca_Comercial_Id = Value
        End Set
    End Property
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal Value As Integer)
            _Suc_Id = Value
        End Set
    End Property

    Public Property Principal() As Boolean
        Get
            Return _Principal
        End Get
        Set(ByVal Value As Boolean)
            _Principal = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets the link to zero ids with Principal False, the same values a never-initialized
    ''' instance holds.
    ''' </summary>
    Public Sub Initialize()

        _Id = 0
        _Marca_Comercial_Id = 0
        _Suc_Id = 0
        _Principal = False

    End Sub

End Class
End Namespace
