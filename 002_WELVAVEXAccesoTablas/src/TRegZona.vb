' Holds one zone record, made up of company and zone keys, a name, a description and an update
' timestamp, each exposed through a plain get/set property.
Namespace WELVAVEX.AccesoTablas
Public Class TRegZona
    Private _Emp_Id As Integer
    Private _Zona_Id As Integer
    Private _Nombre As String
    Private _Descripcion As String
    ''' <summary>
    ''' _Fec_Actualizacion does not change when other properties are set, so callers must set it
    ''' themselves.
    ''' </summary>
    Private _Fec_Actualizacion As DateTime

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property


    Public Property Zona_Id As Integer
        Get
            Return _Zona_Id
        End Get
        Set(ByVal Value As Integer)
            _Zona_Id = Value
        End Set
    End Property


    Public Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property


    Public Property Descripcion As String
        Get
            Return _Descripcion
        End Get
        Set(ByVal Value As String)
            _Descripcion = Value
        End Set
    End Property


    Public Property Fec_Actualizacion As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets all five fields so the instance can be reused. Strings become empty rather than
    ''' Nothing, and the timestamp becomes 1 January 1900.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Zona_Id = 0
        _Nombre = ""
        _Descripcion = ""
        _Fec_Actualizacion = CDate("1900/01/01")
    End Sub

End Class
End Namespace
