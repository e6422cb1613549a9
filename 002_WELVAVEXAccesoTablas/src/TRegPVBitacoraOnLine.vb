' Holds one entry of integer ids, an Int64 Cierre_id, a state string, three machine-identifying
' strings and a timestamp, as read-write properties. Property names carry no underscore and each
' backing field adds one. Initialize blanks the ids and strings and stamps Bit_Fecha with the
' current local time, so the entry's time is the moment Initialize runs, not the moment the entry
' is stored elsewhere.
Namespace WELVAVEX.AccesoTablas
Public Class TRegPVBitacoraOnLine

    Private _Emp_id As Int32
    Public Property Emp_id() As Int32
        Get
            Return _Emp_id
        End Get
        Set(value As Int32)
            _Emp_id = value
        End Set
    End Property

    Private _Suc_id As Int32
    Public Property Suc_id() As Int32
        Get
            Return _Suc_id
        End Get
        Set(value As Int32)
            _Suc_id = value
        End Set
    End Property

    Private _Caja_id As Int32
    Public Property Caja_id() As Int32
        Get
            Return _Caja_id
        End Get
        Set(value As Int32)
            _Caja_id = value
        End Set
    End Property

    Private _Usuario_id As Int32
    Public Property Usuario_id() As Int32
        Get
            Return _Usuario_id
        End Get
        Set(value As Int32)
            _Usuario_id = value
        End Set
    End Property

    ''' <summary>
    ''' Int64, unlike the Int32 ids beside it, so it holds values beyond 2,147,483,647.
    ''' </summary>
    Private _Cierre_id As Int64
    Public Property Cierre_id() As Int64
        Get
            Return _Cierre_id
        End Get
        Set(value As Int64)
            _Cierre_id = value
        End Set
    End Property

    Private _Cierre_Estado As String
    Public Property Cierre_Estado() As String
        Get
            Return _Cierre_Estado
        End Get
        Set(value As String)
            _Cierre_Estado = value
        End Set
    End Property

    Private _Bit_MacAddress As String
    Public Property Bit_MacAddress() As String
        Get
            Return _Bit_MacAddress
        End Get
        Set(value As String)
            _Bit_MacAddress = value
        End Set
    End Property

    Private _Bit_IpAddress As String
    Public Property Bit_IpAddress() As String
        Get
            Return _Bit_IpAddress
        End Get
        Set(value As String)
            _Bit_IpAddress = value
        End Set
    End Property

    Private _Bit_ComputerName As String
    Public Property Bit_ComputerName() As String
        Get
            Return _Bit_ComputerName
        End Get
        Set(value As String)
            _Bit_ComputerName = value
        End Set
    End Property

    ''' <summary>
    ''' DateTime keeps the time of day; a new instance holds DateTime.MinValue here until Initialize
    ''' or the setter runs.
    ''' </summary>
    Private _Bit_Fecha As DateTime
    Public Property Bit_Fecha() As DateTime
        Get
            Return _Bit_Fecha
        End Get
        Set(value As DateTime)
            _Bit_Fecha = value
        End Set
    End Property

    Public Sub Initialize()
        _Emp_id = 0
        _Suc_id = 0
        _Caja_id = 0
        _Usuario_id = 0
        _Cierre_id = 0
        _Cierre_Estado = ""
        _Bit_MacAddress = ""
        _Bit_IpAddress = ""
        _Bit_ComputerName = ""
        ' Now is local time at the call, so calling Initialize twice on one instance moves the
        ' timestamp; set Bit_Fecha after Initialize to record a different time.
        _Bit_Fecha = Now
    End Sub

End Class
End Namespace
