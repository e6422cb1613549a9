' Holds one movement-type record: keys, a name, an integer code, the flags Estadistica,
' InterBodega, Suma_Inventario and Tipo_Mov_Merma, an update timestamp and an auto-implemented
' Activo property. The properties only store values. Nothing keeps the integer Tipo_Movimiento
' consistent with the Boolean flags.
Namespace WELVAVEX.AccesoTablas
Public Class TRegTipoMovimiento
    Private _Emp_Id As Integer
    Private _Tipo_Id As Integer
    Private _Nombre As String
    Private _Estadistica As Boolean
    ''' <summary>
    ''' _Tipo_Movimiento is an Integer code stored alongside the Boolean flags. The class does not
    ''' derive the code from the flags or the flags from the code.
    ''' </summary>
    Private _Tipo_Movimiento As Integer
    Private _InterBodega As Boolean
    Private _Suma_Inventario As Boolean
    ''' <summary>
    ''' _Tipo_Mov_Merma is declared with the other fields even though its property comes last, and
    ''' Initialize still resets it.
    ''' </summary>
    Private _Tipo_Mov_Merma As Boolean
    Private _Fec_Actualizacion As DateTime


    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property


    Public Property Tipo_Id As Integer
        Get
            Return _Tipo_Id
        End Get
        Set(ByVal Value As Integer)
            _Tipo_Id = Value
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


    Public Property Estadistica As Boolean
        Get
            Return _Estadistica
        End Get
        Set(ByVal Value As Boolean)
            _Estadistica = Value
        End Set
    End Property


    Public Property Tipo_Movimiento As Integer
        Get
            Return _Tipo_Movimiento
        End Get
        Set(ByVal Value As Integer)
            _Tipo_Movimiento = Value
        End Set
    End Property


    Public Property InterBodega As Boolean
        Get
            Return _InterBodega
        End Get
        Set(ByVal Value As Boolean)
            _InterBodega = Value
        End Set
    End Property


    Public Property Suma_Inventario As Boolean
        Get
            Return _Suma_Inventario
        End Get
        Set(ByVal Value As Boolean)
            _Suma_Inventario = Value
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

    ''' <summary>
    ''' Uses a lowercase value parameter, unlike the other setters, but behaves the same way by
    ''' storing the value unchanged.
    ''' </summary>
    Public Property Tipo_Mov_Merma As Boolean
        Get
            Return _Tipo_Mov_Merma
        End Get
        Set(ByVal value As Boolean)
            _Tipo_Mov_Merma = value
        End Set
    End Property


    ''' <summary>
    ''' Resets the nine private fields. The auto-implemented Activo property is not touched, so it
    ''' keeps its last value, or False on a new instance.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Tipo_Id = 0
        _Nombre = ""
        _Estadistica = False
        _Tipo_Movimiento = 0
        _InterBodega = False
        _Suma_Inventario = False
        _Fec_Actualizacion = CDate("1900/01/01")
        _Tipo_Mov_Merma = False
    End Sub

    ' Members part 011 (TTipoMovimiento) reads and writes.
    Public Property Activo As Boolean
End Class
End Namespace
