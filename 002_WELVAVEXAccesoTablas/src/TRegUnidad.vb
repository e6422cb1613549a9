' Holds one unit-of-measure record: keys, a name, a symbol, a TTipo_Unidad_Medida value with a
' separate type-name string, a default flag and an update timestamp. Each property stores its
' value directly. Initialize resets every field and sets the type to
' TTipo_Unidad_Medida.UM_Cantidad.
Namespace WELVAVEX.AccesoTablas
Public Class TRegUnidad
    Private _Emp_Id As Integer
    Private _Unidad_Id As Integer
    Private _Nombre As String
    Private _Simbolo As String
    Private _Tipo As TTipo_Unidad_Medida
    ''' <summary>
    ''' _TipoNombre is stored independently of _Tipo. Setting Tipo does not update TipoNombre, so
    ''' the two can disagree unless the caller sets both.
    ''' </summary>
    Private _TipoNombre As String
    ''' <summary>
    ''' Backing field for the Unidad_Default property, so the field name and property name differ.
    ''' </summary>
    Private _Default As Boolean
    Private _Fec_Actualizacion As DateTime

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property


    Public Property Unidad_Id As Integer
        Get
            Return _Unidad_Id
        End Get
        Set(ByVal Value As Integer)
            _Unidad_Id = Value
        End Set
    End Property


    Public Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property


    Public Property Simbolo As String
        Get
            Return _Simbolo
        End Get
        Set(ByVal Value As String)
            _Simbolo = Value
        End Set
    End Property


    Public Property Tipo As TTipo_Unidad_Medida
        Get
            Return _Tipo
        End Get
        Set(ByVal Value As TTipo_Unidad_Medida)
            _Tipo = Value
        End Set
    End Property


    Public Property Unidad_Default As Boolean
        Get
            Return _Default
        End Get
        Set(ByVal Value As Boolean)
            _Default = Value
        End Set
    End Property


    Public Property Fec_Actualizacion As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property

    Public Property TipoNombre As String
        Get
            Return _TipoNombre
        End Get
        Set(ByVal Value As String)
            _TipoNombre = Value
        End Set
    End Property

    Public Sub Initialize()
        _Emp_Id = 0
        _Unidad_Id = 0
        _Nombre = ""
        _Simbolo = ""
        _TipoNombre = ""
        ' A new instance holds the enum's zero value in _Tipo, and this line sets UM_Cantidad
        ' explicitly.
        _Tipo = TTipo_Unidad_Medida.UM_Cantidad
        _Default = False
        _Fec_Actualizacion = CDate("1900/01/01")
    End Sub

End Class
End Namespace
