' Records when Tabla_Nombre was last synchronized for one Caja_Id in a Suc_Id of a company.
' Callers set the properties. Initialize resets the keys to 0, the table name to empty text and
' the date to a fixed placeholder before the instance is reused.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSincronizaTablasCaja

    ' [ Private Members ]
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Caja_Id As Integer
    ''' <summary>
    ''' Held as free text. The class does not check it against any list of tables.
    ''' </summary>
    Private _Tabla_Nombre As String
    Private _Fecha_Sincroniza As DateTime
    Sub New()
    End Sub

    ' [ Properties ]
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Public Property Caja_Id() As Integer
        Get
            Return _Caja_Id
        End Get
        Set(ByVal value As Integer)
            _Caja_Id = value
        End Set
    End Property

    Public Property Tabla_Nombre() As String
        Get
            Return _Tabla_Nombre
        End Get
        Set(ByVal value As String)
            _Tabla_Nombre = value
        End Set
    End Property

    Public Property Fecha_Sincroniza() As DateTime
        Get
            Return _Fecha_Sincroniza
        End Get
        Set(ByVal value As DateTime)
            _Fecha_Sincroniza = value
        End Set
    End Property

    ' [ Methods ]

    '  Initialize: Initializes the record object.
    Sub Initialize()
        ' Assigning Nothing sets the three Integer keys to 0.
        _Emp_Id = Nothing
        _Suc_Id = Nothing
        _Caja_Id = Nothing
        _Tabla_Nombre = ""
        ' A fixed placeholder date, parsed from a string at run time, that marks a record with no
        ' synchronization time set.
        _Fecha_Sincroniza = CType("1900/01/01", Date)
    End Sub ' Initialize

End Class
End Namespace
