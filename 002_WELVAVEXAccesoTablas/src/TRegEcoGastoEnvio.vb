' Describes a shipping-cost rule for a company branch: its name, the branch name, the user, a base
' weight limit, a base amount, an extra amount and an in-store pickup flag. The weight limit is
' Decimal, while both amounts are Double. In Visual Basic, arithmetic that mixes Decimal and
' Double produces a Double. Values are stored as given, and Initialize sets them all to zero,
' empty or False.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoGastoEnvio
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Suc_Nombre As String
    Private _Gasto_Id As Integer
    Private _Nombre As String
    Private _Usuario_Id As Integer
    ''' <summary>
    ''' Decimal keeps base-10 fractions such as 2.5 exact, unlike the Double amounts below.
    ''' </summary>
    Private _Gasto_Peso_Base_Maximo As Decimal
    Private _Gasto_Monto_Base_Maximo As Double
    ''' <summary>
    ''' A Double amount. Multiplying it by the Decimal weight gives a Double result, not a Decimal.
    ''' </summary>
    Private _Gasto_Monto_Peso_Extra As Double
    ''' <summary>
    ''' A plain flag. False after Initialize means in-store pickup is not set.
    ''' </summary>
    Private _Gasto_Retiro_En_Tienda As Boolean
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property
    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Suc_Id = Value
        End Set
    End Property
    Public Property Suc_Nombre() As String
        Get
            Return Me._Suc_Nombre
        End Get
        Set(ByVal Value As String)
            Me._Suc_Nombre = Value
        End Set
    End Property
    Public Property Gasto_Id() As Integer
        Get
            Return Me._Gasto_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Gasto_Id = Value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal Value As String)
            Me._Nombre = Value
        End Set
    End Property
    Public Property Usuario_Id() As Integer
        Get
            Return Me._Usuario_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Usuario_Id = Value
        End Set
    End Property

    Public Property Gasto_Peso_Base_Maximo() As Decimal
        Get
            Return Me._Gasto_Peso_Base_Maximo
        End Get
        Set(ByVal Value As Decimal)
            Me._Gasto_Peso_Base_Maximo = Value
        End Set
    End Property
    Public Property Gasto_Monto_Base_Maximo() As Double
        Get
            Return Me._Gasto_Monto_Base_Maximo
        End Get
        Set(ByVal Value As Double)
            Me._Gasto_Monto_Base_Maximo = Value
        End Set
    End Property

    Public Property Gasto_Monto_Peso_Extra() As Double
        Get
            Return Me._Gasto_Monto_Peso_Extra
        End Get
        Set(ByVal Value As Double)
            Me._Gasto_Monto_Peso_Extra = Value
        End Set
    End Property

    Public Property Gasto_Retiro_En_Tienda() As Boolean
        Get
            Return Me._Gasto_Retiro_En_Tienda
        End Get
        Set(ByVal Value As Boolean)
            Me._Gasto_Retiro_En_Tienda = Value
        End Set
    End Property

    ''' <summary>
    ''' Zeroes the ids and the three numeric limits, empties both names and clears the pickup flag.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Suc_Id = 0
        Me._Suc_Nombre = ""
        Me._Gasto_Id = 0
        Me._Nombre = ""
        Me._Usuario_Id = 0
        ' The Double literal 0.0 converts implicitly to Decimal zero.
        Me._Gasto_Peso_Base_Maximo = 0.0
        Me._Gasto_Monto_Base_Maximo = 0.0
        Me._Gasto_Monto_Peso_Extra = 0.0
        Me._Gasto_Retiro_En_Tienda = False
    End Sub
End Class
End Namespace
