' Holds one record that ties a Gasto_Id to an Emp_Id, a Suc_Id, three Nivel ids, a _CC_Id and a
' Zona_Id, together with display names for the three Nivel levels and the zone. Every property is
' a direct pass-through to its field with no checks. Initialize zeroes the ids and empties the
' names; without it, the four name strings start as Nothing.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoGastoEnvioXNivel

    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Nivel1_Id As Integer
    Private _Nivel2_Id As Integer
    Private _Nivel3_Id As Integer
	Private _Gasto_Id As Integer
	Private _CC_Id As Integer
	Private _Zona_Id As Integer
	Private _Nivel1_Nombre As String
	Private _Nivel2_Nombre As String
	Private _Nivel3_Nombre As String
	Private _Zona_Nombre As String

	Public Property Emp_Id() As Integer
		Get
			Return _Emp_Id
		End Get
		Set(ByVal value As Integer)
			_Emp_Id = value
		End Set
	End Property
	Public Property Suc_Id() As Integer
		Get
			Return _Suc_Id
		End Get
		Set(ByVal value As Integer)
			_Suc_Id = value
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

	Public Property Nivel3_Id() As Integer
		Get
			Return _Nivel3_Id
		End Get
		Set(ByVal value As Integer)
			_Nivel3_Id = value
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

	''' <summary>
	''' The public name CallCenter_Id differs from its field _CC_Id. Code that maps columns by
	''' property name must use CallCenter_Id, while code inside the class reads _CC_Id.
	''' </summary>
	Public Property CallCenter_Id() As Integer
		Get
			Return _CC_Id
		End Get
		Set(ByVal value As Integer)
			_CC_Id = value
		End Set
	End Property

	Public Property Zona_Id() As Integer
		Get
			Return _Zona_Id
		End Get
		Set(ByVal value As Integer)
			_Zona_Id = value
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

	Public Property Nivel3_Nombre() As String
		Get
			Return _Nivel3_Nombre
		End Get
		Set(ByVal value As String)
			_Nivel3_Nombre = value
		End Set
	End Property

	Public Property Zona_Nombre() As String
		Get
			Return _Zona_Nombre
		End Get
		Set(ByVal value As String)
			_Zona_Nombre = value
		End Set
	End Property
	''' <summary>
	''' Sets all twelve fields back to 0 or the empty string, including _CC_Id behind CallCenter_Id,
	''' so a reused instance starts clean.
	''' </summary>
	Sub Initialize()
		_Emp_Id = 0
		_Suc_Id = 0
		_Nivel1_Id = 0
		_Nivel2_Id = 0
		_Nivel3_Id = 0
		_Gasto_Id = 0
		_CC_Id = 0
		_Zona_Id = 0
		_Nivel1_Nombre = ""
		_Nivel2_Nombre = ""
		_Nivel3_Nombre = ""
		_Zona_Nombre = ""

	End Sub
End Class
End Namespace
