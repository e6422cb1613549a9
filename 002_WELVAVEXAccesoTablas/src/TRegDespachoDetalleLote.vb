' Holds one lot line of a dispatch as plain properties: which order, sub-order and detail line it
' belongs to, the article, the lot number, the quantity and the expiry date. It also carries a
' flag marking an existing record and a last-update stamp. Values pass through unchanged. The only
' behaviour is Initialize, which callers must invoke themselves to get its defaults instead of the
' language defaults.
Namespace WELVAVEX.AccesoTablas
#Region "Credenciales de la Tabla "

Public Class TRegDespachoDetalleLote
    ''' <summary>
    ''' Long, like the order and sub-order keys, so values beyond the Integer range fit here but not
    ''' in the Integer fields of the same class.
    ''' </summary>
    Private _Consecutivo As Long
    Private _Emp_Id As Integer
    Private _Cedi_Id As Integer
    Private _Suc_Id As Integer
    Private _Pedido_Id As Long
    Private _SubPedido_Id As Long
    Private _Detalle_Id As Integer
    Private _Articulo_Id As String
    Private _Numero As String
    Private _Cantidad As Double
    Private _Fecha_Vencimiento As Date
    Private _Usuario_Id As Integer
    ''' <summary>
    ''' Set only by callers. Nothing here reads it or changes it except Initialize, which clears it
    ''' to False.
    ''' </summary>
    Private _Existente As Boolean
    Private _Actualizacion As Date

    Public Property Consecutivo() As Long
        Get
            Return _Consecutivo
        End Get
        Set(ByVal value As Long)
            _Consecutivo = value
        End Set
    End Property
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Public Property Cedi_Id() As Integer
        Get
            Return _Cedi_Id
        End Get
        Set(ByVal value As Integer)
            _Cedi_Id = value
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
    Public Property Pedido_Id() As Long
        Get
            Return _Pedido_Id
        End Get
        Set(ByVal value As Long)
            _Pedido_Id = value
        End Set
    End Property
    Public Property SubPedido_Id() As Long
        Get
            Return _SubPedido_Id
        End Get
        Set(ByVal value As Long)
            _SubPedido_Id = value
        End Set
    End Property
    Public Property Detalle_Id() As Integer
        Get
            Return _Detalle_Id
        End Get
        Set(ByVal value As Integer)
            _Detalle_Id = value
        End Set
    End Property
    Public Property Articulo_Id() As String
        Get
            Return _Articulo_Id
        End Get
        Set(ByVal value As String)
            _Articulo_Id = value
        End Set
    End Property
    Public Property Numero() As String
        Get
            Return _Numero
        End Get
        Set(ByVal value As String)
            _Numero = value
        End Set
    End Property
    Public Property Cantidad() As Double
        Get
            Return _Cantidad
        End Get
        Set(ByVal value As Double)
            _Cantidad = value
        End Set
    End Property
    Public Property Fecha_Vencimiento() As Date
        Get
            Return _Fecha_Vencimiento
        End Get
        Set(ByVal value As Date)
            _Fecha_Vencimiento = value
        End Set
    End Property
    Public Property Usuario_Id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal value As Integer)
            _Usuario_Id = value
        End Set
    End Property
    Public Property Existente() As Boolean
        Get
            Return _Existente
        End Get
        Set(ByVal value As Boolean)
            _Existente = value
        End Set
    End Property
    Public Property Actualizacion() As Date
        Get
            Return _Actualizacion
        End Get
        Set(ByVal value As Date)
            _Actualizacion = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the sibling record classes, this one sets both dates to the current time instead of
    ''' the 1900 value. A freshly initialized line therefore looks as if it expires now.
    ''' </summary>
    Public Sub Initialize()
        Me._Consecutivo = 0
        Me._Emp_Id = 0
        Me._Cedi_Id = 0
        Me._Suc_Id = 0
        Me._Pedido_Id = 0
        Me._SubPedido_Id = 0
        Me._Detalle_Id = 0
        Me._Articulo_Id = ""
        Me._Numero = ""
        Me._Cantidad = 0
        ' Now is evaluated twice, so Fecha_Vencimiento and Actualizacion can differ by a tick or
        ' more. They should not be compared for equality after Initialize.
        Me._Fecha_Vencimiento = Now
        Me._Usuario_Id = 0
        Me._Existente = False
        Me._Actualizacion = Now
    End Sub
End Class
#End Region

End Namespace
