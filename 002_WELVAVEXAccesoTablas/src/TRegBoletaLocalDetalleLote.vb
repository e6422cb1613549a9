' Holds one lot line: the company, branch, warehouse, Boleta_Id and user ids, the article and
' Numero_Lote, a Cantidad, FechaVencimiento and the Detalle_Existente flag. There is no
' constructor and no Initialize, so until fields are assigned the strings are Nothing, the numbers
' 0, the flag False and the date Date.MinValue.
Namespace WELVAVEX.AccesoTablas
Public Class TRegBoletaLocalDetalleLote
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

    Private _Boleta_Id As Integer

    Public Property Boleta_Id() As Integer
        Get
            Return _Boleta_Id
        End Get
        Set(ByVal value As Integer)
            _Boleta_Id = value
        End Set
    End Property

    Private _Usuario_Id As Integer

    Public Property Usuario_Id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal value As Integer)
            _Usuario_Id = value
        End Set
    End Property

    Private _Articulo_Id As String
    Public Property Articulo_Id() As String
        Get
            Return _Articulo_Id
        End Get
        Set(ByVal value As String)
            _Articulo_Id = value
        End Set
    End Property

    Private _Numero_Lote As String
    Public Property Numero_Lote() As String
        Get
            Return _Numero_Lote
        End Get
        Set(ByVal value As String)
            _Numero_Lote = value
        End Set
    End Property

    ''' <summary>
    ''' Double, so a lot quantity can be fractional.
    ''' </summary>
    Private _Cantidad As Double

    Public Property Cantidad() As Double
        Get
            Return _Cantidad
        End Get
        Set(ByVal value As Double)
            _Cantidad = value
        End Set
    End Property
    ''' <summary>
    ''' The backing field is _Fecha_Vencimiento, but the public property is FechaVencimiento without
    ''' the underscore. Anything that binds by name must use the property spelling.
    ''' </summary>
    Private _Fecha_Vencimiento As Date
    Public Property FechaVencimiento() As Date
        Get
            Return _Fecha_Vencimiento
        End Get
        Set(value As Date)
            _Fecha_Vencimiento = value
        End Set
    End Property

    ''' <summary>
    ''' A stored flag only. Nothing here derives it from the other fields, so the code that fills
    ''' the record decides its value.
    ''' </summary>
    Private _Detalle_Existente As Boolean

    Public Property Detalle_Existente() As Boolean
        Get
            Return _Detalle_Existente
        End Get
        Set(ByVal value As Boolean)
            _Detalle_Existente = value
        End Set
    End Property

End Class
End Namespace
