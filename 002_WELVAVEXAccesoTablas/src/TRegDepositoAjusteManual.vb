Namespace WELVAVEX.AccesoTablas
Public Class TRegDepositoAjusteManual
    ''' <summary>
    ''' _Consecutivo and _Ajuste_Id are both Integer, and nothing in this class links one to the
    ''' other.
    ''' </summary>
    Private _Consecutivo As Integer
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Ajuste_Id As Integer
    Private _Tipo As String
    Private _Fecha As Date
    ''' <summary>
    ''' The total is a Double, so amounts carry binary floating-point rounding; round before
    ''' comparing for equality.
    ''' </summary>
    Private _Total As Double
    Private _Descripcion As String
    Private _Banco_Id As Integer
    Private _Tarjeta_id As Integer
    ''' <summary>
    ''' _Numero and _Cuenta are text, so leading zeros and separators are kept exactly as assigned.
    ''' </summary>
    Private _Numero As String
    Private _Cuenta As String
    Private _Usuario_id As Integer
    Private _Estado As String
    ''' <summary>
    ''' _Deposito_id ties the adjustment to a deposit by id only; no deposit object is held.
    ''' </summary>
    Private _Deposito_id As Integer
    Private _Moneda_id As Integer
    Private _Autorizador_id As Integer

    '* Encabezado
    Public Property Consecutivo() As Integer
        Get
            Return Me._Consecutivo
        End Get
        Set(ByVal value As Integer)
            Me._Consecutivo = value
        End Set
    End Property
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property
    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal value As Integer)
            Me._Suc_Id = value
        End Set
    End Property
    Public Property Ajuste_Id() As Integer
        Get
            Return Me._Ajuste_Id
        End Get
        Set(ByVal value As Integer)
            Me._Ajuste_Id = value
        End Set
    End Property
    Public Property Tipo() As String
        Get
            Return Me._Tipo
        End Get
        Set(ByVal value As String)
            Me._Tipo = value
        End Set
    End Property
    Public Property Fecha() As Date
        Get
            Return Me._Fecha
        End Get
        Set(ByVal value As Date)
            Me._Fecha = value
        End Set
    End Property
    Public Property Total() As Double
        Get
            Return Me._Total
        End Get
        Set(ByVal value As Double)
            Me._Total = value
        End Set
    End Property
    Public Property Descripcion() As String
        Get
            Return Me._Descripcion
        End Get
        Set(ByVal value As String)
            Me._Descripcion = value
        End Set
    End Property
    Public Property Banco_Id() As Integer
        Get
            Return Me._Banco_Id
        End Get
        Set(ByVal value As Integer)
            Me._Banco_Id = value
        End Set
    End Property
    Public Property Tarjeta_id() As Integer
        Get
            Return Me._Tarjeta_id
        End Get
        Set(ByVal value As Integer)
            Me._Tarjeta_id = value
        End Set
    End Property
    Public Property Numero() As String
        Get
            Return Me._Numero
        End Get
        Set(ByVal value As String)
            Me._Numero = value
        End Set
    End Property
    Public Property Cuenta() As String
        Get
            Return Me._Cuenta
        End Get
        Set(ByVal value As String)
            Me._Cuenta = value
        End Set
    End Property
    Public Property Usuario_id() As Integer
        Get
            Return Me._Usuario_id
        End Get
        Set(ByVal value As Integer)
            Me._Usuario_id = value
        End Set
    End Property
    Public Property Estado() As String
        Get
            Return Me._Estado
        End Get
        Set(ByVal value As String)
            Me._Estado = value
        End Set
    End Property
    Public Property Deposito_id() As Integer
        Get
            Return Me._Deposito_id
        End Get
        Set(ByVal value As Integer)
            Me._Deposito_id = value
        End Set
    End Property
    Public Property Moneda_id() As Integer
        Get
            Return Me._Moneda_id
        End Get
        Set(ByVal value As Integer)
            Me._Moneda_id = value
        End Set
    End Property
    Public Property Autorizador_id() As Integer
        Get
            Return Me._Autorizador_id
        End Get
        Set(ByVal value As Integer)
            Me._Autorizador_id = value
        End Set
    End Property


    ''' <summary>
    ''' Initialize sets values through the properties rather than the fields, so any logic later
    ''' added to a setter also runs during a reset.
    ''' </summary>
    Public Sub Initialize()

        Me.Consecutivo = 0
        Me.Emp_Id = 0
        Me.Suc_Id = 0
        Me.Ajuste_Id = 0
        ' Tipo starts as "EF" and Estado as "AP" instead of blank, so a freshly initialized
        ' adjustment already carries those codes.
        Me.Tipo = "EF"
        ' Now returns the local date and time at the moment of the call, so unlike the fixed 1900
        ' baselines elsewhere, each reset stamps a different Fecha.
        Me.Fecha = Now
        Me.Total = 0
        Me.Descripcion = ""
        Me.Banco_Id = 0
        Me.Tarjeta_id = 0
        Me.Numero = ""
        Me.Cuenta = ""
        Me.Usuario_id = 0
        Me.Estado = "AP"
        Me.Deposito_id = 0
        Me.Moneda_id = 0
        Me.Autorizador_id = 0
    End Sub

End Class
End Namespace
