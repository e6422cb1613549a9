Namespace WELVAVEX.AccesoTablas
Public Class TRegCompraDirigidaDetalle

    Private _Emp_id As Integer
    Private _Suc_id As Integer
    Private _Bod_id As Integer
    ''' <summary>
    ''' Prov_id is Long here, matching TRegCompraDirigida.Prov_Id, so a supplier id copies between
    ''' header and line without narrowing.
    ''' </summary>
    Private _Prov_id As Long
    ''' <summary>
    ''' Articles are keyed by text ids, so comparisons are string comparisons and "001" and "1" are
    ''' different articles.
    ''' </summary>
    Private _Art_id As String
    Private _Codigo_Principal As String
    Private _Codigo_Parte As String
    Private _Nombre As String
    Private _Existencia As Double
    Private _Transito As Double
    Private _Minimo As Double
    Private _Maximo As Double
    Private _PVD As Double
    Private _Costo_Bruto As Double
    ''' <summary>
    ''' The percentage fields hold whatever scale the caller uses; nothing here says whether 13 or
    ''' 0.13 means thirteen percent. Check the code that fills them before computing with them.
    ''' </summary>
    Private _Porc_Descuento As Double
    Private _Porc_ProntoPago As Double
    Private _Porc_Impuesto As Double
    ''' <summary>
    ''' _Art_id_Padre links this line to another article only by its text id. It is blank after
    ''' Initialize.
    ''' </summary>
    Private _Art_id_Padre As String
    ''' <summary>
    ''' _MsgError is a text slot carried with the line and is blank after Initialize; nothing in
    ''' this class writes to it otherwise.
    ''' </summary>
    Private _MsgError As String
    ''' <summary>
    ''' The field _CantXEmp is exposed as CantidadXEmpaque, so a search by one name misses the
    ''' other.
    ''' </summary>
    Private _CantXEmp As Double

    ''' <summary>
    ''' Each line owns three separate DataSet references. Initialize replaces all three with new
    ''' instances rather than clearing the old ones.
    ''' </summary>
    Private _Detalle As DataSet
    Private _Descuentos As DataSet
    Private _Impuestos As DataSet
    Private _Agencia As Integer
    ''' <summary>
    ''' The field _AxPA_Imp_Esp is exposed as AxPA_Imp_Espe; the property name has an extra letter.
    ''' </summary>
    Private _AxPA_Imp_Esp As Double
    Private _AxPA_Monto_Est As Double
    Private _AxPA_Monto_Bonificacion As Double
    ''' <summary>
    ''' This Boolean is stored and returned as-is. Unlike TRegConteoEntradaDetalle, its property is
    ''' also typed Boolean.
    ''' </summary>
    Private _Articulo_Decimales As Boolean
    Private _Temporada_Cantidad As Double
    Private _Articulo_Cubicaje_Empaque As Double
    Private _Articulo_Cubicaje_Producto As Double
    Private _Unidad_id As Integer
    Private _Unidad_Volumen As String
    Private _Unidad_Simbolo As String

    'Codigos para los articulos ReposicionAutomatica
    Private _Nauca As String

    'Sugerido
    Private _Dias_Inventario As Boolean
    ''' <summary>
    ''' _Sugerido_Inventario sits beside the _Dias_Inventario flag; nothing in this class derives
    ''' one from the other.
    ''' </summary>
    Private _Sugerido_Inventario As Double

    'Promedio Diario
    Private _Promedio_Diario As Double

    'Factor Unitario
    Private _Factor_Unitario As Double


    Public Property Emp_id() As Integer
        Get
            Return Me._Emp_id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_id = Value
        End Set
    End Property
    Public Property Suc_id() As Integer
        Get
            Return Me._Suc_id
        End Get
        Set(ByVal Value As Integer)
            Me._Suc_id = Value
        End Set
    End Property
    Public Property Bod_id() As Integer
        Get
            Return Me._Bod_id
        End Get
        Set(ByVal Value As Integer)
            Me._Bod_id = Value
        End Set
    End Property
    Public Property Prov_id() As Long
        Get
            Return Me._Prov_id
        End Get
        Set(ByVal Value As Long)
            Me._Prov_id = Value
        End Set
    End Property
    Public Property Art_id() As String
        Get
            Return Me._Art_id
        End Get
        Set(ByVal Value As String)
            Me._Art_id = Value
        End Set
    End Property
    Public Property Codigo_Principal() As String
        Get
            Return Me._Codigo_Principal
        End Get
        Set(ByVal Value As String)
            Me._Codigo_Principal = Value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal Value As String)
            Me._Nombre = Value
        End Set
    End Property
    Public Property Existencia() As Double
        Get
            Return Me._Existencia
        End Get
        Set(ByVal Value As Double)
            Me._Existencia = Value
        End Set
    End Property
    Public Property Transito() As Double
        Get
            Return Me._Transito
        End Get
        Set(ByVal Value As Double)
            Me._Transito = Value
        End Set
    End Property
    Public Property Minimo() As Double
        Get
            Return Me._Minimo
        End Get
        Set(ByVal Value As Double)
            Me._Minimo = Value
        End Set
    End Property
    Public Property Maximo() As Double
        Get
            Return Me._Maximo
        End Get
        Set(ByVal Value As Double)
            Me._Maximo = Value
        End Set
    End Property
    Public Property PVD() As Double
        Get
            Return Me._PVD
        End Get
        Set(ByVal Value As Double)
            Me._PVD = Value
        End Set
    End Property
    Public Property Costo_Bruto() As Double
        Get
            Return Me._Costo_Bruto
        End Get
        Set(ByVal Value As Double)
            Me._Costo_Bruto = Value
        End Set
    End Property
    Public Property Porc_Descuento() As Double
        Get
            Return Me._Porc_Descuento
        End Get
        Set(ByVal Value As Double)
            Me._Porc_Descuento = Value
        End Set
    End Property
    Public Property Porc_ProntoPago() As Double
        Get
            Return Me._Porc_ProntoPago
        End Get
        Set(ByVal Value As Double)
            Me._Porc_ProntoPago = Value
        End Set
    End Property
    Public Property Porc_Impuesto() As Double
        Get
            Return Me._Porc_Impuesto
        End Get
        Set(ByVal Value As Double)
            Me._Porc_Impuesto = Value
        End Set
    End Property

    Public Property Art_id_Padre() As String
        Get
            Return Me._Art_id_Padre
        End Get
        Set(ByVal Value As String)
            Me._Art_id_Padre = Value
        End Set
    End Property

    Public Property MsgError() As String
        Get
            Return Me._MsgError
        End Get
        Set(ByVal Value As String)
            Me._MsgError = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes _CantXEmp directly, with no check that the quantity is positive.
    ''' </summary>
    Public Property CantidadXEmpaque() As Double
        Get
            Return Me._CantXEmp
        End Get
        Set(ByVal Value As Double)
            Me._CantXEmp = Value
        End Set
    End Property
    ''' <summary>
    ''' The getter hands back the stored instance, so filling its tables through the returned object
    ''' changes this line's data.
    ''' </summary>
    Public Property Detalle() As DataSet
        Get
            Return Me._Detalle
        End Get
        Set(ByVal Value As DataSet)
            Me._Detalle = Value
        End Set
    End Property
    Public Property Descuentos() As DataSet
        Get
            Return Me._Descuentos
        End Get
        Set(ByVal Value As DataSet)
            Me._Descuentos = Value
        End Set
    End Property
    Public Property Impuestos() As DataSet
        Get
            Return Me._Impuestos
        End Get
        Set(ByVal Value As DataSet)
            Me._Impuestos = Value
        End Set
    End Property
    Public Property Agencia() As Integer
        Get
            Return Me._Agencia
        End Get
        Set(ByVal Value As Integer)
            Me._Agencia = Value
        End Set
    End Property

    Public Property AxPA_Imp_Espe() As Double
        Get
            Return Me._AxPA_Imp_Esp
        End Get
        Set(ByVal Value As Double)
            Me._AxPA_Imp_Esp = Value
        End Set
    End Property
    Public Property AxPA_Monto_Est() As Double
        Get
            Return Me._AxPA_Monto_Est
        End Get
        Set(ByVal Value As Double)
            Me._AxPA_Monto_Est = Value
        End Set
    End Property

    Public Property Articulo_Decimales() As Boolean
        Get
            Return Me._Articulo_Decimales
        End Get
        Set(ByVal Value As Boolean)
            Me._Articulo_Decimales = Value
        End Set
    End Property

    Public Property Temporada_Cantidad() As Double
        Get
            Return Me._Temporada_Cantidad
        End Get
        Set(ByVal Value As Double)
            Me._Temporada_Cantidad = Value
        End Set
    End Property

    Public Property AxPA_Monto_Bonificacion() As Double
        Get
            Return Me._AxPA_Monto_Bonificacion
        End Get
        Set(ByVal Value As Double)
            Me._AxPA_Monto_Bonificacion = Value
        End Set
    End Property
    Public Property Articulo_Cubicaje_Empaque() As Double
        Get
            Return Me._Articulo_Cubicaje_Empaque
        End Get
        Set(ByVal Value As Double)
            Me._Articulo_Cubicaje_Empaque = Value
        End Set
    End Property
    Public Property Articulo_Cubicaje_Producto() As Double
        Get
            Return Me._Articulo_Cubicaje_Producto
        End Get
        Set(ByVal Value As Double)
            Me._Articulo_Cubicaje_Producto = Value
        End Set
    End Property

    Public Property Unidad_id() As Integer
        Get
            Return Me._Unidad_id
        End Get
        Set(ByVal Value As Integer)
            Me._Unidad_id = Value
        End Set
    End Property
    Public Property Unidad_Volumen() As String
        Get
            Return Me._Unidad_Volumen
        End Get
        Set(ByVal Value As String)
            Me._Unidad_Volumen = Value
        End Set
    End Property
    Public Property Unidad_Simbolo() As String
        Get
            Return Me._Unidad_Simbolo
        End Get
        Set(ByVal Value As String)
            Me._Unidad_Simbolo = Value
        End Set
    End Property
    ''' <summary>
    ''' Nauca starts as "0" after Initialize rather than "". Code that tests for an unset value must
    ''' compare against "0", not the empty string.
    ''' </summary>
    Public Property Nauca() As String
        Get
            Return Me._Nauca
        End Get
        Set(ByVal Value As String)
            Me._Nauca = Value
        End Set
    End Property

    Public Property Codigo_Parte() As String
        Get
            Return Me._Codigo_Parte
        End Get
        Set(ByVal Value As String)
            Me._Codigo_Parte = Value
        End Set
    End Property

    'Sugerido
    Public Property Dias_Inventario() As Boolean
        Get
            Return Me._Dias_Inventario
        End Get
        Set(ByVal Value As Boolean)
            Me._Dias_Inventario = Value
        End Set
    End Property
    Public Property Sugerido_Inventario() As Double
        Get
            Return Me._Sugerido_Inventario
        End Get
        Set(ByVal Value As Double)
            Me._Sugerido_Inventario = Value
        End Set
    End Property

    Public Property Promedio_Diario() As Double
        Get
            Return Me._Promedio_Diario
        End Get
        Set(ByVal Value As Double)
            Me._Promedio_Diario = Value
        End Set
    End Property

    Public Property Factor_Unitario() As Double
        Get
            Return Me._Factor_Unitario
        End Get
        Set(ByVal Value As Double)
            Me._Factor_Unitario = Value
        End Set
    End Property

    ''' <summary>
    ''' Initialize gives every field a defined value so a reused line carries nothing from a
    ''' previous article.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_id = 0
        Me._Suc_id = 0
        Me._Bod_id = 0
        Me._Prov_id = 0
        Me._Art_id = ""
        Me._Codigo_Principal = ""
        Me._Nombre = ""
        Me._Existencia = 0
        Me._Transito = 0
        Me._Minimo = 0
        Me._Maximo = 0
        Me._PVD = 0
        Me._Costo_Bruto = 0
        Me._Porc_Descuento = 0
        Me._Porc_ProntoPago = 0
        Me._Porc_Impuesto = 0
        Me._Art_id_Padre = ""
        Me._MsgError = ""
        Me._CantXEmp = 0
        ' Each call allocates fresh DataSets. Any older instance a caller still holds keeps its
        ' tables, but this line no longer points to it. A new DataSet has no tables, so Tables(0)
        ' is only available after a table is added.
        Me._Detalle = New System.Data.DataSet
        Me._Descuentos = New System.Data.DataSet
        Me._Impuestos = New System.Data.DataSet
        Me._Agencia = 0
        Me._AxPA_Imp_Esp = 0
        Me._AxPA_Monto_Est = 0
        Me._AxPA_Monto_Bonificacion = 0
        Me._Articulo_Decimales = False
        Me._Temporada_Cantidad = 0
        Me._Articulo_Cubicaje_Empaque = 0
        Me._Articulo_Cubicaje_Producto = 0
        Me._Unidad_Volumen = ""
        Me._Unidad_Simbolo = ""
        Me._Unidad_id = 0
        ' Nauca is the one string not reset to blank; it becomes the text "0".
        Me._Nauca = "0"
        Me._Codigo_Parte = ""
        Me._Dias_Inventario = False
        Me._Dias_Inventario = False
        Me._Sugerido_Inventario = 0
        Me._Promedio_Diario = 0
        Me._Factor_Unitario = 0

    End Sub

End Class
End Namespace
