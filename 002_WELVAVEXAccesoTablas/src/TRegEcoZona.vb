' Holds one zone record: Emp_Id, a center id exposed as CallCenter_Id, a Zona_Id and a
' Descripcion. Initialize resets the three ids to 0 and the description to "".
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoZona
    Private _Emp_Id As Integer
    Private _CC_Id As Integer
    Private _Zona_Id As Integer
    Private _Descripcion As String

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    ''' <summary>
    ''' The property name differs from its field: CallCenter_Id reads and writes _CC_Id.
    ''' </summary>
    Public Property CallCenter_Id() As Integer
        Get
            Return _CC_Id
        End Get
        Set(ByVal value As Integer)
            _CC_Id = value
        End Set
    End Property

    Public Property Zona_Id() As Integer
        Get
            Return _Zona_Id
        End Get
        Set(ByVal value As Integer)
            _Zona_Id = value
        End Set
    End Property

    Public Property Descripcion() As String
        Get
            Return _Descripcion
        End Get
        Set(ByVal value As String)
            _Descripcion = value
        End Set
    End Property

    Public Sub Initialize()
        _Emp_Id = 0
        _CC_Id = 0
        _Zona_Id = 0
        _Descripcion = ""
    End Sub
End Class
End Namespace
