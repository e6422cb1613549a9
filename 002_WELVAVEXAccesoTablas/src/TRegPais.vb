' Holds Emp_Id, Pais_Id, a name and an update date behind plain properties. Initialize sets the
' ids to 0, the name to "" and the date to 1900-01-01.
Namespace WELVAVEX.AccesoTablas
Public Class TRegPais
	Private _Emp_Id As Integer
	Private _Pais_Id As Integer
	Private _Nombre As String
	Private _Fec_Actualizacion As Date

	Public Property Emp_Id As Integer
		Get
			Return _Emp_Id
		End Get
		Set(value As Integer)
			_Emp_Id = value
		End Set
	End Property
	Public Property Pais_Id As Integer
		Get
			Return _Pais_Id
		End Get
		Set(value As Integer)
			_Pais_Id = value
		End Set
	End Property
	Public Property Nombre As String
		Get
			Return _Nombre
		End Get
		Set(value As String)
			_Nombre = value
		End Set
	End Property
	Public Property Fec_Actualizacion As Date
		Get
			Return _Fec_Actualizacion
		End Get
		Set(value As Date)
			_Fec_Actualizacion = value
		End Set
	End Property


	Public Sub Initialize()
		_Emp_Id = 0
		_Pais_Id = 0
		_Nombre = ""
		' The literal is converted implicitly to midnight on 1 January 1900. An object that never
		' called Initialize holds 0001-01-01 instead.
		_Fec_Actualizacion = "1900/01/01"
	End Sub
End Class
End Namespace
