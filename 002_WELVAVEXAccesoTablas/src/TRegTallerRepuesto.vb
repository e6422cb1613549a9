' Holds one spare part used on a workshop repair. It records the keys that place the part, the
' branch and warehouse it came from, the user and technician involved, the article, two dates, a
' quantity and money amounts. It also records the till, invoice and movement identifiers and a
' text status. The properties are pass-through accessors with no validation or derived values.
' Initialize resets all of them: zero for numbers, an empty article, a fixed 1900 value for the
' three dates and a non-empty default status.
Namespace WELVAVEX.AccesoTablas
Public Class TRegTallerRepuesto
    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property

    Private _Taller_Id As Integer
    Public Property Taller_Id() As Integer
        Get
            Return Me._Taller_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Taller_Id = Value
        End Set
    End Property

    Private _Reparacion_Id As Long
    Public Property Reparacion_Id() As Long
        Get
            Return Me._Reparacion_Id
        End Get
        Set(ByVal Value As Long)
            Me._Reparacion_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' Repuesto_Id, like Reparacion_Id, Factura_Id and Mov_Id, is Long, while the workshop, branch,
    ''' warehouse and till identifiers are Integer. Copying a Long key into an Integer variable
    ''' overflows past 2,147,483,647.
    ''' </summary>
    Private _Repuesto_Id As Long
    Public Property Repuesto_Id() As Long
        Get
            Return Me._Repuesto_Id
        End Get
        Set(ByVal Value As Long)
            Me._Repuesto_Id = Value
        End Set
    End Property

    Private _Suc_Id As Integer
    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Suc_Id = Value
        End Set
    End Property

    Private _Bodega_Id As Integer
    Public Property Bodega_Id() As Integer
        Get
            Return Me._Bodega_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Bodega_Id = Value
        End Set
    End Property

    Private _Usuario_Id As Integer
    Public Property Usuario_Id() As Integer
        Get
            Return Me._Usuario_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Usuario_Id = Value
        End Set
    End Property

    Private _Tecnico_Id As Integer
    Public Property Tecnico_Id() As Integer
        Get
            Return Me._Tecnico_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Tecnico_Id = Value
        End Set
    End Property

    Private _Articulo_Id As String
    Public Property Articulo_Id() As String
        Get
            Return Me._Articulo_Id
        End Get
        Set(ByVal Value As String)
            Me._Articulo_Id = Value
        End Set
    End Property

    Private _Fecha As Date
    Public Property Fecha() As Date
        Get
            Return Me._Fecha
        End Get
        Set(ByVal Value As Date)
            Me._Fecha = Value
        End Set
    End Property

    Private _Fecha_Aplicado As Date
    Public Property Fecha_Aplicado() As Date
        Get
            Return Me._Fecha_Aplicado
        End Get
        Set(ByVal Value As Date)
            Me._Fecha_Aplicado = Value
        End Set
    End Property

    ''' <summary>
    ''' Cantidad is a Long, so fractional quantities cannot be stored. The Double amounts below are
    ''' never derived from it here, so whoever sets them must keep Costo, Descuento, Impuesto,
    ''' Servicio and Precio consistent with Cantidad.
    ''' </summary>
    Private _Cantidad As Long
    Public Property Cantidad() As Long
        Get
            Return Me._Cantidad
        End Get
        Set(ByVal Value As Long)
            Me._Cantidad = Value
        End Set
    End Property

    Private _Costo As Double
    Public Property Costo() As Double
        Get
            Return Me._Costo
        End Get
        Set(ByVal Value As Double)
            Me._Costo = Value
        End Set
    End Property

    Private _Descuento As Double
    Public Property Descuento() As Double
        Get
            Return Me._Descuento
        End Get
        Set(ByVal Value As Double)
            Me._Descuento = Value
        End Set
    End Property

    Private _Impuesto As Double
    Public Property Impuesto() As Double
        Get
            Return Me._Impuesto
        End Get
        Set(ByVal Value As Double)
            Me._Impuesto = Value
        End Set
    End Property

    Private _Servicio As Double
    Public Property Servicio() As Double
        Get
            Return Me._Servicio
        End Get
        Set(ByVal Value As Double)
            Me._Servicio = Value
        End Set
    End Property

    Private _Precio As Double
    Public Property Precio() As Double
        Get
            Return Me._Precio
        End Get
        Set(ByVal Value As Double)
            Me._Precio = Value
        End Set
    End Property

    Private _Caja_Id As Integer
    Public Property Caja_Id() As Integer
        Get
            Return Me._Caja_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Caja_Id = Value
        End Set
    End Property

    Private _Factura_Id As Long
    Public Property Factura_Id() As Long
        Get
            Return Me._Factura_Id
        End Get
        Set(ByVal Value As Long)
            Me._Factura_Id = Value
        End Set
    End Property

    Private _Mov_Id As Long
    Public Property Mov_Id() As Long
        Get
            Return Me._Mov_Id
        End Get
        Set(ByVal Value As Long)
            Me._Mov_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' Estado is a String here, unlike the Integer status in the comment and technician records, so
    ''' checks against it are text comparisons.
    ''' </summary>
    Private _Estado As String
    Public Property Estado() As String
        Get
            Return Me._Estado
        End Get
        Set(ByVal Value As String)
            Me._Estado = Value
        End Set
    End Property

    Private _Fec_Actualizacion As DateTime
    Public Property Fec_Actualizacion() As DateTime
        Get
            Return Me._Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            Me._Fec_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Initialize assigns every field, so it both prepares a new instance and clears a reused one.
    ''' Without it, the strings are Nothing and the dates are DateTime.MinValue.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Taller_Id = 0
        _Reparacion_Id = 0
        _Repuesto_Id = 0
        _Suc_Id = 0
        _Bodega_Id = 0
        _Usuario_Id = 0
        _Tecnico_Id = 0
        _Articulo_Id = ""
        ' Both dates here, and Fec_Actualizacion below, come from the same string through implicit
        ' run-time conversion, which needs Option Strict Off.
        _Fecha = "1900/01/01"
        _Fecha_Aplicado = "1900/01/01"
        _Cantidad = 0
        ' The Integer 0 widens to Double 0.0 for each amount field.
        _Costo = 0
        _Descuento = 0
        _Impuesto = 0
        _Servicio = 0
        _Precio = 0
        _Caja_Id = 0
        _Factura_Id = 0
        _Mov_Id = 0
        ' Estado starts as the two-letter code "GU" rather than an empty string, so a freshly
        ' initialized record already carries a non-empty status.
        _Estado = "GU"
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
