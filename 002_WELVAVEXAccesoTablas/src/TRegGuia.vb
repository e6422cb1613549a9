' Holds one guía record: Camion_id, Chofer_id and Ruta_id assigned from the dispatching Suc, plus
' the Marchamo, notes, a P or A Estado, and creation and application stamps. Properties are plain
' get and set with no checks. Initialize resets every field to 0, empty strings, 1900/01/01 or
' Nothing and should run before the record is filled.
Namespace WELVAVEX.AccesoTablas
	 


	Public Class TRegGuia

		''' <summary>
		''' Emp_id and Guia_id are marked as the key, but nothing here prevents two instances from
		''' carrying the same pair.
		''' </summary>
		Private _Emp_id As Integer
		'PK
        'ENTERO NUM 4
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

		Private _Camion_id As Integer
		Property Camion_id() As Integer
			Get
				Return _Camion_id
			End Get
			Set(ByVal value As Integer)
				_Camion_id = value
			End Set
		End Property

		Private _Chofer_id As Integer
		Property Chofer_id() As Integer
			Get
				Return _Chofer_id
			End Get
			Set(ByVal value As Integer)
				_Chofer_id = value
			End Set
		End Property

		Private _Ruta_id As Integer
		Property Ruta_id() As Integer
			Get
				Return _Ruta_id
			End Get
			Set(ByVal value As Integer)
				_Ruta_id = value
			End Set
		End Property

		Private _Suc_id As Integer
		'Sucursal que despacha
		Property Suc_id() As Integer
			Get
				Return _Suc_id
			End Get
			Set(ByVal value As Integer)
				_Suc_id = value
			End Set
		End Property

		''' <summary>
		''' Integer with no range check; 0 after Initialize.
		''' </summary>
		Private _Origen As Integer
		'Si está en tipos de orígenes del despacho
		Property Origen() As Integer
			Get
				Return _Origen
			End Get
			Set(ByVal value As Integer)
				_Origen = value
			End Set
		End Property

		Private _Marchamo As String
		'Indica con que marchamo salió el camión
		Property Marchamo() As String
			Get
				Return _Marchamo
			End Get
			Set(ByVal value As String)
				_Marchamo = value
			End Set
		End Property

		Private _Observaciones As String
		Property Observaciones() As String
			Get
				Return _Observaciones
			End Get
			Set(ByVal value As String)
				_Observaciones = value
			End Set
		End Property

		''' <summary>
		''' Any string is accepted; the empty string Initialize sets is neither P nor A.
		''' </summary>
		Private _Estado As String
		'P: Pendiente
		'A: Aplicada
		Property Estado() As String
			Get
				Return _Estado
			End Get
			Set(ByVal value As String)
				_Estado = value
			End Set
		End Property

		Private _Fec_Crea As DateTime
		Property Fec_Crea() As DateTime
			Get
				Return _Fec_Crea
			End Get
			Set(ByVal value As DateTime)
				_Fec_Crea = value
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

		''' <summary>
		''' Fec_Aplicada and Usuario_Aplica are set separately, so one can be recorded without the
		''' other.
		''' </summary>
		Private _Fec_Aplicada As DateTime
		Property Fec_Aplicada() As DateTime
			Get
				Return _Fec_Aplicada
			End Get
			Set(ByVal value As DateTime)
				_Fec_Aplicada = value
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
		''' Nothing after Initialize, so it must be checked before use; the record does not fill or
		''' dispose it.
		''' </summary>
		Private _Detalle As DataSet
		Property Detalle() As DataSet
			Get
				Return _Detalle
			End Get
			Set(ByVal value As DataSet)
				_Detalle = value
			End Set
		End Property

		Public Sub Initialize()
            _Emp_id = 0
            _Guia_id = 0
            _Camion_id = 0
            _Chofer_id = 0
            _Ruta_id = 0
            _Suc_id = 0
            _Origen = 0
            _Marchamo = ""
            _Observaciones = ""
            _Estado = ""
            _Fec_Crea = "1900/01/01"
            _Usuario_Crea = 0
            _Fec_Aplicada = "1900/01/01"
            _Usuario_Aplica = 0
            _Detalle = Nothing
        End Sub
	End Class
End Namespace
