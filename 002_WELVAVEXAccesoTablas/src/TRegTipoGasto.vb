' Holds one TRegTipoGasto record: an Emp_id and TipoGasto_id pair with a Nombre, each read and
' written directly.
Namespace WELVAVEX.AccesoTablas
Public Class TRegTipoGasto

    Private _Emp_id As Integer
    Private _TipoGasto_id As Integer
    Private _Nombre As String
    Public Property Emp_id() As Integer
        Get
            Return Me._Emp_id
        End Get

        Set(ByVal value As Integer)
            Me._Emp_id = value
        End Set
    End Property

    Public Property TipoGasto_id() As Integer
        Get
            Return Me._TipoGasto_id
        End Get

        Set(ByVal value As Integer)
            Me._TipoGasto_id = value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get

        Set(ByVal value As String)
            Me._Nombre = value
        End Set
    End Property
    ''' <summary>
    ''' Zeroes both IDs and sets Nombre to empty text so it is not Nothing.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_id = 0
        Me._TipoGasto_id = 0
        Me._Nombre = ""

    End Sub
End Class
End Namespace
