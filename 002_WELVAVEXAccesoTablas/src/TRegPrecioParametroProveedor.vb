' Links a company to a provider through an Integer Emp_Id and a Long Prov_Id, which the properties
' store and return unchanged. Initialize zeroes both before reuse.
Namespace WELVAVEX.AccesoTablas
Public Class TRegPrecioParametroProveedor

#Region "Variables Locales"

    Private _Emp_Id As Integer
    Private _Prov_Id As Long

#End Region

#Region "Propiedades"
    Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Property Prov_Id() As Long
        Get
            Return _Prov_Id
        End Get
        Set(ByVal value As Long)
            _Prov_Id = value
        End Set
    End Property

#End Region

    Public Sub Initialize()
        _Emp_Id = 0
        _Prov_Id = 0
    End Sub

End Class
End Namespace
