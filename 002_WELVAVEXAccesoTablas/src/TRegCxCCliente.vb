' Holds one customer's account data as plain get/set properties over private fields, with no
' validation and no rules linking one field to another. Callers fill the properties from a row,
' read them back, and call Initialize to clear the record between uses. The fields are the only
' state, and each property reads and writes only its own field.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Record for one customer row. It has no constructor, so a new instance holds Nothing in its
''' string fields and zero in its numbers until Initialize is called.
''' </summary>
Public Class TRegCxCCliente
    Private _ID As Long
    ''' <summary>
    ''' Nothing here links Empresa to ID, so any combination is accepted and stored.
    ''' </summary>
    Private _Empresa As Long
    Private _Numero As String
    Private _Nombre As String
    Private _Cedula As String
    Private _Telefono1 As String
    Private _Fax As String
    Private _Cobrador As Long
    Private _Plazo As Long
    Private _Limite_Credito As Double
    ''' <summary>
    ''' Amounts are Doubles, so decimal values are approximate: 0.1 + 0.2 gives 0.30000000000000004,
    ''' and an equality test after arithmetic can fail by margins that small.
    ''' </summary>
    Private _Saldo_Acreedor As Double
    ''' <summary>
    ''' Stored as given with no range check, so 150 or -5 is kept unchanged.
    ''' </summary>
    Private _Porc_Dsc As Double
    ''' <summary>
    ''' Dias_Pronto_Pago is an Integer while the other counts are Long, so assigning a Long above
    ''' 2,147,483,647 to it throws an OverflowException.
    ''' </summary>
    Private _Dias_Pronto_Pago As Integer
    Private _Cuenta_Mora As Long
    Private _Moneda As Integer

    Public Property ID() As Long
        Get
            Return _ID
        End Get
        Set(value As Long)
            _ID = value
        End Set
    End Property
    Public Property Empresa() As Long
        Get
            Return _Empresa
        End Get
        Set(value As Long)
            _Empresa = value
        End Set
    End Property
    Public Property Numero() As String
        Get
            Return _Numero
        End Get
        Set(value As String)
            _Numero = value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            _Nombre = value
        End Set
    End Property
    Public Property Cedula() As String
        Get
            Return _Cedula
        End Get
        Set(value As String)
            _Cedula = value
        End Set
    End Property
    Public Property Telefono1() As String
        Get
            Return _Telefono1
        End Get
        Set(value As String)
            _Telefono1 = value
        End Set
    End Property
    Public Property Fax() As String
        Get
            Return _Fax
        End Get
        Set(value As String)
            _Fax = value
        End Set
    End Property
    Public Property Cobrador() As Long
        Get
            Return _Cobrador
        End Get
        Set(value As Long)
            _Cobrador = value
        End Set
    End Property
    Public Property Plazo() As Long
        Get
            Return _Plazo
        End Get
        Set(value As Long)
            _Plazo = value
        End Set
    End Property
    Public Property Saldo_Acreedor() As Double
        Get
            Return _Saldo_Acreedor
        End Get
        Set(value As Double)
            _Saldo_Acreedor = value
        End Set
    End Property
    Public Property Limite_Credito() As Long
        Get
            Return _Limite_Credito
        End Get
        Set(value As Long)
            _Limite_Credito = value
        End Set
    End Property
    Public Property Porc_Dsc() As Double
        Get
            Return _Porc_Dsc
        End Get
        Set(value As Double)
            _Porc_Dsc = value
        End Set
    End Property
    Public Property Dias_Pronto_Pago() As Integer
        Get
            Return _Dias_Pronto_Pago
        End Get
        Set(value As Integer)
            _Dias_Pronto_Pago = value
        End Set
    End Property
    Public Property Cuenta_Mora() As Long
        Get
            Return _Cuenta_Mora
        End Get
        Set(value As Long)
            _Cuenta_Mora = value
        End Set
    End Property
    Public Property Moneda() As Integer
        Get
            Return _Moneda
        End Get
        Set(value As Integer)
            _Moneda = value
        End Set
    End Property
    ''' <summary>
    ''' Resets the record so it can be reused, for example before loading the next row. Strings
    ''' become empty text rather than Nothing, so callers can read Length or concatenate without a
    ''' null check.
    ''' </summary>
    Public Sub Initialize()
        ' Every field is reset, ID included, so nothing from the previous row survives. A field
        ' added to the class must also be added here, or it keeps its old value.
        _ID = 0
        _Empresa = 0
        ' String.IsNullOrEmpty treats this empty text and the Nothing of a new instance alike, but
        ' an Is Nothing test does not.
        _Numero = ""
        _Nombre = ""
        _Cedula = ""
        _Telefono1 = ""
        _Fax = ""
        _Cobrador = 0
        _Plazo = 0
        _Limite_Credito = 0
        _Saldo_Acreedor = 0
        _Porc_Dsc = 0
        _Dias_Pronto_Pago = 0
        _Cuenta_Mora = 0
        ' Moneda resets to 0 like every other number, so this record has no non-zero reset
        ' defaults.
        _Moneda = 0
    End Sub
End Class
End Namespace
