' Carries one row that links an article to a supplier and an agency: identifiers, descriptive
' text, cost and discount figures, several per-unit amounts, a maximum price and an attached
' DataSet. Properties pass values straight to private fields with no validation or computation.
' Initialize puts the object in a known state: zeros, empty strings, False, a fixed 1900 date and
' a fresh empty DataSet. Before Initialize, the strings and Detalle are Nothing and the date is
' DateTime.MinValue.
Namespace WELVAVEX.AccesoTablas
Public Class TRegArticuloXProveedorAgencia

    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property

    Private _Articulo_Id As String
    Public Property Articulo_Id() As String
        Get
            Return Me._Articulo_Id
        End Get
        Set(ByVal Value As String)
            Me._Articulo_Id = Value
        End Set
    End Property

    Private _Articulo_Nombre As String
    Public Property Articulo_Nombre() As String
        Get
            Return Me._Articulo_Nombre
        End Get
        Set(ByVal Value As String)
            Me._Articulo_Nombre = Value
        End Set
    End Property

    Private _Prov_Id As Integer
    Public Property Prov_Id() As Integer
        Get
            Return Me._Prov_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Prov_Id = Value
        End Set
    End Property

    Private _Agencia_Id As Integer
    Public Property Agencia_Id() As Integer
        Get
            Return Me._Agencia_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Agencia_Id = Value
        End Set
    End Property

    Private _Parte As String
    Public Property Parte() As String
        Get
            Return Me._Parte
        End Get
        Set(ByVal Value As String)
            Me._Parte = Value
        End Set
    End Property


    Private _Costo As Double
    Public Property Costo() As Double
        Get
            Return Me._Costo
        End Get
        Set(ByVal Value As Double)
            Me._Costo = Value
        End Set
    End Property


    Private _Desc_Financiero As Double
    Public Property Desc_Financiero() As Double
        Get
            Return Me._Desc_Financiero
        End Get
        Set(ByVal Value As Double)
            Me._Desc_Financiero = Value
        End Set
    End Property


    Private _Desc_Comercial As Double
    Public Property Desc_Comercial() As Double
        Get
            Return Me._Desc_Comercial
        End Get
        Set(ByVal Value As Double)
            Me._Desc_Comercial = Value
        End Set
    End Property

    Private _Disponible As Boolean
    Public Property Disponible() As Boolean
        Get
            Return Me._Disponible
        End Get
        Set(ByVal Value As Boolean)
            Me._Disponible = Value
        End Set
    End Property

    Private _Factor_Empaque As Double
    Public Property Factor_Empaque() As Double
        Get
            Return Me._Factor_Empaque
        End Get
        Set(ByVal Value As Double)
            Me._Factor_Empaque = Value
        End Set
    End Property

    Private _Imp_Especifico As Double
    ''' <summary>
    ''' The public name Impuesto_Especifico maps to the shorter private field _Imp_Especifico, so
    ''' code inside the class must use the field name.
    ''' </summary>
    Public Property Impuesto_Especifico() As Double
        Get
            Return Me._Imp_Especifico
        End Get
        Set(ByVal Value As Double)
            Me._Imp_Especifico = Value
        End Set
    End Property

    Private _Monto_Estiba As Double
    Public Property Monto_Estiba() As Double
        Get
            Return Me._Monto_Estiba
        End Get
        Set(ByVal Value As Double)
            Me._Monto_Estiba = Value
        End Set
    End Property

    Private _Monto_Bonificacion As Double
    Public Property Monto_Bonificacion() As Double
        Get
            Return Me._Monto_Bonificacion
        End Get
        Set(ByVal Value As Double)
            Me._Monto_Bonificacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Precio_Maximo is the only amount kept as Decimal, and the other money fields are Double.
    ''' Mixing it with them in arithmetic yields a Double result, so exact decimal rounding is lost
    ''' in such sums.
    ''' </summary>
    Private _Precio_Maximo As Decimal
    Public Property Precio_Maximo() As Decimal
        Get
            Return Me._Precio_Maximo
        End Get
        Set(ByVal Value As Decimal)
            Me._Precio_Maximo = Value
        End Set
    End Property


    Private _Fec_Actualizacion As DateTime
    Public Property Fec_Actualizacion() As DateTime
        Get
            Return Me._Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            Me._Fec_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Detalle holds a reference to a whole DataSet. The setter stores the caller's object itself,
    ''' so changes made through either reference are seen by both.
    ''' </summary>
    Private _Detalle As DataSet
    Public Property Detalle() As DataSet
        Get
            Return Me._Detalle
        End Get
        Set(ByVal Value As DataSet)
            Me._Detalle = Value
        End Set
    End Property

    ''' <summary>
    ''' Initialize overwrites every field, so it can also clear a reused instance. It drops whatever
    ''' DataSet Detalle pointed to by replacing it with a new one.
    ''' </summary>
    Public Sub Initialize()

        _Emp_Id = 0
        _Articulo_Id = ""
        _Articulo_Nombre = ""
        _Prov_Id = 0
        _Agencia_Id = 0
        _Parte = ""
        _Costo = 0.0
        _Desc_Financiero = 0.0
        _Desc_Comercial = 0.0
        _Disponible = false
        _Factor_Empaque = 0.0
        _Imp_Especifico = 0.0
        _Monto_Estiba = 0.0
        _Monto_Bonificacion = 0.0
        ' 0.0 is a Double literal, converted here to Decimal zero.
        _Precio_Maximo = 0.0
        ' The string is turned into a DateTime by Visual Basic's implicit string-to-date
        ' conversion at run time, which needs Option Strict Off. The result gives a fixed default
        ' date instead of DateTime.MinValue.
        _Fec_Actualizacion = "1900/01/01"
        _Detalle = New DataSet
    End Sub

End Class
End Namespace
