' Holds one sponsor promotion record: coupon quantity and limit, minimum purchase amount, minimum
' sponsor count, a date range, a start and end time, and seven day flags. It also carries a count
' of missing sponsors and an error message. Every property is a plain read/write over its field
' with no checks. Initialize resets every field except FaltantesPatrocinadores, so a reused
' instance keeps that count from before.
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Control de los registros de la tabla PromocionPatrocinador
''' </summary>
Public Class TRegPromocionPatrocinador
    '-------------------------------------------- VARIABLES PRIVADAS
    Private _Emp_Id As Integer
    Private _Promocion_Id As Integer
    Private _Nombre As String
    ''' <summary>
    ''' The counts are Long, so values beyond the Integer range are accepted. The minimum purchase
    ''' amount is a Double, so comparing money against it is subject to binary floating-point
    ''' rounding.
    ''' </summary>
    Private _Cantidad_Cupones As Long
    Private _Min_Monto_Compra As Double
    Private _Min_Patrocinadores As Long
    ''' <summary>
    ''' Limite_Cupones is text rather than a number and defaults to an empty string, so callers must
    ''' parse it or compare it as a string.
    ''' </summary>
    Private _Limite_Cupones As String
    Private _Fecha_Inicio As Date
    Private _Fecha_Final As Date
    Private _Hora_Inicio As Date
    Private _Hora_Final As Date
    Private _Dia1 As Boolean
    Private _Dia2 As Boolean
    Private _Dia3 As Boolean
    Private _Dia4 As Boolean
    Private _Dia5 As Boolean
    Private _Dia6 As Boolean
    Private _Dia7 As Boolean
    Private _Fec_Actualizacion As Date
    ''' <summary>
    ''' FaltantesPatrocinadores and Msg_Error have no counterpart in the coupon record. Both have
    ''' plain setters, and Initialize resets only Msg_Error.
    ''' </summary>
    Private _FaltantesPatrocinadores As Long
    Private _Msg_Error As String
    '-------------------------------------------- PROPIEDADES PUBLICAS
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Public Property Promocion_Id() As Integer
        Get
            Return _Promocion_Id
        End Get
        Set(ByVal value As Integer)
            _Promocion_Id = value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
        End Set
    End Property
    Public Property Cantidad_Cupones() As Long
        Get
            Return _Cantidad_Cupones
        End Get
        Set(ByVal value As Long)
            _Cantidad_Cupones = value
        End Set
    End Property
    Public Property Min_Monto_Compra() As Double
        Get
            Return _Min_Monto_Compra
        End Get
        Set(ByVal value As Double)
            _Min_Monto_Compra = value
        End Set
    End Property
    Public Property Min_Patrocinadores() As Long
        Get
            Return _Min_Patrocinadores
        End Get
        Set(ByVal value As Long)
            _Min_Patrocinadores = value
        End Set
    End Property
    Public Property Limite_Cupones() As String
        Get
            Return _Limite_Cupones
        End Get
        Set(ByVal value As String)
            _Limite_Cupones = value
        End Set
    End Property
    Public Property Fecha_Inicio() As Date
        Get
            Return _Fecha_Inicio
        End Get
        Set(ByVal value As Date)
            _Fecha_Inicio = value
        End Set
    End Property
    Public Property Fecha_Final() As Date
        Get
            Return _Fecha_Final
        End Get
        Set(ByVal value As Date)
            _Fecha_Final = value
        End Set
    End Property
    Public Property Hora_Inicio() As Date
        Get
            Return _Hora_Inicio
        End Get
        Set(ByVal value As Date)
            _Hora_Inicio = value
        End Set
    End Property
    Public Property Hora_Final() As Date
        Get
            Return _Hora_Final
        End Get
        Set(ByVal value As Date)
            _Hora_Final = value
        End Set
    End Property
    Public Property Dia1() As Boolean
        Get
            Return _Dia1
        End Get
        Set(ByVal value As Boolean)
            _Dia1 = value
        End Set
    End Property
    Public Property Dia2() As Boolean
        Get
            Return _Dia2
        End Get
        Set(ByVal value As Boolean)
            _Dia2 = value
        End Set
    End Property
    Public Property Dia3() As Boolean
        Get
            Return _Dia3
        End Get
        Set(ByVal value As Boolean)
            _Dia3 = value
        End Set
    End Property
    Public Property Dia4() As Boolean
        Get
            Return _Dia4
        End Get
        Set(ByVal value As Boolean)
            _Dia4 = value
        End Set
    End Property
    Public Property Dia5() As Boolean
        Get
            Return _Dia5
        End Get
        Set(ByVal value As Boolean)
            _Dia5 = value
        End Set
    End Property
    Public Property Dia6() As Boolean
        Get
            Return _Dia6
        End Get
        Set(ByVal value As Boolean)
            _Dia6 = value
        End Set
    End Property
    Public Property Dia7() As Boolean
        Get
            Return _Dia7
        End Get
        Set(ByVal value As Boolean)
            _Dia7 = value
        End Set
    End Property
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property
    Public Property FaltantesPatrocinadores() As Long
        Get
            Return _FaltantesPatrocinadores
        End Get
        Set(value As Long)
            _FaltantesPatrocinadores = value
        End Set
    End Property

    Public Property Msg_Error() As String
        Get
            Return _Msg_Error
        End Get
        Set(value As String)
            _Msg_Error = value
        End Set
    End Property
    '-------------------------------------------- METODOS PUBLICOS
    Public Sub Initialize()
        _Emp_Id = 0
        _Promocion_Id = 0
        _Nombre = ""
        _Cantidad_Cupones = 0
        _Min_Monto_Compra = 0
        _Min_Patrocinadores = 0
        _Limite_Cupones = ""
        ' Assigning a string literal to a Date field relies on implicit conversion, which compiles
        ' only with Option Strict Off and runs VB's string-to-date conversion at run time. The
        ' text "1900/01/01" gives midnight on 1 January 1900, the same default the other records
        ' use.
        _Fecha_Inicio = "1900/01/01"
        _Fecha_Final = "1900/01/01"
        _Hora_Inicio = "1900/01/01"
        _Hora_Final = "1900/01/01"
        ' All seven day flags start at False, so a reset record has no day enabled.
        _Dia1 = False
        _Dia2 = False
        _Dia3 = False
        _Dia4 = False
        _Dia5 = False
        _Dia6 = False
        _Dia7 = False
        _Fec_Actualizacion = "1900/01/01"
        ' Initialize ends without touching _FaltantesPatrocinadores. A fresh instance has 0 there,
        ' while one reused after an earlier load keeps the old count.
        _Msg_Error = ""
    End Sub
End Class
End Namespace
