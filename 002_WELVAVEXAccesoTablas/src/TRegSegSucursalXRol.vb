Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Links a role id to a branch given by Emp_Id and Suc_Id, with the date of the last update.
''' </summary>
Public Class TRegSegSucursalXRol
    'Sucursales que pueden utilizar los roles

    'Campos de la tabla

    '001  Rol_Id int(11) Yes
    '002  Emp_Id int(11) Yes
    '003  Suc_Id int(11) Yes
    '004  Fec_Actualizacion datetime Yes

    Private _Rol_Id As Integer
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Fec_Actualizacion As DateTime

    'Propiedades de la tabla

    ' 001  Rol_Id int(11) Yes
    Public Property Rol_Id() As Integer
        Get
            Return _Rol_Id
        End Get
        Set(ByVal Value As Integer)
            _Rol_Id = Value
        End Set
    End Property
    ' 002  Emp_Id int(11) Yes
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property
    ' 003  Suc_Id int(11) Yes
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal Value As Integer)
            _Suc_Id = Value
        End Set
    End Property
    ' 004  Fec_Actualizacion datetime Yes
    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets all three ids to 0 and the date to 1 January 1900. The date string is converted on
    ''' assignment.
    ''' </summary>
    Public Sub Initialize()
        _Rol_Id = 0
        _Emp_Id = 0
        _Suc_Id = 0
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
