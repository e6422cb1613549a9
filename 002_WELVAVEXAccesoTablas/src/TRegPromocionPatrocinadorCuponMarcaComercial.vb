' Holds one link from a promotion to a brand: its own Id, the promotion key, an Integer brand
' number, the brand name and an update stamp. The number and the name are separate fields, so
' setting one never updates the other. Initialize resets all five fields.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Links a promotion to one brand by number and carries the brand name alongside. There is no
''' Initialize, so Marca_Comercial_Nombre is Nothing until set.
''' </summary>
Public Class TRegPromocionPatrocinadorCuponMarcaComercial

#Region "Propiedades"

    Private _Id As Integer
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal Value As Integer)
            _Id = Value
        End Set
    End Property

    Private _Promocion_Id As Integer
    Public Property Promocion_Id() As Integer
        Get
            Return _Promocion_Id
        End Get
        Set(ByVal Value As Integer)
            _Promocion_Id = Value
        End Set
    End Property

    Private _Marca_Comercial As Integer
    ''' <summary>
    ''' An Integer with no range check; 0 is both the default and the reset value.
    ''' </summary>
    Public Property Marca_Comercial() As Integer
        Get
            Return _Marca_Comercial
        End Get
        Set(ByVal Value As Integer)
            _Marca_Comercial = Value
        End Set
    End Property

    Private _Marca_Comercial_Nombre As String
    Public Property Marca_Comercial_Nombre() As String
        Get
            Return _Marca_Comercial_Nombre
        End Get
        Set(ByVal Value As String)
            _Marca_Comercial_Nombre = Value
        End Set
    End Property

    Private _Fec_Actualizacion As Date
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            _Fec_Actualizacion = Value
        End Set
    End Property

#End Region

    ' Members part 011 (TPromocionPatrocinadorCuponMarcaComercial) reads and writes.
    Public Sub Initialize()
        ' After Initialize the name is "" and the stamp is 1900-01-01; before it they are Nothing
        ' and 0001-01-01.
        _Id = 0
        _Promocion_Id = 0
        _Marca_Comercial = 0
        _Marca_Comercial_Nombre = ""
        _Fec_Actualizacion = CDate("1900/01/01")
    End Sub
End Class
End Namespace
