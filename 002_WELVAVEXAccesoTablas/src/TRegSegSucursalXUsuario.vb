' Holds one link between a Usuario_Id, an Emp_Id and a Suc_Id, with its update date. Callers fill
' the properties and call Initialize to blank them.
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
Public Class TRegSegSucursalXUsuario
    Private _Usuario_Id As Integer
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Fec_Actualizacion As Date

    Public Property Usuario_Id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal value As Integer)
            _Usuario_Id = value
        End Set
    End Property
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property

    ''' <summary>
    ''' Without this call the fields start at 0 and Date.MinValue (1 Jan 0001). Initialize uses 1
    ''' Jan 1900 as the blank date instead.
    ''' </summary>
    Public Sub Initialize()
        _Usuario_Id = 0
        _Emp_Id = 0
        _Suc_Id = 0
        _Fec_Actualizacion = CDate("1900/01/01")
    End Sub

End Class
End Namespace
