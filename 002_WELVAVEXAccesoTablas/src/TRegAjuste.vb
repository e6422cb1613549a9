' Holds one inventory adjustment as instance fields behind plain get/set properties, with
' Initialize as its only method. Initialize moves the strings from Nothing to "" and the dates to
' a 1900 value, so code that tests for an unset date must know whether Initialize has run.
' Properties can be assigned in any order, and none reads another.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Record for one inventory adjustment. Before Initialize, its strings are Nothing and its dates
''' are Date.MinValue.
''' </summary>
Public Class TRegAjuste

#Region "Propiedades/Campos"

    ''' <summary>
    ''' _Emp_Id, _Suc_Id, _Bodega_Id and _Ajuste_Id are independent Integers. Nothing here checks
    ''' that they are positive or that they fit together.
    ''' </summary>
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
    Private _Bodega_Id As Integer
    Public Property Bodega_Id() As Integer
        Get
            Return _Bodega_Id
        End Get
        Set(ByVal value As Integer)
            _Bodega_Id = value
        End Set
    End Property
    Private _Ajuste_Id As Integer
    Public Property Ajuste_Id() As Integer
        Get
            Return _Ajuste_Id
        End Get
        Set(ByVal value As Integer)
            _Ajuste_Id = value
        End Set
    End Property
    ''' <summary>
    ''' Separate from _Usuario_Aplica and _Usuario_Anula, and each of the three user fields is set
    ''' on its own.
    ''' </summary>
    Private _Usuario_Id As Integer
    Public Property Usuario_Id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal value As Integer)
            _Usuario_Id = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing here orders Fecha, Fecha_Ingreso, Fecha_Aplicado and Fecha_Anulado against each
    ''' other.
    ''' </summary>
    Private _Fecha As Date
    Public Property Fecha() As Date
        Get
            Return _Fecha
        End Get
        Set(ByVal value As Date)
            _Fecha = value
        End Set
    End Property
    Private _Fecha_Aplicado As Date
    Public Property Fecha_Aplicado() As Date
        Get
            Return _Fecha_Aplicado
        End Get
        Set(ByVal value As Date)
            _Fecha_Aplicado = value
        End Set
    End Property
    Private _Fecha_Anulado As Date
    Public Property Fecha_Anulado() As Date
        Get
            Return _Fecha_Anulado
        End Get
        Set(ByVal value As Date)
            _Fecha_Anulado = value
        End Set
    End Property
    Private _Fecha_Ingreso As Date
    Public Property Fecha_Ingreso() As Date
        Get
            Return _Fecha_Ingreso
        End Get
        Set(ByVal value As Date)
            _Fecha_Ingreso = value
        End Set
    End Property
    Private _Comentario As String
    Public Property Comentario() As String
        Get
            Return _Comentario
        End Get
        Set(ByVal value As String)
            _Comentario = value
        End Set
    End Property
    ''' <summary>
    ''' Free text with no set of allowed values. Setting a date does not update it, and setting it
    ''' does not update any date.
    ''' </summary>
    Private _Estado As String
    Public Property Estado() As String
        Get
            Return _Estado
        End Get
        Set(ByVal value As String)
            _Estado = value
        End Set
    End Property
    Private _Usuario_Anula As Integer
    Public Property Usuario_Anula() As Integer
        Get
            Return _Usuario_Anula
        End Get
        Set(ByVal value As Integer)
            _Usuario_Anula = value
        End Set
    End Property
    Private _Usuario_Aplica As Integer
    Public Property Usuario_Aplica() As Integer
        Get
            Return _Usuario_Aplica
        End Get
        Set(ByVal value As Integer)
            _Usuario_Aplica = value
        End Set
    End Property

#End Region

#Region "Métodos"

    ''' <summary>
    ''' Resets every field. Afterwards Fecha_Aplicado and Fecha_Anulado read 1 January 1900, and
    ''' Usuario_Aplica and Usuario_Anula read 0, until set.
    ''' </summary>
    Public Sub Initialize()
        ' Can be called any number of times, and each call overwrites whatever was set before. It
        ' has to run before the record is filled, not after.
        _Emp_Id = 0
        _Suc_Id = 0
        _Bodega_Id = 0
        _Ajuste_Id = 0
        _Usuario_Id = 0
        ' All four dates take the same culture-parsed 1 January 1900 reset value used by the other
        ' record classes.
        _Fecha = CDate("1900/01/01")
        _Fecha_Aplicado = CDate("1900/01/01")
        _Fecha_Anulado = CDate("1900/01/01")
        _Fecha_Ingreso = CDate("1900/01/01")
        ' After Initialize, Comentario and Estado are "" rather than Nothing, so string methods
        ' can be called on them directly.
        _Comentario = ""
        _Estado = ""
        _Usuario_Anula = 0
        _Usuario_Aplica = 0
    End Sub

#End Region

End Class
End Namespace
