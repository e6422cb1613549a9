' Holds one link from a promotion to a customer type: its own Id, the promotion key, an Integer
' type, the type name, an update stamp and an Activo flag. The type number and the name are
' independent fields. Initialize resets all six fields and leaves Activo False, so a reset link is
' inactive.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Links a promotion to one customer type. There is no Initialize, so Activo starts False,
''' Tipo_Cliente_Nombre starts as Nothing and Fec_Actualizacion starts at 0001-01-01.
''' </summary>
Public Class TRegPromocionPatrocinadorCuponTipoCliente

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

    Private _Tipo_Cliente As Integer
    ''' <summary>
    ''' An Integer with no range check; 0 is both the default and the reset value, so it cannot mark
    ''' an unset type.
    ''' </summary>
    Public Property Tipo_Cliente() As Integer
        Get
            Return _Tipo_Cliente
        End Get
        Set(ByVal Value As Integer)
            _Tipo_Cliente = Value
        End Set
    End Property

    Private _Tipo_Cliente_Nombre As String
    Public Property Tipo_Cliente_Nombre() As String
        Get
            Return _Tipo_Cliente_Nombre
        End Get
        Set(ByVal Value As String)
            _Tipo_Cliente_Nombre = Value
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

    Private _Activo As Boolean
    ''' <summary>
    ''' This Activo belongs to this record alone. Unlike TRegPromocionVolumenTipoCliente, this class
    ''' has no Emp_Id or Consecutivo.
    ''' </summary>
    Public Property Activo() As Boolean
        Get
            Return _Activo
        End Get
        Set(ByVal Value As Boolean)
            _Activo = Value
        End Set
    End Property

#End Region

    ' Members part 011 (TPromocionPatrocinadorCuponTipoCliente) reads and writes.
    Public Sub Initialize()
        ' Initialize only assigns values. Tipo_Cliente_Nombre becomes "" instead of Nothing, and
        ' the stamp becomes 1900-01-01.
        _Id = 0
        _Promocion_Id = 0
        _Tipo_Cliente = 0
        _Tipo_Cliente_Nombre = ""
        _Fec_Actualizacion = CDate("1900/01/01")
        _Activo = False
    End Sub
End Class
End Namespace
