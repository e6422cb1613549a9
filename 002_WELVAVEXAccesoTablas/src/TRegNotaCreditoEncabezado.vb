' Holds a credit-note header together with its child records. The header has scalar ids, a comment
' and state, the creating and applying users and dates, Monto, Porcentaje and Total_Ajuste
' amounts, and a Boolean flag. It also holds two lists: Detalle of TRegNotaCreditoDetalle lines
' and Facturas of TRegNotaCreditoFactura links. All properties pass through directly, so the lists
' are shared by reference with whoever reads them. Initialize sets both lists to Nothing, so a
' caller must assign new lists before adding lines or invoices.
Option Strict On
Option Explicit On
Namespace WELVAVEX.AccesoTablas
Public Class TRegNotaCreditoEncabezado

#Region "mEncabezado"
#Region "Declaraciones"
    Private _Emp_Id As Integer
    Private _Nota_Id As Integer
    Private _Prov_Id As Integer
    Private _Comentario As String
    Private _Estado As String
    Private _Usuario_Crea As Integer
    Private _Fecha_Crea As Date
    Private _Usuario_Aplica As Integer
    Private _Fecha_Aplica As Date
    ''' <summary>
    ''' Monto, Porcentaje and Total_Ajuste are independent Doubles. Setting Monto or Porcentaje does
    ''' not recompute Total_Ajuste, and no per-line values are summed into it from Detalle.
    ''' </summary>
    Private _Monto As Double
    Private _Porcentaje As Double
    Private _Prorrateo As Boolean
    Private _Total_Ajuste As Double
    ''' <summary>
    ''' This Ajuste_Id is an Integer while TRegAjusteCosto.Ajuste_Id is a Long. Under Option Strict,
    ''' moving a value from there to here needs an explicit conversion, which throws
    ''' OverflowException above Integer.MaxValue.
    ''' </summary>
    Private _Ajuste_Id As Integer
    Private _Nota_Numero As String
    Private _Suc_Id As Integer
    ''' <summary>
    ''' The header owns no copy of the lines; it stores whatever list reference the caller supplies.
    ''' </summary>
    Private _Detalle As List(Of TRegNotaCreditoDetalle)
    Private _Facturas As List(Of TRegNotaCreditoFactura)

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

    Public Property Prov_Id() As Integer
        Get
            Return Me._Prov_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Prov_Id = Value

        End Set
    End Property

    Public Property Comentario() As String
        Get
            Return Me._Comentario
        End Get
        Set(ByVal Value As String)
            Me._Comentario = Value

        End Set
    End Property
    Public Property Estado() As String
        Get
            Return Me._Estado
        End Get
        Set(ByVal Value As String)
            Me._Estado = Value

        End Set
    End Property
    Public Property Usuario_Crea() As Integer
        Get
            Return Me._Usuario_Crea
        End Get
        Set(ByVal Value As Integer)
            Me._Usuario_Crea = Value

        End Set
    End Property
    Public Property Fecha_Crea() As Date
        Get
            Return Me._Fecha_Crea
        End Get
        Set(ByVal Value As Date)
            Me._Fecha_Crea = Value

        End Set
    End Property
    Public Property Usuario_Aplica() As Integer
        Get
            Return Me._Usuario_Aplica
        End Get
        Set(ByVal Value As Integer)
            Me._Usuario_Aplica = Value

        End Set
    End Property
    Public Property Fecha_Aplica() As Date
        Get
            Return Me._Fecha_Aplica
        End Get
        Set(ByVal Value As Date)
            Me._Fecha_Aplica = Value

        End Set
    End Property
    Public Property Monto() As Double
        Get
            Return Me._Monto
        End Get
        Set(ByVal Value As Double)
            Me._Monto = Value

        End Set
    End Property
    Public Property Porcentaje() As Double
        Get
            Return Me._Porcentaje
        End Get
        Set(ByVal Value As Double)
            Me._Porcentaje = Value

        End Set
    End Property
    Public Property Prorrateo() As Boolean
        Get
            Return Me._Prorrateo
        End Get
        Set(ByVal Value As Boolean)
            Me._Prorrateo = Value

        End Set
    End Property
    Public Property Total_Ajuste() As Double
        Get
            Return Me._Total_Ajuste
        End Get
        Set(ByVal Value As Double)
            Me._Total_Ajuste = Value

        End Set
    End Property
    Public Property Ajuste_Id() As Integer
        Get
            Return Me._Ajuste_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Ajuste_Id = Value

        End Set
    End Property
    Public Property Nota_Numero() As String
        Get
            Return Me._Nota_Numero
        End Get
        Set(ByVal Value As String)
            Me._Nota_Numero = Value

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

    ''' <summary>
    ''' Returns the stored list itself. Adding or removing items through the returned list changes
    ''' this header's lines, and two headers given the same list share their lines.
    ''' </summary>
    Public Property Detalle() As List(Of TRegNotaCreditoDetalle)
        Get
            Return Me._Detalle
        End Get
        Set(ByVal Value As List(Of TRegNotaCreditoDetalle))
            Me._Detalle = Value

        End Set
    End Property

    ''' <summary>
    ''' Same reference behaviour as Detalle. After Initialize this returns Nothing until a list is
    ''' assigned.
    ''' </summary>
    Public Property Facturas() As List(Of TRegNotaCreditoFactura)
        Get
            Return Me._Facturas
        End Get
        Set(ByVal Value As List(Of TRegNotaCreditoFactura))
            Me._Facturas = Value
        End Set
    End Property

#End Region


    ''' <summary>
    ''' Resets every scalar to zero, "", False or 1 January 1900, and drops both child lists. Lines
    ''' held by a previous record are not cleared, only no longer referenced.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Nota_Id = 0
        _Prov_Id = 0
        _Comentario = ""
        _Estado = ""
        _Usuario_Crea = 0
        ' Both dates reset to 1 January 1900, so an unapplied header after Initialize shows that
        ' value in Fecha_Aplica rather than Date.MinValue.
        _Fecha_Crea = CDate("1900/01/01")
        _Usuario_Aplica = 0
        _Fecha_Aplica = CDate("1900/01/01")
        _Monto = 0
        _Porcentaje = 0
        _Prorrateo = False
        _Total_Ajuste = 0
        _Ajuste_Id = 0
        _Detalle = Nothing
        _Facturas = Nothing
        _Nota_Numero = ""
        _Suc_Id = 0
    End Sub
#End Region

End Class
End Namespace
