' Builds the query for the workshop repair inventory report and adds its result to the report
' dataset as a table named DtRptInv. Generar_Query fills the inherited _Query from the filters in
' _Param and picks one of two shapes. One keeps repairs whose article is outside the chosen
' categories and brands and labels them as such; the other returns only repairs inside them.
' LlenarDataSet then takes a DataTable and adds a renamed copy of it to _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepTallerInventario
	Inherits TReporteBase

	Sub New(pTallerParamRep As TParamRep)
		MyBase.New(pTallerParamRep, "DsTaller")
	End Sub

	Protected Overrides Sub Generar_Query()
		' The displayed date uses day-month-year order under alias Fecha. The range filters use a
		' separate year-first form, because only that order sorts the same as text and as dates.
		Dim DateTOString As New TDateTOString(New TField("A", "Reparacion_Fecha"), FormatoFechas.ddMMYYYY, "Fecha")


		If (_Param.Ver_Articulos_Fuera_Catalogo) Then
			With _Query
				' A missing article row from the left join gives a null category, which TIsNull
				' turns into 0. The case maps 0 to Fuera del Cátalogo; otherwise column Esta gets
				' the constructor's text, En el Cátalogo.
				Dim [When] = New TCase(New TIsNull(New TField("B", "Categoria_Id"), New TValue(0)), New TValue("En el Cátalogo"), "Esta")
				[When].AddWhen(New TValue(0), New TValue("Fuera del Cátalogo"))

				' The category and brand filters sit in the join condition, not in the main
				' filter. A repair whose article is in another category or brand therefore still
				' appears, with null B columns, and is labelled out of catalog.
				Dim JoinArticulo As New TJoin(TTipoJoin.Left, "Articulo", "B")
				JoinArticulo.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
				JoinArticulo.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
				JoinArticulo.Where(New TField("B", "Categoria_Id"), OperadoresFiltros.En, New TConjunto(_Param.Categorias))
				JoinArticulo.Where(New TField("B", "Marca_Id"), OperadoresFiltros.En, New TConjunto(_Param.Marcas))

				.Selected(New TField("A", "Cliente_Nombre", "Cliente"))
				.Selected(New TField("C", "Cliente_Telefono_Casa", "Telefono"))
				.Selected(New TField("C", "Cliente_Telefono_Celular", "Celular"))
				.Selected(DateTOString)
				.Selected(New TField("A", "Reparacion_Id", "Boleta"))
				.Selected(New TField("A", "Articulo_Id", "Articulo"))
				.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
				.Selected(New TField("A", "Articulo_Serie", "Serie"))
				.Selected(New TField("A", "Articulo_Modelo", "Modelo"))
				.Selected([When])


				.From(New TFrom("Taller_Reparacion", "A"))
				.From(JoinArticulo)
				' Taller_Cliente is linked by the Emp_Id and Cliente_Id equality filters at the
				' end, so repairs without a matching client in the same company are dropped.
				.From(New TFrom("Taller_Cliente", "C"))

				.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
				.Where(New TField("A", "Taller_Id"), OperadoresFiltros.En, New TConjunto(_Param.Talleres))
				' Both date bounds and both client bounds are inclusive. Fecha_Inicio and
				' Fecha_Fin are compared with the year-first text of Reparacion_Fecha.
				.Where(New TDateTOString(New TField("A", "Reparacion_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
				.Where(New TDateTOString(New TField("A", "Reparacion_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
				.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Clientes_Inicial))
				.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Clientes_Final))

				' An empty ArticuloIdNombre adds no article filter. Otherwise EsArticuloId decides
				' whether the Parecido match runs on the article id or on its name.
				If _Param.ArticuloIdNombre <> "" Then

					If _Param.EsArticuloId Then
						.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Parecido, New TValue(_Param.ArticuloIdNombre))
					Else
						.Where(New TField("A", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TValue(_Param.ArticuloIdNombre))
					End If
				End If

				.Where(New TField("A", "Reparacion_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))

				.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
				.Where(New TField("C", "Cliente_Id"), OperadoresFiltros.Igual, New TField("A", "Cliente_Id"))
			End With
		Else
			With _Query
				.Selected(New TField("A", "Cliente_Nombre", "Cliente"))
				.Selected(New TField("C", "Cliente_Telefono_Casa", "Telefono"))
				.Selected(New TField("C", "Cliente_Telefono_Celular", "Celular"))
				.Selected(DateTOString)
				.Selected(New TField("A", "Reparacion_Id", "Boleta"))
				.Selected(New TField("A", "Articulo_Id", "Articulo"))
				.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
				.Selected(New TField("A", "Articulo_Serie", "Serie"))
				.Selected(New TField("A", "Articulo_Modelo", "Modelo"))
				' Every row here is labelled En el Cátalogo, because the filters on B below
				' already drop any repair whose article falls outside the chosen categories and
				' brands.
				.Selected(New TValue("En el Cátalogo", "Esta"))

				.From(New TFrom("Taller_Reparacion", "A"))
				' Articulo is listed as a plain source and tied to A by the Emp_Id and Articulo_Id
				' filters below, which act as an inner join.
				.From(New TFrom("Articulo", "B"))
				.From(New TFrom("Taller_Cliente", "C"))

				.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
				.Where(New TField("A", "Taller_Id"), OperadoresFiltros.En, New TConjunto(_Param.Talleres))
				.Where(New TDateTOString(New TField("A", "Reparacion_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
				.Where(New TDateTOString(New TField("A", "Reparacion_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
				.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Clientes_Inicial))
				.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Clientes_Final))

				If _Param.ArticuloIdNombre <> "" Then

					If _Param.EsArticuloId Then
						.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Parecido, New TValue(_Param.ArticuloIdNombre))
					Else
						.Where(New TField("A", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TValue(_Param.ArticuloIdNombre))
					End If

				End If

				.Where(New TField("A", "Reparacion_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))

				.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
				.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
				.Where(New TField("B", "Categoria_Id"), OperadoresFiltros.En, New TConjunto(_Param.Categorias))
				.Where(New TField("B", "Marca_Id"), OperadoresFiltros.En, New TConjunto(_Param.Marcas))

				.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
				.Where(New TField("C", "Cliente_Id"), OperadoresFiltros.Igual, New TField("A", "Cliente_Id"))
			End With
		End If


	End Sub

	Protected Overrides Sub LlenarDataSet(Dt As DataTable)
		' A missing DataTable adds nothing to _Datos.
		If Not IsNothing(Dt) Then
			_Datos.Tables.Add(Generar_Encabezado(Dt))
		End If
	End Sub

	''' <summary>
	''' Dt is renamed before copying, so the copy also carries the DtRptInv name, and the empty
	''' table made at the declaration is replaced by that copy. Returning a copy lets it be added to
	''' _Datos even when Dt already belongs to another DataSet, since a DataTable can belong to only
	''' one.
	''' </summary>
	Private Function Generar_Encabezado(Dt As DataTable) As DataTable
		Dim DtEncabezado As New DataTable("DtRptInv")

		Dt.TableName = "DtRptInv"
		DtEncabezado = Dt.Copy
		Return DtEncabezado
	End Function

End Class
