' Holds one detail line of a guía, keyed by Emp_id, Guia_id and Detalle_id. Each line points at a
' document through Tipo_id, Documento_id and SubDocumento_id, together with its branch, bodega,
' bultos, position in the route, client and state. Values are plain stored fields, and Initialize
' resets them to 0 or empty strings before the record is filled.
Namespace WELVAVEX.AccesoTablas
   
	Public Class TRegGuiaDetalle

		Private _Emp_id As Integer
		'PK
		Property Emp_id() As Integer
			Get
				Return _Emp_id
			End Get
			Set(ByVal value As Integer)
				_Emp_id = value
			End Set
		End Property

		Private _Guia_id As Integer
		'PK
		Property Guia_id() As Integer
			Get
				Return _Guia_id
			End Get
			Set(ByVal value As Integer)
				_Guia_id = value
			End Set
		End Property

		''' <summary>
		''' The three fields marked PK form the key together; nothing here enforces uniqueness or
		''' checks that Guia_id exists in a TRegGuia.
		''' </summary>
		Private _Detalle_id As Integer
		'PK
		Property Detalle_id() As Integer
			Get
				Return _Detalle_id
			End Get
			Set(ByVal value As Integer)
				_Detalle_id = value
			End Set
		End Property

		Private _Suc_id As Integer
		Property Suc_id() As Integer
			Get
				Return _Suc_id
			End Get
			Set(ByVal value As Integer)
				_Suc_id = value
			End Set
		End Property

		Private _Bodega_id As Integer
		Property Bodega_id() As Integer
			Get
				Return _Bodega_id
			End Get
			Set(ByVal value As Integer)
				_Bodega_id = value
			End Set
		End Property

		''' <summary>
		''' Tipo_id is a string while Documento_id and SubDocumento_id are integers; no combination
		''' of them is validated.
		''' </summary>
		Private _Tipo_id As String
		Property Tipo_id() As String
			Get
				Return _Tipo_id
			End Get
			Set(ByVal value As String)
				_Tipo_id = value
			End Set
		End Property

		Private _Documento_id As Integer
		Property Documento_id() As Integer
			Get
				Return _Documento_id
			End Get
			Set(ByVal value As Integer)
				_Documento_id = value
			End Set
		End Property

		Private _SubDocumento_id As Integer
		Property SubDocumento_id() As Integer
			Get
				Return _SubDocumento_id
			End Get
			Set(ByVal value As Integer)
				_SubDocumento_id = value
			End Set
		End Property

		Private _Bultos As Integer
		Property Bultos() As Integer
			Get
				Return _Bultos
			End Get
			Set(ByVal value As Integer)
				_Bultos = value
			End Set
		End Property

		''' <summary>
		''' Two lines can hold the same Ruta_Orden, since nothing orders or deduplicates them here.
		''' </summary>
		Private _Ruta_Orden As Integer
		Property Ruta_Orden() As Integer
			Get
				Return _Ruta_Orden
			End Get
			Set(ByVal value As Integer)
				_Ruta_Orden = value
			End Set
		End Property

		''' <summary>
		''' Integer here, narrower than the Long Cliente_Id in TRegDespacho, so a larger client id
		''' cannot be copied in.
		''' </summary>
		Private _Cliente_Id As Integer
		Property Cliente_Id() As Integer
			Get
				Return _Cliente_Id
			End Get
			Set(ByVal value As Integer)
				_Cliente_Id = value
			End Set
		End Property

		Private _Estado As String
		Property Estado() As String
			Get
				Return _Estado
			End Get
			Set(ByVal value As String)
				_Estado = value
			End Set
		End Property

		Public Sub Initialize()
            _Emp_id = 0
            _Guia_id = 0
            _Detalle_id = 0
            _Suc_id = 0
            _Bodega_id = 0
            _Tipo_id = ""
            _Documento_id = 0
            _SubDocumento_id = 0
            _Bultos = 0
            _Ruta_Orden = 0
            _Cliente_Id = 0
            _Estado = ""
        End Sub

	End Class
End Namespace
