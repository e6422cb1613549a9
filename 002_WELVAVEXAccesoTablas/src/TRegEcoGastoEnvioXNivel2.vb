' Holds a two-level form of the per-level record: Emp_Id, Gasto_Id, the Nivel1 and Nivel2 ids and
' their names, with pass-through properties and no Suc_Id, Nivel3 or zone fields. Initialize
' replaces the Nothing defaults of both name strings with empty strings.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoGastoEnvioXNivel2
	Private _Emp_Id As Integer
	Private _Gasto_Id As Integer
	Private _Nivel1_Id As Integer
	Private _Nivel2_Id As Integer
	Private _Nivel1_Nombre As String
	Private _Nivel2_Nombre As String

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

	Public Property Nivel1_Id() As Integer
		Get
			Return _Nivel1_Id
		End Get
		Set(ByVal value As Integer)
			_Nivel1_Id = value
		End Set
	End Property

	Public Property Nivel2_Id() As Integer
		Get
			Return _Nivel2_Id
		End Get
		Set(ByVal value As Integer)
			_Nivel2_Id = value
		End Set
	End Property

	Public Property Nivel1_Nombre() As String
		Get
			Return _Nivel1_Nombre
		End Get
		Set(ByVal value As String)
			_Nivel1_Nombre = value
		End Set
	End Property

	Public Property Nivel2_Nombre() As String
		Get
			Return _Nivel2_Nombre
		End Get
		Set(ByVal value As String)
			_Nivel2_Nombre = value
		End Set
	End Property

	''' <summary>
	''' Calling this again on a reused instance clears every field, so values from the previous row
	''' cannot leak into the next one.
	''' </summary>
	Sub Initialize()
		_Emp_Id = 0
		_Gasto_Id = 0
		_Nivel1_Id = 0
		_Nivel2_Id = 0
		_Nivel1_Nombre = ""
		_Nivel2_Nombre = ""
	End Sub
End Class
End Namespace
