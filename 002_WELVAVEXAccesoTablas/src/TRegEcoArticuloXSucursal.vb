' Holds an article's data for one branch of a company: its price there, its name and a
' sales-ranking number. Each property maps straight to one field, with no checks. Callers should
' call Initialize so the string fields are empty rather than Nothing.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoArticuloXSucursal
    Private _Emp_Id As Integer
    Private _Articulo_Id As String
    Private _Suc_Id As Integer
    ''' <summary>
    ''' A Double price, so fractional amounts are binary approximations. It is 0.0 after Initialize.
    ''' </summary>
    Private _AxS_Precio1 As Double
    Private _Nombre_Articulo As String
    Private _Top_Ventas As Integer

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property
    Public Property Articulo_Id() As String
        Get
            Return Me._Articulo_Id
        End Get
        Set(ByVal Value As String)
            Me._Articulo_Id = Value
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

    Public Property AxS_Precio1() As Double
        Get
            Return Me._AxS_Precio1
        End Get
        Set(ByVal Value As Double)
            Me._AxS_Precio1 = Value
        End Set
    End Property
    Public Property Nombre_Articulo() As String
        Get
            Return Me._Nombre_Articulo
        End Get
        Set(ByVal Value As String)
            Me._Nombre_Articulo = Value
        End Set
    End Property

    ''' <summary>
    ''' The public name TopVentas differs from its field _Top_Ventas. Any integer is accepted, and
    ''' the value is 0 after Initialize.
    ''' </summary>
    Public Property TopVentas() As Integer
        Get
            Return Me._Top_Ventas
        End Get
        Set(ByVal Value As Integer)
            Me._Top_Ventas = Value
        End Set
    End Property
    ''' <summary>
    ''' Sets both numeric keys, the price and the ranking to zero, and empties the article key and
    ''' name.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Articulo_Id = ""
        Me._Suc_Id = 0
        Me._AxS_Precio1 = 0.0
        Me._Nombre_Articulo = ""
        Me._Top_Ventas = 0
    End Sub
End Class
End Namespace
