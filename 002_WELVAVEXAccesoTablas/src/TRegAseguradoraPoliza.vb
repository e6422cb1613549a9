' Holds one insurance policy of an insurer, linked through Aseguradora_Id, with its validity
' dates, amount limits and copayment settings. The properties read and write the private fields
' directly. Nothing keeps Fecha_Inicia on or before Fecha_Finaliza, or Monto_Minimo at or below
' Monto_Maximo, so callers must keep those relations themselves. Initialize resets an instance to
' defaults and is not run on construction.
Namespace WELVAVEX.AccesoTablas
Public Class TRegAseguradoraPoliza
    Private _Id As Int32
    Private _Aseguradora_Id As Int32
    Private _Nombre As String
    Private _Numero As String
    Private _Estado As Boolean
    Private _Fecha_Inicia As DateTime
    Private _Fecha_Finaliza As DateTime
    Private _Monto_Minimo As Double
    Private _Monto_Maximo As Double
    Private _Usuario_Id As Int32
    Private _Porcentaje_Copago As Double
    Private _Solicita_Copago As Boolean
    Private _Fec_Actualizacion As DateTime
    Private _Vigente As Boolean
    Private _Digita_Afiliado As Boolean
    ''' <summary>
    ''' Declared as Short (16 bits), unlike the other numeric fields, so it only holds values from
    ''' -32768 to 32767.
    ''' </summary>
    Private _TipoCopago As Short

    Public Property Id() As Int32
        Get
            Return _Id
        End Get
        Set(ByVal Value As Int32)
            _Id = Value
        End Set
    End Property
    Public Property Aseguradora_Id() As Int32
        Get
            Return _Aseguradora_Id
        End Get
        Set(ByVal Value As Int32)
            _Aseguradora_Id = Value
        End Set
    End Property
    Public Property Numero() As String
        Get
            Return _Numero
        End Get
        Set(ByVal Value As String)
            _Numero = Value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property
    Public Property Estado() As Boolean
        Get
            Return _Estado
        End Get
        Set(ByVal Value As Boolean)
            _Estado = Value
        End Set
    End Property
    Public Property Digita_Afiliado() As Boolean
        Get
            Return _Digita_Afiliado
        End Get
        Set(ByVal Value As Boolean)
            _Digita_Afiliado = Value
        End Set
    End Property
    Public Property Fecha_Inicia() As DateTime
        Get
            Return _Fecha_Inicia
        End Get
        Set(ByVal Value As DateTime)
            _Fecha_Inicia = Value
        End Set
    End Property
    Public Property Fecha_Finaliza() As DateTime
        Get
            Return _Fecha_Finaliza
        End Get
        Set(ByVal Value As DateTime)
            _Fecha_Finaliza = Value
        End Set
    End Property
    Public Property Monto_Minimo() As Double
        Get
            Return _Monto_Minimo
        End Get
        Set(ByVal Value As Double)
            _Monto_Minimo = Value
        End Set
    End Property
    Public Property Monto_Maximo() As Double
        Get
            Return _Monto_Maximo
        End Get
        Set(ByVal Value As Double)
            _Monto_Maximo = Value
        End Set
    End Property
    Public Property Usuario_Id() As Int32
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal Value As Int32)
            _Usuario_Id = Value
        End Set
    End Property
    Public Property Porcentaje_Copago() As Double
        Get
            Return _Porcentaje_Copago
        End Get
        Set(ByVal Value As Double)
            _Porcentaje_Copago = Value
        End Set
    End Property
    Public Property Solicita_Copago() As Boolean
        Get
            Return _Solicita_Copago
        End Get
        Set(ByVal Value As Boolean)
            _Solicita_Copago = Value
        End Set
    End Property
    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property
    Public Property Vigente() As Boolean
        Get
            Return _Vigente
        End Get
        Set(ByVal Value As Boolean)
            _Vigente = Value
        End Set
    End Property

    Public Property TipoCopago() As Short
        Get
            Return _TipoCopago
        End Get
        Set(ByVal Value As Short)
            _TipoCopago = Value
        End Set
    End Property

    ''' <summary>
    ''' Assigns numbers and text to Boolean and DateTime fields and relies on VB's implicit
    ''' conversions. The number 1 becomes True, 0 becomes False, and "1900/01/01" becomes January 1,
    ''' 1900.
    ''' </summary>
    Public Sub Initialize()
        Me._Id = 0
        Me._Aseguradora_Id = 0
        Me._Nombre = ""
        Me._Numero = ""
        ' A reset policy is marked active (True), but the later 0 leaves Vigente False. The two
        ' flags therefore disagree until the caller sets both.
        Me._Estado = 1
        Me._Digita_Afiliado = False
        ' Start and end dates both become 1900-01-01, so a reset policy covers a single day in
        ' 1900.
        Me._Fecha_Inicia = "1900/01/01"
        Me._Fecha_Finaliza = "1900/01/01"
        Me._Usuario_Id = 0
        Me._Monto_Minimo = 0
        Me._Monto_Maximo = 0
        Me._Porcentaje_Copago = 0
        ' Copayment is requested by default (1 converts to True), while Porcentaje_Copago stays at
        ' 0.
        Me._Solicita_Copago = 1
        Me._Fec_Actualizacion = "1900/01/01"
        Me._Vigente = 0
        Me._TipoCopago = 0
    End Sub

End Class
End Namespace
