' Looks up two things for an invoice line: where an article, or its equivalent, is in stock across
' branches and warehouses, and which sponsor promotion applies to an article at a branch. The
' stock lookup first reads the branch's chain and level ids. It then uses chain parameters to
' decide how wide the search is and builds one joined query. On success it loads the rows as a new
' table into _Data; on failure it records the error in _MsgError. The promotion lookup is
' independent and returns a filled TRegPromocionPatrocinador or Nothing, and both run on the
' connection of _Transaccion.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Inventario
Imports WELVAVEX.Catalogos


Partial Public Class TFacturaLinea
	Inherits TManagerTable

#Region "Overrides Funciones"

	''' <summary>
	''' Returns True after loading rows of branch ID, Nombre, Existencia and Bodega for the article.
	''' Returns False on a missing branch, a failed query or any exception, with the message saved
	''' through Save_Msg and kept in _MsgError.
	''' </summary>
	Public Function BuscarArticulo_X_Relacion_Ubicacion(ByVal pEmp_id As Integer, ByVal pSuc_Id As Integer, ByVal pArt_ID As String) As Boolean
		Try
			Dim vNivel As String = Nothing
			Dim vParam_Contable As String = Nothing



			' The branch row supplies Cadena_Id for the parameter lookups and Nivel1_Id to
			' Nivel3_Id for the level filter; only row 0 is used.
			Dim QCadena As New TQuery(_Transaccion.Conexion)
			QCadena.Selected(New TField("Cadena_Id"))
			QCadena.Selected(New TField("Nivel1_Id"))
			QCadena.Selected(New TField("Nivel2_Id"))
			QCadena.Selected(New TField("Nivel3_Id"))
			QCadena.From(New TFrom("Sucursal", True))
			QCadena.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
			QCadena.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))

			' QParam is only built here and is opened later, after the scope filter; its rows, in
			' order, are the values vNivel is matched against.
			Dim QParam As New TQuery(_Transaccion.Conexion)
			QParam.Selected(New TField("Parametro_Valor"))
			QParam.From(New TFrom("Parametro_Generales", True))
			QParam.Where(New TField("Parametro_Nombre"), OperadoresFiltros.Parecido, New TField("Nivel"))

			If QCadena.Open Then
				If QCadena.RowCount > 0 Then
					Dim ParamCadena As New Welvavex.Parametros.TParametrosCadena(_Transaccion.Conexion)
					' Consulta_Existencia_Relacion sets the search scope, matched below as EMP,
					' CAD or SUC. Consulta_Existencia_Ubicacion selects how many location levels
					' must match.
					vParam_Contable = ParamCadena.ParametroValor(pEmp_id, QCadena.Data.Rows(0)("Cadena_Id"), "Consulta_Existencia_Relacion")
					vNivel = ParamCadena.ParametroValor(pEmp_id, QCadena.Data.Rows(0)("Cadena_Id"), "Consulta_Existencia_Ubicacion")


					Dim QArt As New TQuery(_Transaccion.Conexion)
					Dim Art As New TArticulo(_Transaccion.Conexion)
					' Miro si el Articulo pasado tiene un equivalente
					pArt_ID = Art.Determina_Equivalente(pEmp_id, pArt_ID)

					' The id returned by Determina_Equivalente has replaced pArt_ID, so every
					' article filter below uses it.
					QArt.Selected(New TField("S", "Suc_Id", "ID"))
					QArt.Selected(New TField("S", "Suc_Nombre", "Nombre"))
					QArt.Selected(New TField("AB", "AXB_Existencia", "Existencia"))
					QArt.Selected(New TField("B", "Bodega_Id", "Bodega"))

					QArt.From(New TFrom("Sucursal", "S", True))
					QArt.From(New TFrom("Bodega", "B", True))
					QArt.From(New TFrom("Articulo_Info", "A", True))
					QArt.From(New TFrom("Articulo_x_Sucursal", "AXS", True))
					QArt.From(New TFrom("Articulo_x_Bodega", "AB", True))
					QArt.From(New TFrom("Articulo_x_Compra", "AC", True))

					' EMP searches every branch of the company and CAD every branch of the chain,
					' both skipping Suc_Id 0; SUC keeps only the given branch. Any other value
					' adds no scope filter, leaving only the article and level conditions.
					Select Case vParam_Contable
						Case "EMP"
							QArt.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
							QArt.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
						Case "CAD"
							QArt.Where(New TField("S", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(QCadena.Data.Rows(0)("Cadena_Id")))
							QArt.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
						Case "SUC"
							QArt.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
							QArt.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
					End Select

					If QParam.Open Then
						If QParam.RowCount > 0 Then
							' Select Case tests in order, so the first matching parameter row
							' wins: row 0 requires the same Nivel1, row 1 adds Nivel2 and row 2
							' adds Nivel3. For example, if vNivel equals row 1's value, only
							' branches sharing both Nivel1_Id and Nivel2_Id with pSuc_Id are kept.
							' Testing row 1 or row 2 needs that many rows, and an out-of-range row
							' raises an exception handled by the Catch. If nothing matches, no
							' level filter is added.
							Select Case vNivel
								Case QParam.Data.Rows(0)(0).ToString
									QArt.Where(New TField("S", "Nivel1_Id"), OperadoresFiltros.Igual, New TValue(QCadena.Data.Rows(0)("Nivel1_Id")))
								Case QParam.Data.Rows(1)(0).ToString
									QArt.Where(New TField("S", "Nivel1_Id"), OperadoresFiltros.Igual, New TValue(QCadena.Data.Rows(0)("Nivel1_Id")))
									QArt.Where(New TField("S", "Nivel2_Id"), OperadoresFiltros.Igual, New TValue(QCadena.Data.Rows(0)("Nivel2_Id")))
								Case QParam.Data.Rows(2)(0).ToString
									QArt.Where(New TField("S", "Nivel1_Id"), OperadoresFiltros.Igual, New TValue(QCadena.Data.Rows(0)("Nivel1_Id")))
									QArt.Where(New TField("S", "Nivel2_Id"), OperadoresFiltros.Igual, New TValue(QCadena.Data.Rows(0)("Nivel2_Id")))
									QArt.Where(New TField("S", "Nivel3_Id"), OperadoresFiltros.Igual, New TValue(QCadena.Data.Rows(0)("Nivel3_Id")))
							End Select
						End If
					Else
						Save_Msg(Me, QParam.MSG_Error, "List")
						_MsgError = QParam.MSG_Error
						Return False
					End If

					' These conditions join the tables: warehouses to their branch, and the
					' article info, per-branch article, per-warehouse stock and purchase rows to
					' the article and warehouse. A warehouse appears only if it has both an
					' Articulo_x_Bodega and an Articulo_x_Compra row for the article.
					QArt.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
					QArt.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
					QArt.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
					QArt.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArt_ID))

					QArt.Where(New TField("AXS", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
					QArt.Where(New TField("AXS", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArt_ID))
					QArt.Where(New TField("AXS", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_id"))

					QArt.Where(New TField("AB", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
					QArt.Where(New TField("AB", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_id"))
					QArt.Where(New TField("AB", "Bodega_Id"), OperadoresFiltros.Igual, New TField("B", "Bodega_id"))
					QArt.Where(New TField("AB", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))

					QArt.Where(New TField("AC", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
					QArt.Where(New TField("AC", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_id"))
					QArt.Where(New TField("AC", "Bodega_Id"), OperadoresFiltros.Igual, New TField("B", "Bodega_id"))
					QArt.Where(New TField("AC", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))

					' Rows come sorted by branch name, then warehouse id, so each branch's
					' warehouses are adjacent.
					QArt.OrdenBy("S", "Suc_Nombre")
					QArt.OrdenBy("B", "Bodega_Id")

					' On success _Eof is reset and Clear() runs before the result table is added
					' to _Data. An empty result still returns True.
					If QArt.Open Then
						_Eof = False
						Clear()
						_Data.Tables.Add(QArt.Data)

						Return True
					Else
						Save_Msg(Me, QArt.MSG_Error, "List")
						_MsgError = QArt.MSG_Error
						Return False
					End If
				Else
					' Reached when no branch row exists for pEmp_id and pSuc_Id.
					Save_Msg(Me, "No Existe la Cadena", "List")
					_MsgError = QCadena.MSG_Error
					Return False
				End If
			Else
				Save_Msg(Me, QCadena.MSG_Error, "List")
				_MsgError = QCadena.MSG_Error
				Return False
			End If

		Catch ex As Exception
			' Any exception, including from the parameter lookups or an out-of-range parameter
			' row, ends in False with its message.
			Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Returns the first matching promotion for the article at the branch, or Nothing when none
	''' matches or the query fails. Unlike the stock lookup, it records no error message.
	''' </summary>
	Public Function Determina_Promocion_Patrocinador_XML(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pArt_id As String) As TRegPromocionPatrocinador

		Dim Qry As New TQuery(_Transaccion.Conexion)

		Qry.Selected(New TField("P", "Promocion_Id"))
		Qry.Selected(New TField("P", "Promocion_Nombre"))
		Qry.Selected(New TField("P", "Promocion_Cantidad_Cupones"))
		Qry.Selected(New TField("P", "Promocion_Min_Monto_Compra"))
		Qry.Selected(New TField("P", "Promocion_Min_Patrocinadores"))
		Qry.Selected(New TField("P", "Promocion_Limite_Cupones"))
		Qry.From(New TFrom("Promocion_Patrocinador", "P", True))
		Qry.From(New TFrom("Promocion_Patrocinador_Sucursal", "S", True))
		Qry.From(New TFrom("Promocion_Patrocinador_Articulo", "A", True))
		' A promotion matches when its start is before the current moment and its end is not
		' before today. It must also be linked to pSuc_id in the branch table and to pArt_id in
		' the article table.
		Qry.Where(New TField("P", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
		' The end date is compared with today's date, so the promotion holds all of its last day.
		Qry.Where(New TField("P", "Promocion_Fecha_Inicio"), OperadoresFiltros.Menor, New TValue(Now))
		Qry.Where(New TField("P", "Promocion_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetDate(Now)))
		Qry.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
		Qry.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
		Qry.Where(New TField("S", "Promocion_Id"), OperadoresFiltros.Igual, New TField("P", "Promocion_Id"))
		Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
		Qry.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TField("P", "Promocion_Id"))
		Qry.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArt_id))

		' The query has no ordering, so it does not fix which promotion comes first when several
		' match.
		If Qry.Open Then
			If Qry.RowCount > 0 Then
				' Emp_Id comes from the argument, and the other fields are copied from row 0.
				Dim RegPromPatr As New TRegPromocionPatrocinador
				With RegPromPatr
					.Emp_Id = pEmp_id
					.Promocion_Id = Qry.Data.Rows(0)("Promocion_Id")
					.Nombre = Qry.Data.Rows(0)("Promocion_Nombre")
					.Cantidad_Cupones = Qry.Data.Rows(0)("Promocion_Cantidad_Cupones")
					.Min_Monto_Compra = Qry.Data.Rows(0)("Promocion_Min_Monto_Compra")
					.Min_Patrocinadores = Qry.Data.Rows(0)("Promocion_Min_Patrocinadores")
					.Limite_Cupones = Qry.Data.Rows(0)("Promocion_Limite_Cupones")
				End With
				Return RegPromPatr
			Else
				Return Nothing
			End If
		Else
			Return Nothing
		End If

	End Function


#End Region

End Class
