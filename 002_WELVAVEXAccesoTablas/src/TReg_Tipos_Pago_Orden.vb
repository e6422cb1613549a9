' Holds one payment line of an order. It stores ids for company, CC, order, type, payment,
' currency, bank and card, and the amount in two forms with an exchange rate. It also keeps the
' matching display names and the card and bank numbers. Every setter except Nombre_Tipo's compares
' the new value with the stored one and assigns only when they differ. Nothing else runs behind
' that guard, so the result matches a plain assignment except for Decimal scale. Initialize sets
' every number to zero and every String to "".
Namespace WELVAVEX.AccesoTablas
Public Class TReg_Tipos_Pago_Orden

    ''' <summary>
    ''' Most ids are Int16, with a range of -32768 to 32767, while _Orden_Id is Integer. Assigning
    ''' an Integer such as 40000 to an Int16 property raises an OverflowException during the
    ''' implicit conversion.
    ''' </summary>
    Private _Emp_Id As Int16
    Private _CC_Id As Int16
    Private _Orden_Id As Integer
    Private _Tipo_Id As Int16
    Private _Pago_Id As Int16
    Private _Moneda_Id As Int16
    Private _Banco_Id As Int16
    Private _Tarjeta_id As Int16
    ''' <summary>
    ''' Pago_Total is Double, while Pago_Total_Moneda and Pago_Total_Tipo_Cambio are Decimal. The
    ''' three are not linked: setting the rate to 7.5 leaves both totals unchanged.
    ''' </summary>
    Private _Pago_Total As Double
    Private _Pago_Total_Moneda As Decimal
    Private _Pago_Total_Tipo_Cambio As Decimal
    Private _Banco_Nombre As String
    Private _Tarjeta_Nombre As String
    Private _Moneda_Nombre As String
    ''' <summary>
    ''' The card number, approval and bank number are kept as text, so leading zeros such as "0042"
    ''' survive.
    ''' </summary>
    Private _Tarjeta_Numero As String
    Private _Tarjeta_Aprobacion As String
    Private _Banco_Numero As String
    Private _Nombre_Tipo As String

    Public Property Emp_Id() As Int16
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Int16)
            ' The guard only skips storing a value equal to the current one; nothing else happens
            ' in either branch.
            If _Emp_Id <> Value Then
                _Emp_Id = Value

            End If
        End Set
    End Property

    Public Property CC_Id() As Int16
        Get
            Return _CC_Id
        End Get
        Set(ByVal Value As Int16)
            If _CC_Id <> Value Then
                _CC_Id = Value

            End If
        End Set
    End Property

    Public Property Orden_Id() As Integer
        Get
            Return _Orden_Id
        End Get
        Set(ByVal Value As Integer)
            If _Orden_Id <> Value Then
                _Orden_Id = Value

            End If
        End Set
    End Property

    Public Property Tipo_Id() As Int16
        Get
            Return _Tipo_Id
        End Get
        Set(ByVal Value As Int16)
            If _Tipo_Id <> Value Then
                _Tipo_Id = Value

            End If
        End Set
    End Property

    Public Property Pago_Id() As Int16
        Get
            Return _Pago_Id
        End Get
        Set(ByVal Value As Int16)
            If _Pago_Id <> Value Then
                _Pago_Id = Value

            End If
        End Set
    End Property

    Public Property Moneda_Id() As Int16
        Get
            Return _Moneda_Id
        End Get
        Set(ByVal Value As Int16)
            If _Moneda_Id <> Value Then
                _Moneda_Id = Value

            End If
        End Set
    End Property

    Public Property Banco_Id() As Int16
        Get
            Return _Banco_Id
        End Get
        Set(ByVal Value As Int16)
            If _Banco_Id <> Value Then
                _Banco_Id = Value

            End If
        End Set
    End Property
    Public Property Tarjeta_id() As Int16
        Get
            Return _Tarjeta_id
        End Get
        Set(ByVal Value As Int16)
            If _Tarjeta_id <> Value Then
                _Tarjeta_id = Value

            End If
        End Set
    End Property
    Public Property Pago_Total() As Double
        Get
            Return _Pago_Total
        End Get
        Set(ByVal Value As Double)
            ' With Double, <> is True when both sides are NaN, so a NaN is stored again. Any other
            ' equal value is skipped.
            If _Pago_Total <> Value Then
                _Pago_Total = Value

            End If
        End Set
    End Property
    Public Property Pago_Total_Moneda() As Decimal
        Get
            Return _Pago_Total_Moneda
        End Get
        Set(ByVal Value As Decimal)
            ' Decimal equality ignores scale. With 1.0 stored, setting 1.00 is skipped, so the
            ' stored value keeps scale 1 and ToString shows "1.0".
            If _Pago_Total_Moneda <> Value Then
                _Pago_Total_Moneda = Value

            End If
        End Set
    End Property
    Public Property Pago_Total_Tipo_Cambio() As Decimal
        Get
            Return _Pago_Total_Tipo_Cambio
        End Get
        Set(ByVal Value As Decimal)
            If _Pago_Total_Tipo_Cambio <> Value Then
                _Pago_Total_Tipo_Cambio = Value

            End If
        End Set
    End Property
    Public Property Banco_Nombre() As String
        Get
            Return _Banco_Nombre
        End Get
        Set(ByVal Value As String)
            ' The shared String.Equals performs an ordinal comparison and accepts Nothing.
            ' Replacing Nothing with "" counts as a change and is stored, while an identical
            ' string is skipped.
            If Not String.Equals(_Banco_Nombre, Value) Then
                _Banco_Nombre = Value

            End If
        End Set
    End Property
    Public Property Tarjeta_Nombre() As String
        Get
            Return _Tarjeta_Nombre
        End Get
        Set(ByVal Value As String)
            If Not String.Equals(_Tarjeta_Nombre, Value) Then
                _Tarjeta_Nombre = Value

            End If
        End Set
    End Property
    Public Property Moneda_Nombre() As String
        Get
            Return _Moneda_Nombre
        End Get
        Set(ByVal Value As String)
            If Not String.Equals(_Moneda_Nombre, Value) Then
                _Moneda_Nombre = Value

            End If
        End Set
    End Property
    Public Property Tarjeta_Numero() As String
        Get
            Return _Tarjeta_Numero
        End Get
        Set(ByVal Value As String)
            If Not String.Equals(_Tarjeta_Numero, Value) Then
                _Tarjeta_Numero = Value

            End If
        End Set
    End Property
    Public Property Tarjeta_Aprobacion() As String
        Get
            Return _Tarjeta_Aprobacion
        End Get
        Set(ByVal Value As String)
            If Not String.Equals(_Tarjeta_Aprobacion, Value) Then
                _Tarjeta_Aprobacion = Value

            End If
        End Set
    End Property
    Public Property Banco_Numero() As String
        Get
            Return _Banco_Numero
        End Get
        Set(ByVal Value As String)
            If Not String.Equals(_Banco_Numero, Value) Then
                _Banco_Numero = Value

            End If
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the stored type name unchanged.
    ''' </summary>
    Public Property Nombre_Tipo() As String
        Get
            Return _Nombre_Tipo
        End Get
        Set(ByVal Value As String)
            ' This is the only setter without an equality guard, so it always assigns.
            _Nombre_Tipo = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets all eighteen fields. Because the strings become "", a later assignment of "" is seen
    ''' as equal by the String.Equals guards and skipped.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _CC_Id = 0
        _Orden_Id = 0
        _Tipo_Id = 0
        _Pago_Id = 0
        _Moneda_Id = 0
        _Banco_Id = 0
        _Tarjeta_id = 0
        _Pago_Total = 0
        ' The integer literal 0 widens to Decimal zero with scale 0.
        _Pago_Total_Moneda = 0
        _Pago_Total_Tipo_Cambio = 0
        _Banco_Nombre = ""
        _Tarjeta_Nombre = ""
        _Moneda_Nombre = ""
        _Tarjeta_Numero = ""
        _Tarjeta_Aprobacion = ""
        _Banco_Numero = ""
        _Nombre_Tipo = ""
    End Sub

End Class
End Namespace
