' Holds one queued mail row: the company, document type, branch, register and invoice it concerns,
' an amount and detail text, a target address and phone, and the attempt count, last send time and
' last error text. Each property copies its field without validation. Initialize puts all of the
' fields back to fixed empty values; a fresh instance holds the language defaults until it is
' called.
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
Public Class TRegColaEnvioCorreo

    Private _Consecutivo As Integer
    Private _Emp_Id As Integer
    Private _TipoDoc_Id As Integer
    Private _TipoDoc_Nombre As String
    Private _Suc_Id As Integer
    Private _Suc_Nombre As String
    Private _Caja_Id As Integer
    Private _Caja_Nombre As String
    ''' <summary>
    ''' Factura_Id is a Long, so invoice numbers above 2,147,483,647 fit, while Consecutivo and the
    ''' other ids are Integer.
    ''' </summary>
    Private _Factura_Id As Long
    ''' <summary>
    ''' Cola_Monto is a Double, a binary floating type, so an amount such as 0.1 is stored only
    ''' approximately and sums may show tiny rounding differences.
    ''' </summary>
    Private _Cola_Monto As Double
    Private _Cola_Detalle As String
    Private _Cola_Fecha As Date
    Private _Cola_Ultimo_Envio As Date
    Private _Cola_Correo As String
    ''' <summary>
    ''' Cola_Intento is never changed by this class apart from being reset to 0, so any counting of
    ''' attempts is done by the code that sets the property.
    ''' </summary>
    Private _Cola_Intento As Integer
    Private _Cola_Msg_Error As String
    Private _Factura_Tipo As Integer
    Private _Cola_Telefono As String

    ''' <summary>
    ''' The public name Sucursal_Nombre wraps the field _Suc_Nombre, so code that binds by property
    ''' name must use Sucursal_Nombre, not Suc_Nombre.
    ''' </summary>
    Public Property Sucursal_Nombre() As String
        Get
            Return _Suc_Nombre
        End Get
        Set(ByVal Value As String)
            _Suc_Nombre = Value
        End Set
    End Property
    Public Property Caja_Nombre() As String
        Get
            Return _Caja_Nombre
        End Get
        Set(ByVal Value As String)
            _Caja_Nombre = Value
        End Set
    End Property
    Public Property Consecutivo() As Integer
        Get
            Return _Consecutivo
        End Get
        Set(ByVal Value As Integer)
            _Consecutivo = Value
        End Set
    End Property
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property
    Public Property TipoDoc_Id() As Integer
        Get
            Return _TipoDoc_Id
        End Get
        Set(ByVal Value As Integer)
            _TipoDoc_Id = Value
        End Set
    End Property
    Public Property TipoDoc_Nombre() As String
        Get
            Return _TipoDoc_Nombre
        End Get
        Set(ByVal Value As String)
            _TipoDoc_Nombre = Value
        End Set
    End Property
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal Value As Integer)
            _Suc_Id = Value
        End Set
    End Property
    Public Property Caja_Id() As Integer
        Get
            Return _Caja_Id
        End Get
        Set(ByVal Value As Integer)
            _Caja_Id = Value
        End Set
    End Property
    Public Property Factura_Id() As Long
        Get
            Return _Factura_Id
        End Get
        Set(ByVal Value As Long)
            _Factura_Id = Value
        End Set
    End Property
    Public Property Cola_Monto() As Double
        Get
            Return _Cola_Monto
        End Get
        Set(ByVal Value As Double)
            _Cola_Monto = Value
        End Set
    End Property
    Public Property Cola_Detalle() As String
        Get
            Return _Cola_Detalle
        End Get
        Set(ByVal Value As String)
            _Cola_Detalle = Value
        End Set
    End Property
    Public Property Cola_Fecha() As Date
        Get
            Return _Cola_Fecha
        End Get
        Set(ByVal Value As Date)
            _Cola_Fecha = Value
        End Set
    End Property

    Public Property Cola_Ultimo_Envio() As Date
        Get
            Return _Cola_Ultimo_Envio
        End Get
        Set(ByVal Value As Date)
            _Cola_Ultimo_Envio = Value
        End Set
    End Property

    Public Property Cola_Correo() As String
        Get
            Return _Cola_Correo
        End Get
        Set(ByVal Value As String)
            _Cola_Correo = Value
        End Set
    End Property
    Public Property Cola_Intento() As Integer
        Get
            Return _Cola_Intento
        End Get
        Set(ByVal Value As Integer)
            _Cola_Intento = Value
        End Set
    End Property
    ''' <summary>
    ''' The exposed name is spelled Cola_MSG_Error, while the field is _Cola_Msg_Error. VB names are
    ''' case-insensitive, but reflection or binding that matches names exactly sees the upper-case
    ''' spelling.
    ''' </summary>
    Public Property Cola_MSG_Error() As String
        Get
            Return _Cola_Msg_Error
        End Get
        Set(ByVal Value As String)
            _Cola_Msg_Error = Value
        End Set
    End Property
    ''' <summary>
    ''' FacturaTipo_Id is backed by the field _Factura_Tipo. The property's name, not the field's,
    ''' is what callers see.
    ''' </summary>
    Public Property FacturaTipo_Id As Integer
        Get
            Return _Factura_Tipo
        End Get
        Set(ByVal Value As Integer)
            _Factura_Tipo = Value
        End Set
    End Property
    Public Property Cola_Telefono As String
        Get
            Return _Cola_Telefono
        End Get
        Set(value As String)
            _Cola_Telefono = value
        End Set
    End Property

    ''' <summary>
    ''' Resets all eighteen fields, one assignment each, so the instance can be reused for another
    ''' queue entry.
    ''' </summary>
    Public Sub Initialize()

        _Consecutivo = 0
        _Emp_Id = 0
        _Suc_Id = 0
        ' CStr(0) yields the text "0". After a reset, the branch name therefore reads "0", while
        ' the register name two lines below reads as empty.
        _Suc_Nombre = CStr(0)
        _TipoDoc_Id = 0
        _TipoDoc_Nombre = ""
        _Caja_Id = 0
        _Caja_Nombre = ""
        _Factura_Id = 0
        _Cola_Monto = 0
        _Cola_Detalle = ""
        ' Both dates become 1 January 1900 through string-to-Date conversion. A comparison against
        ' Date.MinValue (1 January 0001) will not recognise a reset record.
        _Cola_Fecha = "1900/01/01"
        _Cola_Ultimo_Envio = "1900/01/01"
        _Cola_Correo = ""
        _Cola_Intento = 0
        _Cola_Msg_Error = ""
        _Factura_Tipo = 0
        _Cola_Telefono = ""

    End Sub

End Class
End Namespace
