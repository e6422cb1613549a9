' Carries one company-level setting made of an Integer Emp_Id and a Long DefDesc_Id, both exposed
' as public properties with no checks. Initialize puts both back to 0 so a reused instance keeps
' nothing from its last use.
Namespace WELVAVEX.AccesoTablas
Public Class TRegPrecioParametroCosto

#Region "Variables Locales"

    Private _Emp_Id As Integer
    Private _DefDesc_Id As Long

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

    Property DefDesc_Id() As Long
        Get
            Return _DefDesc_Id
        End Get
        Set(ByVal value As Long)
            _DefDesc_Id = value
        End Set
    End Property


#End Region

    Public Sub Initialize()
        _Emp_Id = 0
        _DefDesc_Id = 0

    End Sub

End Class
End Namespace
