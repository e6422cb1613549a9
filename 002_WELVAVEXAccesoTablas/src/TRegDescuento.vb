' Holds one discount definition. It carries ids, a name and amount, a date range and a time range,
' seven day flags, and a global flag with a branch list string. It also carries a sales
' percentage, an age in days, a DataSet of related data and a set of Aplica_ flags and Monto_
' amounts. Properties pass values straight through except Dias_Antig, which converts between a
' Double property and an Integer field. Initialize resets the fields it names, but the
' auto-property Aplica_Marca_Comercial is declared after it, is not reset and keeps its value
' across resets.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
Public Class TRegDescuento
    'Declaraciones Locales
    Private _Emp_Id As Integer
    Private _Descuento_Id As Integer
    Private _Tipo_Id As Integer
    Private _Nombre As String
    Private _Monto As Double
    Private _Fecha_Inicio As Date
    Private _Fecha_Final As Date
    ''' <summary>
    ''' Hora_Inicio and Hora_Final are full Date values. After Initialize both hold 1 January 1900
    ''' at 00:00, the same value as the two dates, so an empty time range and a midnight-to-midnight
    ''' range read the same.
    ''' </summary>
    Private _Hora_Inicio As Date
    Private _Hora_Final As Date
    ''' <summary>
    ''' These are seven independent Boolean flags. No property ties them to one another or to the
    ''' date range, and all are False after Initialize.
    ''' </summary>
    Private _Dia1 As Boolean
    Private _Dia2 As Boolean
    Private _Dia3 As Boolean
    Private _Dia4 As Boolean
    Private _Dia5 As Boolean
    Private _Dia6 As Boolean
    Private _Dia7 As Boolean
    Private _DescGlobal As Boolean
    ''' <summary>
    ''' _Sucursales is a single string that the class neither splits nor validates, so any list
    ''' format inside it is for the caller to parse.
    ''' </summary>
    Private _Sucursales As String
    Private _PorcVenta As Double
    ''' <summary>
    ''' _DiasAntig is an Integer even though its property Dias_Antig is a Double.
    ''' </summary>
    Private _DiasAntig As Integer
    ''' <summary>
    ''' _Datos keeps the assigned DataSet reference, so the set is shared with the caller, not
    ''' copied.
    ''' </summary>
    Private _Datos As DataSet
    Private _Monto_Credito As Double
    Private _Aplica_Pago_Tarjeta As Boolean
    Private _Aplica_Cliente As Boolean
    ''' <summary>
    ''' _Precio is an Integer, unlike the Double amounts, and _Precio_Default is a separate flag;
    ''' neither is checked against the other.
    ''' </summary>
    Private _Precio As Integer
    Private _Precio_Default As Boolean
    Private _Aplica_Express As Boolean
    Private _Aplica_Automatico As Boolean
    Private _Monto_Tarjeta As Double
    Private _Aplica_Volumen As Boolean
    Private _Aplica_Tipo_Cliente As Boolean


    Public Property Emp_Id() As Integer
        Get
            Return (_Emp_Id)
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Public Property Descuento_Id() As Integer
        Get
            Return (_Descuento_Id)
        End Get
        Set(value As Integer)
            _Descuento_Id = value
        End Set
    End Property
    Public Property Tipo_Id() As Integer
        Get
            Return (_Tipo_Id)
        End Get
        Set(value As Integer)
            _Tipo_Id = value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return (_Nombre)
        End Get
        Set(value As String)
            _Nombre = value
        End Set
    End Property
    Public Property Monto() As Double
        Get
            Return (_Monto)
        End Get
        Set(value As Double)
            _Monto = value
        End Set
    End Property
    Public Property Fecha_Inicio() As Date
        Get
            Return (_Fecha_Inicio)
        End Get
        Set(value As Date)
            _Fecha_Inicio = value
        End Set
    End Property
    Public Property Fecha_Final() As Date
        Get
            Return (_Fecha_Final)
        End Get
        Set(value As Date)
            _Fecha_Final = value
        End Set
    End Property
    Public Property Hora_Inicio() As Date
        Get
            Return (_Hora_Inicio)
        End Get
        Set(value As Date)
            _Hora_Inicio = value
        End Set
    End Property
    Public Property Hora_Final() As Date
        Get
            Return (_Hora_Final)
        End Get
        Set(value As Date)
            _Hora_Final = value
        End Set
    End Property
    Public Property Dia1() As Boolean
        Get
            Return (_Dia1)
        End Get
        Set(value As Boolean)
            _Dia1 = value
        End Set
    End Property
    Public Property Dia2() As Boolean
        Get
            Return (_Dia2)
        End Get
        Set(value As Boolean)
            _Dia2 = value
        End Set
    End Property
    Public Property Dia3() As Boolean
        Get
            Return (_Dia3)
        End Get
        Set(value As Boolean)
            _Dia3 = value
        End Set
    End Property
    Public Property Dia4() As Boolean
        Get
            Return (_Dia4)
        End Get
        Set(value As Boolean)
            _Dia4 = value
        End Set
    End Property
    Public Property Dia5() As Boolean
        Get
            Return (_Dia5)
        End Get
        Set(value As Boolean)
            _Dia5 = value
        End Set
    End Property
    Public Property Dia6() As Boolean
        Get
            Return (_Dia6)
        End Get
        Set(value As Boolean)
            _Dia6 = value
        End Set
    End Property
    Public Property Dia7() As Boolean
        Get
            Return (_Dia7)
        End Get
        Set(value As Boolean)
            _Dia7 = value
        End Set
    End Property

    Public Property Descuento_Global() As Boolean
        Get
            Return (_DescGlobal)
        End Get
        Set(value As Boolean)
            _DescGlobal = value
        End Set
    End Property
    Public Property Sucursales() As String
        Get
            Return (_Sucursales)
        End Get
        Set(value As String)
            _Sucursales = value
        End Set
    End Property

    Public Property Porc_Venta() As Double
        Get
            Return _PorcVenta
        End Get
        Set(value As Double)
            _PorcVenta = value
        End Set
    End Property

    ''' <summary>
    ''' The getter widens the Integer to Double with no loss. The setter uses CInt, which rounds
    ''' halves to the even number: 2.5 becomes 2, 3.5 becomes 4 and 2.6 becomes 3. A value beyond
    ''' the Integer range throws OverflowException before the assignment, so the field keeps its old
    ''' value.
    ''' </summary>
    Public Property Dias_Antig() As Double
        Get
            Return _DiasAntig
        End Get
        Set(value As Double)
            _DiasAntig = CInt(value)
        End Set
    End Property

    Public Property Datos() As DataSet
        Get
            Return (_Datos)
        End Get
        Set(value As DataSet)
            _Datos = value
        End Set
    End Property

    Public Property Monto_Credito() As Double
        Get
            Return (_Monto_Credito)
        End Get
        Set(value As Double)
            _Monto_Credito = value
        End Set
    End Property

    Public Property Aplica_Pago_Tarjeta() As Boolean
        Get
            Return (_Aplica_Pago_Tarjeta)
        End Get
        Set(value As Boolean)
            _Aplica_Pago_Tarjeta = value
        End Set
    End Property
    Public Property Aplica_Cliente() As Boolean
        Get
            Return (_Aplica_Cliente)
        End Get
        Set(value As Boolean)
            _Aplica_Cliente = value
        End Set
    End Property
    Public Property Precio() As Integer
        Get
            Return (_Precio)
        End Get
        Set(value As Integer)
            _Precio = value
        End Set
    End Property
    Public Property Precio_Default() As Boolean
        Get
            Return (_Precio_Default)
        End Get
        Set(value As Boolean)
            _Precio_Default = value
        End Set
    End Property
    Public Property Aplica_Express() As Boolean
        Get
            Return (_Aplica_Express)
        End Get
        Set(value As Boolean)
            _Aplica_Express = value
        End Set
    End Property
    Public Property Aplica_Automatico() As Boolean
        Get
            Return (_Aplica_Automatico)
        End Get
        Set(value As Boolean)
            _Aplica_Automatico = value
        End Set
    End Property
    Public Property Monto_Tarjeta() As Double
        Get
            Return (_Monto_Tarjeta)
        End Get
        Set(value As Double)
            _Monto_Tarjeta = value
        End Set
    End Property

    Public Property Aplica_Volumen() As Boolean
        Get
            Return (_Aplica_Volumen)
        End Get
        Set(value As Boolean)
            _Aplica_Volumen = value
        End Set
    End Property

    Public Property Aplica_Tipo_Cliente() As Boolean
        Get
            Return (_Aplica_Tipo_Cliente)
        End Get
        Set(value As Boolean)
            _Aplica_Tipo_Cliente = value
        End Set
    End Property


    ''' <summary>
    ''' Numbers and flags go to 0 and False through Nothing, and both strings go to an empty string.
    ''' All four date and time fields go to 1 January 1900, and _Datos goes to Nothing without
    ''' disposing the DataSet.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = Nothing
        _Descuento_Id = Nothing
        _Tipo_Id = Nothing
        _Nombre = ""
        _Monto = Nothing
        _Fecha_Inicio = CDate("1900/01/01")
        _Fecha_Final = CDate("1900/01/01")
        _Hora_Inicio = CDate("1900/01/01")
        _Hora_Final = CDate("1900/01/01")
        _Dia1 = Nothing
        _Dia2 = Nothing
        _Dia3 = Nothing
        _Dia4 = Nothing
        _Dia5 = Nothing
        _Dia6 = Nothing
        _Dia7 = Nothing
        _DescGlobal = Nothing
        _Sucursales = ""
        _PorcVenta = Nothing
        ' Nothing on this Integer field gives 0, so Dias_Antig reads back as 0.0 after a reset.
        _DiasAntig = Nothing
        _Datos = Nothing
        _Monto_Credito = Nothing

        _Aplica_Pago_Tarjeta = Nothing
        _Aplica_Cliente = Nothing
        _Precio = Nothing
        _Precio_Default = Nothing

        _Aplica_Express = Nothing
        _Aplica_Automatico = Nothing
        _Monto_Tarjeta = Nothing
        _Aplica_Volumen = Nothing
        _Aplica_Tipo_Cliente = Nothing
    End Sub
    ' Members part 011 (TDescuento) reads and writes.
    Public Property Aplica_Marca_Comercial As Boolean
End Class
End Namespace
