' Describes one lot of an article: its lot code, whether and when it expires, the days to expiry
' and the stock on hand. An error flag and a message travel alongside the data. Defaults come from
' field initializers, so a new instance is ready without any reset call.
Namespace WELVAVEX.AccesoTablas
Public Class TRegLoteArticulo

    Private _Articulo_Id As String = ""
    Private _Lote As String = ""
    Private _Vence As Boolean = False
    Private _Dias_Vence As Int32 = 0
    ''' <summary>
    ''' VB date literals are always read as month/day/year regardless of culture, so this value is
    ''' January 1, 1900.
    ''' </summary>
    Private _Fecha_Vencimiento As DateTime = #1/1/1900#
    ''' <summary>
    ''' Decimal keeps exact base-ten quantities, so fractional stock such as 2.5 units is stored
    ''' without binary rounding.
    ''' </summary>
    Private _Existencia As Decimal = 0
    Private _Hubo_Error As Boolean = False
    Private _Mensaje_Error As String = ""

    Public Property Articulo_Id As String
        Get
            Return _Articulo_Id
        End Get
        Set(value As String)
            _Articulo_Id = value
        End Set
    End Property

    Public Property Lote As String
        Get
            Return _Lote
        End Get
        Set(value As String)
            _Lote = value
        End Set
    End Property

    Public Property Vence As Boolean
        Get
            Return _Vence
        End Get
        Set(value As Boolean)
            _Vence = value
        End Set
    End Property

    Public Property Dias_Vence As Integer
        Get
            Return _Dias_Vence
        End Get
        Set(value As Integer)
            _Dias_Vence = value
        End Set
    End Property

    Public Property Fecha_Vencimiento As Date
        Get
            Return _Fecha_Vencimiento
        End Get
        Set(value As Date)
            _Fecha_Vencimiento = value
        End Set
    End Property

    Public Property Existencia As Decimal
        Get
            Return _Existencia
        End Get
        Set(value As Decimal)
            _Existencia = value
        End Set
    End Property

    Public Property Hubo_Error As Boolean
        Get
            Return _Hubo_Error
        End Get
        Set(value As Boolean)
            _Hubo_Error = value
        End Set
    End Property

    Public Property Mensaje_Error As String
        Get
            Return _Mensaje_Error
        End Get
        Set(value As String)
            _Mensaje_Error = value
        End Set
    End Property
End Class
End Namespace
