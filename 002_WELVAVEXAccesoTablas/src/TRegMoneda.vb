' Holds one currency row as mutable fields exposed through pass-through properties, with
' Initialize returning every field to a blank state. No setter validates its input: Moneda_Cambio
' accepts any Double, including zero or a negative value, and the String setters accept Nothing,
' even though Initialize always writes empty strings.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Currency record: company, currency ID, a Double Moneda_Cambio, name, symbol, interface code, and
''' Local and Activa flags.
''' </summary>
Public Class TRegMoneda
    Private _Emp_Id As Integer
    Private _Moneda_Id As Integer
    Private _Moneda_Cambio As Double
    ''' <summary>
    ''' In a new instance these String fields stay Nothing until Initialize or a setter runs, so
    ''' code that reads Nombre, Simbolo or Codigo_Interfaz before then must handle Nothing.
    ''' </summary>
    Private _Nombre As String
    Private _Simbolo As String
    Private _Local As Boolean
    Private _Codigo_Interfaz As String
    Private _Activa As Boolean

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Moneda_Id() As Integer
        Get
            Return _Moneda_Id
        End Get
        Set(ByVal value As Integer)
            _Moneda_Id = value
        End Set
    End Property

    Public Property Moneda_Cambio() As Double
        Get
            Return _Moneda_Cambio
        End Get
        Set(ByVal value As Double)
            _Moneda_Cambio = value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
        End Set
    End Property

    Public Property Simbolo() As String
        Get
            Return _Simbolo
        End Get
        Set(ByVal value As String)
            _Simbolo = value
        End Set
    End Property

    ''' <summary>
    ''' Each record holds its own flag, so nothing here stops several records from having Local set
    ''' to True.
    ''' </summary>
    Public Property Local() As Boolean
        Get
            Return _Local
        End Get
        Set(ByVal value As Boolean)
            _Local = value
        End Set
    End Property

    Public Property Codigo_Interfaz() As String
        Get
            Return _Codigo_Interfaz
        End Get
        Set(value As String)
            _Codigo_Interfaz = value
        End Set
    End Property

    Public Property Activa() As Boolean
        Get
            Return _Activa
        End Get
        Set(value As Boolean)
            _Activa = value
        End Set
    End Property

    ''' <summary>
    ''' After reset, no currency is marked Local or Activa, and all strings are empty rather than
    ''' Nothing.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Moneda_Id = 0
        ' The Integer literal 0 widens to the Double value 0.0 when it is assigned.
        _Moneda_Cambio = 0
        _Nombre = ""
        _Simbolo = ""
        _Local = False
        _Codigo_Interfaz = ""
        _Activa = False
    End Sub

End Class
End Namespace
