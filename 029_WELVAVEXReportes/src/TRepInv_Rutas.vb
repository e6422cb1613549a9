' Builds the route listing for one company: each route with its status as text, the clients
' assigned to it and their position on the route, sorted by route and then by that position.
' Generar_Query fills _Query, and LlenarDataSet stores the resulting table in _Datos under the
' name Rutas.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRepInv_Rutas
	Inherits TReporteBase

	Sub New(ByVal pParamRep As TParamRep)
		MyBase.New(pParamRep, "DsReportes")
	End Sub

	Protected Overrides Sub Generar_Query()

		' Turns the stored 1 or 0 of A.Ruta_Estado into the texts Activa or Inactiva, the same
		' texts that _Param.Estado is compared with further down.
		Dim VisualEstado As New TCase(New TField("A", "Ruta_Estado"), Nothing, "Ruta_Estado")
		With VisualEstado
			.AddWhen(New TValue(1), New TValue("Activa"))
			.AddWhen(New TValue(0), New TValue("Inactiva"))
		End With

		With _Query
			.Selected(New TField("B", "Emp_Id"))
			.Selected(New TField("E", "Emp_Nombre"))
			.Selected(VisualEstado)
			.Selected(New TField("A", "Ruta_Id"))
			.Selected(New TField("A", "Ruta_Nombre"))
			.Selected(New TField("C", "Cliente_Nombre"))
			.Selected(New TField("B", "Ruta_Orden"))

			.From(New TFrom("Inv_Ruta", "A", True))
			.From(New TFrom("Inv_Ruta_Cliente", "B", True))
			.From(New TFrom("Cliente", "C", True))
			.From(New TFrom("Empresa", "E", True))

			' Each of the four tables is limited to the company on its own; Empresa E is tied to
			' the other tables only through this shared value.
			.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
			.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
			.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
			.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))

			.Where(New TField("A", "Ruta_id"), OperadoresFiltros.Igual, New TField("B", "Ruta_id"))
			.Where(New TField("B", "Cliente_id"), OperadoresFiltros.Igual, New TField("C", "Cliente_id"))



			' Any other value of _Param.Estado adds no filter, so routes of both states are
			' listed.
			Select Case _Param.Estado
				Case "Activa"
					.Where(New TField("A", "Ruta_Estado"), OperadoresFiltros.Igual, New TValue(1))
				Case "Inactiva"
					.Where(New TField("A", "Ruta_Estado"), OperadoresFiltros.Igual, New TValue(0))
			End Select

			.OrdenBy("B", "Ruta_Id")
			.OrdenBy("B", "Ruta_Orden")
		End With
	End Sub

	Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
		If Not IsNothing(Dt) Then
			Dt.TableName = "Rutas"
			_Datos.Tables.Add(Dt)
		End If
	End Sub

End Class
