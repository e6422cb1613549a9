' Record of one incidence for a company branch. It holds the user both as a text identifier and as
' a numeric id, a state from the EstadoIncidencia enumeration, and entry and exit timestamps.
' Initialize sets the state to EstadoIncidencia.Ingreso and both timestamps to a fixed default
' date parsed by CDate. The six auto-implemented properties at the end are outside Initialize and
' keep their earlier values on a reused instance.
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
Public Class TRegIncidencia
    Private _Emp_id As Integer
    Private _Suc_id As Integer
    Private _Usuario_Identificador As String
    Private _Inc_id As Integer
    Private _Estado As EstadoIncidencia
    Private _Fecha_Ingreso As DateTime
    Private _Usuario_id As Integer
    Private _Fecha_Salida As DateTime

    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(ByVal value As Integer)
            _Emp_id = value
        End Set
    End Property

    Public Property Suc_id() As Integer
        Get
            Return _Suc_id
        End Get
        Set(ByVal value As Integer)
            _Suc_id = value
        End Set
    End Property

    Public Property Inc_id() As Integer
        Get
            Return _Inc_id
        End Get
        Set(ByVal value As Integer)
            _Inc_id = value
        End Set
    End Property

    Public Property Usuario_Identificador() As String
        Get
            Return _Usuario_Identificador
        End Get
        Set(ByVal value As String)
            _Usuario_Identificador = value
        End Set
    End Property

    Public Property Estado() As EstadoIncidencia
        Get
            Return _Estado
        End Get
        Set(ByVal value As EstadoIncidencia)
            _Estado = value
        End Set
    End Property

    Public Property Fecha_Ingreso() As DateTime
        Get
            Return _Fecha_Ingreso
        End Get
        Set(ByVal value As DateTime)
            _Fecha_Ingreso = value
        End Set
    End Property

    Public Property Usuario_id() As Integer
        Get
            Return _Usuario_id
        End Get
        Set(ByVal value As Integer)
            _Usuario_id = value
        End Set
    End Property

    Public Property Fecha_Salida() As DateTime
        Get
            Return _Fecha_Salida
        End Get
        Set(ByVal value As DateTime)
            _Fecha_Salida = value
        End Set
    End Property

    Public Sub Initialize()
        _Emp_id = 0
        _Suc_id = 0
        _Inc_id = 0
        _Usuario_Identificador = ""
        _Estado = EstadoIncidencia.Ingreso
        ' Both timestamps get the same parsed default. Test for an unset date against this value:
        ' comparing a DateTime with Nothing tests for DateTime.MinValue, which this default is
        ' not.
        _Fecha_Ingreso = CDate("1900/01/01")
        _Usuario_id = 0
        _Fecha_Salida = CDate("1900/01/01")
    End Sub

    ' Members part 011 (TIncidencia) reads and writes.
    Public Property Caja As Integer
    ''' <summary>
    ''' Neither this property nor the other auto-implemented ones in this group are reset by
    ''' Initialize; they are 0 or Nothing only on a new instance.
    ''' </summary>
    Public Property Empleado_Id As Integer
    Public Property Modulo As Integer
    Public Property Param_Modulo As Integer
    Public Property Param_Usuario As String
    Public Property Tipo_Validacion As Integer
End Class
End Namespace
