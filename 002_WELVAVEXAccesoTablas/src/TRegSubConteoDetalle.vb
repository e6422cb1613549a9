' Models one sub-count as a header and its rows. TRegSubConteoEncabezado carries the header, keyed
' by Emp_id, Suc_id, Bodega_id, Tipo, Conteo_id and SubConteo_id, plus a user, two dates and a
' status, and holds its rows in a DataSet. TRegSubConteoDetalle is one row that carries the same
' six ids along with an article id, name, counted quantity and a decimals flag. The six shared ids
' are what tie a detail row to its header, and nothing here enforces that they match. Each class
' has an Initialize that clears every field to zero, empty, False, Nothing or a fixed date.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSubConteoDetalle
#Region "Variables"

    Private _Emp_id As Integer
    Private _Suc_id As Integer
    Private _Bodega_id As Integer
    Private _Tipo As Integer
    Private _Conteo_id As Integer
    Private _SubConteo_id As Integer
    ''' <summary>
    ''' Articulo_id is a String, not a number, so ids with leading zeros or letters keep their exact
    ''' form, and comparisons between ids are text comparisons.
    ''' </summary>
    Private _Articulo_id As String
    Private _Articulo_Nombre As String
    ''' <summary>
    ''' Conteo is a Double, so fractional quantities fit. Articulo_Decimales travels alongside it,
    ''' but this class does not round or reject fractions when the flag is False.
    ''' </summary>
    Private _Conteo As Double
    Private _Articulo_Decimales As Boolean
#End Region

#Region "Propiedades"
    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(ByVal Value As Integer)
            _Emp_id = Value
        End Set
    End Property
    Public Property Suc_id() As Integer
        Get
            Return _Suc_id
        End Get
        Set(ByVal Value As Integer)
            _Suc_id = Value
        End Set
    End Property
    Public Property Bodega_id() As Integer
        Get
            Return _Bodega_id
        End Get
        Set(ByVal Value As Integer)
            _Bodega_id = Value
        End Set
    End Property
    Public Property Tipo() As Integer
        Get
            Return _Tipo
        End Get
        Set(ByVal Value As Integer)
            _Tipo = Value
        End Set
    End Property
    Public Property Conteo_id() As Integer
        Get
            Return _Conteo_id
        End Get
        Set(ByVal Value As Integer)
            _Conteo_id = Value
        End Set
    End Property
    Public Property SubConteo_id() As Integer
        Get
            Return _SubConteo_id
        End Get
        Set(ByVal Value As Integer)
            _SubConteo_id = Value
        End Set
    End Property
    Public Property Articulo_id() As String
        Get
            Return _Articulo_id
        End Get
        Set(ByVal Value As String)
            _Articulo_id = Value
        End Set
    End Property
    Public Property Articulo_Nombre() As String
        Get
            Return _Articulo_Nombre
        End Get
        Set(ByVal Value As String)
            _Articulo_Nombre = Value
        End Set
    End Property
    Public Property Conteo() As Double
        Get
            Return _Conteo
        End Get
        Set(ByVal Value As Double)
            _Conteo = Value
        End Set
    End Property
    Public Property Articulo_Decimales() As Boolean
        Get
            Return _Articulo_Decimales
        End Get
        Set(ByVal Value As Boolean)
            _Articulo_Decimales = Value
        End Set
    End Property
#End Region

#Region "Inicializar"
    ''' <summary>
    ''' Resets the row to zero ids, empty strings, a zero count and False, so a reused instance
    ''' carries nothing over from its previous row.
    ''' </summary>
    Public Sub Initialize()

        _Emp_id = 0
        _Suc_id = 0
        _Bodega_id = 0
        _Tipo = 0
        _Conteo_id = 0
        _SubConteo_id = 0
        _Articulo_id = ""
        _Articulo_Nombre = ""
        _Conteo = 0
        _Articulo_Decimales = False
    End Sub
#End Region

End Class

Public Class TRegSubConteoEncabezado
#Region "Variables"

    Private _Emp_id As Integer
    Private _Suc_id As Integer
    Private _Bodega_id As Integer
    Private _Tipo As Integer
    Private _Conteo_id As Integer
    Private _SubConteo_id As Integer

    ''' <summary>
    ''' Usuario here is an Integer id, unlike the String Usuario in TRegParamCadena.
    ''' </summary>
    Private _Usuario As Integer
    Private _Fecha As Date
    Private _Estado As String
    Private _Fecha_Aplica As Date

    ''' <summary>
    ''' Detail rows are held in a DataSet rather than in a list of TRegSubConteoDetalle, so callers
    ''' must convert between the two. Assigning a DataSet shares the reference, so later changes
    ''' through either side are visible to both.
    ''' </summary>
    Private _Detalle As DataSet
#End Region

#Region "Propiedades"
    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(ByVal Value As Integer)
            _Emp_id = Value
        End Set
    End Property
    Public Property Suc_id() As Integer
        Get
            Return _Suc_id
        End Get
        Set(ByVal Value As Integer)
            _Suc_id = Value
        End Set
    End Property
    Public Property Bodega_id() As Integer
        Get
            Return _Bodega_id
        End Get
        Set(ByVal Value As Integer)
            _Bodega_id = Value
        End Set
    End Property
    Public Property Tipo() As Integer
        Get
            Return _Tipo
        End Get
        Set(ByVal Value As Integer)
            _Tipo = Value
        End Set
    End Property
    Public Property Conteo_id() As Integer
        Get
            Return _Conteo_id
        End Get
        Set(ByVal Value As Integer)
            _Conteo_id = Value
        End Set
    End Property
    Public Property SubConteo_id() As Integer
        Get
            Return _SubConteo_id
        End Get
        Set(ByVal Value As Integer)
            _SubConteo_id = Value
        End Set
    End Property
    Public Property Usuario() As Integer
        Get
            Return _Usuario
        End Get
        Set(ByVal Value As Integer)
            _Usuario = Value
        End Set
    End Property
    Public Property Fecha() As Date
        Get
            Return _Fecha
        End Get
        Set(ByVal Value As Date)
            _Fecha = Value
        End Set
    End Property
    Public Property Estado() As String
        Get
            Return _Estado
        End Get
        Set(ByVal Value As String)
            _Estado = Value
        End Set
    End Property
    Public Property Fecha_Aplica() As Date
        Get
            Return _Fecha_Aplica
        End Get
        Set(ByVal Value As Date)
            _Fecha_Aplica = Value
        End Set
    End Property

    Public Property Detalle() As DataSet
        Get
            Return _Detalle
        End Get
        Set(ByVal Value As DataSet)
            _Detalle = Value
        End Set
    End Property


#End Region

#Region "Inicializar"
    ''' <summary>
    ''' Both dates come from a year-first string that Visual Basic converts implicitly, which
    ''' requires Option Strict Off, giving the first of January 1900. That is a fixed value distinct
    ''' from DateTime.MinValue. Detalle returns to Nothing, so code must check it before reading its
    ''' Tables.
    ''' </summary>
    Public Sub Initialize()

        _Emp_id = 0
        _Suc_id = 0
        _Bodega_id = 0
        _Tipo = 0
        _Conteo_id = 0
        _SubConteo_id = 0
        _Usuario = 0
        _Fecha = "1900/01/01"
        _Estado = ""
        _Fecha_Aplica = "1900/01/01"
        _Detalle = Nothing
    End Sub
#End Region

End Class
End Namespace
