' Holds one named type for a company: the integer company id, a string ID and a name, each behind
' a pass-through property.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSAPTipoAsiento
    Private _Emp_id As Integer
    Private _ID As String
    Private _Nombre As String

    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(value As Integer)
            _Emp_id = value
        End Set
    End Property

    ''' <summary>
    ''' The key is a String, so "01" and "1" are different IDs.
    ''' </summary>
    Public Property ID() As String
        Get
            Return _ID
        End Get
        Set(value As String)
            _ID = value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            _Nombre = value
        End Set
    End Property

End Class
End Namespace
