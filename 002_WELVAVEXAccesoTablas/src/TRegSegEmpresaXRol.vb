' Holds one pair of Rol_Id and Emp_Id plus an update date, as read-write properties over private
' fields; Initialize sets both ids to 0 and the date to 1900-01-01.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSegEmpresaXRol

    Private _Rol_Id As Int32
    Public Property Rol_Id() As Int32
        Get
            Return _Rol_Id
        End Get
        Set(value As Int32)
            _Rol_Id = value
        End Set
    End Property

    Private _Emp_Id As Int32
    Public Property Emp_Id() As Int32
        Get
            Return _Emp_Id
        End Get
        Set(value As Int32)
            _Emp_Id = value
        End Set
    End Property

    Private _Fec_Actualizacion As Date
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property


    Public Sub Initialize()

        _Rol_Id = 0
        _Emp_Id = 0

        ' The literal becomes a Date through implicit conversion, giving midnight on 1 January
        ' 1900.
        _Fec_Actualizacion = "1900/01/01"
    End Sub


End Class
End Namespace
