' Holds one record of keys and amounts as a plain mutable object: six Int32 ids, two String
' article ids and six Double amounts. Each value sits behind a read/write property that stores and
' returns it unchanged. Callers fill the properties one by one and pass the object on, and nothing
' here validates or derives any value. Initialize puts every member back to zero or an empty
' string, so one instance can be reused for the next record.
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas
    
Public Class TRegAjuste_Prod_Detalle_Comp
	
#Region " Campos "
	
	Private _Emp_Id As Int32
	
	Private _Suc_Id As Int32
	
	Private _Bodega_Id As Int32
	
	Private _Ajuste_Id As Int32
	
	Private _Detalle_Id As Int32
	
	Private _Composicion_Id As Int32
	
	''' <summary>
	''' Until Initialize runs, both String fields hold Nothing rather than an empty string. Code
	''' that reads Articulo_Id or Articulo_Id_Primario on a new instance must allow for Nothing.
	''' </summary>
	Private _Articulo_Id As String
	
	Private _Articulo_Id_Primario As String
	
	Private _Ajuste_Composicion_Cantidad As Double
	
	Private _Ajuste_Cantidad As Double
	
	Private _Ajuste_Existencia As Double
	
	Private _Ajuste_Costo As Double
	
	Private _Ajuste_Costo_Dolar As Double
	
	Private _Ajuste_Tipo_Cambio As Double
	
#End Region
	
#Region " Propiedades "
    
	Property Emp_Id() As Int32
		Get
			Return _Emp_Id
		End Get
		Set(ByVal value As Int32)
			_Emp_Id = value
		End Set
	End Property	
	
	Property Suc_Id() As Int32
		Get
			Return _Suc_Id
		End Get
		Set(ByVal value As Int32)
			_Suc_Id = value
		End Set
	End Property	
	
	Property Bodega_Id() As Int32
		Get
			Return _Bodega_Id
		End Get
		Set(ByVal value As Int32)
			_Bodega_Id = value
		End Set
	End Property	
	
	Property Ajuste_Id() As Int32
		Get
			Return _Ajuste_Id
		End Get
		Set(ByVal value As Int32)
			_Ajuste_Id = value
		End Set
	End Property	
	
	Property Detalle_Id() As Int32
		Get
			Return _Detalle_Id
		End Get
		Set(ByVal value As Int32)
			_Detalle_Id = value
		End Set
	End Property	
	
	Property Composicion_Id() As Int32
		Get
			Return _Composicion_Id
		End Get
		Set(ByVal value As Int32)
			_Composicion_Id = value
		End Set
	End Property	
	
	Property Articulo_Id() As String
		Get
			Return _Articulo_Id
		End Get
		Set(ByVal value As String)
			_Articulo_Id = value
		End Set
	End Property	
	
	Property Articulo_Id_Primario() As String
		Get
			Return _Articulo_Id_Primario
		End Get
		Set(ByVal value As String)
			_Articulo_Id_Primario = value
		End Set
	End Property	
	
	''' <summary>
	''' The six Double properties are independent of each other. For example, setting
	''' Ajuste_Cantidad or Ajuste_Tipo_Cambio does not recompute Ajuste_Costo or Ajuste_Costo_Dolar,
	''' so the caller must supply values that match.
	''' </summary>
	Property Ajuste_Composicion_Cantidad() As Double
		Get
			Return _Ajuste_Composicion_Cantidad
		End Get
		Set(ByVal value As Double)
			_Ajuste_Composicion_Cantidad = value
		End Set
	End Property	
	
	Property Ajuste_Cantidad() As Double
		Get
			Return _Ajuste_Cantidad
		End Get
		Set(ByVal value As Double)
			_Ajuste_Cantidad = value
		End Set
	End Property	
	
	Property Ajuste_Existencia() As Double
		Get
			Return _Ajuste_Existencia
		End Get
		Set(ByVal value As Double)
			_Ajuste_Existencia = value
		End Set
	End Property	
	
	Property Ajuste_Costo() As Double
		Get
			Return _Ajuste_Costo
		End Get
		Set(ByVal value As Double)
			_Ajuste_Costo = value
		End Set
	End Property	
	
	Property Ajuste_Costo_Dolar() As Double
		Get
			Return _Ajuste_Costo_Dolar
		End Get
		Set(ByVal value As Double)
			_Ajuste_Costo_Dolar = value
		End Set
	End Property	
	
	Property Ajuste_Tipo_Cambio() As Double
		Get
			Return _Ajuste_Tipo_Cambio
		End Get
		Set(ByVal value As Double)
			_Ajuste_Tipo_Cambio = value
		End Set
	End Property	
	
#End Region
	
#Region "Initialize"
    
	''' <summary>
	''' Resets through the properties rather than the fields, so any setter code also runs here.
	''' Strings become "" and numbers become 0, which gives callers a known starting state instead
	''' of the Nothing strings of a fresh instance.
	''' </summary>
	Public Sub Initialize()
		
		Emp_Id = 0
		
		Suc_Id = 0
		
		Bodega_Id = 0
		
		Ajuste_Id = 0
		
		Detalle_Id = 0
		
		Composicion_Id = 0
		
		Articulo_Id = ""
		
		Articulo_Id_Primario = ""
		
		Ajuste_Composicion_Cantidad = 0
		
		Ajuste_Cantidad = 0
		
		Ajuste_Existencia = 0
		
		Ajuste_Costo = 0
		
		Ajuste_Costo_Dolar = 0
		
		Ajuste_Tipo_Cambio = 0
		
	End Sub
	
#End Region
	
End Class
End Namespace
