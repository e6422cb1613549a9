' Holds one article line as plain properties. These cover location ids (Emp_id, Suc_id, Bod_id,
' Agencia), supplier and article identity, stock figures (Existencia, Transito, ExistenciaCEDI,
' Minimo, Maximo), costs and percentages, packing and volume data, and last-purchase data. Three
' DataSets hold nested detail, discounts and taxes. Nothing here computes anything: each setter
' stores what it is given and no field depends on another. Initialize is the only method and gives
' every one of the 45 fields a default, creating fresh DataSets, so callers fill the properties
' after calling it. MsgError lets the line carry an error text alongside its data.
Namespace WELVAVEX.AccesoTablas
Public Class TRegOrdenDetalle

    Private _Emp_id As Integer
    Private _Suc_id As Integer
    Private _Bod_id As Integer
    ''' <summary>
    ''' Prov_id is Long while the other ids here are Integer, so values above 2,147,483,647 fit only
    ''' in this one.
    ''' </summary>
    Private _Prov_id As Long
    ''' <summary>
    ''' Article ids, including Art_id_Padre and Equivalente_Id, are strings and compare as text, so
    ''' "010" and "10" count as different ids.
    ''' </summary>
    Private _Art_id As String
    Private _Codigo_Principal As String
    Private _Codigo_Parte As String
    Private _Nombre As String
    ''' <summary>
    ''' Stock quantities are Double, so fractional amounts are stored as they come.
    ''' Articulo_Decimales is a separate flag, and nothing in the class rounds a quantity when it is
    ''' False.
    ''' </summary>
    Private _Existencia As Double
    Private _Transito As Double
    Private _Minimo As Double
    ''' <summary>
    ''' No ordering between Minimo and Maximo is enforced here. A caller may store Minimo 10 and
    ''' Maximo 5, and both are kept as given.
    ''' </summary>
    Private _Maximo As Double
    Private _Cantidad_Minima As Double
    Private _PVD As Double
    Private _Rotacion_EnDias As Boolean
    Private _Costo_Bruto As Double
    ''' <summary>
    ''' Costo_Bruto and Costo_Bruto_Original are independent fields, and setting one never changes
    ''' the other. Keeping an earlier cost in the second field is up to the callers.
    ''' </summary>
    Private _Costo_Bruto_Original As Double
    ''' <summary>
    ''' The three percentage fields are plain Doubles with no range check. None of them is applied
    ''' to Costo_Bruto inside this class.
    ''' </summary>
    Private _Porc_Descuento As Double
    Private _Porc_ProntoPago As Double
    Private _Porc_Impuesto As Double
    Private _Art_id_Padre As String
    ''' <summary>
    ''' Initialize resets this to an empty string rather than to Nothing, so reading its Length
    ''' after a reset is valid.
    ''' </summary>
    Private _MsgError As String
    ''' <summary>
    ''' This is the backing field for the CantidadXEmpaque property. The field and property names
    ''' differ, so a text search for one does not find the other.
    ''' </summary>
    Private _CantXEmp As Double
    ''' <summary>
    ''' These three fields hold references. After Initialize each is a new DataSet with no tables,
    ''' so code that reads Tables(0) gets an IndexOutOfRangeException until a table is added or
    ''' loaded.
    ''' </summary>
    Private _Detalle As DataSet
    Private _Descuentos As DataSet
    Private _Impuestos As DataSet
    Private _Agencia As Integer
    ''' <summary>
    ''' This is the backing field for AxPA_Imp_Espe, whose name ends with an extra letter.
    ''' </summary>
    Private _AxPA_Imp_Esp As Double
    Private _AxPA_Monto_Est As Double
    Private _AxPA_Monto_Bonificacion As Double
    Private _Articulo_Decimales As Boolean
    Private _Temporada_Cantidad As Double
    ''' <summary>
    ''' Two cubicaje figures are held, one for the pack and one for the product. Nothing here
    ''' multiplies either of them by CantidadXEmpaque.
    ''' </summary>
    Private _Articulo_Cubicaje_Empaque As Double
    Private _Articulo_Cubicaje_Producto As Double
    ''' <summary>
    ''' Unidad_id is numeric while Unidad_Volumen and Unidad_Simbolo are texts. The class does not
    ''' keep the three consistent with each other.
    ''' </summary>
    Private _Unidad_id As Integer
    Private _Unidad_Volumen As String
    Private _Unidad_Simbolo As String
    Private _Nauca As String
    Private _Cantidad_Ult_Compra As Double
    ''' <summary>
    ''' Initialize sets this to 1 Jan 1900 instead of leaving it at DateTime's default of 1 Jan
    ''' 0001.
    ''' </summary>
    Private _Fecha_Ult_Compra As Date
    Private _ExistenciaCEDI As Double
    Private _Activo As Boolean
    ''' <summary>
    ''' This is the backing field for TipoArticuloId, which is named without the underscores.
    ''' </summary>
    Private _Tipo_Articulo_Id As Integer
    Private _Articulo_Distribuido_CEDI As Boolean
    Private _Equivalente_Id As String

    Public Property Emp_id() As Integer
        Get
            Return Me._Emp_id
        End Get
        Set(ByVal Valor As Integer)
            Me._Emp_id = Valor
        End Set
    End Property
    Public Property Suc_id() As Integer
        Get
            Return Me._Suc_id
        End Get
        Set(ByVal Valor As Integer)
            Me._Suc_id = Valor
        End Set
    End Property
    Public Property Bod_id() As Integer
        Get
            Return Me._Bod_id
        End Get
        Set(ByVal Valor As Integer)
            Me._Bod_id = Valor
        End Set
    End Property
    Public Property Prov_id() As Long
        Get
            Return Me._Prov_id
        End Get
        Set(ByVal Valor As Long)
            Me._Prov_id = Valor
        End Set
    End Property
    Public Property Art_id() As String
        Get
            Return Me._Art_id
        End Get
        Set(ByVal Valor As String)
            Me._Art_id = Valor
        End Set
    End Property

    Public Property Codigo_Principal() As String
        Get
            Return Me._Codigo_Principal
        End Get
        Set(ByVal Valor As String)
            Me._Codigo_Principal = Valor
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal Valor As String)
            Me._Nombre = Valor
        End Set
    End Property
    Public Property Existencia() As Double
        Get
            Return Me._Existencia
        End Get
        Set(ByVal Valor As Double)
            Me._Existencia = Valor
        End Set
    End Property
    Public Property Transito() As Double
        Get
            Return Me._Transito
        End Get
        Set(ByVal Valor As Double)
            Me._Transito = Valor
        End Set
    End Property
    Public Property Minimo() As Double
        Get
            Return Me._Minimo
        End Get
        Set(ByVal Valor As Double)
            Me._Minimo = Valor
        End Set
    End Property
    Public Property Maximo() As Double
        Get
            Return Me._Maximo
        End Get
        Set(ByVal Valor As Double)
            Me._Maximo = Valor
        End Set
    End Property
    Public Property Cantidad_Minima() As Double
        Get
            Return Me._Cantidad_Minima
        End Get
        Set(ByVal Valor As Double)
            Me._Cantidad_Minima = Valor
        End Set
    End Property
    Public Property PVD() As Double
        Get
            Return Me._PVD
        End Get
        Set(ByVal Valor As Double)
            Me._PVD = Valor
        End Set
    End Property
    Public Property Rotacion_EnDias() As Boolean
        Get
            Return Me._Rotacion_EnDias
        End Get
        Set(ByVal Valor As Boolean)
            Me._Rotacion_EnDias = Valor
        End Set
    End Property
    Public Property Costo_Bruto() As Double
        Get
            Return Me._Costo_Bruto
        End Get
        Set(ByVal Valor As Double)
            Me._Costo_Bruto = Valor
        End Set
    End Property
    Public Property Costo_Bruto_Original() As Double
        Get
            Return Me._Costo_Bruto_Original
        End Get
        Set(ByVal Valor As Double)
            Me._Costo_Bruto_Original = Valor
        End Set
    End Property
    Public Property Porc_Descuento() As Double
        Get
            Return Me._Porc_Descuento
        End Get
        Set(ByVal Valor As Double)
            Me._Porc_Descuento = Valor
        End Set
    End Property
    Public Property Porc_ProntoPago() As Double
        Get
            Return Me._Porc_ProntoPago
        End Get
        Set(ByVal Valor As Double)
            Me._Porc_ProntoPago = Valor
        End Set
    End Property
    Public Property Porc_Impuesto() As Double
        Get
            Return Me._Porc_Impuesto
        End Get
        Set(ByVal Valor As Double)
            Me._Porc_Impuesto = Valor
        End Set
    End Property

    Public Property Art_id_Padre() As String
        Get
            Return Me._Art_id_Padre
        End Get
        Set(ByVal Valor As String)
            Me._Art_id_Padre = Valor
        End Set
    End Property

    Public Property MsgError() As String
        Get
            Return Me._MsgError
        End Get
        Set(ByVal Valor As String)
            Me._MsgError = Valor
        End Set
    End Property

    Public Property CantidadXEmpaque() As Double
        Get
            Return Me._CantXEmp
        End Get
        Set(ByVal Valor As Double)
            Me._CantXEmp = Valor
        End Set
    End Property

    ''' <summary>
    ''' The setter only replaces the reference. A DataSet created by Initialize that nobody else
    ''' holds becomes unreachable and is left for garbage collection.
    ''' </summary>
    Public Property Detalle() As DataSet
        Get
            Return Me._Detalle
        End Get
        Set(ByVal Valor As DataSet)
            Me._Detalle = Valor
        End Set
    End Property

    Public Property Descuentos() As DataSet
        Get
            Return Me._Descuentos
        End Get
        Set(ByVal Valor As DataSet)
            Me._Descuentos = Valor
        End Set
    End Property

    Public Property Impuestos() As DataSet
        Get
            Return Me._Impuestos
        End Get
        Set(ByVal Valor As DataSet)
            Me._Impuestos = Valor
        End Set
    End Property

    Public Property Agencia() As Integer
        Get
            Return Me._Agencia
        End Get
        Set(ByVal Valor As Integer)
            Me._Agencia = Valor
        End Set
    End Property

    Public Property AxPA_Imp_Espe() As Double
        Get
            Return Me._AxPA_Imp_Esp
        End Get
        Set(ByVal Valor As Double)
            Me._AxPA_Imp_Esp = Valor
        End Set
    End Property

    Public Property AxPA_Monto_Est() As Double
        Get
            Return Me._AxPA_Monto_Est
        End Get
        Set(ByVal Valor As Double)
            Me._AxPA_Monto_Est = Valor
        End Set
    End Property

    Public Property Articulo_Decimales() As Boolean
        Get
            Return Me._Articulo_Decimales
        End Get
        Set(ByVal value As Boolean)
            Me._Articulo_Decimales = value
        End Set
    End Property

    Public Property Temporada_Cantidad() As Double
        Get
            Return Me._Temporada_Cantidad
        End Get
        Set(ByVal Valor As Double)
            Me._Temporada_Cantidad = Valor
        End Set
    End Property


    Public Property AxPA_Monto_Bonificacion() As Double
        Get
            Return Me._AxPA_Monto_Bonificacion
        End Get
        Set(ByVal Valor As Double)
            Me._AxPA_Monto_Bonificacion = Valor
        End Set
    End Property

    Public Property Articulo_Cubicaje_Empaque() As Double
        Get
            Return Me._Articulo_Cubicaje_Empaque
        End Get
        Set(ByVal Valor As Double)
            Me._Articulo_Cubicaje_Empaque = Valor
        End Set
    End Property

    Public Property Articulo_Cubicaje_Producto() As Double
        Get
            Return Me._Articulo_Cubicaje_Producto
        End Get
        Set(ByVal Valor As Double)
            Me._Articulo_Cubicaje_Producto = Valor
        End Set
    End Property

    Public Property Unidad_id() As Integer
        Get
            Return Me._Unidad_id
        End Get
        Set(ByVal Valor As Integer)
            Me._Unidad_id = Valor
        End Set
    End Property

    Public Property Unidad_Volumen() As String
        Get
            Return Me._Unidad_Volumen
        End Get
        Set(ByVal Valor As String)
            Me._Unidad_Volumen = Valor
        End Set
    End Property


    Public Property Unidad_Simbolo() As String
        Get
            Return Me._Unidad_Simbolo
        End Get
        Set(ByVal Valor As String)
            Me._Unidad_Simbolo = Valor
        End Set
    End Property

    Public Property Nauca() As String
        Get
            Return Me._Nauca
        End Get
        Set(ByVal Valor As String)
            Me._Nauca = Valor
        End Set
    End Property

    Public Property Codigo_Parte() As String
        Get
            Return _Codigo_Parte
        End Get
        Set(ByVal value As String)
            _Codigo_Parte = value
        End Set
    End Property

    Public Property Cantidad_Ult_Compra() As Double
        Get
            Return Me._Cantidad_Ult_Compra
        End Get
        Set(ByVal Valor As Double)
            Me._Cantidad_Ult_Compra = Valor
        End Set
    End Property

    Public Property Fecha_Ult_Compra() As Date
        Get
            Return Me._Fecha_Ult_Compra
        End Get
        Set(ByVal Valor As Date)
            Me._Fecha_Ult_Compra = Valor
        End Set
    End Property

    Public Property ExistenciaCEDI() As Double
        Get
            Return Me._ExistenciaCEDI
        End Get
        Set(ByVal Valor As Double)
            Me._ExistenciaCEDI = Valor
        End Set
    End Property

    Public Property Activo() As Boolean
        Get
            Return _Activo
        End Get
        Set(ByVal value As Boolean)
            _Activo = value
        End Set
    End Property

    Public Property TipoArticuloId() As Integer
        Get
            Return _Tipo_Articulo_Id
        End Get
        Set(ByVal value As Integer)
            _Tipo_Articulo_Id = value
        End Set
    End Property

    Public Property Articulo_Distribuido_CEDI() As Boolean
        Get
            Return Me._Articulo_Distribuido_CEDI
        End Get
        Set(ByVal Valor As Boolean)
            Me._Articulo_Distribuido_CEDI = Valor
        End Set
    End Property

    Public Property Equivalente_Id() As String
        Get
            Return Me._Equivalente_Id
        End Get
        Set(ByVal Valor As String)
            Me._Equivalente_Id = Valor
        End Set
    End Property

    ''' <summary>
    ''' Assigns all 45 fields in one pass. A field added to the class needs a line here as well, or
    ''' a reused instance keeps that field's previous value.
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
        Me._Cantidad_Minima = 0
        Me._PVD = 0
        Me._Rotacion_EnDias = False
        Me._Costo_Bruto = 0
        Me._Costo_Bruto_Original = 0
        Me._Porc_Descuento = 0
        Me._Porc_ProntoPago = 0
        Me._Porc_Impuesto = 0
        Me._Art_id_Padre = ""
        Me._MsgError = ""
        Me._CantXEmp = 0
        ' New DataSets are created here rather than left as Nothing, so each call replaces
        ' whatever DataSet the instance held. A DataSet a caller still holds from before is not
        ' cleared.
        Me._Detalle = New DataSet
        Me._Descuentos = New DataSet
        Me._Impuestos = New DataSet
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
        ' Nauca resets to the text "0", not to an empty string, unlike every other String field in
        ' this class.
        Me._Nauca = "0"
        Me._Codigo_Parte = ""
        Me._Cantidad_Ult_Compra = 0
        ' The string is converted to a Date at run time by Visual Basic's implicit conversion,
        ' which parses with the current culture, and this year-first form gives 1 Jan 1900.
        Me._Fecha_Ult_Compra = "1900/01/01"
        Me._ExistenciaCEDI = 0
        ' Activo is the only Boolean that resets to True. Rotacion_EnDias, Articulo_Decimales and
        ' Articulo_Distribuido_CEDI all reset to False.
        Me._Activo = True
        Me._Tipo_Articulo_Id = 0
        Me._Articulo_Distribuido_CEDI = False
        Me._Equivalente_Id = ""

    End Sub


End Class
End Namespace
