' Holds one branch assignment of a Monedero plan: the company, plan and Sucursal ids, a sequence
' number, an Activo flag and an update date. Properties map straight onto private fields.
' Initialize zeroes the ids, clears Activo and sets the date to 1 January 1900.
Imports WELVAVEX.AccesoTablas

Namespace WELVAVEX.AccesoTablas
Public Class TRegMonederoPlanSucursal
    '============================================
    ' ======================================================================
    Private _Empresa_Id As Integer
    Private _Monedero_Id As Integer
    Private _Sucursal_Id As Integer
   
    Private _Fecha_Actualizacion As DateTime
    Private _Consecutivo As Integer
    ''' <summary>
    ''' Activo is False both before and after Initialize, so a branch entry counts as inactive until
    ''' a caller sets it True.
    ''' </summary>
    Private _Activo As Boolean
    Public Property Empresa_Id() As Integer
        Get
            Return _Empresa_Id
        End Get
        Set(Value As Integer)
            _Empresa_Id = Value
        End Set
    End Property
    Public Property Monedero_Id() As Integer
        Get
            Return _Monedero_Id
        End Get
        Set(Value As Integer)
            _Monedero_Id = Value
        End Set
    End Property
    Public Property Sucursal_Id() As Integer
        Get
            Return _Sucursal_Id
        End Get
        Set(Value As Integer)
            _Sucursal_Id = Value
        End Set
    End Property

    Public Property Fecha_Actualizacion() As DateTime
        Get
            Return _Fecha_Actualizacion
        End Get
        Set(Value As DateTime)
            _Fecha_Actualizacion = Value
        End Set
    End Property
    Public Property Consecutivo() As Integer
        Get
            Return _Consecutivo
        End Get
        Set(Value As Integer)
            _Consecutivo = Value
        End Set
    End Property
    '================================
    Public Property Activo() As Boolean
        Get
            Return _Activo
        End Get
        Set(Value As Boolean)
            _Activo = Value
        End Set
    End Property
    '=======
    Public Sub Initialize()
        ' There is no constructor in the class, so these defaults apply only once Initialize runs.
        ' The date comes from converting the text "1900/01/01" to a DateTime.
        _Empresa_Id = 0
        _Monedero_Id = 0
        _Sucursal_Id = 0
        _Fecha_Actualizacion = "1900/01/01"
        _Consecutivo = 0
        _Activo = False
    End Sub

End Class
End Namespace
