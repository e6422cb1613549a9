' Holds one coupon promotion record: company and coupon ids, a name, a numeric Cupon_Tipo and a
' text Tipo, a date range, a start and end time, and seven day flags. The properties store and
' return their fields without validation. Initialize zeroes the ids, empties the strings, clears
' all seven day flags and sets the five date fields to 1 January 1900. It leaves the two auto
' properties at the end untouched.
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas
Public Class TRegPromocionCupon
    '-------------------------------------------- VARIABLES PRIVADAS
    Private _Emp_Id As Integer
    Private _Promocion_Cupon_Id As Integer
    Private _Nombre As String
    ''' <summary>
    ''' Cupon_Tipo (Integer) and Tipo (String) are independent fields, and setting one never updates
    ''' the other.
    ''' </summary>
    Private _Cupon_Tipo As Integer
    Private _Tipo As String
    Private _Fecha_Inicio As Date
    Private _Fecha_Final As Date
    ''' <summary>
    ''' Hora_Inicio and Hora_Final each hold a full date and time. After Initialize both are
    ''' midnight on 1 January 1900, so the start and end times are equal.
    ''' </summary>
    Private _Hora_Inicio As Date
    Private _Hora_Final As Date
    ''' <summary>
    ''' There are seven separate day flags with no array behind them. All are False after
    ''' Initialize, so a freshly reset record has no day set.
    ''' </summary>
    Private _Dia1 As Boolean
    Private _Dia2 As Boolean
    Private _Dia3 As Boolean
    Private _Dia4 As Boolean
    Private _Dia5 As Boolean
    Private _Dia6 As Boolean
    Private _Dia7 As Boolean
    Private _Fec_Actualizacion As Date
    '-------------------------------------------- PROPIEDADES PUBLICAS
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Public Property Promocion_Cupon_Id() As Integer
        Get
            Return _Promocion_Cupon_Id
        End Get
        Set(ByVal value As Integer)
            _Promocion_Cupon_Id = value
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
    Public Property Cupon_Tipo() As Integer
        Get
            Return _Cupon_Tipo
        End Get
        Set(ByVal value As Integer)
            _Cupon_Tipo = value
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
    Public Property Tipo() As String
        Get
            Return _Tipo
        End Get
        Set(ByVal value As String)
            _Tipo = value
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
    '-------------------------------------------- METODOS PUBLICOS
    Public Sub Initialize()
        _Emp_Id = 0
        _Promocion_Cupon_Id = 0
        _Nombre = ""
        _Tipo = ""
        _Cupon_Tipo = 0
        ' New DateTime(1900, 1, 1) builds the date from numbers, so unlike the string conversions
        ' in the alert classes, the result cannot depend on the current culture's date format.
        _Fecha_Inicio = New DateTime(1900, 1, 1)
        _Fecha_Final = New DateTime(1900, 1, 1)
        _Hora_Inicio = New DateTime(1900, 1, 1)
        _Hora_Final = New DateTime(1900, 1, 1)
        _Dia1 = False
        _Dia2 = False
        _Dia3 = False
        _Dia4 = False
        _Dia5 = False
        _Dia6 = False
        _Dia7 = False
        _Fec_Actualizacion = New DateTime(1900, 1, 1)
    End Sub
    ' Members part 011 (TPromocionCupon) reads and writes.
    Public Property Promocion_Aplica_Cliente As Boolean
    ''' <summary>
    ''' Like Promocion_Aplica_Cliente above, this auto property is not reset by Initialize: a new
    ''' instance starts at False, and a reused one keeps its last value.
    ''' </summary>
    Public Property Promocion_Aplica_Tipo_Cliente As Boolean
End Class
End Namespace
