' Holds one cash register's status as a plain data holder. Each value lives in a private field
' behind a property whose getter returns it and whose setter stores the value unchanged, with no
' validation, trimming or derived values. Initialize is the only method and is what gives most
' fields known defaults. Until it runs, a new instance holds Nothing in its strings, zeros, False
' and Date's default of 0001-01-01 rather than 1900-01-01. Callers that test for the 1900 default
' should therefore call Initialize before filling the properties.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Snapshot of one register's connectivity: the register, its current Cierre, and the last Bit
''' entry with machine identifiers. Branch, chain and user names are carried alongside their ids.
''' </summary>
Public Class TRegAnalisisCajasOnLine
    ''' <summary>
    ''' Emp_Id, Suc_Id, Cadena_Id and Caja_Id together identify the register. The class keeps no
    ''' link between an id and its matching name field, so Suc_Nombre or Cadena_Nombre holds
    ''' whatever text the caller last assigned, regardless of the id.
    ''' </summary>
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Cadena_Id As Integer
    Private _Caja_Id As Integer
    Private _Caja_Activa As Boolean
    ''' <summary>
    ''' Cierre_Id and _Bit_Cierre_Id further down are stored separately and never compared here, so
    ''' detecting whether the last Bit entry belongs to the current Cierre is left to the caller.
    ''' </summary>
    Private _Cierre_Id As Integer
    Private _Cierre_Estado As String
    Private _Usuario_Id As Integer
    Private _Cierre_Fecha_Apertura As Date
    Private _Cierre_Fecha_Cierre As Date
    Private _Fecha_Ultima_Sincronizacion As Date
    Private _Analisis_Fecha_Ejecucion As Date
    Private _Estatus_Ultima_Sincronizacion As String
    ''' <summary>
    ''' The three machine identifiers are plain strings with no format checks, so any text the
    ''' caller supplies is kept exactly as given, including an empty string.
    ''' </summary>
    Private _Bit_MacAddress As String
    Private _Bit_IpAddress As String
    Private _Bit_ComputerName As String
    Private _Bit_Fecha As Date
    Private _Bit_Cierre_Id As Integer
    Private _Bit_Usuario_Id As Integer
    Private _Suc_Nombre As String
    Private _Suc_Tipo As String
    Private _Cadena_Nombre As String
    Private _Usuario_Nombre As String
    ''' <summary>
    ''' Minutos_Offline is Integer while Tiempo_Desconexion is Long. They are set independently, and
    ''' nothing here keeps them consistent.
    ''' </summary>
    Private _Minutos_Offline As Integer
    Private _Tiempo_Desconexion As Long

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Suc_Id As Integer
        Get
            Return _Suc_Id
        End Get
        Set(value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Public Property Suc_Nombre As String
        Get
            Return _Suc_Nombre
        End Get
        Set(value As String)
            _Suc_Nombre = value
        End Set
    End Property

    Public Property Suc_Tipo As String
        Get
            Return _Suc_Tipo
        End Get
        Set(value As String)
            _Suc_Tipo = value
        End Set
    End Property

    Public Property Cadena_Id As Integer
        Get
            Return _Cadena_Id
        End Get
        Set(value As Integer)
            _Cadena_Id = value
        End Set
    End Property

    Public Property Cadena_Nombre As String
        Get
            Return _Cadena_Nombre
        End Get
        Set(value As String)
            _Cadena_Nombre = value
        End Set
    End Property

    Public Property Caja_Id As Integer
        Get
            Return _Caja_Id
        End Get
        Set(value As Integer)
            _Caja_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Caja_Activa reads False both on a fresh instance and after Initialize, so False alone does
    ''' not show whether the value was ever loaded.
    ''' </summary>
    Public Property Caja_Activa As Boolean
        Get
            Return _Caja_Activa
        End Get
        Set(value As Boolean)
            _Caja_Activa = value
        End Set
    End Property

    Public Property Cierre_Id As Integer
        Get
            Return _Cierre_Id
        End Get
        Set(value As Integer)
            _Cierre_Id = value
        End Set
    End Property

    ''' <summary>
    ''' No set of allowed states is enforced; any string, including Nothing, is stored, and
    ''' Initialize resets it to "".
    ''' </summary>
    Public Property Cierre_Estado As String
        Get
            Return _Cierre_Estado
        End Get
        Set(value As String)
            _Cierre_Estado = value
        End Set
    End Property

    Public Property Usuario_Id As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(value As Integer)
            _Usuario_Id = value
        End Set
    End Property

    Public Property Usuario_Nombre As String
        Get
            Return _Usuario_Nombre
        End Get
        Set(value As String)
            _Usuario_Nombre = value
        End Set
    End Property

    Public Property Cierre_Fecha_Apertura As Date
        Get
            Return _Cierre_Fecha_Apertura
        End Get
        Set(value As Date)
            _Cierre_Fecha_Apertura = value
        End Set
    End Property

    Public Property Cierre_Fecha_Cierre As Date
        Get
            Return _Cierre_Fecha_Cierre
        End Get
        Set(value As Date)
            _Cierre_Fecha_Cierre = value
        End Set
    End Property

    ''' <summary>
    ''' Minutos_Offline accepts any Integer, including negative values, and nothing recalculates it
    ''' when the date properties change.
    ''' </summary>
    Public Property Minutos_Offline As Integer
        Get
            Return _Minutos_Offline
        End Get
        Set(value As Integer)
            _Minutos_Offline = value
        End Set
    End Property

    Public Property Fecha_Ultima_Sincronizacion As Date
        Get
            Return _Fecha_Ultima_Sincronizacion
        End Get
        Set(value As Date)
            _Fecha_Ultima_Sincronizacion = value
        End Set
    End Property

    Public Property Analisis_Fecha_Ejecucion As Date
        Get
            Return _Analisis_Fecha_Ejecucion
        End Get
        Set(value As Date)
            _Analisis_Fecha_Ejecucion = value
        End Set
    End Property

    Public Property Estatus_Ultima_Sincronizacion As String
        Get
            Return _Estatus_Ultima_Sincronizacion
        End Get
        Set(value As String)
            _Estatus_Ultima_Sincronizacion = value
        End Set
    End Property

    Public Property Bit_MacAddress As String
        Get
            Return _Bit_MacAddress
        End Get
        Set(value As String)
            _Bit_MacAddress = value
        End Set
    End Property

    Public Property Bit_IpAddress As String
        Get
            Return _Bit_IpAddress
        End Get
        Set(value As String)
            _Bit_IpAddress = value
        End Set
    End Property

    Public Property Bit_ComputerName As String
        Get
            Return _Bit_ComputerName
        End Get
        Set(value As String)
            _Bit_ComputerName = value
        End Set
    End Property

    Public Property Bit_Fecha As Date
        Get
            Return _Bit_Fecha
        End Get
        Set(value As Date)
            _Bit_Fecha = value
        End Set
    End Property

    Public Property Bit_Cierre_Id As Integer
        Get
            Return _Bit_Cierre_Id
        End Get
        Set(value As Integer)
            _Bit_Cierre_Id = value
        End Set
    End Property

    Public Property Bit_Usuario_Id As Integer
        Get
            Return _Bit_Usuario_Id
        End Get
        Set(value As Integer)
            _Bit_Usuario_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Tiempo_Desconexion is a Long, so it can hold values beyond Integer's range of about 2.1
    ''' billion that Minutos_Offline cannot.
    ''' </summary>
    Public Property Tiempo_Desconexion As Long
        Get
            Return _Tiempo_Desconexion
        End Get
        Set(value As Long)
            _Tiempo_Desconexion = value
        End Set
    End Property

    ''' <summary>
    ''' Resets to zeros, empty strings, False and the 1900-01-01 date. Suc_Tipo and
    ''' Estatus_Ultima_Sincronizacion are not assigned here, so they keep their previous values, or
    ''' Nothing on a fresh instance. Check them for Nothing before use.
    ''' </summary>
    Public Sub Initialize()
        ' Initialize overwrites fields in place and returns nothing, so one instance can be reset
        ' and reused for the next register. It does not create new objects.
        _Emp_Id = 0
        _Suc_Id = 0
        _Cadena_Id = 0
        _Caja_Id = 0
        _Caja_Activa = False
        _Cierre_Id = 0
        _Cierre_Estado = ""
        _Usuario_Id = 0
        ' All five date fields share the 1900-01-01 default. A difference between any present date
        ' and this default exceeds 60 million minutes, so test for the default before computing
        ' elapsed times.
        _Cierre_Fecha_Apertura = "1900/01/01"
        _Cierre_Fecha_Cierre = "1900/01/01"
        _Fecha_Ultima_Sincronizacion = "1900/01/01"
        _Analisis_Fecha_Ejecucion = "1900/01/01"
        ' Network and machine fields reset to empty strings rather than Nothing.
        _Bit_MacAddress = ""
        _Bit_IpAddress = ""
        _Bit_ComputerName = ""
        ' Bit_Fecha is reset together with the other Bit fields, so after Initialize an empty
        ' machine name pairs with the 1900 date rather than with a real timestamp.
        _Bit_Fecha = "1900/01/01"
        _Bit_Cierre_Id = 0
        _Bit_Usuario_Id = 0
        ' Branch, chain and user names become "" while their ids become 0, so a caller can test
        ' either the name or the id for the unset case.
        _Suc_Nombre = ""
        _Cadena_Nombre = ""
        _Usuario_Nombre = ""
        ' Both offline measures are zeroed here, so they agree at 0 right after Initialize. After
        ' that, each keeps whatever its own setter last received; for example, setting
        ' Tiempo_Desconexion to 90 leaves Minutos_Offline at 0.
        _Minutos_Offline = 0
        _Tiempo_Desconexion = 0
    End Sub
End Class
End Namespace
