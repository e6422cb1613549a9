' Holds one detail row of a Precio Bitacora. It has its own Consecutivo, the EmpresaId,
' BitacoraId, DestalleId, SucId and ArticuloId keys, and six numbered Precio and six numbered
' Margen values. Each value comes in a plain form and an _Ant form, for twenty-four Double slots
' in all. Every property stores and returns its field unchanged, so no Margen is computed from a
' Precio and no _Ant value is copied from its partner. Instances are gathered in the Detalle list
' of TRegAxSBitacoraPrecioEncabezado. Initialize sets every key to zero or empty and every slot to
' zero.
Namespace WELVAVEX.AccesoTablas
Public Class TRegAxSBitacoraPrecioDetalle

    ''' <summary>
    ''' Consecutivo is Long while the other numeric keys are Integer, so it alone can hold values
    ''' above 2,147,483,647.
    ''' </summary>
    Private _Consecutivo As Long
    Private _EmpresaId As Integer
    ''' <summary>
    ''' BitacoraId also exists on TRegAxSBitacoraPrecioEncabezado. Nothing in either class copies it
    ''' from the header into the rows of its Detalle list, so the caller must keep the two equal.
    ''' </summary>
    Private _BitacoraId As Integer

    ''' <summary>
    ''' The name DestalleId is spelled this way in both the field and the property, and any code
    ''' that binds to it by name must use the same spelling.
    ''' </summary>
    Private _DestalleId As Integer
    Private _SucId As Integer
    Private _ArticuloId As String

    ''' <summary>
    ''' Each _Ant field pairs with the same-numbered field without the suffix, for example
    ''' Precio3_Ant with Precio3. The class stores both and never compares them or derives one from
    ''' the other. So after writing Precio3_Ant = 10 and Precio3 = 12.5, the row holds 10 and 12.5
    ''' exactly as given.
    ''' </summary>
    Private _Precio1_Ant As Double
    Private _Precio2_Ant As Double
    Private _Precio3_Ant As Double
    Private _Precio4_Ant As Double
    Private _Precio5_Ant As Double
    Private _Precio6_Ant As Double

    Private _Precio1 As Double
    Private _Precio2 As Double
    Private _Precio3 As Double
    Private _Precio4 As Double
    Private _Precio5 As Double
    Private _Precio6 As Double

    ''' <summary>
    ''' Margen values are stored as given and setting a Precio does not touch its Margen. A caller
    ''' that updates Precio1 must set Margen1 itself if the two need to stay consistent.
    ''' </summary>
    Private _Margen1_Ant As Double
    Private _Margen2_Ant As Double
    Private _Margen3_Ant As Double
    Private _Margen4_Ant As Double
    Private _Margen5_Ant As Double
    Private _Margen6_Ant As Double

    Private _Margen1 As Double
    Private _Margen2 As Double
    Private _Margen3 As Double
    Private _Margen4 As Double
    Private _Margen5 As Double
    Private _Margen6 As Double


    ''' <summary>
    ''' Like every property below, the setter is written before the getter; the order has no effect
    ''' on behavior.
    ''' </summary>
    Public Property Consecutivo As Long
        Set(ByVal Value As Long)
            _Consecutivo = Value
        End Set
        Get
            Return _Consecutivo
        End Get
    End Property

    Public Property EmpresaId As Integer
        Set(ByVal Value As Integer)
            _EmpresaId = Value
        End Set
        Get
            Return _EmpresaId
        End Get
    End Property

    Public Property BitacoraId As Integer
        Set(ByVal Value As Integer)
            _BitacoraId = Value
        End Set
        Get
            Return _BitacoraId
        End Get
    End Property

    Public Property DestalleId As Integer
        Set(ByVal Value As Integer)
            _DestalleId = Value
        End Set
        Get
            Return _DestalleId
        End Get
    End Property

    Public Property SucId As Integer
        Set(ByVal Value As Integer)
            _SucId = Value
        End Set
        Get
            Return _SucId
        End Get
    End Property

    Public Property ArticuloId As String
        Set(ByVal Value As String)
            _ArticuloId = Value
        End Set
        Get
            Return _ArticuloId
        End Get
    End Property

    Public Property Precio1_Ant As Double
        Set(ByVal Value As Double)
            _Precio1_Ant = Value
        End Set
        Get
            Return _Precio1_Ant
        End Get
    End Property

    Public Property Precio2_Ant As Double
        Set(ByVal Value As Double)
            _Precio2_Ant = Value
        End Set
        Get
            Return _Precio2_Ant
        End Get
    End Property

    Public Property Precio3_Ant As Double
        Set(ByVal Value As Double)
            _Precio3_Ant = Value
        End Set
        Get
            Return _Precio3_Ant
        End Get
    End Property

    Public Property Precio4_Ant As Double
        Set(ByVal Value As Double)
            _Precio4_Ant = Value
        End Set
        Get
            Return _Precio4_Ant
        End Get
    End Property

    Public Property Precio5_Ant As Double
        Set(ByVal Value As Double)
            _Precio5_Ant = Value
        End Set
        Get
            Return _Precio5_Ant
        End Get
    End Property

    Public Property Precio6_Ant As Double
        Set(ByVal Value As Double)
            _Precio6_Ant = Value
        End Set
        Get
            Return _Precio6_Ant
        End Get
    End Property

    Public Property Precio1 As Double
        Set(ByVal Value As Double)
            _Precio1 = Value
        End Set
        Get
            Return _Precio1
        End Get
    End Property

    Public Property Precio2 As Double
        Set(ByVal Value As Double)
            _Precio2 = Value
        End Set
        Get
            Return _Precio2
        End Get
    End Property

    Public Property Precio3 As Double
        Set(ByVal Value As Double)
            _Precio3 = Value
        End Set
        Get
            Return _Precio3
        End Get
    End Property

    Public Property Precio4 As Double
        Set(ByVal Value As Double)
            _Precio4 = Value
        End Set
        Get
            Return _Precio4
        End Get
    End Property

    Public Property Precio5 As Double
        Set(ByVal Value As Double)
            _Precio5 = Value
        End Set
        Get
            Return _Precio5
        End Get
    End Property

    Public Property Precio6 As Double
        Set(ByVal Value As Double)
            _Precio6 = Value
        End Set
        Get
            Return _Precio6
        End Get
    End Property

    Public Property Margen1_Ant As Double
        Set(ByVal Value As Double)
            _Margen1_Ant = Value
        End Set
        Get
            Return _Margen1_Ant
        End Get
    End Property

    Public Property Margen2_Ant As Double
        Set(ByVal Value As Double)
            _Margen2_Ant = Value
        End Set
        Get
            Return _Margen2_Ant
        End Get
    End Property

    Public Property Margen3_Ant As Double
        Set(ByVal Value As Double)
            _Margen3_Ant = Value
        End Set
        Get
            Return _Margen3_Ant
        End Get
    End Property

    Public Property Margen4_Ant As Double
        Set(ByVal Value As Double)
            _Margen4_Ant = Value
        End Set
        Get
            Return _Margen4_Ant
        End Get
    End Property

    Public Property Margen5_Ant As Double
        Set(ByVal Value As Double)
            _Margen5_Ant = Value
        End Set
        Get
            Return _Margen5_Ant
        End Get
    End Property

    Public Property Margen6_Ant As Double
        Set(ByVal Value As Double)
            _Margen6_Ant = Value
        End Set
        Get
            Return _Margen6_Ant
        End Get
    End Property

    Public Property Margen1 As Double
        Set(ByVal Value As Double)
            _Margen1 = Value
        End Set
        Get
            Return _Margen1
        End Get
    End Property

    Public Property Margen2 As Double
        Set(ByVal Value As Double)
            _Margen2 = Value
        End Set
        Get
            Return _Margen2
        End Get
    End Property

    Public Property Margen3 As Double
        Set(ByVal Value As Double)
            _Margen3 = Value
        End Set
        Get
            Return _Margen3
        End Get
    End Property

    Public Property Margen4 As Double
        Set(ByVal Value As Double)
            _Margen4 = Value
        End Set
        Get
            Return _Margen4
        End Get
    End Property

    Public Property Margen5 As Double
        Set(ByVal Value As Double)
            _Margen5 = Value
        End Set
        Get
            Return _Margen5
        End Get
    End Property

    Public Property Margen6 As Double
        Set(ByVal Value As Double)
            _Margen6 = Value
        End Set
        Get
            Return _Margen6
        End Get
    End Property

    ''' <summary>
    ''' Declared without an access modifier, so it is Public. Since Doubles and Integers already
    ''' start at 0, its main effect on a fresh instance is replacing Nothing in ArticuloId with an
    ''' empty string. On a reused instance it also clears every slot and key.
    ''' </summary>
    Sub Initialize()
        _Consecutivo = 0
        _EmpresaId = 0
        _BitacoraId = 0
        _DestalleId = 0
        _SucId = 0
        ' An empty string rather than Nothing, so string methods called on ArticuloId after
        ' Initialize do not throw.
        _ArticuloId = ""
        _Precio1_Ant = 0
        _Precio2_Ant = 0
        _Precio3_Ant = 0
        _Precio4_Ant = 0
        _Precio5_Ant = 0
        _Precio6_Ant = 0

        ' The plain Precio group is reset after its _Ant group, and the Margen groups follow the
        ' same pattern. Each line writes a separate field, so the order has no effect.
        _Precio1 = 0
        _Precio2 = 0
        _Precio3 = 0
        _Precio4 = 0
        _Precio5 = 0
        _Precio6 = 0

        _Margen1_Ant = 0
        _Margen2_Ant = 0
        _Margen3_Ant = 0
        _Margen4_Ant = 0
        _Margen5_Ant = 0
        _Margen6_Ant = 0

        _Margen1 = 0
        _Margen2 = 0
        _Margen3 = 0
        _Margen4 = 0
        _Margen5 = 0
        _Margen6 = 0
    End Sub
End Class
End Namespace
