' Holds one row of values keyed by Emp_Id, Gasto_Id and Articulo_Id, along with display names, a
' Cantidad, a GEXA_Monto and a Total, all exposed as plain get/set properties with no validation.
' Initialize is the only method. Until it runs, the three string fields hold Nothing rather than
' empty strings, so callers that compare or concatenate them should call it first.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoGastoEnvioXArticulo
	Private _Emp_Id As Integer
	Private _Gasto_Id As Integer
	Private _Articulo_Id As String
	Private _Articulo_Nombre As String
	Private _Nombre_Gasto As String
	Private _Cantidad As Integer
	Private _Usuario_Id As Integer
    Private _GEXA_Monto As Double
    Private _Total As Double
	Public Property Emp_Id() As Integer
		Get
			Return _Emp_Id
		End Get
		Set(ByVal value As Integer)
			_Emp_Id = value
		End Set
	End Property
	Public Property Gasto_Id() As Integer
		Get
			Return _Gasto_Id
		End Get
		Set(ByVal value As Integer)
			_Gasto_Id = value
		End Set
	End Property
	Public Property Articulo_Id() As String
		Get
			Return _Articulo_Id
		End Get
		Set(ByVal value As String)
			_Articulo_Id = value
		End Set
	End Property
	Public Property Articulo_Nombre() As String
		Get
			Return _Articulo_Nombre
		End Get
		Set(ByVal value As String)
			_Articulo_Nombre = value
		End Set
	End Property
	Public Property Usuario_Id() As Integer
		Get
			Return _Usuario_Id
		End Get
		Set(ByVal value As Integer)
			_Usuario_Id = value
		End Set
	End Property
    Public Property GEXA_Monto() As Double
        Get
            Return _GEXA_Monto
        End Get
        Set(ByVal value As Double)
            _GEXA_Monto = value
        End Set
    End Property
	Public Property Nombre_Gasto As String
		Get
			Return _Nombre_Gasto
		End Get
		Set(value As String)
			_Nombre_Gasto = value
		End Set
	End Property
	Public Property Cantidad As Integer
		Get
			Return _Cantidad
		End Get
		Set(value As Integer)
			_Cantidad = value
        End Set
    End Property
    ''' <summary>
    ''' Total is returned exactly as assigned. Nothing here computes it from Cantidad or GEXA_Monto,
    ''' so it agrees with them only if the caller set it that way.
    ''' </summary>
    Public Property Total As Double
        Get
            Return _Total
        End Get
        Set(value As Double)
            _Total = value
        End Set
    End Property

	''' <summary>
	''' Resets every field to 0 or the empty string, so a reused instance carries nothing over from
	''' the row it held before.
	''' </summary>
	Sub Initialize()
		_Emp_Id = 0
		_Gasto_Id = 0
		_Usuario_Id = 0
		_Articulo_Nombre = ""
        _Articulo_Id = ""
		_GEXA_Monto = 0
		_Nombre_Gasto = ""
        _Cantidad = 0
        _Total = 0
    End Sub

End Class
End Namespace
