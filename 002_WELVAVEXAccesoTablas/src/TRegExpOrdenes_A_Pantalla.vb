' Holds one flattened row of 35 fields combining order, line, article, movement and location
' values. Most setters compare the incoming value with the stored one and assign only when they
' differ; Imagen_Path and Mov_Id assign directly. No event or flag is raised on change, so the
' guard usually leaves the same result as a plain write. The exceptions are noted at Estatus_Id,
' Orden_Fin_Registro and the Decimal fields. Several ids here are Int16 where other record classes
' use Integer, so copying values across narrows them.
Namespace WELVAVEX.AccesoTablas
Public Class TRegExpOrdenes_A_Pantalla
    ''' <summary>
    ''' Int16 holds -32768 to 32767. Converting a larger value, for example an Integer Emp_Id of
    ''' 40000 from another record, throws OverflowException before the setter runs.
    ''' </summary>
    Private _Emp_Id As Int16
    Private _Suc_Id As Int16
    Private _Suc_Nombre As String
    Private _Orden_Fin_Registro As Date
    Private _Orden_Observaciones As String
    ''' <summary>
    ''' Detalle_Facturar and Detalle_FacturarBk are separate fields; neither setter reads or changes
    ''' the other, so keeping them in step is up to the caller.
    ''' </summary>
    Private _Detalle_Facturar As Decimal
    Private _Detalle_FacturarBk As Decimal
    Private _Articulo_Id As String
    Private _Articulo_Nombre As String
    Private _Estatus_Id As String
    ''' <summary>
    ''' Suborden_Mov_Id and Mov_Id below are separate Integer fields, and nothing copies one into
    ''' the other.
    ''' </summary>
    Private _Suborden_Mov_Bodega As Int16
    Private _Suborden_Mov_Id As Integer
    Private _Nivel3_Nombre As String
    Private _Ubicacion_Barrio As String
    Private _Ubicacion_Senas As String
    Private _Ubicacion_Observaciones As String
    ''' <summary>
    ''' Text, matching the String ID of TRegExpOrdenUbicacion, so that value can be copied in
    ''' without conversion.
    ''' </summary>
    Private _Ubicacion_Id As String
    Private _Ubicacion_Nombre As String
    Private _Localidad As String
    Private _Mov_Estado As String
    ''' <summary>
    ''' Long, so values above Integer.MaxValue (2147483647) fit here but not in the Integer ids of
    ''' the other record classes.
    ''' </summary>
    Private _Orden_Id As Long
    Private _Sucursal_Factura As Int16
    ''' <summary>
    ''' Detalle_Pedido, Detalle_Pedido_Sucursal and Detalle_Cantidad_Picking are independent Decimal
    ''' quantities; no property derives one from another.
    ''' </summary>
    Private _Detalle_Pedido As Decimal
    Private _Detalle_Pedido_Sucursal As Decimal
    Private _Detalle_Cantidad_Picking As Decimal
    Private _Ubicacion_Num_Localidad As String
    Private _Ubicacion_Lado As String
    ''' <summary>
    ''' Ubicacion_Color is text, unlike the integer Color_Id of TRegExpOrdenUbicacion, so copying
    ''' from there needs the color name or an explicit conversion.
    ''' </summary>
    Private _Ubicacion_Color As String
    Private _Zona_Descripcion As String
    Private _Nivel4_Nombre As String
    Private _Nivel1_Nombre As String
    Private _Nivel2_Nombre As String
    Private _Orden_Tipo_Entrega As String
    Private _Imagen_Path As String
    Private _Mov_Id As Integer

    Public Property Emp_Id() As Int16
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Int16)
            If Not (Me._Emp_Id = Value) Then
                Me._Emp_Id = Value
            End If
        End Set
    End Property

    Public Property Suc_Id() As Int16
        Get
            Return Me._Suc_Id
        End Get

        Set(ByVal Value As Int16)
            If Not (Me._Suc_Id = Value) Then
                Me._Suc_Id = Value
            End If
        End Set
    End Property

    Public Property Suc_Nombre As String
        Get
            Return Me._Suc_Nombre
        End Get
        Set(value As String)
            ' Shared String.Equals is ordinal and accepts Nothing on either side. Nothing and ""
            ' count as different, so assigning "" replaces Nothing, and a write is skipped only
            ' when the text is already identical.
            If Not String.Equals(Me._Suc_Nombre, value) Then
                Me._Suc_Nombre = value
            End If
        End Set
    End Property
    Public Property Orden_Fin_Registro() As Date
        Get
            Return Me._Orden_Fin_Registro
        End Get
        Set(ByVal Value As Date)
            ' Date equality compares only ticks. A value for the same instant but with a different
            ' DateTimeKind is judged equal, so the stored Kind is kept.
            If Not (Me._Orden_Fin_Registro = Value) Then
                Me._Orden_Fin_Registro = Value
            End If
        End Set
    End Property

    Public Property Orden_Observaciones() As String
        Get
            Return Me._Orden_Observaciones
        End Get
        Set(ByVal Value As String)
            If Not String.Equals(Me._Orden_Observaciones, Value) Then
                Me._Orden_Observaciones = Value
            End If
        End Set
    End Property

    Public Property Detalle_Facturar() As Decimal
        Get
            Return Me._Detalle_Facturar
        End Get

        Set(ByVal Value As Decimal)
            ' Decimal equality ignores scale. With 5.0 stored, assigning 5.00 is skipped and the
            ' field still formats as "5.0"; the same holds for every Decimal setter here.
            If Not (Me._Detalle_Facturar = Value) Then
                Me._Detalle_Facturar = Value
            End If
        End Set
    End Property

    Public Property Detalle_FacturarBk() As Decimal
        Get
            Return Me._Detalle_FacturarBk
        End Get

        Set(ByVal Value As Decimal)
            If Not (Me._Detalle_FacturarBk = Value) Then
                Me._Detalle_FacturarBk = Value
            End If
        End Set
    End Property

    Public Property Articulo_Id() As String
        Get
            Return Me._Articulo_Id
        End Get
        Set(ByVal Value As String)
            If Not String.Equals(Me._Articulo_Id, Value) Then
                Me._Articulo_Id = Value
            End If
        End Set
    End Property

    Public Property Articulo_Nombre() As String
        Get
            Return Me._Articulo_Nombre
        End Get
        Set(ByVal Value As String)
            If Not String.Equals(Me._Articulo_Nombre, Value) Then
                Me._Articulo_Nombre = Value
            End If
        End Set
    End Property

    Public Property Estatus_Id() As String
        Get
            Return Me._Estatus_Id
        End Get
        Set(ByVal Value As String)
            ' Uses the VB = operator rather than String.Equals, so Nothing and "" count as equal.
            ' If the field is Nothing, assigning "" is skipped and the field stays Nothing. Under
            ' Option Compare Text the test is also case-insensitive, so "a" would not replace a
            ' stored "A".
            If Not (Me._Estatus_Id = Value) Then
                Me._Estatus_Id = Value
            End If
        End Set
    End Property

    Public Property Suborden_Mov_Bodega() As Int16
        Get
            Return Me._Suborden_Mov_Bodega
        End Get
        Set(ByVal Value As Int16)
            If Not (Me._Suborden_Mov_Bodega = Value) Then
                Me._Suborden_Mov_Bodega = Value
            End If
        End Set
    End Property

    Public Property Suborden_Mov_Id() As Integer
        Get
            Return Me._Suborden_Mov_Id
        End Get
        Set(ByVal Value As Integer)
            If Not (Me._Suborden_Mov_Id = Value) Then
                Me._Suborden_Mov_Id = Value
            End If
        End Set
    End Property

    Public Property Nivel3_Nombre() As String
        Get
            Return Me._Nivel3_Nombre
        End Get
        Set(ByVal Value As String)
            If Not String.Equals(Me._Nivel3_Nombre, Value) Then
                Me._Nivel3_Nombre = Value
            End If
        End Set
    End Property

    Public Property Ubicacion_Barrio() As String
        Get
            Return Me._Ubicacion_Barrio
        End Get
        Set(ByVal Value As String)
            If Not String.Equals(Me._Ubicacion_Barrio, Value) Then
                Me._Ubicacion_Barrio = Value
            End If
        End Set
    End Property

    Public Property Ubicacion_Senas() As String
        Get
            Return Me._Ubicacion_Senas
        End Get
        Set(ByVal Value As String)
            If Not String.Equals(Me._Ubicacion_Senas, Value) Then
                Me._Ubicacion_Senas = Value
            End If
        End Set
    End Property

    Public Property Ubicacion_Observaciones() As String
        Get
            Return Me._Ubicacion_Observaciones
        End Get
        Set(ByVal Value As String)
            If Not String.Equals(Me._Ubicacion_Observaciones, Value) Then
                Me._Ubicacion_Observaciones = Value
            End If
        End Set
    End Property

    Public Property Ubicacion_Id() As String
        Get
            Return Me._Ubicacion_Id
        End Get
        Set(ByVal Value As String)
            If Not String.Equals(Me._Ubicacion_Id, Value) Then
                Me._Ubicacion_Id = Value
            End If
        End Set
    End Property

    Public Property Ubicacion_Nombre() As String
        Get
            Return Me._Ubicacion_Nombre
        End Get
        Set(ByVal Value As String)
            If Not String.Equals(Me._Ubicacion_Nombre, Value) Then
                Me._Ubicacion_Nombre = Value
            End If
        End Set
    End Property

    Public Property Localidad() As String
        Get
            Return Me._Localidad
        End Get
        Set(ByVal Value As String)
            If Not String.Equals(Me._Localidad, Value) Then
                Me._Localidad = Value
            End If
        End Set
    End Property

    Public Property Mov_Estado() As String
        Get
            Return Me._Mov_Estado
        End Get
        Set(ByVal Value As String)
            If Not String.Equals(Me._Mov_Estado, Value) Then
                Me._Mov_Estado = Value
            End If
        End Set
    End Property

    Public Property Orden_Id() As Long
        Get
            Return Me._Orden_Id
        End Get
        Set(ByVal Value As Long)
            If Not (Me._Orden_Id = Value) Then
                Me._Orden_Id = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' A separate Int16 from Suc_Id; the two are never compared or synced, and the same Int16 range
    ''' limit applies.
    ''' </summary>
    Public Property Sucursal_Factura() As Int16
        Get
            Return Me._Sucursal_Factura
        End Get
        Set(ByVal Value As Int16)
            If Not (Me._Sucursal_Factura = Value) Then
                Me._Sucursal_Factura = Value
            End If
        End Set
    End Property

    Public Property Detalle_Pedido() As Decimal
        Get
            Return Me._Detalle_Pedido
        End Get
        Set(ByVal Value As Decimal)
            If Not (Me._Detalle_Pedido = Value) Then
                Me._Detalle_Pedido = Value
            End If
        End Set
    End Property

    Public Property Detalle_Cantidad_Picking() As Decimal
        Get
            Return Me._Detalle_Cantidad_Picking
        End Get
        Set(ByVal Value As Decimal)
            If Not (Me._Detalle_Cantidad_Picking = Value) Then
                Me._Detalle_Cantidad_Picking = Value
            End If
        End Set
    End Property

    Public Property Ubicacion_Num_Localidad() As String
        Get
            Return Me._Ubicacion_Num_Localidad
        End Get
        Set(ByVal Value As String)
            If Not String.Equals(Me._Ubicacion_Num_Localidad, Value) Then
                Me._Ubicacion_Num_Localidad = Value
            End If
        End Set
    End Property

    Public Property Ubicacion_Lado() As String
        Get
            Return Me._Ubicacion_Lado
        End Get
        Set(ByVal Value As String)
            If Not String.Equals(Me._Ubicacion_Lado, Value) Then
                Me._Ubicacion_Lado = Value
            End If
        End Set
    End Property

    Public Property Ubicacion_Color() As String
        Get
            Return Me._Ubicacion_Color
        End Get
        Set(ByVal Value As String)
            If Not String.Equals(Me._Ubicacion_Color, Value) Then
                Me._Ubicacion_Color = Value
            End If
        End Set
    End Property

    Public Property Zona_Descripcion() As String
        Get
            Return Me._Zona_Descripcion
        End Get
        Set(ByVal Value As String)
            If Not String.Equals(Me._Zona_Descripcion, Value) Then
                Me._Zona_Descripcion = Value
            End If
        End Set
    End Property

    Public Property Nivel4_Nombre() As String
        Get
            Return Me._Nivel4_Nombre
        End Get
        Set(ByVal Value As String)
            If Not String.Equals(Me._Nivel4_Nombre, Value) Then
                Me._Nivel4_Nombre = Value
            End If
        End Set
    End Property

    Public Property Nivel1_Nombre() As String
        Get
            Return Me._Nivel1_Nombre
        End Get
        Set(ByVal Value As String)
            If Not String.Equals(Me._Nivel1_Nombre, Value) Then
                Me._Nivel1_Nombre = Value
            End If
        End Set
    End Property

    Public Property Nivel2_Nombre() As String
        Get
            Return Me._Nivel2_Nombre
        End Get
        Set(ByVal Value As String)
            If Not String.Equals(Me._Nivel2_Nombre, Value) Then
                Me._Nivel2_Nombre = Value
            End If
        End Set
    End Property

    Public Property Orden_Tipo_Entrega() As String
        Get
            Return Me._Orden_Tipo_Entrega
        End Get
        Set(ByVal Value As String)
            If Not String.Equals(Me._Orden_Tipo_Entrega, Value) Then
                Me._Orden_Tipo_Entrega = Value
            End If
        End Set
    End Property

    Public Property Detalle_Pedido_Sucursal() As Decimal
        Get
            Return Me._Detalle_Pedido_Sucursal
        End Get
        Set(ByVal Value As Decimal)
            If Not (Me._Detalle_Pedido_Sucursal = Value) Then
                Me._Detalle_Pedido_Sucursal = Value
            End If
        End Set
    End Property

    Public Property Imagen_Path() As String
        Get
            Return Me._Imagen_Path
        End Get
        Set(ByVal Value As String)
            ' Assigned without the change check used by most other setters; the stored value is
            ' the same either way.
            Me._Imagen_Path = Value
        End Set
    End Property

    Public Property Mov_Id() As Integer
        Get
            Return Me._Mov_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Mov_Id = Value
        End Set
    End Property


    ''' <summary>
    ''' Resets every field: integers and Int16s to 0, Decimal quantities to 0D via Nothing, strings
    ''' to empty text, and the date to 1 January 1900. It writes the backing fields directly and
    ''' bypasses the setter checks, so Estatus_Id becomes "" even when it was Nothing.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Suc_Id = 0
        Me._Suc_Nombre = ""
        ' CDate parses this text at run time on every reset.
        Me._Orden_Fin_Registro = CDate("1900/01/01")
        Me._Orden_Observaciones = ""
        Me._Detalle_Facturar = Nothing
        Me._Detalle_FacturarBk = Nothing
        Me._Articulo_Id = ""
        Me._Articulo_Nombre = ""
        Me._Estatus_Id = ""
        Me._Suborden_Mov_Bodega = 0
        Me._Suborden_Mov_Id = 0
        Me._Nivel3_Nombre = ""
        Me._Ubicacion_Barrio = ""
        Me._Ubicacion_Senas = ""
        Me._Ubicacion_Observaciones = ""
        Me._Ubicacion_Id = ""
        Me._Ubicacion_Nombre = ""
        Me._Localidad = ""
        Me._Mov_Estado = ""
        Me._Orden_Id = 0
        Me._Sucursal_Factura = 0
        Me._Detalle_Pedido = Nothing
        Me._Ubicacion_Num_Localidad = ""
        Me._Ubicacion_Lado = ""
        Me._Ubicacion_Color = ""
        Me._Zona_Descripcion = ""
        Me._Nivel4_Nombre = ""
        Me._Nivel1_Nombre = ""
        Me._Nivel2_Nombre = ""
        Me._Orden_Tipo_Entrega = ""
        Me._Detalle_Pedido_Sucursal = Nothing
        Me._Detalle_Cantidad_Picking = Nothing
        Me._Imagen_Path = String.Empty
        Me._Mov_Id = 0

    End Sub

End Class
End Namespace
