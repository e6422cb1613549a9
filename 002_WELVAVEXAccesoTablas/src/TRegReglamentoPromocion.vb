' Represents one promotion rule: identifiers, a rule name and an ordering number, each passed
' through its property without checks. Initialize zeros the numbers and empties the name.
Namespace WELVAVEX.AccesoTablas
Public Class TRegReglamentoPromocion
    Private _Emp_Id As Integer
    Private _Regla_Id As Integer
    Private _Regla_Nombre As String
    ''' <summary>
    ''' Nothing here enforces unique or positive values. Every reset record has Orden 0, so sorting
    ''' reset records by it only produces ties.
    ''' </summary>
    Private _Orden As Integer
    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Regla_Id As Integer
        Get
            Return _Regla_Id
        End Get
        Set(value As Integer)
            _Regla_Id = value
        End Set
    End Property

    Public Property Regla_Nombre As String
        Get
            Return _Regla_Nombre
        End Get
        Set(value As String)
            _Regla_Nombre = value
        End Set
    End Property

    Public Property Orden As Integer
        Get
            Return _Orden
        End Get
        Set(value As Integer)
            _Orden = value
        End Set
    End Property

    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Regla_Id = 0
        Me._Regla_Nombre = ""
        Me._Orden = 0
    End Sub
End Class
End Namespace
