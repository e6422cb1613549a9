' Describes one discount that can apply to an invoice: an id, a name, a client, a percentage, and
' its origin and kind taken from two enumerations. Unlike the neighbouring record classes,
' defaults are set in the constructor, so every new instance starts filled and there is no
' separate reset; reusing an instance means assigning each property again. The getters return by
' assigning to the property name, which in Visual Basic sets the return value just as Return does.
Namespace WELVAVEX.AccesoTablas
Public Class TRegFacturaDescLab
    
    Private _ID As Integer
    Public Property ID() As Integer
        Get
            ID = _ID
        End Get
        Set(ByVal Value As Integer)
            _ID = Value
        End Set
    End Property
    Private _Nombre As String
    Public Property Nombre() As String
        Get
            Nombre = _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property
    Private _Cliente_Id As Integer
    Public Property Cliente_Id() As Integer
        Get
            Cliente_Id = _Cliente_Id
        End Get
        Set(ByVal Value As Integer)
            _Cliente_Id = Value
        End Set
    End Property
    Private _Porcentaje As Double
    Public Property Porcentaje() As Double
        Get
            Porcentaje = _Porcentaje
        End Get
        Set(ByVal Value As Double)
            _Porcentaje = Value
        End Set
    End Property
    Private _Origen As OrigenDescuento
    Public Property Origen() As OrigenDescuento
        Get
            Origen = _Origen
        End Get
        Set(ByVal Value As OrigenDescuento)
            _Origen = Value
        End Set
    End Property
    Private _Tipo As TipoDescuento
    Public Property Tipo() As TipoDescuento
        Get
            Tipo = _Tipo
        End Get
        Set(ByVal Value As TipoDescuento)
            _Tipo = Value
        End Set
    End Property
    Private _Acumula_Monedero As Boolean
    Public Property Acumula_Monedero() As Boolean
        Get
            Acumula_Monedero = _Acumula_Monedero
        End Get
        Set(ByVal Value As Boolean)
            _Acumula_Monedero = Value
        End Set
    End Property
    Private _Requiere_Requisitos As Boolean
    Public Property Requiere_Requisitos() As Boolean
        Get
            Requiere_Requisitos = _Requiere_Requisitos
        End Get
        Set(ByVal Value As Boolean)
            _Requiere_Requisitos = Value
        End Set
    End Property
    ''' <summary>
    ''' A new instance therefore starts with origin No_Tipificado and type Articulo, an empty name,
    ''' zero ids and percentage, and both flags False.
    ''' </summary>
    Public Sub New()
        _ID = 0
        _Nombre = ""
        _Cliente_Id = 0
        _Porcentaje = 0
        _Origen = OrigenDescuento.No_Tipificado
        _Tipo = TipoDescuento.Articulo
        _Acumula_Monedero = False
        _Requiere_Requisitos = False
    End Sub
End Class
End Namespace
