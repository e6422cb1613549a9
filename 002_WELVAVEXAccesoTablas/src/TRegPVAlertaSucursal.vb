' Holds one row linking an alert to a branch through Alerta_Id and Sucursal_Id, with its own Id,
' an Activo flag and an update date, each behind a plain read/write property. Initialize sets all
' five fields back to zero, False or 1 January 1900, so calling it before filling the record
' leaves every field defined.
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas

Public Class TRegPVAlertaSucursal
    '-------------------------------------------- VARIABLES PRIVADAS
    Private _Id As Integer
    Private _Alerta_Id As Integer
    Private _Sucursal_Id As Integer
    Private _Fecha_Actualizacion As DateTime
    ''' <summary>
    ''' Activo belongs to this link row and is separate from the Activa flag on the alert record
    ''' itself.
    ''' </summary>
    Private _Activo As Boolean
    '-------------------------------------------- PROPIEDADES PUBLICAS
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal Value As Integer)
            _Id = Value
        End Set
    End Property
    Public Property Alerta_Id() As Integer
        Get
            Return _Alerta_Id
        End Get
        Set(ByVal Value As Integer)
            _Alerta_Id = Value
        End Set
    End Property
    Public Property Sucursal_Id() As Integer
        Get
            Return _Sucursal_Id
        End Get
        Set(ByVal Value As Integer)
            _Sucursal_Id = Value
        End Set
    End Property
    Public Property Fecha_Actualizacion() As DateTime
        Get
            Return _Fecha_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            _Fecha_Actualizacion = Value
        End Set
    End Property
    Public Property Activo() As Boolean
        Get
            Return _Activo
        End Get
        Set(ByVal Value As Boolean)
            _Activo = Value
        End Set
    End Property
    '-------------------------------------------- METODOS PUBLICOS
    Public Sub Initialize()
        _Id = 0
        _Alerta_Id = 0
        _Sucursal_Id = 0
        _Fecha_Actualizacion = CType("1900/01/01", DateTime)
        _Activo = False
    End Sub
End Class


End Namespace
