' Holds a company id with a Dia and Mes pair as plain Int32 properties. No range check is applied,
' so the 0 that Initialize gives both is accepted like any other value.
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
Public Class TRegConteoDiasNoContar

#Region " Campos "

	Private _Emp_id As Int32

	Private _Dia As Int32

	Private _Mes As Int32

#End Region

#Region " Propiedades "

	Property Emp_id() As Int32
		Get
			Return _Emp_id
		End Get
		Set(ByVal value As Int32)
			_Emp_id = value
		End Set
	End Property

	Property Dia() As Int32
		Get
			Return _Dia
		End Get
		Set(ByVal value As Int32)
			_Dia = value
		End Set
	End Property

	Property Mes() As Int32
		Get
			Return _Mes
		End Get
		Set(ByVal value As Int32)
			_Mes = value
		End Set
	End Property

#End Region

#Region "Initialize"

	Public Sub Initialize()

		Emp_id = 0

		Dia = 0

		Mes = 0

	End Sub

#End Region

End Class
End Namespace
