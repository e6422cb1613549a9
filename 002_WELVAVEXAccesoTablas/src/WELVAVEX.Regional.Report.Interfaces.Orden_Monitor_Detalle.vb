' Holds one row of an order monitor: order and branch keys, display strings, a registration date,
' a Factura flag, a Mov_Id and fourteen TimeSpan values. The TimeSpans come in Tiempo_X,
' Tiempo_Maximo_X and Tiempo_Cambio_X sets for Orden, Despacho, Factura and Ruta, plus
' Tiempo_Retraso and Tiempo_Estimado. No property computes or checks anything; the class only
' carries what its caller sets. Initialize resets only the strings and Fecha_Registro, so the ids,
' Factura, Mov_Id and every TimeSpan keep earlier values on a reused instance.
Namespace WELVAVEX.AccesoTablas
Public Class TRegExp_Orden_Monitor_Detalle
    ''' <summary>
    ''' Long rather than the Integer Orden_Id of the sub-order classes. A value above 2147483647
    ''' fits here but overflows when copied into those.
    ''' </summary>
    Private _OrdenId As Long
    ''' <summary>
    ''' Both backing fields start at 0 on a new instance, and Initialize does not touch either of
    ''' them.
    ''' </summary>
    Private _Suc_Id As Integer
    Public Property OrdenId() As Long
        Get
            Return _OrdenId
        End Get
        Set(ByVal value As Long)
            _OrdenId = value
        End Set
    End Property
    ''' <summary>
    ''' Suc_Id and Suc_Nombre are separate fields; no code here keeps the name matched to the id.
    ''' </summary>
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property
    Private _Suc_Nombre As String
    Public Property Suc_Nombre() As String
        Get
            Return _Suc_Nombre
        End Get
        Set(ByVal value As String)
            _Suc_Nombre = value
        End Set
    End Property
    Private _Estatus As String
    Public Property Estatus() As String
        Get
            Return _Estatus
        End Get
        Set(ByVal value As String)
            _Estatus = value
        End Set
    End Property

    ''' <summary>
    ''' TimeSpan fields default to TimeSpan.Zero, so a zero span cannot be told apart from one never
    ''' set. Negative spans are stored unchanged.
    ''' </summary>
    Private _Tiempo_Orden As TimeSpan
    Public Property Tiempo_Orden() As TimeSpan
        Get
            Return _Tiempo_Orden
        End Get
        Set(ByVal value As TimeSpan)
            _Tiempo_Orden = value
        End Set
    End Property
    ''' <summary>
    ''' No rule compares Tiempo_Orden with Tiempo_Maximo_Orden or Tiempo_Cambio_Orden. Any ordering
    ''' between them is left to the code that fills and reads them.
    ''' </summary>
    Private _Tiempo_Maximo_Orden As TimeSpan
    Public Property Tiempo_Maximo_Orden() As TimeSpan
        Get
            Return _Tiempo_Maximo_Orden
        End Get
        Set(ByVal value As TimeSpan)
            _Tiempo_Maximo_Orden = value
        End Set
    End Property
    Private _Tiempo_Cambio_Orden As TimeSpan
    Public Property Tiempo_Cambio_Orden() As TimeSpan
        Get
            Return _Tiempo_Cambio_Orden
        End Get
        Set(ByVal value As TimeSpan)
            _Tiempo_Cambio_Orden = value
        End Set
    End Property
    ''' <summary>
    ''' The Despacho, Factura and Ruta sets repeat the three-field layout of Orden, with the same
    ''' absence of checks between the fields.
    ''' </summary>
    Private _Tiempo_Despacho As TimeSpan
    Public Property Tiempo_Despacho() As TimeSpan
        Get
            Return _Tiempo_Despacho
        End Get
        Set(ByVal value As TimeSpan)
            _Tiempo_Despacho = value
        End Set
    End Property
    Private _Tiempo_Maximo_Despacho As TimeSpan
    Public Property Tiempo_Maximo_Despacho() As TimeSpan
        Get
            Return _Tiempo_Maximo_Despacho
        End Get
        Set(ByVal value As TimeSpan)
            _Tiempo_Maximo_Despacho = value
        End Set
    End Property
    Private _Tiempo_Cambio_Despacho As TimeSpan
    Public Property Tiempo_Cambio_Despacho() As TimeSpan
        Get
            Return _Tiempo_Cambio_Despacho
        End Get
        Set(ByVal value As TimeSpan)
            _Tiempo_Cambio_Despacho = value
        End Set
    End Property
    Private _Tiempo_Factura As TimeSpan
    Public Property Tiempo_Factura() As TimeSpan
        Get
            Return _Tiempo_Factura
        End Get
        Set(ByVal value As TimeSpan)
            _Tiempo_Factura = value
        End Set
    End Property
    Private _Tiempo_Maximo_Factura As TimeSpan
    Public Property Tiempo_Maximo_Factura() As TimeSpan
        Get
            Return _Tiempo_Maximo_Factura
        End Get
        Set(ByVal value As TimeSpan)
            _Tiempo_Maximo_Factura = value
        End Set
    End Property
    Private _Tiempo_Cambio_Factura As TimeSpan
    Public Property Tiempo_Cambio_Factura() As TimeSpan
        Get
            Return _Tiempo_Cambio_Factura
        End Get
        Set(ByVal value As TimeSpan)
            _Tiempo_Cambio_Factura = value
        End Set
    End Property
    Private _Tiempo_Ruta As TimeSpan
    Public Property Tiempo_Ruta() As TimeSpan
        Get
            Return _Tiempo_Ruta
        End Get
        Set(ByVal value As TimeSpan)
            _Tiempo_Ruta = value
        End Set
    End Property
    Private _Tiempo_Maximo_Ruta As TimeSpan
    Public Property Tiempo_Maximo_Ruta() As TimeSpan
        Get
            Return _Tiempo_Maximo_Ruta
        End Get
        Set(ByVal value As TimeSpan)
            _Tiempo_Maximo_Ruta = value
        End Set
    End Property
    Private _Tiempo_Cambio_Ruta As TimeSpan
    Public Property Tiempo_Cambio_Ruta() As TimeSpan
        Get
            Return _Tiempo_Cambio_Ruta
        End Get
        Set(ByVal value As TimeSpan)
            _Tiempo_Cambio_Ruta = value
        End Set
    End Property
    ''' <summary>
    ''' Tiempo_Retraso and Tiempo_Estimado are not derived from the stage times, so they can
    ''' disagree with any total a caller computes from them.
    ''' </summary>
    Private _Tiempo_Retraso As TimeSpan
    Public Property Tiempo_Retraso() As TimeSpan
        Get
            Return _Tiempo_Retraso
        End Get
        Set(ByVal value As TimeSpan)
            _Tiempo_Retraso = value
        End Set
    End Property
    Private _Tiempo_Estimado As TimeSpan
    Public Property Tiempo_Estimado() As TimeSpan
        Get
            Return _Tiempo_Estimado
        End Get
        Set(ByVal value As TimeSpan)
            _Tiempo_Estimado = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False and is independent of Tiempo_Factura. A row can hold False here alongside
    ''' a non-zero Tiempo_Factura.
    ''' </summary>
    Private _Factura As Boolean
    Public Property Factura() As Boolean
        Get
            Return _Factura
        End Get
        Set(ByVal value As Boolean)
            _Factura = value
        End Set
    End Property
    ''' <summary>
    ''' Mov_Id is left unchanged by Initialize, so a reused instance keeps the previous row's value.
    ''' </summary>
    Private _Mov_Id As Integer
    Public Property Mov_Id() As Integer
        Get
            Return _Mov_Id
        End Get
        Set(ByVal value As Integer)
            _Mov_Id = value
        End Set
    End Property
    ''' <summary>
    ''' A new instance holds DateTime.MinValue here until Initialize sets 1900-01-01.
    ''' </summary>
    Private _Fecha_Registro As DateTime
    Public Property Fecha_Registro() As DateTime
        Get
            Return _Fecha_Registro
        End Get
        Set(ByVal value As DateTime)
            _Fecha_Registro = value
        End Set
    End Property
    Private _Tipo_Entrega As String
    Public Property Tipo_Entrega() As String
        Get
            Return _Tipo_Entrega
        End Get
        Set(ByVal value As String)
            _Tipo_Entrega = value
        End Set
    End Property

    Private _Cliente_Nombre As String
    Public Property Cliente_Nombre() As String
        Get
            Return _Cliente_Nombre
        End Get
        Set(ByVal value As String)
            _Cliente_Nombre = value
        End Set
    End Property

    ''' <summary>
    ''' Four independent name levels, each a free String. Initialize empties all four.
    ''' </summary>
    Private _Nivel1_Nombre As String
    Public Property Nivel1_Nombre() As String
        Get
            Return _Nivel1_Nombre
        End Get
        Set(ByVal value As String)
            _Nivel1_Nombre = value
        End Set
    End Property
    Private _Nivel2_Nombre As String
    Public Property Nivel2_Nombre() As String
        Get
            Return _Nivel2_Nombre
        End Get
        Set(ByVal value As String)
            _Nivel2_Nombre = value
        End Set
    End Property
    Private _Nivel3_Nombre As String
    Public Property Nivel3_Nombre() As String
        Get
            Return _Nivel3_Nombre
        End Get
        Set(ByVal value As String)
            _Nivel3_Nombre = value
        End Set
    End Property
    Private _Nivel4_Nombre As String
    Public Property Nivel4_Nombre() As String
        Get
            Return _Nivel4_Nombre
        End Get
        Set(ByVal value As String)
            _Nivel4_Nombre = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as given; Initialize turns a Nothing here into an empty string.
    ''' </summary>
    Private _Direccion As String
    Public Property Direccion() As String
        Get
            Return _Direccion
        End Get
        Set(ByVal value As String)
            _Direccion = value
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
    Private _Repartidor As String
    Public Property Repartidor() As String
        Get
            Return _Repartidor
        End Get
        Set(ByVal value As String)
            _Repartidor = value
        End Set
    End Property

    ''' <summary>
    ''' Sets every String field to empty and Fecha_Registro to 1900-01-01; that string literal is
    ''' converted to DateTime on assignment, which compiles only with Option Strict Off. Fields not
    ''' listed keep their current values. Run it on a fresh instance, or set the other fields as
    ''' well, so that times from an earlier row are not carried over.
    ''' </summary>
    Public Sub Initialize()
        _Suc_Nombre = ""
        _Estatus = ""

        _Fecha_Registro = "1900/01/01"
        _Tipo_Entrega = ""
        _Cliente_Nombre = ""
        _Nivel1_Nombre = ""
        _Nivel2_Nombre = ""
        _Nivel3_Nombre = ""
        _Nivel4_Nombre = ""
        _Direccion = ""
        _Observaciones = ""
        _Repartidor = ""
    End Sub

End Class
End Namespace
