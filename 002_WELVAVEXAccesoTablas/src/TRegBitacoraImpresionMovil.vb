' Carries one mobile print log entry as a flat mutable record. It mixes warehouse and item
' identity, stock figures, three position texts, supplier details, an outcome flag with a
' description, creator data, price, units and minimum quantity. Every property passes its value
' straight to or from its private field without validation or computation. Initialize resets all
' 25 fields: numbers to zero, flags to False, text to an empty string and the creation date to 1
' January 1900. Callers can then reuse one instance for successive entries.
Namespace WELVAVEX.AccesoTablas
Public Class TRegBitacoraImpresionMovil

    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property
    Private _Suc_Id As Integer
    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Suc_Id = Value
        End Set
    End Property
    Private _Bodega_Id As Integer
    Public Property Bodega_Id() As Integer
        Get
            Return Me._Bodega_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Bodega_Id = Value
        End Set
    End Property
    ''' <summary>
    ''' Articulo_Id is a String, unlike the integer Emp_Id, Suc_Id and Bodega_Id. Item codes keep
    ''' leading zeros or letters, and comparisons on it are text comparisons.
    ''' </summary>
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

    Private _Centro_Id As Integer
    Public Property Centro_Id() As Integer
        Get
            Return Me._Centro_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Centro_Id = Value
        End Set
    End Property
    ''' <summary>
    ''' Existencia holds whole units only. Promedio_Diario, Cobertura and Cantidad_Minima are
    ''' Decimal and can carry fractions.
    ''' </summary>
    Private _Existencia As Integer
    Public Property Existencia() As Integer
        Get
            Return Me._Existencia
        End Get
        Set(ByVal Value As Integer)
            Me._Existencia = Value
        End Set
    End Property
    ''' <summary>
    ''' Decimal keeps base-10 fractions exact, so a daily average such as 0.1 is stored without
    ''' binary rounding error.
    ''' </summary>
    Private _Promedio_Diario As Decimal
    Public Property Promedio_Diario() As Decimal
        Get
            Return Me._Promedio_Diario
        End Get
        Set(ByVal Value As Decimal)
            Me._Promedio_Diario = Value
        End Set
    End Property
    ''' <summary>
    ''' Posicion_A1, Posicion_A2 and Posicion_A3 are three independent text slots. Nothing enforces
    ''' an order between them, or that they are filled or distinct.
    ''' </summary>
    Private _Posicion_A1 As String
    Public Property Posicion_A1() As String
        Get
            Return Me._Posicion_A1
        End Get
        Set(ByVal Value As String)
            Me._Posicion_A1 = Value
        End Set
    End Property

    Private _Posicion_A2 As String
    Public Property Posicion_A2() As String
        Get
            Return Me._Posicion_A2
        End Get
        Set(ByVal Value As String)
            Me._Posicion_A2 = Value
        End Set
    End Property
    Private _Posicion_A3 As String
    Public Property Posicion_A3() As String
        Get
            Return Me._Posicion_A3
        End Get
        Set(ByVal Value As String)
            Me._Posicion_A3 = Value
        End Set
    End Property
    Private _Prov_Nombre As String
    Public Property Prov_Nombre() As String
        Get
            Return Me._Prov_Nombre
        End Get
        Set(ByVal Value As String)
            Me._Prov_Nombre = Value
        End Set
    End Property

    ''' <summary>
    ''' Prov_Principal is not tied to Prov_Id or Prov_Nombre. Setting one does not change the
    ''' others.
    ''' </summary>
    Private _Prov_Principal As Boolean
    Public Property Prov_Principal() As Boolean
        Get
            Return Me._Prov_Principal
        End Get
        Set(ByVal Value As Boolean)
            Me._Prov_Principal = Value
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
    ''' <summary>
    ''' Resultado and Descripcion are set separately. A reset record reads False with an empty
    ''' description.
    ''' </summary>
    Private _Resultado As Boolean
    Public Property Resultado() As Boolean
        Get
            Return Me._Resultado
        End Get
        Set(ByVal Value As Boolean)
            Me._Resultado = Value
        End Set
    End Property

    Private _Descripcion As String
    Public Property Descripcion() As String
        Get
            Return Me._Descripcion
        End Get
        Set(ByVal Value As String)
            Me._Descripcion = Value
        End Set
    End Property
    ''' <summary>
    ''' Date in Visual Basic is the same type as DateTime, so this holds both a date and a time of
    ''' day.
    ''' </summary>
    Private _Fecha_Crea As Date
    Public Property Fecha_Crea() As Date
        Get
            Return Me._Fecha_Crea
        End Get
        Set(ByVal Value As Date)
            Me._Fecha_Crea = Value
        End Set
    End Property
    ''' <summary>
    ''' Usuario_Crea and Usuario_Nombre are independent. Nothing here keeps the name in step with
    ''' the id.
    ''' </summary>
    Private _Usuario_Crea As Integer
    Public Property Usuario_Crea() As Integer
        Get
            Return Me._Usuario_Crea
        End Get
        Set(ByVal Value As Integer)
            Me._Usuario_Crea = Value
        End Set
    End Property
    Private _Usuario_Nombre As String
    Public Property Usuario_Nombre() As String
        Get
            Return Me._Usuario_Nombre
        End Get
        Set(ByVal Value As String)
            Me._Usuario_Nombre = Value
        End Set
    End Property
    ''' <summary>
    ''' Precio is Decimal, so totals built from it avoid floating-point rounding drift.
    ''' </summary>
    Private _Precio As Decimal
    Public Property Precio() As Decimal
        Get
            Return Me._Precio
        End Get
        Set(ByVal Value As Decimal)
            Me._Precio = Value
        End Set
    End Property
    ''' <summary>
    ''' Transito is an Integer count, so it holds whole units only, like Existencia.
    ''' </summary>
    Private _Transito As Integer
    Public Property Transito() As Integer
        Get
            Return Me._Transito
        End Get
        Set(ByVal Value As Integer)
            Me._Transito = Value
        End Set
    End Property
    Private _Unidad_Simbolo As String
    Public Property Unidad_Simbolo() As String
        Get
            Return Me._Unidad_Simbolo
        End Get
        Set(ByVal Value As String)
            Me._Unidad_Simbolo = Value
        End Set
    End Property
    ''' <summary>
    ''' No range is enforced on Cobertura. Negative or very large values are stored as given.
    ''' </summary>
    Private _Cobertura As Decimal
    Public Property Cobertura() As Decimal
        Get
            Return Me._Cobertura
        End Get
        Set(ByVal Value As Decimal)
            Me._Cobertura = Value
        End Set
    End Property
    Private _Tipo_Articulo As String
    Public Property Tipo_Articulo() As String
        Get
            Return Me._Tipo_Articulo
        End Get
        Set(ByVal Value As String)
            Me._Tipo_Articulo = Value
        End Set
    End Property
    Private _Cantidad_Minima As Decimal
    Public Property Cantidad_Minima() As Decimal
        Get
            Return Me._Cantidad_Minima
        End Get
        Set(ByVal Value As Decimal)
            Me._Cantidad_Minima = Value
        End Set
    End Property
    ''' <summary>
    ''' Each assignment touches a single field, so the order here does not matter, and Transito is
    ''' reset before Precio without effect. Text fields become empty strings, not Nothing, so
    ''' callers can read them without a null check after this runs.
    ''' </summary>
    Public Sub Initialize()

        _Emp_Id = 0
        _Suc_Id = 0
        _Bodega_Id = 0
        _Articulo_Id = ""
        _Articulo_Nombre = ""
        _Centro_Id = 0
        _Existencia = 0
        ' The Double literal 0.0 is converted to Decimal zero on assignment.
        _Promedio_Diario = 0.0
        _Posicion_A1 = ""
        _Posicion_A2 = ""
        _Posicion_A3 = ""
        _Prov_Nombre = ""
        _Prov_Principal = False
        _Prov_Id = 0
        _Resultado = False
        _Descripcion = ""
        ' CDate parses the literal at run time and yields 1 January 1900 as the blank creation
        ' date.
        _Fecha_Crea = CDate("1900/01/01")
        _Usuario_Crea = 0
        _Usuario_Nombre = ""
        _Transito = 0
        _Precio = 0.0
        _Unidad_Simbolo = ""
        _Cobertura = 0
        _Tipo_Articulo = ""
        _Cantidad_Minima = 0

    End Sub


End Class
End Namespace
