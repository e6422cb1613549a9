' Holds one payment applied to a sale: its own Id, the Venta_Id it pays, a card type, a
' form-of-payment id, the amount, five free reference strings and a hash. Properties are plain
' pass-throughs with no checks on Monto or on the references. Initialize clears every field, so a
' reset payment has zero amount and no references.
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoVentaPago
    Private _Id As Long
    Private _Venta_Id As Long
    ''' <summary>
    ''' _Tipo_Id is exposed as the TipoTarjeta property, while Forma_Pago_Id is a separate field, so
    ''' card type and form of payment are tracked independently.
    ''' </summary>
    Private _Tipo_Id As Integer
    ''' <summary>
    ''' Monto is a Double, so amounts such as 0.1 are stored with binary rounding rather than as
    ''' exact decimals.
    ''' </summary>
    Private _Monto As Double
    ''' <summary>
    ''' The five reference fields are interchangeable strings; this class gives no fixed meaning to
    ''' any slot.
    ''' </summary>
    Private _Referencia1 As String
    Private _Referencia2 As String
    Private _Referencia3 As String
    Private _Referencia4 As String
    Private _Referencia5 As String
    Private _Hash As String
    Private _Forma_Pago_Id As Integer

    Public Property Id() As Long
        Get
            Return _Id
        End Get
        Set(ByVal value As Long)
            _Id = value
        End Set
    End Property

    Public Property Venta_Id() As Long
        Get
            Return _Venta_Id
        End Get
        Set(ByVal value As Long)
            _Venta_Id = value
        End Set
    End Property

    ''' <summary>
    ''' The property name differs from its field: reading or writing TipoTarjeta goes to _Tipo_Id.
    ''' </summary>
    Public Property TipoTarjeta() As Integer
        Get
            Return _Tipo_Id
        End Get
        Set(ByVal value As Integer)
            _Tipo_Id = value
        End Set
    End Property


    Public Property Monto() As Double
        Get
            Return _Monto
        End Get
        Set(ByVal value As Double)
            _Monto = value
        End Set
    End Property

    Public Property Referencia1() As String
        Get
            Return _Referencia1
        End Get
        Set(ByVal value As String)
            _Referencia1 = value
        End Set
    End Property

    Public Property Referencia2() As String
        Get
            Return _Referencia2
        End Get
        Set(ByVal value As String)
            _Referencia2 = value
        End Set
    End Property

    Public Property Referencia3() As String
        Get
            Return _Referencia3
        End Get
        Set(ByVal value As String)
            _Referencia3 = value
        End Set
    End Property

    Public Property Referencia4() As String
        Get
            Return _Referencia4
        End Get
        Set(ByVal value As String)
            _Referencia4 = value
        End Set
    End Property

    Public Property Referencia5() As String
        Get
            Return _Referencia5
        End Get
        Set(ByVal value As String)
            _Referencia5 = value
        End Set
    End Property

    Public Property Hash() As String
        Get
            Return _Hash
        End Get
        Set(ByVal value As String)
            _Hash = value
        End Set
    End Property

    Public Property Forma_Pago_Id() As Integer
        Get
            Return _Forma_Pago_Id
        End Get
        Set(ByVal value As Integer)
            _Forma_Pago_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Zeroes Id, Venta_Id, TipoTarjeta, Monto and Forma_Pago_Id, and empties the references and Hash.
    ''' </summary>
    Public Sub Initialize()
        _Id = 0
        _Venta_Id = 0
        _Tipo_Id = 0
        _Monto = 0
        _Referencia1 = ""
        _Referencia2 = ""
        _Referencia3 = ""
        _Referencia4 = ""
        _Referencia5 = ""
        _Hash = ""
        _Forma_Pago_Id = 0
    End Sub

End Class
End Namespace
