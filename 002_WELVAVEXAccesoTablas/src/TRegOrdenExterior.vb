' Holds the header of an external purchase order. It carries foreign ids (Aduana, Bodega,
' Incoterm, Moneda, Pais, Prov, Transporte), four logistics dates, cost and discount figures, an
' Estado, a Consignacion flag and create, apply, cancel and fiscal-warehouse stamps. Every
' property is a plain stored value with no validation or cross-calculation. Initialize sets zeros,
' empty strings, False and 1900/01/01 dates and should run before the record is filled, because a
' new instance has Nothing strings and DateTime.MinValue dates.
Namespace WELVAVEX.AccesoTablas
	''' <summary>
	''' Properties without a modifier are Public, so every field, including Orden_Id, can be changed
	''' by any caller.
	''' </summary>
	Public Class TRegOrdenExterior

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

		Private _Orden_Id As Integer
		Property Orden_Id() As Integer
			Get
				Return _Orden_Id
			End Get
			Set(ByVal value As Integer)
				_Orden_Id = value
			End Set
		End Property

		''' <summary>
		''' Each _Id below is a bare Integer, 0 after Initialize, and nothing checks that it refers
		''' to an existing row.
		''' </summary>
		Private _Aduana_Id As Integer
		Property Aduana_Id() As Integer
			Get
				Return _Aduana_Id
			End Get
			Set(ByVal value As Integer)
				_Aduana_Id = value
			End Set
		End Property

		Private _Bodega_Id As Integer
		Property Bodega_Id() As Integer
			Get
				Return _Bodega_Id
			End Get
			Set(ByVal value As Integer)
				_Bodega_Id = value
			End Set
		End Property

		Private _Incoterm_Id As Integer
		Property Incoterm_Id() As Integer
			Get
				Return _Incoterm_Id
			End Get
			Set(ByVal value As Integer)
				_Incoterm_Id = value
			End Set
		End Property

		Private _Moneda_Id As Integer
		Property Moneda_Id() As Integer
			Get
				Return _Moneda_Id
			End Get
			Set(ByVal value As Integer)
				_Moneda_Id = value
			End Set
		End Property

		Private _Pais_Id As Integer
		Property Pais_Id() As Integer
			Get
				Return _Pais_Id
			End Get
			Set(ByVal value As Integer)
				_Pais_Id = value
			End Set
		End Property

		Private _Prov_Id As Integer
		Property Prov_Id() As Integer
			Get
				Return _Prov_Id
			End Get
			Set(ByVal value As Integer)
				_Prov_Id = value
			End Set
		End Property

		Private _Transporte_Id As Integer
		Property Transporte_Id() As Integer
			Get
				Return _Transporte_Id
			End Get
			Set(ByVal value As Integer)
				_Transporte_Id = value
			End Set
		End Property

		''' <summary>
		''' Fecha_Entrega, Fecha_Confirmacion, Fecha_Embarque and Fecha_Arribo are not ordered
		''' against each other; an arrival before shipment is stored as given.
		''' </summary>
		Private _Fecha_Entrega As DateTime
		Property Fecha_Entrega() As DateTime
			Get
				Return _Fecha_Entrega
			End Get
			Set(ByVal value As DateTime)
				_Fecha_Entrega = value
			End Set
		End Property

		Private _Fecha_Confirmacion As DateTime
		Property Fecha_Confirmacion() As DateTime
			Get
				Return _Fecha_Confirmacion
			End Get
			Set(ByVal value As DateTime)
				_Fecha_Confirmacion = value
			End Set
		End Property

		Private _Fecha_Embarque As DateTime
		Property Fecha_Embarque() As DateTime
			Get
				Return _Fecha_Embarque
			End Get
			Set(ByVal value As DateTime)
				_Fecha_Embarque = value
			End Set
		End Property

		Private _Fecha_Arribo As DateTime
		Property Fecha_Arribo() As DateTime
			Get
				Return _Fecha_Arribo
			End Get
			Set(ByVal value As DateTime)
				_Fecha_Arribo = value
			End Set
		End Property

		''' <summary>
		''' Free string, empty after Initialize.
		''' </summary>
		Private _Tipo_Transito As String
		Property Tipo_Transito() As String
			Get
				Return _Tipo_Transito
			End Get
			Set(ByVal value As String)
				_Tipo_Transito = value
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
		''' Costo_Bruto, Costo_Neto, Descuento, ProntoPago, Descuento_Global and Impuesto are
		''' independent. For example, setting Costo_Bruto to 1000 and Descuento to 50 leaves
		''' Costo_Neto at 0 after Initialize until it is assigned.
		''' </summary>
		Private _Costo_Bruto As Double
		Property Costo_Bruto() As Double
			Get
				Return _Costo_Bruto
			End Get
			Set(ByVal value As Double)
				_Costo_Bruto = value
			End Set
		End Property

		Private _Costo_Neto As Double
		Property Costo_Neto() As Double
			Get
				Return _Costo_Neto
			End Get
			Set(ByVal value As Double)
				_Costo_Neto = value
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

		Private _ProntoPago As Double
		Property ProntoPago() As Double
			Get
				Return _ProntoPago
			End Get
			Set(ByVal value As Double)
				_ProntoPago = value
			End Set
		End Property

		Private _Descuento_Global As Double
		Property Descuento_Global() As Double
			Get
				Return _Descuento_Global
			End Get
			Set(ByVal value As Double)
				_Descuento_Global = value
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

		''' <summary>
		''' Any string is accepted; empty after Initialize.
		''' </summary>
		Private _Estado As String
		Property Estado() As String
			Get
				Return _Estado
			End Get
			Set(ByVal value As String)
				_Estado = value
			End Set
		End Property

		Private _Fecha_Crea As DateTime
		Property Fecha_Crea() As DateTime
			Get
				Return _Fecha_Crea
			End Get
			Set(ByVal value As DateTime)
				_Fecha_Crea = value
			End Set
		End Property

		Private _Usuario_Crea As Integer
		Property Usuario_Crea() As Integer
			Get
				Return _Usuario_Crea
			End Get
			Set(ByVal value As Integer)
				_Usuario_Crea = value
			End Set
		End Property

		Private _Fecha_Aplica As DateTime
		Property Fecha_Aplica() As DateTime
			Get
				Return _Fecha_Aplica
			End Get
			Set(ByVal value As DateTime)
				_Fecha_Aplica = value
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

		''' <summary>
		''' Each Fecha_ and Usuario_ pair for Crea, Aplica, Anula and Almacen_Fiscal is set
		''' separately, so a date without its user is possible.
		''' </summary>
		Private _Fecha_Anula As DateTime
		Property Fecha_Anula() As DateTime
			Get
				Return _Fecha_Anula
			End Get
			Set(ByVal value As DateTime)
				_Fecha_Anula = value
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

		''' <summary>
		''' False after Initialize; no other property changes when it is set.
		''' </summary>
		Private _Consignacion As Boolean
		Property Consignacion() As Boolean
			Get
				Return _Consignacion
			End Get
			Set(ByVal value As Boolean)
				_Consignacion = value
			End Set
		End Property

		''' <summary>
		''' Stored separately from Costo_Neto; nothing converts between them using Moneda_Id.
		''' </summary>
		Private _Costo_Neto_Dolar As Double
		Property Costo_Neto_Dolar() As Double
			Get
				Return _Costo_Neto_Dolar
			End Get
			Set(ByVal value As Double)
				_Costo_Neto_Dolar = value
			End Set
		End Property


		Private _Fecha_Almacen_Fiscal As DateTime
		Property Fecha_Almacen_Fiscal() As DateTime
			Get
				Return _Fecha_Almacen_Fiscal
			End Get
			Set(ByVal value As DateTime)
				_Fecha_Almacen_Fiscal = value
			End Set
		End Property
		Private _Usuario_Almacen_Fiscal As Integer
		Property Usuario_Almacen_Fiscal() As Integer
			Get
				Return _Usuario_Almacen_Fiscal
			End Get
			Set(ByVal value As Integer)
				_Usuario_Almacen_Fiscal = value
			End Set
		End Property


		''' <summary>
		''' The order of assignment does not matter because each field is independent. The date
		''' strings are converted to DateTime at run time, so a culture that cannot parse them would
		''' make this throw partway through.
		''' </summary>
		Public Sub Initialize()
			_Emp_Id = 0
			_Suc_Id = 0
			_Orden_Id = 0
			_Aduana_Id = 0
			_Bodega_Id = 0
			_Incoterm_Id = 0
			_Moneda_Id = 0
			_Pais_Id = 0
			_Prov_Id = 0
			_Transporte_Id = 0
			_Fecha_Entrega = "1900/01/01"
			_Fecha_Confirmacion = "1900/01/01"
			_Fecha_Arribo = "1900/01/01"
			_Fecha_Embarque = "1900/01/01"
			_Tipo_Transito = ""
			_Comentario = ""
			_Costo_Bruto = 0
			_Costo_Neto = 0
			_Descuento = 0
			_ProntoPago = 0
			_Descuento_Global = 0
			_Impuesto = 0
			_Estado = ""
			_Fecha_Crea = "1900/01/01"
			_Usuario_Crea = 0
			_Fecha_Aplica = "1900/01/01"
			_Usuario_Aplica = 0
			_Fecha_Anula = "1900/01/01"
			_Usuario_Anula = 0
			_Consignacion = False
			_Costo_Neto_Dolar = 0
			_Fecha_Almacen_Fiscal = "1900/01/01"
			_Usuario_Almacen_Fiscal = 0
		End Sub
	End Class
End Namespace
