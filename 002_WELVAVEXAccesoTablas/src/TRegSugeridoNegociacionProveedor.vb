' Carries one SugeridoNegociacionProveedor record: company, Sugerido_id, Prov_id, a distribuye
' flag, Sugerido_Cedi, an estimated entry date and a financial discount with its days. The
' properties pass values through unchanged. Initialize sets the defaults, which differ in one
' field from the usual zero.
Imports System.Data.SqlClient
Namespace WELVAVEX.AccesoTablas
Public Class TRegSugeridoNegociacionProveedor

    Private _Emp_id As Integer      ''int Not NULL,
    Private _Sugerido_id As Integer      ''int Not NULL,
    Private _Prov_id As Integer      ''int Not NULL,
    Private _distribuye As Boolean      ''bit Not NULL,
    Private _Sugerido_Cedi As Integer      ''int Not NULL
    ''' <summary>
    ''' The column note allows NULL, but a Date field always holds some date. After Initialize it is
    ''' 1 January 1900.
    ''' </summary>
    Private _Fecha_Entrada_Estimada As Date      ''date Null,
    ''' <summary>
    ''' Descuento_Financiero is stored as given, with no range check, so negative values or values
    ''' above 100 are kept.
    ''' </summary>
    Private _Descuento_Financiero As Double      ''float Not NULL,
    Private _Dias_Descuento_Financiero As Integer      ''int Not NULL,

    Public Property Emp_id() As Integer    
        Get
            Emp_id = _Emp_id
        End Get
        Set(ByVal value As Integer)
            _Emp_id = value
        End Set
    End Property
    Public Property Sugerido_id() As Integer    
        Get
            Sugerido_id = _Sugerido_id
        End Get
        Set(ByVal value As Integer)
            _Sugerido_id = value
        End Set
    End Property
    Public Property Prov_id() As Integer    
        Get
            Prov_id = _Prov_id
        End Get
        Set(ByVal value As Integer)
            _Prov_id = value
        End Set
    End Property
    Public Property distribuye() As Boolean    
        Get
            distribuye = _distribuye
        End Get
        Set(ByVal value As Boolean)
            _distribuye = value
        End Set
    End Property
    Public Property Sugerido_Cedi() As Integer    
        Get
            Sugerido_Cedi = _Sugerido_Cedi
        End Get
        Set(ByVal value As Integer)
            _Sugerido_Cedi = value
        End Set
    End Property
    Public Property Fecha_Entrada_Estimada() As Date    
        Get
            Fecha_Entrada_Estimada = _Fecha_Entrada_Estimada
        End Get
        Set(ByVal value As Date)
            _Fecha_Entrada_Estimada = value
        End Set
    End Property
    Public Property Descuento_Financiero() As Double    
        Get
            Descuento_Financiero = _Descuento_Financiero
        End Get
        Set(ByVal value As Double)
            _Descuento_Financiero = value
        End Set
    End Property
    Public Property Dias_Descuento_Financiero() As Integer    
        Get
            Dias_Descuento_Financiero = _Dias_Descuento_Financiero
        End Get
        Set(ByVal value As Integer)
            _Dias_Descuento_Financiero = value
        End Set
    End Property

    ''' <summary>
    ''' Dias_Descuento_Financiero starts at 1, not 0 like the other numbers, and distribuye starts
    ''' False. Before Initialize runs, Fecha_Entrada_Estimada is 1 January 0001.
    ''' </summary>
    Public Sub Initialize()
        _Emp_id = 0
        _Sugerido_id = 0
        _Prov_id = 0
        _distribuye = False
        _Sugerido_Cedi = 0
        ' Converts the string to a Date at run time, which requires Option Strict Off.
        _Fecha_Entrada_Estimada = "1900/01/01"
        _Descuento_Financiero = 0
        _Dias_Descuento_Financiero = 1
    End Sub
End Class
End Namespace
