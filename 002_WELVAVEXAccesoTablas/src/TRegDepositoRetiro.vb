' Holds one deposit or withdrawal record in memory as a set of plain fields exposed through
' get/set properties, with no validation or computation. The record carries company, branch, bank,
' cashier and currency keys, a date, a control number, a comment and a breakdown of amounts by
' payment kind, plus an attached DataSet of detail rows. A caller fills the properties and passes
' the object on. Initialize puts every field back to a known empty value, and the class does not
' call it itself. Until it is called, strings are Nothing and the date is the language default
' rather than the 1900 value Initialize uses.
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas

    Public Class TRegDepositoRetiro
        Private _Emp_Id As Integer
        Private _Suc_Id As Integer
        Private _Deposito_Id As Integer
        Private _Deposito_Fecha As Date
        Private _Deposito_NumeroControl As String
        Private _Encargado_Id As Integer
        Private _Banco_Id As Integer
        Private _Deposito_Cometario As String
        ''' <summary>
        ''' Amounts are Double, so decimal values such as 0.10 are held approximately and any
        ''' rounding to currency precision is left to whoever reads or writes them.
        ''' </summary>
        Private _Deposito_Efectivo As Double
        Private _Deposito_MonedaExt As Double
        Private _Deposito_Cheque As Double
        Private _Deposito_FondoCaja As Double
        ''' <summary>
        ''' Nothing in the class ties Deposito_Monto to the breakdown fields. It is set on its own
        ''' and is not recomputed when Efectivo, Cheque, MonedaExt, FondoCaja, Depositos or Tarjetas
        ''' change. With Efectivo 100 and Cheque 50, Monto stays at whatever value was last
        ''' assigned, not at 150.
        ''' </summary>
        Private _Deposito_Monto As Double
        Private _Deposito_Depositos As Double
        Private _Deposito_Tarjetas As Double
        ''' <summary>
        ''' Starts as Nothing after Initialize, so reading tables from it before a DataSet is
        ''' assigned fails on a null reference.
        ''' </summary>
        Private _Detalle As System.Data.DataSet
        Private _Usuario_id As Integer
        Private _Moneda_id As Integer

        Public Property Emp_Id() As Integer
            Get
                Return _Emp_Id
            End Get
            Set(ByVal value As Integer)
                _Emp_Id = value
            End Set
        End Property
        Public Property Suc_Id() As Integer
            Get
                Return _Suc_Id
            End Get
            Set(ByVal value As Integer)
                _Suc_Id = value
            End Set
        End Property
        Public Property Deposito_Id() As Integer
            Get
                Return _Deposito_Id
            End Get
            Set(ByVal value As Integer)
                _Deposito_Id = value
            End Set
        End Property
        Public Property Deposito_Fecha() As Date
            Get
                Return _Deposito_Fecha
            End Get
            Set(ByVal value As Date)
                _Deposito_Fecha = value
            End Set
        End Property
        Public Property Deposito_NumeroControl() As String
            Get
                Return _Deposito_NumeroControl
            End Get
            Set(ByVal value As String)
                _Deposito_NumeroControl = value
            End Set
        End Property
        Public Property Encargado_Id() As Integer
            Get
                Return _Encargado_Id
            End Get
            Set(ByVal value As Integer)
                _Encargado_Id = value
            End Set
        End Property
        Public Property Banco_Id() As Integer
            Get
                Return _Banco_Id
            End Get
            Set(ByVal value As Integer)
                _Banco_Id = value
            End Set
        End Property
        Public Property Deposito_Cometario() As String
            Get
                Return _Deposito_Cometario
            End Get
            Set(ByVal value As String)
                _Deposito_Cometario = value
            End Set
        End Property
        Public Property Deposito_Efectivo() As Double
            Get
                Return _Deposito_Efectivo
            End Get
            Set(ByVal value As Double)
                _Deposito_Efectivo = value
            End Set
        End Property
        Public Property Deposito_MonedaExt() As Double
            Get
                Return _Deposito_MonedaExt
            End Get
            Set(ByVal value As Double)
                _Deposito_MonedaExt = value
            End Set
        End Property
        Public Property Deposito_Cheque() As Double
            Get
                Return _Deposito_Cheque
            End Get
            Set(ByVal value As Double)
                _Deposito_Cheque = value
            End Set
        End Property
        Public Property Deposito_Monto() As Double
            Get
                Return _Deposito_Monto
            End Get
            Set(ByVal value As Double)
                _Deposito_Monto = value
            End Set
        End Property
        ''' <summary>
        ''' The setter keeps the caller's DataSet reference, so rows the caller adds or removes
        ''' later are visible through this property.
        ''' </summary>
        Public Property Detalle() As System.Data.DataSet
            Get
                Return _Detalle
            End Get
            Set(ByVal value As System.Data.DataSet)
                _Detalle = value
            End Set
        End Property
        Public Property Deposito_FondoCaja As Double
            Get
                Return _Deposito_FondoCaja
            End Get
            Set(ByVal value As Double)
                _Deposito_FondoCaja = value
            End Set
        End Property
        ''' <summary>
        ''' The public name is singular, but it reads and writes _Deposito_Depositos. Code that maps
        ''' columns by property name must use Deposito_Deposito.
        ''' </summary>
        Public Property Deposito_Deposito As Double
            Get
                Return _Deposito_Depositos
            End Get
            Set(ByVal value As Double)
                _Deposito_Depositos = value
            End Set
        End Property
        ''' <summary>
        ''' The public name is singular, but the backing field is _Deposito_Tarjetas.
        ''' </summary>
        Public Property Deposito_Tarjeta As Double
            Get
                Return _Deposito_Tarjetas
            End Get
            Set(ByVal value As Double)
                _Deposito_Tarjetas = value
            End Set
        End Property
        Public Property Usuario_id() As Integer
            Get
                Return _Usuario_id
            End Get
            Set(ByVal value As Integer)
                _Usuario_id = value
            End Set
        End Property
        Public Property Moneda_id() As Integer
            Get
                Return _Moneda_id
            End Get
            Set(ByVal value As Integer)
                _Moneda_id = value
            End Set
        End Property

        ''' <summary>
        ''' Resets all eighteen fields, including Detalle. A single instance can therefore be reused
        ''' for another record by calling this between uses, without building a new object.
        ''' </summary>
        Public Sub Initialize()
            Me._Emp_Id = 0
            Me._Suc_Id = 0
            Me._Deposito_Id = 0
            ' CDate parses the string under the current culture into 1 January 1900. Code testing
            ' whether a date was ever set has to compare against this value, not Date.MinValue.
            Me._Deposito_Fecha = CDate("1900/01/01")
            Me._Deposito_NumeroControl = ""
            Me._Encargado_Id = 0
            Me._Banco_Id = 0
            Me._Deposito_Cometario = ""
            Me._Deposito_Efectivo = 0
            Me._Deposito_MonedaExt = 0
            Me._Deposito_Cheque = 0
            Me._Deposito_Monto = 0
            Me._Deposito_FondoCaja = 0
            Me._Deposito_Depositos = 0
            Me._Deposito_Tarjetas = 0
            Me._Detalle = Nothing
            Me._Usuario_id = 0
            Me._Moneda_id = 0
        End Sub

    End Class
End Namespace
