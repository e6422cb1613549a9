' Holds one pair of Emp_Id and Usuario_Id plus an update date, with the same layout and reset
' behaviour as TRegSegEmpresaXRol but with Usuario_Id in place of Rol_Id.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSegEmpresaXUsuario

    Private _Emp_Id As Int32
    Public Property Emp_Id() As Int32
        Get
            Return _Emp_Id
        End Get
        Set(value As Int32)
            _Emp_Id = value
        End Set
    End Property

    Private _Usuario_Id As Int32
    Public Property Usuario_Id() As Int32
        Get
            Return _Usuario_Id
        End Get
        Set(value As Int32)
            _Usuario_Id = value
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

        _Emp_Id = 0
        _Usuario_Id = 0

        ' A new instance holds Date.MinValue here; only Initialize moves it to 1 January 1900.
        _Fec_Actualizacion = "1900/01/01"


    End Sub


End Class
End Namespace
