' Holds one line of a dispatch order as plain properties. It carries the keys it shares with the
' header (Emp_Id, Suc_Id, Cedi_Id, Pedido_Id, SubPedido_Id) plus Detalle_Id, the article data,
' several quantities and two parallel groups of amounts ending in _Ped and _Desp. No property
' validates or computes anything. Initialize resets every field to zero, an empty string, False or
' the 1900/01/01 date and should run before the record is filled, since a new instance has Nothing
' strings and a DateTime.MinValue Fecha.
Namespace WELVAVEX.AccesoTablas
 	''' <summary>
 	''' Properties without a modifier are Public, so any caller can change any field, including the
 	''' key values.
 	''' </summary>
 	Public Class TRegDespachoDetalle
		Private _Emp_Id As Integer
		Property Emp_Id() As Integer
			Get
				Return _Emp_Id
			End Get
			Set(ByVal value As Integer)
				_Emp_Id = value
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

		Private _Cedi_Id As Integer
		Property Cedi_Id() As Integer
			Get
				Return _Cedi_Id
			End Get
			Set(ByVal value As Integer)
				_Cedi_Id = value
			End Set
		End Property

		''' <summary>
		''' Integer tops out at 2,147,483,647, narrower than the Long Pedido_Id and SubPedido_Id of
		''' TRegDespacho; assigning a larger value from there throws OverflowException.
		''' </summary>
		Private _Pedido_Id As Integer
		Property Pedido_Id() As Integer
			Get
				Return _Pedido_Id
			End Get
			Set(ByVal value As Integer)
				_Pedido_Id = value
			End Set
		End Property

		Private _SubPedido_Id As Integer
		Property SubPedido_Id() As Integer
			Get
				Return _SubPedido_Id
			End Get
			Set(ByVal value As Integer)
				_SubPedido_Id = value
			End Set
		End Property


		Private _Detalle_Id As Integer
		Property Detalle_Id() As Integer
			Get
				Return _Detalle_Id
			End Get
			Set(ByVal value As Integer)
				_Detalle_Id = value
			End Set
		End Property

		''' <summary>
		''' Articulo_Id, Articulo_Nombre and Articulo_Codigo_Principal are separate strings, and
		''' nothing keeps them consistent with one another.
		''' </summary>
		Private _Articulo_Id As String
		Property Articulo_Id() As String
			Get
				Return _Articulo_Id
			End Get
			Set(ByVal value As String)
				_Articulo_Id = value
			End Set
		End Property

		Private _Articulo_Nombre As String
		Property Articulo_Nombre() As String
			Get
				Return _Articulo_Nombre
			End Get
			Set(ByVal value As String)
				_Articulo_Nombre = value
			End Set
		End Property


		Private _Fecha As DateTime
		Property Fecha() As DateTime
			Get
				Return _Fecha
			End Get
			Set(ByVal value As DateTime)
				_Fecha = value
			End Set
		End Property


		Private _Bulto As Double
		Property Bulto() As Double
			Get
				Return _Bulto
			End Get
			Set(ByVal value As Double)
				_Bulto = value
			End Set
		End Property


		''' <summary>
		''' Cantidad_Pedida, Cantidad_Auditada and Cantidad_Picking are Double and unrelated here. A
		''' picking quantity of 4 against an order of 10 is accepted, and nothing stops an audited
		''' quantity from exceeding the ordered one.
		''' </summary>
		Private _Cantidad_Pedida As Double
		Property Cantidad_Pedida() As Double
			Get
				Return _Cantidad_Pedida
			End Get
			Set(ByVal value As Double)
				_Cantidad_Pedida = value
			End Set
		End Property

        Private _Cantidad_Auditada As Double
        'Cantidad del subpedido auditada en CEDI
        Property Cantidad_Auditada() As Double
            Get
                Return _Cantidad_Auditada
            End Get
            Set(ByVal value As Double)
                _Cantidad_Auditada = value
            End Set
        End Property


        ''' <summary>
        ''' The _Ped group below and the _Desp group starting at Costo_Bruto_Desp are stored
        ''' separately, and updating one never touches the other. Costo_Neto is not derived from
        ''' Costo_Bruto, Descuento and Impuesto in either group.
        ''' </summary>
        Private _Costo_Bruto_Ped As Double
		Property Costo_Bruto_Ped() As Double
			Get
				Return _Costo_Bruto_Ped
			End Get
			Set(ByVal value As Double)
				_Costo_Bruto_Ped = value
			End Set
		End Property


		Private _Descuento_Ped As Double
		Property Descuento_Ped() As Double
			Get
				Return _Descuento_Ped
			End Get
			Set(ByVal value As Double)
				_Descuento_Ped = value
			End Set
		End Property


		Private _Impuesto_Ped As Double
		Property Impuesto_Ped() As Double
			Get
				Return _Impuesto_Ped
			End Get
			Set(ByVal value As Double)
				_Impuesto_Ped = value
			End Set
		End Property


		Private _Costo_Neto_Ped As Double
		Property Costo_Neto_Ped() As Double
			Get
				Return _Costo_Neto_Ped
			End Get
			Set(ByVal value As Double)
				_Costo_Neto_Ped = value
			End Set
		End Property


		Private _Precio_Ped As Double
		Property Precio_Ped() As Double
			Get
				Return _Precio_Ped
			End Get
			Set(ByVal value As Double)
				_Precio_Ped = value
			End Set
		End Property

        Private _Costo_Bruto_Desp As Double
        Property Costo_Bruto_Desp() As Double
            Get
                Return _Costo_Bruto_Desp
            End Get
            Set(ByVal value As Double)
                _Costo_Bruto_Desp = value
            End Set
        End Property


        Private _Descuento_Desp As Double
        Property Descuento_Desp() As Double
            Get
                Return _Descuento_Desp
            End Get
            Set(ByVal value As Double)
                _Descuento_Desp = value
            End Set
        End Property


        Private _Impuesto_Desp As Double
        Property Impuesto_Desp() As Double
            Get
                Return _Impuesto_Desp
            End Get
            Set(ByVal value As Double)
                _Impuesto_Desp = value
            End Set
        End Property


        Private _Costo_Neto_Desp As Double
        Property Costo_Neto_Desp() As Double
            Get
                Return _Costo_Neto_Desp
            End Get
            Set(ByVal value As Double)
                _Costo_Neto_Desp = value
            End Set
        End Property


        Private _Precio_Desp As Double
        Property Precio_Desp() As Double
            Get
                Return _Precio_Desp
            End Get
            Set(ByVal value As Double)
                _Precio_Desp = value
            End Set
        End Property


        Private _Estado As String
		''' <summary>
		''' Free string with no fixed set of values enforced; empty after Initialize.
		''' </summary>
		Property Estado() As String
			Get
				Return _Estado
			End Get
			Set(ByVal value As String)
				_Estado = value
			End Set
		End Property

		'solo para consultas fecha corte
		Private _Articulo_Decimales As Boolean
		''' <summary>
		''' Only a flag: the quantities are not rounded when it is False, so a Cantidad_Pedida of
		''' 2.5 stays 2.5.
		''' </summary>
		Property Articulo_Decimales() As Boolean
			Get
				Return _Articulo_Decimales
			End Get
			Set(ByVal value As Boolean)
				_Articulo_Decimales = value
			End Set
		End Property

		'usado para asignar cantidad de unidades a preparar en la cola de impresión
		Private _Cantidad_Picking As Double
		Property Cantidad_Picking() As Double
			Get
				Return _Cantidad_Picking
			End Get
			Set(ByVal value As Double)
				_Cantidad_Picking = value
			End Set
		End Property

		Private _Aplica_Lote As Boolean
		Property Aplica_Lote() As Boolean
			Get
				Return _Aplica_Lote
			End Get
			Set(ByVal value As Boolean)
				_Aplica_Lote = value
			End Set
		End Property


        Private _Articulo_Codigo_Principal As String
        Property Articulo_Codigo_Principal() As String
            Get
                Return _Articulo_Codigo_Principal
            End Get
            Set(ByVal value As String)
                _Articulo_Codigo_Principal = value
            End Set
        End Property

        Private _Articulo_Vence As Boolean
        ''' <summary>
        ''' Articulo_Vence and Articulo_Dias_Vence are independent; a nonzero day count can sit
        ''' alongside a False flag.
        ''' </summary>
        Property Articulo_Vence() As Boolean
            Get
                Return _Articulo_Vence
            End Get
            Set(ByVal value As Boolean)
                _Articulo_Vence = value
            End Set
        End Property

        Private _Articulo_Dias_Vence As Double
        Property Articulo_Dias_Vence() As Double
            Get
                Return _Articulo_Dias_Vence
            End Get
            Set(ByVal value As Double)
                _Articulo_Dias_Vence = value
            End Set
        End Property

        ''' <summary>
        ''' Resets fields in place. The Fecha string is converted to DateTime at run time, as in the
        ''' header record, so a culture that cannot parse it makes the call throw.
        ''' </summary>
        Public Sub Initialize()
            _Emp_Id = 0
            _Suc_Id = 0
            _Cedi_Id = 0
            _Pedido_Id = 0
            _SubPedido_Id = 0
            _Detalle_Id = 0
            _Articulo_Id = ""
            _Articulo_Nombre = ""
            _Fecha = "1900/01/01"
            _Bulto = 0
            _Cantidad_Pedida = 0
            _Cantidad_Auditada = 0
            _Costo_Bruto_Ped = 0
            _Descuento_Ped = 0
            _Impuesto_Ped = 0
            _Costo_Neto_Ped = 0
            _Precio_Ped = 0
            _Costo_Bruto_Desp = 0
            _Descuento_Desp = 0
            _Impuesto_Desp = 0
            _Costo_Neto_Desp = 0
            _Precio_Desp = 0
            _Estado = ""
            _Articulo_Decimales = False
            _Cantidad_Picking = 0
            _Aplica_Lote = False
            _Articulo_Codigo_Principal = ""
            _Articulo_Vence = False
            _Articulo_Dias_Vence = 0
        End Sub




    End Class
End Namespace
