' Holds one record's values in private fields exposed through read/write properties, and
' Initialize resets every field to a fixed baseline. The properties add no checks or conversions,
' so any value a caller assigns is stored and returned unchanged, including Nothing for the
' strings. Calling Initialize before filling the record gives zeros, empty strings and 1 January
' 1900 in place of the language defaults: Nothing for strings and 0001-01-01 for dates.
Namespace WELVAVEX.AccesoTablas
Public Class TRegAsiento_Definicion
    ''' <summary>
    ''' Declared Int64 while the property uses Long; both names denote the same 64-bit type, so the
    ''' getter and setter need no conversion, and the same holds for the other Int64 fields here.
    ''' </summary>
    Private _Consecutivo As Int64
    Private _Emp_id As Integer
    Private _Suc_id As Integer
    Private _Tipo As String
    Private _Asiento_Cuenta_id As String
    Private _TipoCTa As Int64
    Private _Cuenta_Conta As String
    Private _Cuenta_Conta_Nombre As String
    Private _DEBCRE As String
    Private _Usuario_Crea As Int64
    Private _Fecha_Crea As Date
    Private _Usuario_Modifica As Int64
    Private _Fecha_Modifica As Date

    Public Property Consecutivo As Long
        Get
            Return _Consecutivo
        End Get
        Set(value As Long)
            _Consecutivo = value
        End Set
    End Property

    Public Property Emp_id As Integer
        Get
            Return _Emp_id
        End Get
        Set(value As Integer)
            _Emp_id = value
        End Set
    End Property

    Public Property Suc_id As Integer
        Get
            Return _Suc_id
        End Get
        Set(value As Integer)
            _Suc_id = value
        End Set
    End Property

    Public Property Tipo As String
        Get
            Return _Tipo
        End Get
        Set(value As String)
            _Tipo = value
        End Set
    End Property

    Public Property Asiento_Cuenta_id As String
        Get
            Return _Asiento_Cuenta_id
        End Get
        Set(value As String)
            _Asiento_Cuenta_id = value
        End Set
    End Property

    Public Property TipoCTa As Long
        Get
            Return _TipoCTa
        End Get
        Set(value As Long)
            _TipoCTa = value
        End Set
    End Property

    Public Property Cuenta_Conta As String
        Get
            Return _Cuenta_Conta
        End Get
        Set(value As String)
            _Cuenta_Conta = value
        End Set
    End Property

    Public Property Cuenta_Conta_Nombre As String
        Get
            Return _Cuenta_Conta_Nombre
        End Get
        Set(value As String)
            _Cuenta_Conta_Nombre = value
        End Set
    End Property

    ''' <summary>
    ''' Any string is accepted, including empty text or Nothing; no set of allowed values is
    ''' enforced for DEBCRE.
    ''' </summary>
    Public Property DEBCRE As String
        Get
            Return _DEBCRE
        End Get
        Set(value As String)
            _DEBCRE = value
        End Set
    End Property

    Public Property Usuario_Crea As Long
        Get
            Return _Usuario_Crea
        End Get
        Set(value As Long)
            _Usuario_Crea = value
        End Set
    End Property

    Public Property Fecha_Crea As Date
        Get
            Return _Fecha_Crea
        End Get
        Set(value As Date)
            _Fecha_Crea = value
        End Set
    End Property

    Public Property Usuario_Modifica As Long
        Get
            Return _Usuario_Modifica
        End Get
        Set(value As Long)
            _Usuario_Modifica = value
        End Set
    End Property

    Public Property Fecha_Modifica As Date
        Get
            Return _Fecha_Modifica
        End Get
        Set(value As Date)
            _Fecha_Modifica = value
        End Set
    End Property

    ''' <summary>
    ''' Resets all thirteen fields. Numbers become 0. Strings become empty text, so they can be
    ''' compared or concatenated without a Nothing check. Both dates become 1 January 1900 rather
    ''' than the Date default.
    ''' </summary>
    Sub Initialize()
        _Consecutivo = 0
        _Emp_id = 0
        _Suc_id = 0
        _Tipo = ""
        _Asiento_Cuenta_id = ""
        _TipoCTa = 0
        _Cuenta_Conta = ""
        _Cuenta_Conta_Nombre = ""
        _DEBCRE = ""
        _Usuario_Crea = 0
        ' CDate converts the text to a date when the code runs. Both reset dates use this same
        ' literal, so code that checks whether a date was ever set must compare against
        ' 1900-01-01, not against Date.MinValue.
        _Fecha_Crea = CDate("1900/01/01")
        _Usuario_Modifica = 0
        _Fecha_Modifica = CDate("1900/01/01")
    End Sub
End Class
End Namespace
