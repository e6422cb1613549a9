' Holds one dispatch order in memory as a flat set of properties. Each property is a private field
' with a plain getter and setter that never validates its value or derives it from another.
' Totals, line counts, dates and the Estado letter stay consistent only if the caller keeps them
' so. Initialize resets every field to a fixed default and should run before the record is filled,
' because a newly constructed instance has Nothing strings and DateTime.MinValue dates instead of
' the 1900/01/01 value. Detalle and Datos_Picking_Impresor keep references to objects that this
' record neither creates nor copies.
Imports WELVAVEX.AccesoTablas
Namespace WELVAVEX.AccesoTablas
	 

	''' <summary>
	''' A Property declared without an access modifier is Public in a class, so callers can read and
	''' write every value directly, the same as the later members marked Public.
	''' </summary>
	Public Class TRegDespacho

		''' <summary>
		''' Emp_Id, CEDI_Id and Suc_Id are stored independently, and nothing here checks that the
		''' CEDI or Suc belongs to the Emp; Initialize leaves each of them at 0.
		''' </summary>
		Private _Emp_Id As Integer
		Property Emp_Id() As Integer
			Get
				Return _Emp_Id
			End Get
			Set(ByVal value As Integer)
				_Emp_Id = value
			End Set
		End Property

		Private _CEDI_Id As Integer
		Property CEDI_Id() As Integer
			Get
				Return _CEDI_Id
			End Get
			Set(ByVal value As Integer)
				_CEDI_Id = value
			End Set
		End Property

		Private _Suc_Id As Integer
		Property Suc_Id() As Integer
			Get
				Return _Suc_Id
			End Get
			Set(ByVal value As Integer)
				_Suc_Id = value
			End Set
		End Property

        Private _Bodega_CEDI As Integer
        'ID de la bodega física
        Property Bodega_CEDI() As Integer
            Get
                Return _Bodega_CEDI
            End Get
            Set(ByVal value As Integer)
                _Bodega_CEDI = value
            End Set
        End Property

        ''' <summary>
        ''' Pedido_Id and SubPedido_Id are Long here, but TRegDespachoDetalle declares its matching
        ''' properties as Integer. Copying a value above 2,147,483,647 into a detail record
        ''' therefore raises OverflowException under VB's default checked conversions.
        ''' </summary>
        Private _Pedido_Id As Long
        'correlativo interno para todos los pedidos
        Property Pedido_Id() As Long
            Get
                Return _Pedido_Id
            End Get
            Set(ByVal value As Long)
                _Pedido_Id = value
            End Set
        End Property

        Private _SubPedido_Id As Long
        'correlativo interno para el subpedido en el bodegueo
        Property SubPedido_Id() As Long
            Get
                Return _SubPedido_Id
            End Get
            Set(ByVal value As Long)
                _SubPedido_Id = value
            End Set
        End Property

        Private _Guia_id As Integer
        'id de la guia 
        Property Guia_id() As Integer
            Get
                Return _Guia_id
            End Get
            Set(ByVal value As Integer)
                _Guia_id = value
            End Set
        End Property

        ''' <summary>
        ''' Long here, while TRegGuiaDetalle.Cliente_Id is Integer, so the same narrowing limit
        ''' applies when a value is copied from one to the other.
        ''' </summary>
        Private _Cliente_Id As Long
        'Id de la empresa para nuestros clientes!
        Property Cliente_Id() As Long
            Get
                Return _Cliente_Id
            End Get
            Set(ByVal value As Long)
                _Cliente_Id = value
            End Set
        End Property

        Private _Tipo As Tipo_Pedido
        'Tipo de Pedido Sucursal,Web,Programado, Menudeo
        Property Tipo() As Tipo_Pedido
            Get
                Return _Tipo
            End Get
            Set(ByVal value As Tipo_Pedido)
                _Tipo = value
            End Set
        End Property

        ''' <summary>
        ''' Subtotal, Descuento, Impuesto, Total and Precio_Total are separate stored values, and no
        ''' setter recomputes another. For example, setting Subtotal to 100 and Descuento to 10
        ''' leaves Total and Precio_Total at 0 after Initialize until the caller assigns them.
        ''' </summary>
        Private _Subtotal As Double
        Property Subtotal() As Double
            Get
                Return _Subtotal
            End Get
            Set(ByVal value As Double)
                _Subtotal = value
            End Set
        End Property

        Private _Descuento As Double
        Property Descuento() As Double
            Get
                Return _Descuento
            End Get
            Set(ByVal value As Double)
                _Descuento = value
            End Set
        End Property

        Private _Impuesto As Double
        Property Impuesto() As Double
            Get
                Return _Impuesto
            End Get
            Set(ByVal value As Double)
                _Impuesto = value
            End Set
        End Property

        Private _Total As Double
        'Total sin Descuentos
        Property Total() As Double
            Get
                Return _Total
            End Get
            Set(ByVal value As Double)
                _Total = value
            End Set
        End Property

        Private _Precio_Total As Double
        'Total con Descuentos
        Property Precio_Total() As Double
            Get
                Return _Precio_Total
            End Get
            Set(ByVal value As Double)
                _Precio_Total = value
            End Set
        End Property

        Private _Comentario As String
        Property Comentario() As String
            Get
                Return _Comentario
            End Get
            Set(ByVal value As String)
                _Comentario = value
            End Set
        End Property

        ''' <summary>
        ''' The property accepts any string, not only the single letters listed below. Initialize
        ''' sets it to an empty string, which matches none of them, and an instance that was never
        ''' initialized returns Nothing.
        ''' </summary>
        Private _Estado As String
        ' Estado: C = Creado
        '         P = Preparado
        '         A = Auditado
        '         D = Despachado (Se mueve kardex)
        '         R = Recepción en ruta se acepta de parte del cliente 
        '         T = en transporte
        '         L = Listo No se encontraron datos en la entrega
        '         S = Sin Entrega No se encontraron datos en la entrega
        '         E = Entrega recibido y facturado
        '         ? = o N anulado
        Property Estado() As String
            Get
                Return _Estado
            End Get
            Set(ByVal value As String)
                _Estado = value
            End Set
        End Property


        ''' <summary>
        ''' The original and dispatched line and unit counts are held side by side for callers to
        ''' compare. Lines are whole numbers and quantities are Double, so a partial dispatch such
        ''' as 3 of 5 lines carrying 12.5 of 20 units can be stored.
        ''' </summary>
        Private _Original_Lineas As Integer
        'Cantidad de lineas del multiza
        Property Original_Lineas() As Integer
            Get
                Return _Original_Lineas
            End Get
            Set(ByVal value As Integer)
                _Original_Lineas = value
            End Set
        End Property

        Private _Original_Cantidad As Double
        'Cantidad de unidades originalmente multizadas
        Property Original_Cantidad() As Double
            Get
                Return _Original_Cantidad
            End Get
            Set(ByVal value As Double)
                _Original_Cantidad = value
            End Set
        End Property

        Private _Despachado_Lineas As Integer
        Property Despachado_Lineas() As Integer
            Get
                Return _Despachado_Lineas
            End Get
            Set(ByVal value As Integer)
                _Despachado_Lineas = value
            End Set
        End Property

        Private _Despachado_Cantidad As Double
        Property Despachado_Cantidad() As Double
            Get
                Return _Despachado_Cantidad
            End Get
            Set(ByVal value As Double)
                _Despachado_Cantidad = value
            End Set
        End Property

        ''' <summary>
        ''' The rule in the comment below is not enforced here: assigning this date does not compare
        ''' Despachado_Cantidad with Original_Cantidad, so that check belongs to whoever sets it.
        ''' </summary>
        Private _Fecha_Prepara As DateTime
        'Fecha se marca cuando la cantidad preparada es igual a la original solicitada
        Property Fecha_Prepara() As DateTime
            Get
                Return _Fecha_Prepara
            End Get
            Set(ByVal value As DateTime)
                _Fecha_Prepara = value
            End Set
        End Property

        ''' <summary>
        ''' Each Fecha_ and Usuario_ pair (Prepara, Auditoria, Aplicado/Aplica, Anulado/Anula,
        ''' Activado/Activa, Conteo) is set separately. A date can therefore be recorded without its
        ''' user, or the reverse.
        ''' </summary>
        Private _Usuario_Prepara As Integer
        'ID de usuario que manda a marcar
        Property Usuario_Prepara() As Integer
            Get
                Return _Usuario_Prepara
            End Get
            Set(ByVal value As Integer)
                _Usuario_Prepara = value
            End Set
        End Property

        Private _Fecha_Auditoria As DateTime
        Property Fecha_Auditoria() As DateTime
            Get
                Return _Fecha_Auditoria
            End Get
            Set(ByVal value As DateTime)
                _Fecha_Auditoria = value
            End Set
        End Property

        Private _Usuario_Auditoria As Integer
        Property Usuario_Auditoria() As Integer
            Get
                Return _Usuario_Auditoria
            End Get
            Set(ByVal value As Integer)
                _Usuario_Auditoria = value
            End Set
        End Property


        Private _Fecha_Aplicado As DateTime
        Property Fecha_Aplicado() As DateTime
            Get
                Return _Fecha_Aplicado
            End Get
            Set(ByVal value As DateTime)
                _Fecha_Aplicado = value
            End Set
        End Property

        Private _Usuario_Aplica As Integer
        Property Usuario_Aplica() As Integer
            Get
                Return _Usuario_Aplica
            End Get
            Set(ByVal value As Integer)
                _Usuario_Aplica = value
            End Set
        End Property


        Private _Fecha_Transporte As DateTime
        'Fecha cuando el transportista sale con la carga hacia el pto de entrega
        Property Fecha_Transporte() As DateTime
            Get
                Return _Fecha_Transporte
            End Get
            Set(ByVal value As DateTime)
                _Fecha_Transporte = value
            End Set
        End Property

        Private _Fecha_Recibido As DateTime
        'Fecha cuando el transportista entrega 
        Property Fecha_Recibido() As DateTime
            Get
                Return _Fecha_Recibido
            End Get
            Set(ByVal value As DateTime)
                _Fecha_Recibido = value
            End Set
        End Property

        Private _Fecha_Anulado As DateTime
        Property Fecha_Anulado() As DateTime
            Get
                Return _Fecha_Anulado
            End Get
            Set(ByVal value As DateTime)
                _Fecha_Anulado = value
            End Set
        End Property

        Private _Usuario_Anula As Integer
        Property Usuario_Anula() As Integer
            Get
                Return _Usuario_Anula
            End Get
            Set(ByVal value As Integer)
                _Usuario_Anula = value
            End Set
        End Property

        Private _Fecha_Activado As DateTime
        Property Fecha_Activado() As DateTime
            Get
                Return _Fecha_Activado
            End Get
            Set(ByVal value As DateTime)
                _Fecha_Activado = value
            End Set
        End Property

        Private _Usuario_Activa As Integer
        Property Usuario_Activa() As Integer
            Get
                Return _Usuario_Activa
            End Get
            Set(ByVal value As Integer)
                _Usuario_Activa = value
            End Set
        End Property


        'Extensiones
        Private _Detalle As DataSet
        ''' <summary>
        ''' Holds whatever DataSet reference is assigned. Initialize sets it to Nothing, so readers
        ''' must test for Nothing before using its tables, and resetting the record does not dispose
        ''' the DataSet.
        ''' </summary>
        Property Detalle() As DataSet
            Get
                Return _Detalle
            End Get
            Set(ByVal value As DataSet)
                _Detalle = value
            End Set
        End Property

        ''' <summary>
        ''' Impreso and Impreso_Fecha are independent, so setting the flag to True does not stamp
        ''' the date.
        ''' </summary>
        Private _Impreso As Boolean
        Property Impreso() As Boolean
            Get
                Return _Impreso
            End Get
            Set(ByVal value As Boolean)
                _Impreso = value
            End Set
        End Property

        Private _Impreso_Fecha As DateTime
        Property Impreso_Fecha() As DateTime
            Get
                Return _Impreso_Fecha
            End Get
            Set(ByVal value As DateTime)
                _Impreso_Fecha = value
            End Set
        End Property

        Private _Usuario_Despacha As Integer
        'Usuario que acepta el traspaso.
        Property Usuario_Despacha() As Integer
            Get
                Return _Usuario_Despacha
            End Get
            Set(ByVal value As Integer)
                _Usuario_Despacha = value
            End Set
        End Property

        ''' <summary>
        ''' Separate from Estado: changing one never changes the other, and both are empty strings
        ''' after Initialize.
        ''' </summary>
        Private _Estado_Despacho As String
        'marca en la picking para indicar estado al impresor
        Property Estado_Despacho() As String
            Get
                Return _Estado_Despacho
            End Get
            Set(ByVal value As String)
                _Estado_Despacho = value
            End Set
        End Property

        ''' <summary>
        ''' This flag and Fecha_Transporte are set independently, so a True value here does not
        ''' imply that a transport date was recorded.
        ''' </summary>
        Private _Transporte As Boolean
        'bandera para indicar si se dio salida el producto por transportista o paila
        Property Transporte() As Boolean
            Get
                Return _Transporte
            End Get
            Set(ByVal value As Boolean)
                _Transporte = value
            End Set
        End Property

        Private _Datos_Picking_Impresor As TRegCola_Picking_Impresor
        'Contiene los datos del bodegueo encargado de preparar y del pedido ID del DNP
        Property Datos_Picking_Impresor() As TRegCola_Picking_Impresor
            Get
                ' Nothing after Initialize; the getter returns the same instance that was
                ' assigned, so changes made through it are seen by every holder.
                Return _Datos_Picking_Impresor
            End Get
            Set(ByVal value As TRegCola_Picking_Impresor)
                _Datos_Picking_Impresor = value
            End Set
        End Property

    ''' <summary>
    ''' Fecha_Conteo and Usuario_Conteo belong to TRegDespacho like the members above and are the
    ''' last fields reset in Initialize.
    ''' </summary>
    Private _Fecha_Conteo As DateTime
    Public Property Fecha_Conteo() As DateTime
        Get
            Return _Fecha_Conteo
        End Get
        Set(ByVal value As DateTime)
            _Fecha_Conteo = value
        End Set
    End Property

    Private _Usuario_Conteo As Integer
    Public Property Usuario_Conteo() As Integer
        Get
            Return _Usuario_Conteo
        End Get
        Set(ByVal value As Integer)
            _Usuario_Conteo = value
        End Set
    End Property


    ''' <summary>
    ''' Resets the existing object in place instead of replacing it, so every reference to this
    ''' instance sees the reset values. Each date receives a string that is converted to DateTime at
    ''' run time under Option Strict Off; if the current culture could not parse it, the call would
    ''' throw InvalidCastException partway through.
    ''' </summary>
    Public Sub Initialize()
            _Emp_Id = 0
            _CEDI_Id = 0
            _Suc_Id = 0
            _Bodega_CEDI = 0
            _Pedido_Id = 0
            _SubPedido_Id = 0
            _Guia_id = 0
            _Cliente_Id = 0
            ' Assigns the zero value of Tipo_Pedido, whether or not a named member of the enum has
            ' that value.
            _Tipo = 0
            _Subtotal = 0
            _Descuento = 0
            _Impuesto = 0
            _Total = 0
            _Precio_Total = 0
            _Comentario = ""
            _Estado = ""
            _Original_Lineas = 0
            _Original_Cantidad = 0
            _Despachado_Lineas = 0
            _Despachado_Cantidad = 0
            ' Callers that compare a date with 1900/01/01 to detect an unset value will not match
            ' an instance that was never initialized, whose dates are DateTime.MinValue.
            _Fecha_Prepara = "1900/01/01"
            _Usuario_Prepara = 0
            _Fecha_Auditoria = "1900/01/01"
            _Usuario_Auditoria = 0
            _Fecha_Aplicado = "1900/01/01"
            _Usuario_Aplica = 0
            _Fecha_Transporte = "1900/01/01"
            _Fecha_Recibido = "1900/01/01"
            _Fecha_Anulado = "1900/01/01"
            _Usuario_Anula = 0
            _Fecha_Activado = "1900/01/01"
            _Usuario_Activa = 0
            _Impreso = False
            _Impreso_Fecha = "1990/01/01"
            _Transporte = False
            _Usuario_Despacha = 0
            _Estado_Despacho = ""
            _Detalle = Nothing
            _Datos_Picking_Impresor = Nothing
            _Usuario_Conteo = 0
            _Fecha_Conteo = "1900/01/01"
        End Sub

	End Class

End Namespace
