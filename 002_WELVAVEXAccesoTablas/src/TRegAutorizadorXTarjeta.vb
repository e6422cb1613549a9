' Holds a record that links an authorizer to a card within a company. It carries a sequence
' number, both display names, an order and three Decimal values for retention, commission and VAT
' retention. Most values sit in private fields behind pass-through properties. Two extra Double
' values are auto-implemented properties at the end, with their own storage.
Namespace WELVAVEX.AccesoTablas
Public Class TRegAutorizadorXTarjeta

    Dim _Consecutivo As Integer
    Dim _Emp_Id As Integer                              'Número de empresa al que pertenece esta factura
    Dim _Autorizador_Id As Integer                      'Numero consecutivo de la transacción
    Dim _Autorizador_Nombre As String
    Dim _Tarjeta_Id As Integer
    Dim _Tarjeta_Nombre As String
    ''' <summary>
    ''' Spelled Retension here and in its property, while the VAT field uses Retencion; bindings
    ''' must use each spelling as it stands.
    ''' </summary>
    Dim _AxT_Retension As Decimal
    Dim _AxT_Comision As Decimal
    Dim _AxT_Orden As Integer
    Dim _AxT_Retencion_IVA As Decimal

    Public Property Tarjeta_Nombre() As String
        Get
            Tarjeta_Nombre = _Tarjeta_Nombre
        End Get
        Set(ByVal Value As String)
            _Tarjeta_Nombre = Value
        End Set
    End Property

    Public Property Autorizador_Nombre() As String
        Get
            Autorizador_Nombre = _Autorizador_Nombre
        End Get
        Set(ByVal Value As String)
            _Autorizador_Nombre = Value
        End Set
    End Property

    Public Property Consecutivo() As Integer
        Get
            Consecutivo = _Consecutivo
        End Get
        Set(ByVal Value As Integer)
            _Consecutivo = Value
        End Set
    End Property


    Public Property Emp_Id() As Integer
        Get
            Emp_Id = _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property

    Public Property Autorizador_Id() As Integer
        Get
            Autorizador_Id = _Autorizador_Id
        End Get
        Set(ByVal Value As Integer)
            _Autorizador_Id = Value
        End Set
    End Property

    Public Property Tarjeta_Id() As Integer
        Get
            Tarjeta_Id = _Tarjeta_Id
        End Get
        Set(ByVal Value As Integer)
            _Tarjeta_Id = Value
        End Set
    End Property

    Public Property AxT_Orden() As Integer
        Get
            AxT_Orden = _AxT_Orden
        End Get
        Set(ByVal Value As Integer)
            _AxT_Orden = Value
        End Set
    End Property

    Public Property AxT_Retension() As Decimal
        Get
            AxT_Retension = _AxT_Retension
        End Get
        Set(ByVal Value As Decimal)
            _AxT_Retension = Value
        End Set
    End Property

    Public Property AxT_Comision() As Decimal
        Get
            AxT_Comision = _AxT_Comision
        End Get
        Set(ByVal Value As Decimal)
            _AxT_Comision = Value
        End Set
    End Property

    Public Property AxT_Retencion_IVA() As Decimal
        Get
            AxT_Retencion_IVA = _AxT_Retencion_IVA
        End Get
        Set(ByVal Value As Decimal)
            _AxT_Retencion_IVA = Value
        End Set
    End Property

    ''' <summary>
    ''' Only numeric fields are cleared. Autorizador_Nombre and Tarjeta_Nombre keep any earlier
    ''' text, so a reused instance needs its names set again.
    ''' </summary>
    Public Sub Initialize()

        _Consecutivo = 0
        _Emp_Id = 0
        _Autorizador_Id = 0
        _Tarjeta_Id = 0
        _AxT_Orden = 0
        _AxT_Retension = 0
        _AxT_Comision = 0
        _AxT_Retencion_IVA = 0
    End Sub

    ' Members part 011 (TAutorizadorXTarjeta) reads and writes.
    Public Property AxT_IVAComision As Double
    ''' <summary>
    ''' Both auto-properties are Double and store their values apart from the Decimal
    ''' AxT_Retencion_IVA field despite the similar name. Initialize does not touch them, so they
    ''' are 0 only on a freshly created instance.
    ''' </summary>
    Public Property AxT_RetencionIV As Double
End Class
End Namespace
