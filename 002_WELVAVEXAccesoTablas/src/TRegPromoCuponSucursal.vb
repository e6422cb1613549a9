' Holds one link between a coupon promotion and a branch for a company, with an active flag and an
' update date.
Namespace WELVAVEX.AccesoTablas
Public Class TRegPromoCuponSucursal
    Private _Emp_Id As Integer
    Private _Promocion_Id As Integer
    Private _Sucursal_Id As Integer
    Private _Fecha_Actualizacion As Date
    Private _Activo As Boolean
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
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
    Public Property Fecha_Actualizacion() As Date
        Get
            Return _Fecha_Actualizacion
        End Get
        Set(ByVal value As Date)
            _Fecha_Actualizacion = value
        End Set
    End Property 
    Public Property Activo() As Boolean
        Get
            Return _Activo
        End Get
        Set(value As Boolean)
            _Activo = value
        End Set
    End Property
    ''' <summary>
    ''' Resets the ids to 0, Activo to False and the date to midnight of January 1, 1900, by
    ''' implicit conversion of the string.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Promocion_Id = 0
        _Sucursal_Id = 0
        _Activo = False 
        _Fecha_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
