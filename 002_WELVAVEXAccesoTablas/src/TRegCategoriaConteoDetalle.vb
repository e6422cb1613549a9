' Holds one line of a count: Emp_id, Suc_id, Bodega_id and Categoria_Conteo_id with the same names
' and types as in TRegCategoriaConteo, plus a Detalle_Id, the article, three Double quantities and
' Observaciones. Initialize gives every field a zero or empty value; without that call the strings
' start as Nothing.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCategoriaConteoDetalle

    Private _Emp_id As Int32
    Public Property Emp_id() As Int32
        Get
            Return _Emp_id
        End Get
        Set(ByVal value As Int32)
            _Emp_id = value
        End Set
    End Property

    Private _Suc_id As Int32
    Public Property Suc_id() As Int32
        Get
            Return _Suc_id
        End Get
        Set(ByVal value As Int32)
            _Suc_id = value
        End Set
    End Property

    Private _Bodega_id As Int32
    Public Property Bodega_id() As Int32
        Get
            Return _Bodega_id
        End Get
        Set(ByVal value As Int32)
            _Bodega_id = value
        End Set
    End Property

    Private _Categoria_Conteo_id As Int64
    Public Property Categoria_Conteo_id() As Int64
        Get
            Return _Categoria_Conteo_id
        End Get
        Set(ByVal value As Int64)
            _Categoria_Conteo_id = value
        End Set
    End Property

    Private _Detalle_Id As Int32
    Public Property Detalle_Id() As Int32
        Get
            Return _Detalle_Id
        End Get
        Set(ByVal value As Int32)
            _Detalle_Id = value
        End Set
    End Property

    Private _Articulo_id As String
    Public Property Articulo_id() As String
        Get
            Return _Articulo_id
        End Get
        Set(ByVal value As String)
            _Articulo_id = value
        End Set
    End Property

    ''' <summary>
    ''' Double, so fractional quantities are kept. Use a tolerance if exact matches matter.
    ''' </summary>
    Private _Conteo_Existencia As Double
    Public Property Conteo_Existencia() As Double
        Get
            Return _Conteo_Existencia
        End Get
        Set(ByVal value As Double)
            _Conteo_Existencia = value
        End Set
    End Property

    Private _Conteo_Cantidad As Double
    Public Property Conteo_Cantidad() As Double
        Get
            Return _Conteo_Cantidad
        End Get
        Set(ByVal value As Double)
            _Conteo_Cantidad = value
        End Set
    End Property

    ''' <summary>
    ''' Stored, not computed. Nothing here derives it from Conteo_Existencia and Conteo_Cantidad, so
    ''' it holds whatever the caller set and can drift from them if only one of them changes.
    ''' </summary>
    Private _Conteo_Diferencia As Double
    Public Property Conteo_Diferencia() As Double
        Get
            Return _Conteo_Diferencia
        End Get
        Set(ByVal value As Double)
            _Conteo_Diferencia = value
        End Set
    End Property

    Private _Observaciones As String
    Public Property Observaciones() As String
        Get
            Return _Observaciones
        End Get
        Set(ByVal value As String)
            _Observaciones = value
        End Set
    End Property

    ''' <summary>
    ''' No field here depends on the clock, unlike the header's Initialize, so repeated calls give
    ''' identical results.
    ''' </summary>
    Public Sub Initialize()
        _Emp_id = 0
        _Suc_id = 0
        _Bodega_id = 0
        _Categoria_Conteo_id = 0
        _Detalle_Id = 0
        _Articulo_id = ""
        _Conteo_Existencia = 0
        _Conteo_Cantidad = 0
        _Conteo_Diferencia = 0
        _Observaciones = ""
    End Sub

End Class
End Namespace
