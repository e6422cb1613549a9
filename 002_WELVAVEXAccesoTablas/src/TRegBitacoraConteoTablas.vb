' Records one table count comparison for a company, a branch and a register: the table name, an
' online count, a local count and a status text. The class only stores these values. Comparing the
' counts and changing Estado are left to callers. Initialize marks a fresh record with the status
' "PEN" and the 1900 sentinel date.
Namespace WELVAVEX.AccesoTablas
Public Class TRegBitacoraConteoTablas
    Private _Emp_id As Integer

    Private _Suc_id As Integer

    Private _Caja_id As Integer

    Private _Tabla As String

    ''' <summary>
    ''' Conteo_Online and Conteo_Local are independent Integer fields, and nothing here checks that
    ''' they match. For example, 120 online and 118 local are both stored as given.
    ''' </summary>
    Private _Conteo_Online As Integer

    Private _Conteo_Local As Integer

    Private _Estado As String

    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(value As Integer)
            _Emp_id = value
        End Set
    End Property

    Public Property Suc_id() As Integer
        Get
            Return _Suc_id
        End Get
        Set(value As Integer)
            _Suc_id = value
        End Set
    End Property

    Public Property Caja_id() As Integer
        Get
            Return _Caja_id
        End Get
        Set(value As Integer)
            _Caja_id = value
        End Set
    End Property

    Public Property Tabla() As String
        Get
            Return _Tabla
        End Get
        Set(value As String)
            _Tabla = value
        End Set
    End Property

    Public Property Conteo_Local() As Integer
        Get
            Return _Conteo_Local
        End Get
        Set(value As Integer)
            _Conteo_Local = value
        End Set
    End Property

    Public Property Conteo_Online() As Integer
        Get
            Return _Conteo_Online
        End Get
        Set(value As Integer)
            _Conteo_Online = value
        End Set
    End Property

    Public Property Estado() As String
        Get
            Return _Estado
        End Get
        Set(value As String)
            _Estado = value
        End Set
    End Property


    ''' <summary>
    ''' This field is declared apart from the others but is reset together with them in Initialize.
    ''' </summary>
    Private _Bitacora_Conteo_Tablas_Fec_Actualizacion As DateTime

    Public Property Bitacora_Conteo_Tablas_Fec_Actualizacion() As DateTime
        Get
            Return _Bitacora_Conteo_Tablas_Fec_Actualizacion
        End Get
        Set(value As DateTime)
            _Bitacora_Conteo_Tablas_Fec_Actualizacion = value
        End Set
    End Property


    Public Sub Initialize()
        _Emp_id = 0
        _Suc_id = 0
        _Caja_id = 0
        _Tabla = ""
        _Conteo_Online = 0
        _Conteo_Local = 0
        ' "PEN" is the only non-empty default in this class, so any record that passes through
        ' Initialize carries it until a caller sets Estado.
        _Estado = "PEN"
        ' VB's implicit String-to-Date conversion turns the literal into 1 January 1900, the value
        ' used here for "not set".
        _Bitacora_Conteo_Tablas_Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
