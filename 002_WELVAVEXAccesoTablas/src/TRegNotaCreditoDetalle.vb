' Holds one detail line of a credit note. Each line carries ids, an article id and name, an
' Existencia figure with current, new and total costs, a Valor_Disminuir amount, a Boolean flag,
' and parent and child article ids with a Double factor. Properties pass straight through to their
' fields, and nothing here computes Costo_Total_Existencia or Valor_Disminuir from the other
' amounts. TRegNotaCreditoEncabezado keeps a list of these lines in its Detalle property.
' Initialize writes zero, "" or False into the fields it names.
Option Strict On
Option Explicit On

Namespace WELVAVEX.AccesoTablas
Public Class TRegNotaCreditoDetalle
#Region "mDetallle"
#Region "Declaraciones"

    Private _Emp_Id As Integer
    Private _Nota_Id As Integer
    Private _Detalle_Id As Integer
    Private _Articulo_Id As String
    Private _Existencia As Double
    ''' <summary>
    ''' Costo_Actual and Costo_Nuevo are stored separately. Setting one never changes the other or
    ''' Costo_Total_Existencia, which has its own setter.
    ''' </summary>
    Private _Costo_Actual As Double
    Private _Costo_Nuevo As Double
    Private _Costo_Total_Existencia As Double
    Private _Valor_Disminuir As Double
    Private _Modifica_Precio As Boolean
    Private _Articulo_Nombre As String

    ''' <summary>
    ''' The parent and child article ids are plain strings with no link enforced between them or to
    ''' Articulo_Id. Before Initialize they are Nothing; after it they are "".
    ''' </summary>
    Private _Articulo_Id_Padre As String
    Private _Articulo_Id_Hijo As String
    ''' <summary>
    ''' Initialize sets this factor to 0, so a caller that reads it before assigning a real value
    ''' gets 0.
    ''' </summary>
    Private _Factor_Unitario As Double


    Public Property Articulo_Nombre() As String
        Get
            Return Me._Articulo_Nombre
        End Get
        Set(ByVal Value As String)
            Me._Articulo_Nombre = Value

        End Set
    End Property


#End Region
#Region "Propiedades"
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value

        End Set
    End Property

    Public Property Nota_Id() As Integer
        Get
            Return Me._Nota_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Nota_Id = Value

        End Set
    End Property

    Public Property Detalle_Id() As Integer
        Get
            Return Me._Detalle_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Detalle_Id = Value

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
    ''' <summary>
    ''' A Double, so it can hold fractional quantities; it is stored exactly as assigned, with no
    ''' rounding or sign check.
    ''' </summary>
    Public Property Existencia() As Double
        Get
            Return Me._Existencia
        End Get
        Set(ByVal Value As Double)
            Me._Existencia = Value

        End Set
    End Property

    Public Property Costo_Total_Existencia() As Double
        Get
            Return Me._Costo_Total_Existencia
        End Get
        Set(ByVal Value As Double)
            Me._Costo_Total_Existencia = Value

        End Set
    End Property

    Public Property Costo_Actual() As Double
        Get
            Return Me._Costo_Actual
        End Get
        Set(ByVal Value As Double)
            Me._Costo_Actual = Value

        End Set
    End Property
    Public Property Costo_Nuevo() As Double
        Get
            Return Me._Costo_Nuevo
        End Get
        Set(ByVal Value As Double)
            Me._Costo_Nuevo = Value

        End Set
    End Property
    ''' <summary>
    ''' Stored as given. It is not derived from Costo_Actual minus Costo_Nuevo or from any other
    ''' field here.
    ''' </summary>
    Public Property Valor_Disminuir() As Double
        Get
            Return Me._Valor_Disminuir
        End Get
        Set(ByVal Value As Double)
            Me._Valor_Disminuir = Value

        End Set
    End Property
    ''' <summary>
    ''' Returns False both on a new instance and after Initialize, so False alone does not show
    ''' whether a caller set it.
    ''' </summary>
    Public Property Modifica_Precio() As Boolean
        Get
            Return Me._Modifica_Precio
        End Get
        Set(ByVal Value As Boolean)
            Me._Modifica_Precio = Value

        End Set
    End Property
    Public Property Articulo_Id_Padre() As String
        Get
            Return Me._Articulo_Id_Padre
        End Get
        Set(ByVal Value As String)
            Me._Articulo_Id_Padre = Value

        End Set
    End Property
    Public Property Articulo_Id_Hijo() As String
        Get
            Return Me._Articulo_Id_Hijo
        End Get
        Set(ByVal Value As String)
            Me._Articulo_Id_Hijo = Value

        End Set
    End Property
    Public Property Factor_Unitario() As Double
        Get
            Return Me._Factor_Unitario
        End Get
        Set(ByVal Value As Double)
            Me._Factor_Unitario = Value

        End Set
    End Property
#End Region

    ''' <summary>
    ''' Resets the line for reuse. It writes "" into Articulo_Id and both parent and child ids, 0
    ''' into every Double including Factor_Unitario, and False into Modifica_Precio.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Nota_Id = 0
        _Detalle_Id = 0
        _Articulo_Id = ""
        _Existencia = 0
        _Costo_Actual = 0
        _Costo_Nuevo = 0
        _Valor_Disminuir = 0
        _Modifica_Precio = False
        _Costo_Total_Existencia = 0
        _Articulo_Id_Padre = ""
        _Articulo_Id_Hijo = ""
        _Factor_Unitario = 0
    End Sub
#End Region

End Class
End Namespace
