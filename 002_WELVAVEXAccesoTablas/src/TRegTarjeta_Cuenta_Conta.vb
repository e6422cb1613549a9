' Pairs a card, through Tarjeta_id, with an accounting account for one company and Cadena_id,
' using private fields behind pass-through properties. It has the same layout as
' TRegImpuesto_Cuenta_Conta, minus the Tipo field. The audit dates and users are plain values that
' the caller fills in, and Initialize returns them to 1900-01-01 and 0.
Namespace WELVAVEX.AccesoTablas
Public Class TRegTarjeta_Cuenta_Conta
    Private _Emp_id As Integer
    Private _Cadena_id As Integer
    Private _Tarjeta_id As Integer
    ''' <summary>
    ''' Cuenta_Nombre is stored separately from Cuenta_Conta, and nothing here derives one from the
    ''' other, so changing the account means setting both.
    ''' </summary>
    Private _Cuenta_Conta As String
    Private _Cuenta_Nombre As String
    Private _Fecha_Crea As Date
    ''' <summary>
    ''' User ids are 64-bit Long, while the key ids above are 32-bit Integer.
    ''' </summary>
    Private _Usuario_Crea As Long
    Private _Fecha_Modifica As Date
    Private _Usuario_Modifica As Long
    Private _Fec_Actualizacion As Date

    Public Property Emp_id As Integer
        Set(value As Integer)
            _Emp_id = value
        End Set

        Get
            Return _Emp_id
        End Get
    End Property
    Public Property Cadena_id As Integer
        Set(value As Integer)
            _Cadena_id = value
        End Set

        Get
            Return _Cadena_id
        End Get
    End Property

    Public Property Tarjeta_id As Integer
        Set(value As Integer)
            _Tarjeta_id = value
        End Set

        Get
            Return _Tarjeta_id
        End Get
    End Property
    Public Property Cuenta_Conta As String
        Set(value As String)
            _Cuenta_Conta = value
        End Set

        Get
            Return _Cuenta_Conta
        End Get
    End Property
    Public Property Cuenta_Nombre As String
        Set(value As String)
            _Cuenta_Nombre = value
        End Set

        Get
            Return _Cuenta_Nombre
        End Get
    End Property
    Public Property Fecha_Crea As Date
        Set(value As Date)
            _Fecha_Crea = value
        End Set

        Get
            Return _Fecha_Crea
        End Get
    End Property
    Public Property Usuario_Crea As Long
        Set(value As Long)
            _Usuario_Crea = value
        End Set

        Get
            Return _Usuario_Crea
        End Get
    End Property
    Public Property Fecha_Modifica As Date
        Set(value As Date)
            _Fecha_Modifica = value
        End Set

        Get
            Return _Fecha_Modifica
        End Get
    End Property
    Public Property Usuario_Modifica As Long
        Set(value As Long)
            _Usuario_Modifica = value
        End Set

        Get
            Return _Usuario_Modifica
        End Get
    End Property
    Public Property Fec_Actualizacion As Date
        Set(value As Date)
            _Fec_Actualizacion = value
        End Set

        Get
            Return _Fec_Actualizacion
        End Get
    End Property
    Public Sub Initialize()
        _Emp_id = 0
        _Cadena_id = 0
        _Tarjeta_id = 0
        _Cuenta_Conta = ""
        _Cuenta_Nombre = ""
        ' Fecha_Crea, Fecha_Modifica and Fec_Actualizacion each reset to 1900-01-01, and the
        ' caller must stamp real dates when a row is created or modified.
        _Fecha_Crea = CDate("1900/01/01")
        _Usuario_Crea = 0
        _Fecha_Modifica = CDate("1900/01/01")
        _Usuario_Modifica = 0
        _Fec_Actualizacion = CDate("1900/01/01")
    End Sub
End Class
End Namespace
