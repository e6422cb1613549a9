' Describes a price list by company and list id, with a name, a Desde/Hasta validity range and an
' Activa flag; Initialize clears it to zeros, an empty name, both dates at the 1900 sentinel and
' Activa False.
Namespace WELVAVEX.AccesoTablas
Public Class TRegListaPrecios
    Private _Emp_Id As Integer
    Private _ListaP_Id As Integer

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property

    Public Property ListaP_Id() As Integer
        Get
            Return _ListaP_Id
        End Get
        Set(ByVal Value As Integer)
            _ListaP_Id = Value
        End Set
    End Property

    Private _Nombre As String

    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property

    ''' <summary>
    ''' Desde and Hasta are stored as given. No check orders them or ties Activa to the current
    ''' date, so a list can be Activa with Hasta already past.
    ''' </summary>
    Private _Desde As DateTime

    Public Property Desde() As DateTime
        Get
            Return _Desde
        End Get
        Set(ByVal Value As DateTime)
            _Desde = Value
        End Set
    End Property

    Private _Hasta As DateTime

    Public Property Hasta() As DateTime
        Get
            Return _Hasta
        End Get
        Set(ByVal Value As DateTime)
            _Hasta = Value
        End Set
    End Property

    Private _Activa As Boolean

    Public Property Activa() As Boolean
        Get
            Return _Activa
        End Get
        Set(ByVal Value As Boolean)
            _Activa = Value
        End Set
    End Property


    ''' <summary>
    ''' Resets all six fields; Activa becomes False even if it was True before.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _ListaP_Id = 0
        _Nombre = ""
        ' Both dates become 1 January 1900 through VB's implicit String-to-Date conversion.
        _Desde = "1900/01/01"
        _Hasta = "1900/01/01"
        _Activa = False
    End Sub


End Class
End Namespace
