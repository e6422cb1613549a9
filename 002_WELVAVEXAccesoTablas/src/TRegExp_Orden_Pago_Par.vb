' Holds one payment row of an order in the same shape as TRegExp_Orden_Pago, with the same
' twenty-two fields and reset values, plus Autorizador_Id and Pago_Orden_Id_Interfaz. The class
' declares no base type, so the shared fields are duplicated rather than inherited, and a change
' to one class's field list has to be repeated by hand in the other. Initialize resets only the
' shared fields, and the two extra fields keep whatever was last assigned. Every property is a
' plain store with no validation.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Same payment fields and reset values as TRegExp_Orden_Pago, plus Autorizador_Id and
''' Pago_Orden_Id_Interfaz.
''' </summary>
Public Class TRegExp_Orden_Pago_Par
    ''' <summary>
    ''' Initialize does not touch Autorizador_Id or Pago_Orden_Id_Interfaz. A reused instance keeps
    ''' the previous values of both unless they are assigned again.
    ''' </summary>
    Public Sub Initialize()
        ' Integer keys go back to 0, which is also their value on a new instance, so a zero key
        ' cannot tell a reset record from a fresh one.
        _Emp_Id = 0
        _Orden_Id = 0
        _CC_Id = 0
        _Tipo_Id = 0
        _Pago_Id = 0
        _Suc_Id = 0
        ' Pago_Fecha is a Date filled from a string by the implicit VB conversion, which needs
        ' Option Strict Off.
        _Pago_Fecha = "1900-01-01"
        ' Strings reset to empty rather than Nothing, so Length or Trim can be called on them
        ' right after Initialize without a null check.
        _Pago_Numero = String.Empty
        _Pago_Descripcion = String.Empty
        _Pago_Aprovacion = String.Empty
        _Moneda_Id = 0
        _Banco_Id = 0
        _MonederoTarj_Id = String.Empty
        _Tarjeta_id = 0
        ' The 0.00 literals become Decimal zero, and the three amounts are reset separately with
        ' no relation enforced between them.
        _Pago_Total = 0.00
        _Pago_Total_Moneda = 0.00
        _Pago_Total_Tipo_Cambio = 0.00
        _Pago_Suc_Ref = 0
        _Pago_Caj_Ref = 0
        _Pago_Fac_Ref = 0
        ' This field is a String, so the value stays the text "1900-01-01" and is never parsed as
        ' a date here.
        _Pago_Fecha_Vencimiento = "1900-01-01"
        ' False matches the Boolean default, so this matters only when a reused instance had the
        ' flag set.
        _Pago_Cupon_Automatico = False
    End Sub

    ''' <summary>
    ''' Each property below reads and writes its private field directly, returning exactly the last
    ''' value stored or the Initialize value.
    ''' </summary>
    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Private _Orden_Id As Integer
    Public Property Orden_Id() As Integer
        Get
            Return _Orden_Id
        End Get
        Set(ByVal value As Integer)
            _Orden_Id = value
        End Set
    End Property
    Private _CC_Id As Integer
    Public Property CC_Id() As Integer
        Get
            Return _CC_Id
        End Get
        Set(ByVal value As Integer)
            _CC_Id = value
        End Set
    End Property
    Private _Tipo_Id As Integer
    Public Property Tipo_Id() As Integer
        Get
            Return _Tipo_Id
        End Get
        Set(ByVal value As Integer)
            _Tipo_Id = value
        End Set
    End Property
    Private _Pago_Id As Integer
    Public Property Pago_Id() As Integer
        Get
            Return _Pago_Id
        End Get
        Set(ByVal value As Integer)
            _Pago_Id = value
        End Set
    End Property
    Private _Suc_Id As Integer
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property
    ''' <summary>
    ''' A full Date, so the reset value equals New Date(1900, 1, 1) at midnight, and a test for it
    ''' must compare dates rather than text.
    ''' </summary>
    Private _Pago_Fecha As Date
    Public Property Pago_Fecha() As Date
        Get
            Return _Pago_Fecha
        End Get
        Set(ByVal value As Date)
            _Pago_Fecha = value
        End Set
    End Property
    ''' <summary>
    ''' The setter stores Nothing as given, which undoes the empty-string state left by Initialize.
    ''' </summary>
    Private _Pago_Numero As String
    Public Property Pago_Numero() As String
        Get
            Return _Pago_Numero
        End Get
        Set(ByVal value As String)
            _Pago_Numero = value
        End Set
    End Property
    Private _Pago_Descripcion As String
    Public Property Pago_Descripcion() As String
        Get
            Return _Pago_Descripcion
        End Get
        Set(ByVal value As String)
            _Pago_Descripcion = value
        End Set
    End Property
    Private _Pago_Aprovacion As String
    Public Property Pago_Aprovacion() As String
        Get
            Return _Pago_Aprovacion
        End Get
        Set(ByVal value As String)
            _Pago_Aprovacion = value
        End Set
    End Property
    Private _Moneda_Id As Integer
    Public Property Moneda_Id() As Integer
        Get
            Return _Moneda_Id
        End Get
        Set(ByVal value As Integer)
            _Moneda_Id = value
        End Set
    End Property
    Private _Banco_Id As Integer
    Public Property Banco_Id() As Integer
        Get
            Return _Banco_Id
        End Get
        Set(ByVal value As Integer)
            _Banco_Id = value
        End Set
    End Property
    Private _MonederoTarj_Id As String
    Public Property MonederoTarj_Id() As String
        Get
            Return _MonederoTarj_Id
        End Get
        Set(ByVal value As String)
            _MonederoTarj_Id = value
        End Set
    End Property
    Private _Tarjeta_id As Integer
    Public Property Tarjeta_id() As Integer
        Get
            Return _Tarjeta_id
        End Get
        Set(ByVal value As Integer)
            _Tarjeta_id = value
        End Set
    End Property
    ''' <summary>
    ''' Decimal keeps amounts such as 0.10 exact, which Double does not.
    ''' </summary>
    Private _Pago_Total As Decimal
    Public Property Pago_Total() As Decimal
        Get
            Return _Pago_Total
        End Get
        Set(ByVal value As Decimal)
            _Pago_Total = value
        End Set
    End Property
    Private _Pago_Total_Moneda As Decimal
    Public Property Pago_Total_Moneda() As Decimal
        Get
            Return _Pago_Total_Moneda
        End Get
        Set(ByVal value As Decimal)
            _Pago_Total_Moneda = value
        End Set
    End Property
    Private _Pago_Total_Tipo_Cambio As Decimal
    Public Property Pago_Total_Tipo_Cambio() As Decimal
        Get
            Return _Pago_Total_Tipo_Cambio
        End Get
        Set(ByVal value As Decimal)
            _Pago_Total_Tipo_Cambio = value
        End Set
    End Property
    Private _Pago_Suc_Ref As Integer
    Public Property Pago_Suc_Ref() As Integer
        Get
            Return _Pago_Suc_Ref
        End Get
        Set(ByVal value As Integer)
            _Pago_Suc_Ref = value
        End Set
    End Property
    Private _Pago_Caj_Ref As Integer
    Public Property Pago_Caj_Ref() As Integer
        Get
            Return _Pago_Caj_Ref
        End Get
        Set(ByVal value As Integer)
            _Pago_Caj_Ref = value
        End Set
    End Property
    Private _Pago_Fac_Ref As Integer
    Public Property Pago_Fac_Ref() As Integer
        Get
            Return _Pago_Fac_Ref
        End Get
        Set(ByVal value As Integer)
            _Pago_Fac_Ref = value
        End Set
    End Property
    ''' <summary>
    ''' Accepts any text, including text that is not a date, and nothing compares it with
    ''' Pago_Fecha.
    ''' </summary>
    Private _Pago_Fecha_Vencimiento As String
    Public Property Pago_Fecha_Vencimiento() As String
        Get
            Return _Pago_Fecha_Vencimiento
        End Get
        Set(ByVal value As String)
            _Pago_Fecha_Vencimiento = value
        End Set
    End Property
    Private _Pago_Cupon_Automatico As Boolean
    Public Property Pago_Cupon_Automatico() As Boolean
        Get
            Return _Pago_Cupon_Automatico
        End Get
        Set(ByVal value As Boolean)
            _Pago_Cupon_Automatico = value
        End Set
    End Property
    ''' <summary>
    ''' Starts at 0 on a new instance and changes only by assignment, never through Initialize.
    ''' </summary>
    Private _Autorizador_Id As Integer
    ''' <summary>
    ''' Example: set Autorizador_Id to 5 and Pago_Total to 20, then call Initialize. Pago_Total
    ''' reads 0 but Autorizador_Id still reads 5.
    ''' </summary>
    Public Property Autorizador_Id() As Integer
        Get
            Return _Autorizador_Id
        End Get
        Set(ByVal value As Integer)
            _Autorizador_Id = value
        End Set
    End Property

    ''' <summary>
    ''' The initializer makes this "" on a new instance even before Initialize runs. It still
    ''' becomes Nothing if Nothing is assigned.
    ''' </summary>
    Private _Pago_Orden_Id_Interfaz As String = String.Empty
    ''' <summary>
    ''' After Initialize on a reused instance this still returns its last value, so "ABC" stays
    ''' "ABC" while Pago_Numero goes back to empty.
    ''' </summary>
    Public Property Pago_Orden_Id_Interfaz() As String
        Get
            Return _Pago_Orden_Id_Interfaz
        End Get
        Set(ByVal value As String)
            _Pago_Orden_Id_Interfaz = value
        End Set
    End Property
End Class
End Namespace
