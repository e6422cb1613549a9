' Holds header values for one sub-order: Integer ids, a Double total, a String Estatus_Id with its
' separate EstatusNombre, three DateTime fields and two movement numbers. Properties store
' whatever they receive. Initialize uses 1900-01-01 as the empty date. An instance that skips
' Initialize holds DateTime.MinValue (0001-01-01) in those dates and Nothing in its strings, so
' code that tests for the 1900 value treats such an instance as dated.
Namespace WELVAVEX.AccesoTablas
Public Class TRegExp_Suborden_Encabezado
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Orden_Id = 0
        ' Spelled CC_ID here and CC_Id in the other classes. VB names are case-insensitive, so VB
        ' callers reach it either way.
        _CC_ID = 0
        _Suborden_Total = 0
        _Estatus_Id = ""
        ' The string literal is converted to DateTime at run time when assigned, which compiles
        ' only with Option Strict Off. The same conversion happens for the other two dates.
        _Fec_Activar = "1900/01/01"
        _Fec_Despacho = "1900/01/01"

        _Mov_Bodega = 0
        _Mov_Id = 0
        _Fec_Imprime = "1900/01/01"

        _EstatusNombre = ""
    End Sub
    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Private _Suc_Id As Integer
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property
    Private _Orden_Id As Integer
    Public Property Orden_Id() As Integer
        Get
            Return _Orden_Id
        End Get
        Set(ByVal value As Integer)
            _Orden_Id = value
        End Set
    End Property
    Private _CC_ID As Integer
    Public Property CC_ID() As Integer
        Get
            Return _CC_ID
        End Get
        Set(ByVal value As Integer)
            _CC_ID = value
        End Set
    End Property
    ''' <summary>
    ''' Double, while the detail amounts are Decimal. Summing Double values directly gives 0.1 + 0.2
    ''' = 0.30000000000000004 rather than 0.3, so compare totals with a tolerance.
    ''' </summary>
    Private _Suborden_Total As Double
    Public Property Suborden_Total() As Double
        Get
            Return _Suborden_Total
        End Get
        Set(ByVal value As Double)
            _Suborden_Total = value
        End Set
    End Property
    ''' <summary>
    ''' Estatus_Id is a String, not a number like the other ids. Nothing here keeps it and
    ''' EstatusNombre in step.
    ''' </summary>
    Private _Estatus_Id As String
    Public Property Estatus_Id() As String
        Get
            Return _Estatus_Id
        End Get
        Set(ByVal value As String)
            _Estatus_Id = value
        End Set
    End Property
    Private _Fec_Activar As DateTime
    Public Property Fec_Activar() As DateTime
        Get
            Return _Fec_Activar
        End Get
        Set(ByVal value As DateTime)
            _Fec_Activar = value
        End Set
    End Property
    Private _Fec_Despacho As DateTime
    Public Property Fec_Despacho() As DateTime
        Get
            Return _Fec_Despacho
        End Get
        Set(ByVal value As DateTime)
            _Fec_Despacho = value
        End Set
    End Property
    Private _Mov_Bodega As Integer
    Public Property Mov_Bodega() As Integer
        Get
            Return _Mov_Bodega
        End Get
        Set(ByVal value As Integer)
            _Mov_Bodega = value
        End Set
    End Property
    Private _Mov_Id As Integer
    Public Property Mov_Id() As Integer
        Get
            Return _Mov_Id
        End Get
        Set(ByVal value As Integer)
            _Mov_Id = value
        End Set
    End Property
    Private _Fec_Imprime As DateTime
    Public Property Fec_Imprime() As DateTime
        Get
            Return _Fec_Imprime
        End Get
        Set(ByVal value As DateTime)
            _Fec_Imprime = value
        End Set
    End Property

    Private _EstatusNombre As String
    Public Property EstatusNombre() As String
        Get
            Return _EstatusNombre
        End Get
        Set(ByVal value As String)
            _EstatusNombre = value
        End Set
    End Property
End Class
End Namespace
