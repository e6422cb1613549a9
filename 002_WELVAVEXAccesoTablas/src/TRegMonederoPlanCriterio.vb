' Holds one criterion of a Monedero plan: company, id, name, type, priority, value, period, the
' plan it belongs to with that plan's name, and an active flag. Fields declared with Dim at class
' level are Private in Visual Basic, so they behave exactly like the one field declared Private.
' Initialize clears every field and leaves the criterion inactive.
Namespace WELVAVEX.AccesoTablas
Public Class TRegMonederoPlanCriterio
    Private _Emp_id As Integer
    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(value As Integer)
            _Emp_id = value
        End Set
    End Property
    Dim _Criterio_id As Integer
    ''' <summary>
    ''' Exposed as Id although the field is _Criterio_id, so callers have to use Id.
    ''' </summary>
    Public Property Id() As Integer
        Get
            Return _Criterio_id
        End Get
        Set(value As Integer)
            _Criterio_id = value
        End Set
    End Property
    Dim _Nombre As String
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            _Nombre = value
        End Set
    End Property
    Dim _Tipo As Integer
    Public Property Tipo() As Integer
        Get
            Return _Tipo
        End Get
        Set(value As Integer)
            _Tipo = value
        End Set
    End Property
    Dim _Prioridad As Integer
    Public Property Prioridad() As Integer
        Get
            Return _Prioridad
        End Get
        Set(value As Integer)
            _Prioridad = value
        End Set
    End Property
    ''' <summary>
    ''' Double, so a fractional value is kept as given; the class does not interpret it against Tipo
    ''' or Periodo.
    ''' </summary>
    Dim _Valor As Double
    Public Property Valor() As Double
        Get
            Return _Valor
        End Get
        Set(value As Double)
            _Valor = value
        End Set
    End Property
    Dim _Periodo As Integer
    Public Property Periodo() As Integer
        Get
            Return _Periodo
        End Get
        Set(value As Integer)
            _Periodo = value
        End Set
    End Property
    Dim _PlanMonedero As Integer
    Public Property PlanMonedero() As Integer
        Get
            Return _PlanMonedero
        End Get
        Set(value As Integer)
            _PlanMonedero = value
        End Set
    End Property
    ''' <summary>
    ''' The plan's name sits beside its number with nothing linking the two, so a caller that
    ''' changes PlanMonedero has to set this as well to keep them consistent.
    ''' </summary>
    Dim _PlanMonederoNombre As String
    Public Property PlanMonederoNombre() As String
        Get
            Return _PlanMonederoNombre
        End Get
        Set(value As String)
            _PlanMonederoNombre = value
        End Set
    End Property
    Dim _Activo As Boolean
    Public Property Activo() As Boolean
        Get
            Return _Activo
        End Get
        Set(value As Boolean)
            _Activo = value
        End Set
    End Property

    ''' <summary>
    ''' Activo ends up False, so a reset criterion reads as inactive until a caller sets it.
    ''' </summary>
    Public Sub Initialize()
        _Emp_id = 0
        _Criterio_id = 0
        _Nombre = ""
        _Tipo = 0
        _Prioridad = 0
        _Valor = 0
        _Periodo = 0
        _PlanMonedero = 0
        _PlanMonederoNombre = ""
        _Activo = False
    End Sub
End Class
End Namespace
