' Holds one category-level entry of a Monedero plan: the company and plan ids, a category id
' followed by four SubCategoria levels, a percentage, a sequence number and an update date.
' Properties map onto private fields one to one. Initialize zeroes every number and sets the date
' to 1 January 1900 by converting the text "1900/01/01".
Imports WELVAVEX.AccesoTablas

Namespace WELVAVEX.AccesoTablas
Public Class TRegMonederoPlanCategoria
    '============================================
    ' Monedero Plan Categoria Table 
    ' ======================================================================
    Private _Empresa_Id As Integer
    Private _Monedero_Id As Integer
    Private _Categoria_Id As String
    ''' <summary>
    ''' SubCategoria_Id through SubCategoria4_Id are independent Integer fields. The class does not
    ''' check that a deeper level is set only when the level above it is set.
    ''' </summary>
    Private _SubCategoria_Id As Integer
    Private _SubCategoria2_Id As Integer
    Private _SubCategoria3_Id As Integer
    Private _SubCategoria4_Id As Integer
    ''' <summary>
    ''' Porcentaje is a Double stored as given. A value such as 12.5 is kept exactly as assigned,
    ''' and the class does not limit it to any range.
    ''' </summary>
    Private _Porcentaje As Double
    Private _Fecha_Actualizacion As DateTime
    Private _Consecutivo As Integer

    Public Property Empresa_Id() As Integer
        Get
            Return _Empresa_Id
        End Get
        Set(Value As Integer)
            _Empresa_Id = Value
        End Set
    End Property
    Public Property Monedero_Id() As Integer
        Get
            Return _Monedero_Id
        End Get
        Set(Value As Integer)
            _Monedero_Id = Value
        End Set
    End Property
    Public Property Categoria_Id() As Integer
        Get
            Return _Categoria_Id
        End Get
        Set(Value As Integer)
            _Categoria_Id = Value
        End Set
    End Property
    Public Property Fecha_Actualizacion() As DateTime
        Get
            Return _Fecha_Actualizacion
        End Get
        Set(Value As DateTime)
            _Fecha_Actualizacion = Value
        End Set
    End Property
    Public Property Porcentaje() As Double
        Get
            Return _Porcentaje
        End Get
        Set(Value As Double)
            _Porcentaje = Value
        End Set
    End Property
    Public Property Consecutivo() As Integer
        Get
            Return _Consecutivo
        End Get
        Set(Value As Integer)
            _Consecutivo = Value
        End Set
    End Property
    Public Property SubCategoria_Id() As Integer
        Get
            Return _SubCategoria_Id
        End Get
        Set(Value As Integer)
            _SubCategoria_Id = Value
        End Set
    End Property
    Public Property SubCategoria2_Id() As Integer
        Get
            Return _SubCategoria2_Id
        End Get
        Set(Value As Integer)
            _SubCategoria2_Id = Value
        End Set
    End Property
    Public Property SubCategoria3_Id() As Integer
        Get
            Return _SubCategoria3_Id
        End Get
        Set(Value As Integer)
            _SubCategoria3_Id = Value
        End Set
    End Property
    Public Property SubCategoria4_Id() As Integer
        Get
            Return _SubCategoria4_Id
        End Get
        Set(Value As Integer)
            _SubCategoria4_Id = Value
        End Set
    End Property
    ''' <summary>
    ''' Every id and the percentage go to zero, and Fecha_Actualizacion gets the date parsed from
    ''' "1900/01/01". No constructor in the class runs this, so it must be called after New to get
    ''' these defaults.
    ''' </summary>
    Public Sub Initialize()
        _Empresa_Id = 0
        _Monedero_Id = 0
        _Porcentaje = 0
        _Categoria_Id = 0
        _Consecutivo = 0
        _SubCategoria_Id = 0
        _SubCategoria2_Id = 0
        _SubCategoria3_Id = 0
        _SubCategoria4_Id = 0
        _Fecha_Actualizacion = "1900/01/01"
    End Sub

End Class
End Namespace
