' Holds the values of one authorizer entry for a register closing. These are the closing keys, the
' authorizer, operation and detail ids, the response texts, sales, return and tax totals, a sync
' flag and a terminal name. The class has no behavior beyond property access. Initialize puts
' every field into a known state (zero, String.Empty, False and the 1900 sentinel date), so a
' record filled only in part carries no Nothing strings.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCajaCierreAutorizadorCierre

#Region "Declaraciones"
    ''' <summary>
    ''' The company, branch, register and closing ids are Integer. They are plain values, and
    ''' nothing checks that they refer to the same closing.
    ''' </summary>
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Caja_Id As Integer
    Private _Cierre_Id As Integer
    Private _Autorizador_Id As Integer
    ''' <summary>
    ''' The operation id is stored independently of the detail id below.
    ''' </summary>
    Private _Operacion_Id As Integer
    ''' <summary>
    ''' This is the only Long id in the class. A value above 2,147,483,647 fits here but would
    ''' overflow any of the Integer ids.
    ''' </summary>
    Private _Detalle_Id As Long

    ''' <summary>
    ''' The status and the response code, description and authorization are free text set by
    ''' callers; no value is validated here.
    ''' </summary>
    Private _Estado As String
    Private _Codigo_Respuesta As String
    Private _Descripcion_Respuesta As String
    Private _Autorizacion As String
    ''' <summary>
    ''' Cantidad_Ventas is a count stored as Double, like the money amounts. A caller needing an
    ''' integer count must convert it, for example CInt(3.0) gives 3.
    ''' </summary>
    Private _Cantidad_Ventas As Double
    Private _Monto_Ventas As Double

    ''' <summary>
    ''' The return count and amount mirror the sales pair above. No net figure is derived from them;
    ''' for example sales 500 and returns 50 are stored separately, and 450 must be computed by the
    ''' caller.
    ''' </summary>
    Private _Cantidad_Devoluciones As Double
    Private _Monto_Devoluciones As Double
    ''' <summary>
    ''' The tax total is stored on its own and not recomputed from the sales or return amounts.
    ''' </summary>
    Private _Monto_Impuestos As Double
    Private _Fec_Actualizacion As DateTime

    ''' <summary>
    ''' Initialize sets this flag to False. The class itself never reads it or changes it
    ''' afterwards.
    ''' </summary>
    Private _Sincroniza As Boolean
    Private _Terminal As String
#End Region
#Region "Propiedades"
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
    Public Property Caja_Id() As Integer
        Get
            Return _Caja_Id
        End Get
        Set(ByVal value As Integer)
            _Caja_Id = value
        End Set
    End Property
    Public Property Cierre_Id() As Integer
        Get
            Return _Cierre_Id
        End Get
        Set(ByVal value As Integer)
            _Cierre_Id = value
        End Set
    End Property
    Public Property Autorizador_Id() As Integer
        Get
            Return _Autorizador_Id
        End Get

        Set(ByVal value As Integer)
            _Autorizador_Id = value
        End Set
    End Property
    Public Property Operacion_Id() As Integer
        Get
            Return _Operacion_Id
        End Get

        Set(value As Integer)
            _Operacion_Id = value
        End Set
    End Property
    ''' <summary>
    ''' Exposes the Long _Detalle_Id. An Integer passed by a caller widens to Long without loss.
    ''' </summary>
    Public Property Detalle_id() As Long
        Get
            Return _Detalle_Id
        End Get
        Set(value As Long)
            _Detalle_Id = value
        End Set
    End Property

    Public Property Estado() As String
        Get
            Return _Estado
        End Get
        Set(ByVal value As String)
            _Estado = value
        End Set
    End Property
    Public Property Codigo_Respuesta() As String
        Get
            Return _Codigo_Respuesta
        End Get
        Set(ByVal value As String)
            _Codigo_Respuesta = value
        End Set
    End Property
    Public Property Descripcion_Respuesta() As String
        Get
            Return _Descripcion_Respuesta
        End Get
        Set(ByVal value As String)
            _Descripcion_Respuesta = value
        End Set
    End Property
    Public Property Autorizacion() As String
        Get
            Return _Autorizacion
        End Get
        Set(ByVal value As String)
            _Autorizacion = value
        End Set
    End Property
    Public Property Cantidad_Ventas() As Double
        Get
            Return _Cantidad_Ventas
        End Get
        Set(ByVal value As Double)
            _Cantidad_Ventas = value
        End Set
    End Property
    Public Property Monto_Ventas() As Double
        Get
            Return _Monto_Ventas
        End Get
        Set(ByVal value As Double)
            _Monto_Ventas = value
        End Set
    End Property

    Public Property Cantidad_Devoluciones() As Double
        Get
            Return _Cantidad_Devoluciones
        End Get
        Set(ByVal value As Double)
            _Cantidad_Devoluciones = value
        End Set
    End Property
    Public Property Monto_Devoluciones() As Double
        Get
            Return _Monto_Devoluciones
        End Get
        Set(ByVal value As Double)
            _Monto_Devoluciones = value
        End Set
    End Property
    Public Property Monto_Impuestos() As Double
        Get
            Return _Monto_Impuestos
        End Get
        Set(ByVal value As Double)
            _Monto_Impuestos = value
        End Set
    End Property
    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal value As DateTime)
            _Fec_Actualizacion = value
        End Set
    End Property
    Public Property Sincroniza() As Boolean
        Get
            Return _Sincroniza
        End Get
        Set(ByVal value As Boolean)
            _Sincroniza = value
        End Set
    End Property
    Public Property Terminal() As String
        Get
            Return _Terminal
        End Get
        Set(ByVal value As String)
            _Terminal = value
        End Set
    End Property
#End Region
#Region "Initialize"
    ''' <summary>
    ''' Declared with no access modifier, so like other class members it is Public. It resets all
    ''' nineteen fields.
    ''' </summary>
    Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Caja_Id = 0
        _Cierre_Id = 0
        _Autorizador_Id = 0
        _Operacion_Id = 0
        _Detalle_Id = 0

        ' String.Empty holds the same empty string value as the "" literal used in the other reset
        ' methods.
        _Estado = String.Empty
        _Codigo_Respuesta = String.Empty
        _Descripcion_Respuesta = String.Empty
        _Autorizacion = String.Empty
        _Cantidad_Ventas = 0
        _Monto_Ventas = 0

        _Cantidad_Devoluciones = 0
        _Monto_Devoluciones = 0
        _Monto_Impuestos = 0
        ' The String literal becomes 1 January 1900 through VB's implicit conversion.
        _Fec_Actualizacion = "1900/01/01"
        ' Set to False explicitly, although that is already the Boolean default, so a reused
        ' instance also loses a True value.
        _Sincroniza = False
        _Terminal = String.Empty
    End Sub
#End Region
End Class
End Namespace
