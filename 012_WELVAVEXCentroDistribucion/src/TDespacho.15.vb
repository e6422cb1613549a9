' Reads invoice listings and updates pre-invoice and customer credit data. Every query and update
' here is built on _Transaccion.Conexion, so all statements share the caller's connection. The
' listing unions four invoice lookups into a "Facturado" table on _Data and throws on a database
' error. The two update routines report failure through _MsgError and a False return. TieneCredito
' calls ActualizarSaldoPrefacturaCliente itself, so a successful credit check has already reserved
' the amount.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports System.ServiceModel
Partial Public Class TDespacho
    Inherits TManagerTable

	''' <summary>
	''' Lists invoices for one register and date range. It reads both the dispatch-generated table
	''' and the historical generated table, and matches each against both ticket headers and invoice
	''' headers, which gives four queries combined in one union.
	''' </summary>
	Private Sub Consultar_Doc_Facturados(ByVal pCaja_Id As Integer, ByVal pDesde As Date, ByVal pHasta As Date)
		Dim mSQL As New WELVAVEX.AccesoDatos.TUnion(_Transaccion.Conexion)
		' This concat, the join and the NC expression are single objects reused by all four
		' queries. They refer to aliases B and C, so every query must alias its header table as B
		' and the return table as C.
		Dim mConcatCliente As New TConcat("B", "Cliente_Id", "B", "Factura_Cliente", "Cliente_Nombre", " - ")


		' The left join keeps invoices that have no return row. All five key columns must match,
		' so a return from another branch, register or document type is not attached.
		Dim mJoin_1 As New TJoin(TTipoJoin.Left, "Factura_Devolucion", "C", True)
		mJoin_1.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
		mJoin_1.Where(New TField("C", "TipoDoc_Factura"), OperadoresFiltros.Igual, New TField("B", "TipoDoc_id"))
		mJoin_1.Where(New TField("C", "Suc_Factura"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
		mJoin_1.Where(New TField("C", "Caja_Factura"), OperadoresFiltros.Igual, New TField("B", "Caja_Id"))
		mJoin_1.Where(New TField("C", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Factura_Id"))

		' Invoices without a return show "NA" in column NC. The return id is cast to varchar(20)
		' so the text default and the id share one column type.
		Dim mNoNC As New TIsNull(New TCast(New TField("C", "Devolucion_Id"), TypeField.Varchar, 20), New TValue("NA"), "NC")

		'********************Query para documentos transferidos de encab normal
		Dim mQuery1 As New TQuery(_Transaccion.Conexion)
		mQuery1.Selected(New TField("A", "Tipo_id"))
		mQuery1.Selected(New TField("A", "Caja_id"))
		mQuery1.Selected(mConcatCliente)
		mQuery1.Selected(New TField("A", "Factura_id"))
		mQuery1.Selected(New TField("A", "Factura_Fecha"))
		mQuery1.Selected(mNoNC)
		mQuery1.From(New TFrom("Inv_Factura_Generadas_Despacho", "A", True))
		mQuery1.From(New TFrom("Ticket_Encabezado", "B", True))
		mQuery1.From(mJoin_1)
		mQuery1.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
		' Only document types 1 and 4 are listed. These are the same two values that
		' Actualizar_Estado_Factura writes to Cola_TipoDoc.
		mQuery1.Where(New TField("B", "Tipo_id"), OperadoresFiltros.En, New TConjunto("1, 4"))
		mQuery1.Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
		mQuery1.Where(New TField("B", "Caja_id"), OperadoresFiltros.Igual, New TValue(pCaja_Id))
		' These five equalities join A to B on its full key; without them each A row would pair
		' with every matching header.
		mQuery1.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
		mQuery1.Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
		mQuery1.Where(New TField("B", "Caja_id"), OperadoresFiltros.Igual, New TField("A", "Caja_id"))
		mQuery1.Where(New TField("B", "Tipo_id"), OperadoresFiltros.Igual, New TField("A", "Tipo_id"))
		mQuery1.Where(New TField("B", "Factura_id"), OperadoresFiltros.Igual, New TField("A", "Factura_id"))
		' The range is half-open: rows dated pDesde are included and rows dated pHasta are not. To
		' cover a single whole day, pass that day's midnight and the next midnight.
		mQuery1.Where(New TField("B", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pDesde))
		mQuery1.Where(New TField("B", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(pHasta))
		'********************Query para documentos transferidos de dev
		Dim mQuery2 As New TQuery(_Transaccion.Conexion)
		mQuery2.Selected(New TField("A", "Tipo_id"))
		mQuery2.Selected(New TField("A", "Caja_id"))
		mQuery2.Selected(mConcatCliente)
		mQuery2.Selected(New TField("A", "Factura_id"))
		mQuery2.Selected(New TField("A", "Factura_Fecha"))
		mQuery2.Selected(mNoNC)
		' Same columns and filters as the first query; only the header table changes to
		' Factura_Encabezado.
		mQuery2.From(New TFrom("Inv_Factura_Generadas_Despacho", "A", True))
		mQuery2.From(New TFrom("Factura_Encabezado", "B", True))
		mQuery2.From(mJoin_1)
		mQuery2.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
		mQuery2.Where(New TField("B", "Tipo_id"), OperadoresFiltros.En, New TConjunto("1, 4"))
		mQuery2.Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
		mQuery2.Where(New TField("B", "Caja_id"), OperadoresFiltros.Igual, New TValue(pCaja_Id))
		mQuery2.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
		mQuery2.Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
		mQuery2.Where(New TField("B", "Caja_id"), OperadoresFiltros.Igual, New TField("A", "Caja_id"))
		mQuery2.Where(New TField("B", "Tipo_id"), OperadoresFiltros.Igual, New TField("A", "Tipo_id"))
		mQuery2.Where(New TField("B", "Factura_id"), OperadoresFiltros.Igual, New TField("A", "Factura_id"))
		mQuery2.Where(New TField("B", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pDesde))
		mQuery2.Where(New TField("B", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(pHasta))

		'********************Query para documentos transferidos de encab normal Histo
		Dim mQuery3 As New TQuery(_Transaccion.Conexion)
		mQuery3.Selected(New TField("A", "Tipo_id"))
		mQuery3.Selected(New TField("A", "Caja_id"))
		mQuery3.Selected(mConcatCliente)
		mQuery3.Selected(New TField("A", "Factura_id"))
		mQuery3.Selected(New TField("A", "Factura_Fecha"))
		mQuery3.Selected(mNoNC)
		' Same as the first query, but it reads the historical generated-invoice table.
		mQuery3.From(New TFrom("Inv_Factura_Generadas_Histo", "A", True))
		mQuery3.From(New TFrom("Ticket_Encabezado", "B", True))
		mQuery3.From(mJoin_1)
		mQuery3.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
		mQuery3.Where(New TField("B", "Tipo_id"), OperadoresFiltros.En, New TConjunto("1, 4"))
		mQuery3.Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
		mQuery3.Where(New TField("B", "Caja_id"), OperadoresFiltros.Igual, New TValue(pCaja_Id))
		mQuery3.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
		mQuery3.Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
		mQuery3.Where(New TField("B", "Caja_id"), OperadoresFiltros.Igual, New TField("A", "Caja_id"))
		mQuery3.Where(New TField("B", "Tipo_id"), OperadoresFiltros.Igual, New TField("A", "Tipo_id"))
		mQuery3.Where(New TField("B", "Factura_id"), OperadoresFiltros.Igual, New TField("A", "Factura_id"))
		mQuery3.Where(New TField("B", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pDesde))
		mQuery3.Where(New TField("B", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(pHasta))
		'********************Query para documentos transferidos de dev Histo
		Dim mQuery4 As New TQuery(_Transaccion.Conexion)
		mQuery4.Selected(New TField("A", "Tipo_id"))
		mQuery4.Selected(New TField("A", "Caja_id"))
		mQuery4.Selected(mConcatCliente)
		mQuery4.Selected(New TField("A", "Factura_id"))
		mQuery4.Selected(New TField("A", "Factura_Fecha"))
		mQuery4.Selected(mNoNC)
		' Historical generated invoices matched against invoice headers, which completes the four
		' combinations.
		mQuery4.From(New TFrom("Inv_Factura_Generadas_Histo", "A", True))
		mQuery4.From(New TFrom("Factura_Encabezado", "B", True))
		mQuery4.From(mJoin_1)
		mQuery4.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
		mQuery4.Where(New TField("B", "Tipo_id"), OperadoresFiltros.En, New TConjunto("1, 4"))
		mQuery4.Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
		mQuery4.Where(New TField("B", "Caja_id"), OperadoresFiltros.Igual, New TValue(pCaja_Id))
		mQuery4.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
		mQuery4.Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
		mQuery4.Where(New TField("B", "Caja_id"), OperadoresFiltros.Igual, New TField("A", "Caja_id"))
		mQuery4.Where(New TField("B", "Tipo_id"), OperadoresFiltros.Igual, New TField("A", "Tipo_id"))
		mQuery4.Where(New TField("B", "Factura_id"), OperadoresFiltros.Igual, New TField("A", "Factura_id"))
		mQuery4.Where(New TField("B", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pDesde))
		mQuery4.Where(New TField("B", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(pHasta))

		' The descending order by invoice id is attached to the fourth query only.
		mQuery4.OrdenBy(New TField("A", "Factura_id"), TipoOrden.Descendente)
		mSQL.AddSql(mQuery1)
		mSQL.AddSql(mQuery2)
		mSQL.AddSql(mQuery3)
		mSQL.AddSql(mQuery4)
		' The result is added under the name "Facturado". A second call on the same _Data adds
		' another table with that name, which the DataSet collection rejects.
		If mSQL.Open Then
			mSQL.Data.TableName = "Facturado"
			_Data.Tables.Add(mSQL.Data)
		Else
			Throw New Exception(mSQL.MSG_Error)
		End If
	End Sub

	''' <summary>
	''' Sets a queued document's type and the matching pre-invoice's credit flag, as two updates in
	''' sequence. It returns False with _MsgError set at the first update that fails.
	''' </summary>
	Private Function Actualizar_Estado_Factura(ByVal pConsecutivo As Long, ByVal pTipoFactura As String,
														ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer,
														ByVal pPrefactura As String) As Boolean

		Dim mUpdate As New TUpdate(_Transaccion.Conexion)
		mUpdate.Table = "INV_Cola_Despacho_Fact"
		' The comparison ignores case, so "contado" also matches. Any other text, including an
		' empty string, is treated as credit (4 and 1), and Nothing throws on ToUpper.
		If pTipoFactura.ToUpper = "CONTADO" Then
			mUpdate.SetValue("Cola_TipoDoc", New TValue(1))
		Else
			mUpdate.SetValue("Cola_TipoDoc", New TValue(4))
		End If
		mUpdate.Where(New TField("Consecutivo"), OperadoresFiltros.Igual, New TValue(pConsecutivo))
		If mUpdate.Execute Then
			' Resets the builder so that the first update's table, values and filter do not carry
			' into the second statement.
			mUpdate.Clear()
			mUpdate.Table = "PV_Prefactura_Encabezado"
			If pTipoFactura.ToUpper = "CONTADO" Then
				mUpdate.SetValue("Prefactura_Credito", New TValue(0))
			Else
				mUpdate.SetValue("Prefactura_Credito", New TValue(1))
			End If
			mUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
			mUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
			mUpdate.Where(New TField("Prefactura_Id"), OperadoresFiltros.Igual, New TValue(pPrefactura))
			' This update runs only after the queue update has succeeded. If it fails, the queue
			' change is not undone here; that is left to the caller's transaction.
			If mUpdate.Execute Then
				Return True
			Else
				_MsgError = mUpdate.MSG_Error
				Return False
			End If
		Else
			_MsgError = mUpdate.MSG_Error
			Return False
		End If
	End Function

	''' <summary>
	''' Overwrites Cliente_Saldo_Prefactura with pMonto rather than adding to it, so the caller must
	''' pass the already summed reservation. It leaves _MsgError untouched; TieneCredito sets the
	''' message.
	''' </summary>
	Private Function ActualizarSaldoPrefacturaCliente(ByVal pEmp_Id As Integer, ByVal pCliente_Id As Integer, ByVal pMonto As Double) As Boolean
		Dim mUpdate As New TUpdate(_Transaccion.Conexion)
		mUpdate.Table = "Cliente"
		mUpdate.SetValue("Cliente_Saldo_Prefactura", New TValue(pMonto))
		mUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
		mUpdate.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(pCliente_Id))
		Return mUpdate.Execute
	End Function

	''' <summary>
	''' Checks whether the customer of one pre-invoice has credit left after this pre-invoice and
	''' the amount already reserved. If so, it stores the new reserved total on the customer.
	''' </summary>
	Private Function TieneCredito(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPrefactura_Id As String) As Boolean
		Dim mQSaldo As New TQuery(_Transaccion.Conexion)
		Dim mExpOper As New TExpOperation(New TField("B", "Cliente_Credito_Limite"), OperacionExp.Resta, New TField("B", "Cliente_Credito_Saldo"))
		'En la query va la diferencia entre el limite y el saldo que tiene, menos el saldo que estaba reservado
		Dim mExpOperTot As New TExpOperation(mExpOper, OperacionExp.Resta, New TField("B", "Cliente_Saldo_Prefactura"))
		' Disponible = limit − balance − reserved − pre-invoice total. For example, with limit
		' 1000, balance 300, reserved 200 and total 400, Disponible = 100.
		Dim mExpOperPrefact As New TExpOperation(mExpOperTot, OperacionExp.Resta, New TField("A", "Prefactura_Total"), "Disponible")
		' This is the reservation to store: the pre-invoice total plus what is already reserved.
		' In the example above it is 400 + 200 = 600.
		Dim mExpOpArtPref As New TExpOperation(New TField("A", "Prefactura_Total"), OperacionExp.Suma, New TField("B", "Cliente_Saldo_Prefactura"), "SaldoPrefactura")
		mQSaldo.Selected(New TField("B", "Cliente_Id"))
		mQSaldo.Selected(mExpOperPrefact)
		mQSaldo.Selected(mExpOpArtPref)
		mQSaldo.From(New TFrom("PV_Prefactura_Encabezado", "A", True))
		mQSaldo.From(New TFrom("Cliente", "B", True))
		mQSaldo.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
		mQSaldo.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
		mQSaldo.Where(New TField("A", "Prefactura_Id"), OperadoresFiltros.Igual, New TValue(pPrefactura_Id))

		' This joins the pre-invoice to its own customer within the same company, so at most one
		' row is expected per pre-invoice key.
		mQSaldo.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
		mQSaldo.Where(New TField("B", "Cliente_Id"), OperadoresFiltros.Igual, New TField("A", "Cliente_Id"))

		If mQSaldo.Open Then
			If mQSaldo.RowCount > 0 Then
				' The test is strictly greater than zero, so a pre-invoice that would use exactly
				' the remaining credit (Disponible = 0) is rejected.
				If mQSaldo.Data.Rows(0).Item("Disponible") > 0 Then
					' Each passing call adds the pre-invoice total to the reservation again, so
					' calling twice for one pre-invoice reserves it twice.
					' True is returned only when the reservation update succeeds.
					If ActualizarSaldoPrefacturaCliente(pEmp_Id, CInt(mQSaldo.Data.Rows(0).Item("Cliente_Id")), CDbl(mQSaldo.Data.Rows(0).Item("SaldoPrefactura"))) Then
						Return True
					Else
						_MsgError = "No se pudo reservar el saldo de la prefactura"
						Return False
					End If
				Else
					_MsgError = "El cliente no tiene suficiente crédito"
					Return False
				End If
			Else
				_MsgError = "La prefactura no existe"
				Return False
			End If
		Else
			_MsgError = mQSaldo.MSG_Error
			Return False
		End If
	End Function

End Class
