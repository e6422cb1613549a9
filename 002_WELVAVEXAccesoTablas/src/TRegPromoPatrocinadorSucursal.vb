' Represents one link between a Promocion_Id and a Sucursal_Id within a company, with an update
' timestamp and an Activo flag. Callers set the properties. Initialize puts the record back to
' zeros, False and a fixed placeholder date before the instance is reused.
Namespace WELVAVEX.AccesoTablas
Public Class TRegPromoPatrocinadorSucursal
    ' [ Private Members ]
    Private _Emp_Id             As Integer
    Private _Promocion_Id       As Integer
    Private _Sucursal_Id        As Integer
    ''' <summary>
    ''' Initialize sets this to a fixed early date built from a string literal, not to
    ''' DateTime.MinValue.
    ''' </summary>
    Private _Fecha_Actualizacion As DateTime
    Private _Activo             As Boolean


    ' [ Constructors ]
    Public Sub New()

    End Sub

    ' [ Properties ]
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Promocion_Id() As Integer
        Get
            Return _Promocion_Id
        End Get
        Set(ByVal value As Integer)
            _Promocion_Id = value
        End Set
    End Property

    Public Property Sucursal_Id() As Integer
        Get
            Return _Sucursal_Id
        End Get
        Set(ByVal value As Integer)
            _Sucursal_Id = value
        End Set
    End Property

    Public Property Fecha_Actualizacion() As DateTime
        Get
            Return _Fecha_Actualizacion
        End Get
        Set(ByVal value As DateTime)
            _Fecha_Actualizacion = value
        End Set
    End Property

    Public Property Activo() As Boolean
        Get
            Return _Activo
        End Get
        Set(ByVal value As Boolean)
            _Activo = value
        End Set
    End Property
    ' [ Methods ]

    '  Initialize: Initializes the record object.
    Sub Initialize()
        ' Assigning Nothing to the Integer and Boolean fields gives 0 and False, so a freshly
        ' initialized record reads as inactive. The auto-implemented Id property is not touched
        ' here and keeps its previous value.
        _Emp_Id             = Nothing
        _Promocion_Id       = Nothing
        _Sucursal_Id        = Nothing
        _Activo             = Nothing

        ' The string is converted to a Date at run time by VB's string-to-Date conversion, and
        ' this yields the same placeholder date on every call.
        _Fecha_Actualizacion = CType("1900/01/01", Date)

    End Sub ' Initialize

    ' Members part 011 (TPromoPatrocinadorSucursal) reads and writes.
    Public Property Id As Integer
End Class
End Namespace
