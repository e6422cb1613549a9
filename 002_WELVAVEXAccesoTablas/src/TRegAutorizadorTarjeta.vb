' Holds one TRegAutorizadorTarjeta row as get/set properties over private fields: ids, a name, a
' Decimal amount, Codigo values, on/off flags, a Long Consecutivo, and URL and key settings.
' Monto_Minimo_Voucher at the end is an auto-implemented property with no explicit field. The
' class uses only built-in types and so compiles with no Imports.
Namespace WELVAVEX.AccesoTablas
Public Class TRegAutorizadorTarjeta

    Private _Emp_Id As Integer
    Private _Autorizador_Id As Integer
    Private _Autorizador_Nombre As String
    ''' <summary>
    ''' Autorizador_Monto is Decimal, which is exact for base-10 amounts, while Monto_Minimo_Voucher
    ''' is Double. In VB, arithmetic that mixes them gives a Double, so comparing one with the other
    ''' loses Decimal's exactness.
    ''' </summary>
    Private _Autorizador_Monto As Decimal
    Private _Autorizador_Codigo As String
    Private _Sucursal_Codigo As String
    Private _Activo As Boolean
    ''' <summary>
    ''' Consecutivo is a Long, so it can go past Integer's 2,147,483,647 limit. This class never
    ''' increments it; it only stores what the setter or Initialize gives it.
    ''' </summary>
    Private _Consecutivo As Long
    ''' <summary>
    ''' TerminalOperacion and Cierre_Automatico are independent flags; setting one does not touch
    ''' the other or Activo.
    ''' </summary>
    Private _TerminalOperacion As Boolean
    Private _Cierre_Automatico As Boolean
    Private _Autorizador_URL As String
    ''' <summary>
    ''' Key_Id and Key are separate strings. Nothing here pairs them, checks their length or format,
    ''' or ties them to Autorizador_URL.
    ''' </summary>
    Private _Autorizador_Key_Id As String
    Private _Autorizador_Key As String
    Private _Autorizador_Tipo As String
    ''' <summary>
    ''' Country_Code is an Integer, so a code written with a leading zero loses it when stored: 057
    ''' reads back as 57.
    ''' </summary>
    Private _Autorizador_Country_Code As Integer

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Autorizador_Id As Integer
        Get
            Return _Autorizador_Id
        End Get
        Set(value As Integer)
            _Autorizador_Id = value
        End Set
    End Property

    Public Property Autorizador_Nombre As String
        Get
            Return _Autorizador_Nombre
        End Get
        Set(value As String)
            _Autorizador_Nombre = value
        End Set
    End Property

    Public Property Autorizador_Monto As Decimal
        Get
            Return _Autorizador_Monto
        End Get
        Set(value As Decimal)
            _Autorizador_Monto = value
        End Set
    End Property

    Public Property Autorizador_Codigo As String
        Get
            Return _Autorizador_Codigo
        End Get
        Set(value As String)
            _Autorizador_Codigo = value
        End Set
    End Property

    Public Property Sucursal_Codigo As String
        Get
            Return _Sucursal_Codigo
        End Get
        Set(value As String)
            _Sucursal_Codigo = value
        End Set
    End Property

    Public Property Activo As Boolean
        Get
            Return _Activo
        End Get
        Set(value As Boolean)
            _Activo = value
        End Set
    End Property

    Public Property Consecutivo As Long
        Get
            Return _Consecutivo
        End Get
        Set(value As Long)
            _Consecutivo = value
        End Set
    End Property

    Public Property TerminalOperacion As Boolean
        Get
            Return _TerminalOperacion
        End Get
        Set(value As Boolean)
            _TerminalOperacion = value
        End Set
    End Property

    Public Property Cierre_Automatico As Boolean
        Get
            Return _Cierre_Automatico
        End Get
        Set(value As Boolean)
            _Cierre_Automatico = value
        End Set
    End Property

    Public Property Autorizador_URL As String
        Get
            Return _Autorizador_URL
        End Get
        Set(value As String)
            _Autorizador_URL = value
        End Set
    End Property
    Public Property Autorizador_Key_Id As String
        Get
            Return _Autorizador_Key_Id
        End Get
        Set(value As String)
            _Autorizador_Key_Id = value
        End Set
    End Property
    Public Property Autorizador_Key As String
        Get
            Return _Autorizador_Key
        End Get
        Set(value As String)
            _Autorizador_Key = value
        End Set
    End Property
    Public Property Autorizador_Tipo As String
        Get
            Return _Autorizador_Tipo
        End Get
        Set(value As String)
            _Autorizador_Tipo = value
        End Set
    End Property

    Public Property Autorizador_Country_Code As Integer
        Get
            Return _Autorizador_Country_Code
        End Get
        Set(value As Integer)
            _Autorizador_Country_Code = value
        End Set
    End Property

    ''' <summary>
    ''' Resets the fifteen explicit fields. Monto_Minimo_Voucher is not touched, so a reused
    ''' instance keeps its last value while a new one reads 0.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Autorizador_Id = 0
        _Autorizador_Nombre = ""
        _Autorizador_Monto = 0
        _Autorizador_Codigo = ""
        _Sucursal_Codigo = ""
        _Activo = False
        _Consecutivo = 0
        _TerminalOperacion = False
        _Cierre_Automatico = False
        _Autorizador_Key = ""
        _Autorizador_Key_Id = ""
        _Autorizador_URL = ""
        _Autorizador_Tipo = ""
        _Autorizador_Country_Code = 0
    End Sub
    ' Members part 011 (TAutorizadorTarjeta) reads and writes.
    Public Property Monto_Minimo_Voucher As Double
End Class
End Namespace
