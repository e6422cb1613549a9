' Holds one row linking a card, by its String MonederoTarj_Id, to a Laboratorio within a company,
' together with an MTXL_Tarjeta value and an update time. Properties pass values through
' unchanged. Initialize clears the text fields, zeroes the ids and stamps MTXL_Fec_Actualizacion
' with Now.
Imports WELVAVEX.AccesoTablas

Namespace WELVAVEX.AccesoTablas
Public Class TRegMonederoTarjetaXLaboratorio
    '============================================
    ' Monedero Tarjeta Laboratorio Table Structure 
    ' ======================================================================
    Private _Emp_Id As Integer
    Private _MonederoTarj_Id As String
    Private _Laboratorio_Id As Integer
    Private _MTXL_Tarjeta As String
    Private _MTXL_Fec_Actualizacion As DateTime

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(Value As Integer)
            _Emp_Id = Value
        End Set
    End Property
    Public Property MonederoTarj_Id() As String
        Get
            Return _MonederoTarj_Id
        End Get
        Set(Value As String)
            _MonederoTarj_Id = Value
        End Set
    End Property
    Public Property Laboratorio_Id() As Integer
        Get
            Return _Laboratorio_Id
        End Get
        Set(Value As Integer)
            _Laboratorio_Id = Value
        End Set
    End Property
    Public Property MTXL_Tarjeta() As String
        Get
            Return _MTXL_Tarjeta
        End Get
        Set(Value As String)
            _MTXL_Tarjeta = Value
        End Set
    End Property
    Public Property MTXL_Fec_Actualizacion() As DateTime
        Get
            Return _MTXL_Fec_Actualizacion
        End Get
        Set(Value As DateTime)
            _MTXL_Fec_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' No constructor runs this, so before a call the two strings are Nothing and the date is
    ''' DateTime.MinValue.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _MonederoTarj_Id = ""
        _Laboratorio_Id = 0
        _MTXL_Tarjeta = ""
        _MTXL_Fec_Actualizacion = Now()
    End Sub
End Class
End Namespace
