' Holds the header of a Bitacora whose rows are TRegAxSBitacoraPrecioDetalle objects kept in the
' Detalle list. The header also carries a user, a date, XML text, an Estado code, and a reversion
' date and user. The properties pass values straight through without checks. Initialize sets
' Estado to "AP", both dates to a fixed 1900 date, and Detalle to Nothing.
Namespace WELVAVEX.AccesoTablas
Public Class TRegAxSBitacoraPrecioEncabezado
    Private _BitacoraId As Integer
    Private _Emp_Id As Integer
    Private _Usuario_Id As Long
    Private _Fecha As Date
    Private _XML As String
    Private _Estado As String
    Private _Fecha_Reversion As Date
    Private _Usuario_Reversion As Long
    ''' <summary>
    ''' Detalle is Nothing both on a new instance and after Initialize, so callers must assign a
    ''' List before adding rows or enumerating it.
    ''' </summary>
    Private _Detalle As List(Of TRegAxSBitacoraPrecioDetalle)

    Public Property BitacoraId As Integer
        Set(ByVal Value As Integer)
            _BitacoraId = Value
        End Set
        Get
            Return _BitacoraId
        End Get
    End Property

    Public Property Emp_Id As Integer
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
        Get
            Return _Emp_Id
        End Get
    End Property

    Public Property Usuario_Id As Integer
        Set(ByVal Value As Integer)
            _Usuario_Id = Value
        End Set
        Get
            Return _Usuario_Id
        End Get
    End Property

    Public Property Fecha As Date
        Set(ByVal Value As Date)
            _Fecha = Value
        End Set
        Get
            Return _Fecha
        End Get
    End Property

    Public Property XML As String
        Set(ByVal Value As String)
            _XML = Value
        End Set
        Get
            Return _XML
        End Get
    End Property

    Public Property Estado As String
        Set(ByVal Value As String)
            _Estado = Value
        End Set
        Get
            Return _Estado
        End Get
    End Property

    Public Property Fecha_Reversion As Date
        Set(ByVal Value As Date)
            _Fecha_Reversion = Value
        End Set
        Get
            Return _Fecha_Reversion
        End Get
    End Property

    Public Property Usuario_Reversion As Long
        Set(ByVal Value As Long)
            _Usuario_Reversion = Value
        End Set
        Get
            Return _Usuario_Reversion
        End Get
    End Property

    Public Property Detalle As List(Of TRegAxSBitacoraPrecioDetalle)
        Set(ByVal Value As List(Of TRegAxSBitacoraPrecioDetalle))
            _Detalle = Value
        End Set
        Get
            Return _Detalle
        End Get
    End Property

    Public Sub Initialize()
        _BitacoraId = 0
        _Emp_Id = 0
        _Usuario_Id = 0
        ' Implicit conversion turns the string into the Date 1 January 1900. Fecha_Reversion
        ' receives the same value, so the two dates cannot be told apart after a reset.
        _Fecha = "1900/01/01"
        _XML = ""
        ' Estado starts at the fixed code "AP" rather than an empty string, so a reset header
        ' carries that code until a caller changes it.
        _Estado = "AP"
        _Fecha_Reversion = "1900/01/01"
        _Usuario_Reversion = 0
        _Detalle = Nothing
    End Sub

End Class
End Namespace
