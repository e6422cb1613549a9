' Records one logged exchange with a Monedero web service, tied to a document through Emp_Id,
' TipoDoc_id, Suc_Id, Caja_Id, Documento_Id, Documento_Tipo and Detalle_Id, plus the card id. It
' keeps the request date, consecutive and state, and the response date and text, as plain
' properties with no checks. Each field is set independently, so the request part and the response
' part can be filled at different times. Initialize gives every field a value, so nothing reads
' back as Nothing.
Imports System.Data.SqlClient
Namespace WELVAVEX.AccesoTablas
Public Class TRegMonederoWSBitacora
    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Private _TipoDoc_id As Integer
    Public Property TipoDoc_id() As Integer
        Get
            Return _TipoDoc_id
        End Get
        Set(value As Integer)
            _TipoDoc_id = value
        End Set
    End Property
    Private _Suc_Id As Integer
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(value As Integer)
            _Suc_Id = value
        End Set
    End Property
    Private _Caja_Id As Integer
    Public Property Caja_Id() As Integer
        Get
            Return _Caja_Id
        End Get
        Set(value As Integer)
            _Caja_Id = value
        End Set
    End Property
    Private _Documento_Id As Integer
    Public Property Documento_Id() As Integer
        Get
            Return _Documento_Id
        End Get
        Set(value As Integer)
            _Documento_Id = value
        End Set
    End Property
    Private _Documento_Tipo As String
    Public Property Documento_Tipo() As String
        Get
            Return _Documento_Tipo
        End Get
        Set(value As String)
            _Documento_Tipo = value
        End Set
    End Property
    Private _Detalle_Id As Integer
    Public Property Detalle_Id() As Integer
        Get
            Return _Detalle_Id
        End Get
        Set(value As Integer)
            _Detalle_Id = value
        End Set
    End Property
    ''' <summary>
    ''' The card id is a String, so leading zeros and non-digit characters are kept exactly as
    ''' given.
    ''' </summary>
    Private _MonederoTarj_id As String
    Public Property MonederoTarj_id() As String
        Get
            Return _MonederoTarj_id
        End Get
        Set(value As String)
            _MonederoTarj_id = value
        End Set
    End Property
    Private _Monedero_WS_Fecha As Date
    Public Property Monedero_WS_Fecha() As Date
        Get
            Return _Monedero_WS_Fecha
        End Get
        Set(value As Date)
            _Monedero_WS_Fecha = value
        End Set
    End Property
    ''' <summary>
    ''' The consecutive is text, not a number, so values such as 007 and 7 stay distinct.
    ''' </summary>
    Private _Monedero_WS_Consecutivo As String
    Public Property Monedero_WS_Consecutivo() As String
        Get
            Return _Monedero_WS_Consecutivo
        End Get
        Set(value As String)
            _Monedero_WS_Consecutivo = value
        End Set
    End Property
    Private _Monedero_WS_Estado As String
    Public Property Monedero_WS_Estado() As String
        Get
            Return _Monedero_WS_Estado
        End Get
        Set(value As String)
            _Monedero_WS_Estado = value
        End Set
    End Property
    Private _Monedero_WS_Respuesta_Fecha As Date
    Public Property Monedero_WS_Respuesta_Fecha() As Date
        Get
            Return _Monedero_WS_Respuesta_Fecha
        End Get
        Set(value As Date)
            _Monedero_WS_Respuesta_Fecha = value
        End Set
    End Property
    Private _Monedero_WS_Respuesta As String
    Public Property Monedero_WS_Respuesta() As String
        Get
            Return _Monedero_WS_Respuesta
        End Get
        Set(value As String)
            _Monedero_WS_Respuesta = value
        End Set
    End Property
    ''' <summary>
    ''' Call before filling a new log entry: without it the strings are Nothing and both dates are
    ''' Date.MinValue.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _TipoDoc_id = 0
        _Suc_Id = 0
        _Caja_Id = 0
        _Documento_Id = 0
        _Documento_Tipo = ""
        _Detalle_Id = 0
        _MonederoTarj_id = ""
        ' Both dates come from the 1900/01/01 literal through implicit String-to-Date conversion,
        ' which needs Option Strict Off.
        _Monedero_WS_Fecha = "1900/01/01"
        _Monedero_WS_Consecutivo = ""
        _Monedero_WS_Estado = ""
        _Monedero_WS_Respuesta_Fecha = "1900/01/01"
        _Monedero_WS_Respuesta = ""
    End Sub

End Class
End Namespace
