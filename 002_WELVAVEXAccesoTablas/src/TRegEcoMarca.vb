' Holds one Marca row keyed by Emp_Id and Marca_Id, with a Nombre and an Estado string, through
' plain pass-through properties.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoMarca
    Private _Emp_Id As Integer
    Private _Marca_Id As Integer
    Private _Nombre As String
    Private _Estado As String
    Private _Fec_Actualizacion As DateTime

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Marca_Id() As Integer
        Get
            Return _Marca_Id
        End Get
        Set(ByVal value As Integer)
            _Marca_Id = value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
        End Set
    End Property

    ''' <summary>
    ''' Estado is free text, and the class does not restrict which values it can hold.
    ''' </summary>
    Public Property Estado() As String
        Get
            Return _Estado
        End Get
        Set(ByVal value As String)
            _Estado = value
        End Set
    End Property

    ''' <summary>
    ''' Resets the values behind the four properties, so an instance can be refilled for another
    ''' row.
    ''' </summary>
    Sub Initialize()
        _Emp_Id = 0
        _Marca_Id = 0
        _Nombre = ""
        _Estado = ""
    End Sub
End Class
End Namespace
