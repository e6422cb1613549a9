' Records a bank deposit of cash-register withdrawals, manual adjustments and cheques, and lists
' the items that can still go into a deposit. Insert runs inside one transaction. It checks the
' control number and the chosen withdrawals, writes the header with a new Deposito_Id, then the
' detail and cheque rows. It then takes a local-currency or foreign-currency path to store totals
' and mark items as DE, and finally, if configured, calls a stored procedure. The listing methods
' unite SELECTs over cash-close tables with a matching query over Deposito_AjusteManual built by
' GeneraQueryAjusteManual, so every part must return the same columns in the same order. All steps
' share _Cols, whose Detalle DataSet carries the named tables the caller fills, and _MsgError,
' through which each helper hands its failure text back to the caller.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' <summary>
''' _Transaccion, _Data and _MsgError are not declared in this class, so they come from
''' TManagerTable; every query here is built on _Transaccion.Conexion.
''' </summary>
Public Class TDepositoRetiro
	Inherits TManagerTable

	''' <summary>
	''' Holds the deposit being saved: header fields plus the Detalle DataSet. Insert and its
	''' helpers read tables named DepositoDetalle, ChequesDepositados, RetirosDepositados and
	''' TarjetasDepositados from Detalle, and add tmp and RetirosMonedas to it.
	''' </summary>
	Private _Cols As New TRegDepositoRetiro
	''' <summary>
	''' Returns the same instance the helpers use, so callers fill the header fields and Detalle
	''' through it before calling Insert; assigning a new record replaces everything at once.
	''' </summary>
	Public Property Col() As TRegDepositoRetiro
		Get
			Return _Cols
		End Get
		Set(ByVal Value As TRegDepositoRetiro)
			_Cols = Value
		End Set
	End Property

	''' <summary>
	''' Only stores the connection through the base constructor; no transaction is opened until
	''' Insert calls BeginTransaction.
	''' </summary>
	Public Sub New(ByVal pConexion As Acceso_Generico)
		MyBase.New(pConexion)

	End Sub

	''' <summary>
	''' Returns True only when every step ran and Commit was reached. On any failure the message is
	''' logged through Save_Msg, kept in _MsgError for the caller, and the whole transaction is
	''' rolled back, so no header is left without its details.
	''' </summary>
	Public Overrides Function Insert() As Boolean
		Dim bRet As Boolean = True

		Try
			' Both parameter sets are loaded before BeginTransaction. The general set decides
			' whether the bank interface step runs, and the company set supplies Moneda_Local,
			' which picks the currency path below.
			Dim oParamG As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)
			oParamG.Load()

			Dim oParamE As New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
			oParamE.Load(_Cols.Emp_Id)

			' Everything from the control-number check to the stored procedure runs inside this
			' transaction, so a failure in a later step also undoes the header and detail rows
			' already written.
			_Transaccion.BeginTransaction()

			'Valida Numero de Control
			If Not Valida_NumeroControl(oParamE.Param.Moneda_Local) Then
				' Each helper catches its own errors, stores the text in _MsgError and returns
				' False; rethrowing that text here is what routes the failure into the Catch below
				' and its RollBack.
				Throw New Exception(_MsgError)
			End If

			'1. Insertamos Encabezados
			If Not Insertar_Encabezado() Then
				' Must run before any other insert, because it assigns _Cols.Deposito_Id, which
				' the detail, cheque, currency and marking steps all write as their key.
				Throw New Exception(_MsgError)
			End If

			'2. Insertar Detalle
			If Not Insertar_Detalle() Then
				Throw New Exception(_MsgError)
			End If

			'3. Insertar Cheques
			If Not Insertar_Detalle_Cheques() Then
				' The cheque table is optional in Detalle; without it this step writes nothing and
				' still succeeds.
				Throw New Exception(_MsgError)
			End If

			'4. Insertar totales por moneda
			If _Cols.Moneda_id <> oParamE.Param.Moneda_Local Then
				' Computes per-currency totals from RetirosDepositados and inserts them into
				' Deposito_Moneda; it must come after the detail insert because it reuses the
				' Deposito_Id assigned above.
				If Not Insertar_Monedas() Then
					Throw New Exception(_MsgError)
				End If

				'marcar retiros depositados
				If Not Marcar_Retiros_Depositados_OtraMoneda() Then
					Throw New Exception(_MsgError)
				End If
			Else
				'marcar retiros depositados
				If Not Marcar_Retiros_Depositados() Then
					Throw New Exception(_MsgError)
				End If

				'marcar tarjetas depositadas
				If Not Marcar_Tarjetas_Depositados() Then
					Throw New Exception(_MsgError)
				End If
			End If

			' The interface step runs only when Utiliza_InterfazDepositos is set. Of the three
			' cases, only Ninguna does any work here; AxCapital and Otros fall through with no
			' action and the deposit still commits.
			If oParamG.Param.Utiliza_InterfazDepositos Then
				Select Case oParamG.Param.Interfaz_Financiera
					Case TTipoInterfaz.Ninguna
						'enviar los depositos a contabilidad
						If Not Enviar_Depositos_Bancos() Then
							Throw New Exception(_MsgError)
						End If
					Case TTipoInterfaz.AxCapital
					Case TTipoInterfaz.Otros

				End Select

			End If

			' Reached only when no step threw, so the header, details, totals, state changes and
			' stored-procedure work become visible together.
			_Transaccion.Commit()
		Catch ex As Exception
			' The message is saved before RollBack, so the log and _MsgError keep the original
			' failure text.
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			_Transaccion.RollBack()
			bRet = False
		End Try
		Return bRet
	End Function

	Public Overrides Function Modify() As Boolean

	End Function

	Public Overrides Function Remove() As Boolean

	End Function

	Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

	End Function

	Public Overrides Function ListKey() As Boolean

	End Function
	''' <summary>
	''' Copies the first row of the first table in _Data into _Cols. It needs at least one row, and
	''' each listed column must be non-null for its CType to succeed. Deposito_Deposito,
	''' Deposito_Tarjeta, Usuario_id and Moneda_id are not read here, so they keep the values
	''' Initialize leaves.
	''' </summary>
	Protected Overrides Sub Record_Load()
		' Resets the record first, so fields that this load does not read do not keep values from
		' a previous deposit.
		_Cols.Initialize()

		With _Data.Tables(0).Rows(0)
			_Cols.Emp_Id = CType(.Item("Emp_Id"), Integer)
			_Cols.Suc_Id = CType(.Item("Suc_Id"), Integer)
			_Cols.Deposito_Id = CType(.Item("Deposito_Id"), Integer)
			_Cols.Deposito_Fecha = CType(.Item("Deposito_Fecha"), Date)
			_Cols.Deposito_NumeroControl = CType(.Item("Deposito_NumeroControl"), String)
			_Cols.Encargado_Id = CType(.Item("Encargado_Id"), Integer)
			_Cols.Banco_Id = CType(.Item("Banco_Id"), Integer)
			_Cols.Deposito_Cometario = CType(.Item("Deposito_Cometario"), String)
			_Cols.Deposito_Efectivo = CType(.Item("Deposito_Efectivo"), Double)
			_Cols.Deposito_MonedaExt = CType(.Item("Deposito_MonedaExt"), Double)
			_Cols.Deposito_Cheque = CType(.Item("Deposito_Cheque"), Double)
			_Cols.Deposito_Monto = CType(.Item("Deposito_Monto"), Double)
		End With
	End Sub


	''' <summary>
	''' The next number is the highest Deposito_Id of the company plus one, across all branches,
	''' e.g. a highest value of 41 gives 42. It returns 1 when the company has no deposits.
	''' </summary>
	Protected Overrides Function GetNext_Identity() As Long
		Dim oData As TQuery = New TQuery(_Transaccion.Conexion)

		' MAX returns one row even when no deposit exists, so the result is read by its alias
		' Maximo rather than by checking the row count.
		oData.Selected(New TMax(New TField("A", "Deposito_Id"), "Maximo"))
		oData.From(New TFrom("Deposito_Encabezado", "A", True))
		oData.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

		If oData.Open Then
			' An aggregate over no rows yields a single NULL, which is why the empty case is
			' detected with IsDBNull instead of RowCount.
			If IsDBNull(oData.Data.Rows(0)("Maximo")) Then
				Return 1
			Else
				' The +1 is applied to the database value late-bound, and the sum is then
				' converted to Long.
				Return CType(oData.Data.Rows(0)("Maximo") + 1, Long)
			End If
		Else
			' Unlike the insert helpers, this throws on failure; Insertar_Encabezado catches it
			' and turns it into a False result.
			Throw New Exception(oData.MSG_Error)
		End If
	End Function

	''' <summary>
	''' Returns a TRegDataSet whose Datos is filled only with tables that returned rows. For the
	''' local currency these can be RetirosAplicados, ChequesRetiro and TarjetasAplicados; for any
	''' other currency only RetirosAplicados. Errors never propagate: the last message ends up in
	''' msgError, and the tables gathered so far are still returned.
	''' </summary>
	Public Function List_Retiros_Aplicados(ByVal Param As ParamFilter) As TRegDataSet
		Dim oReturn As New TRegDataSet
		' Cleared at the start so a message left by an earlier call is not reported as a failure
		' of this listing.
		_MsgError = ""

		Try
			Dim oUnion As New TUnion(_Transaccion.Conexion)
			Dim oData As New TQuery(_Transaccion.Conexion)
			Dim oData1 As New TQuery(_Transaccion.Conexion)

			Dim oParamE As New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
			oParamE.Load(Param.Empresa)

			' The local-currency branch reads amounts from Caja_Cierre_Retiro itself, while the
			' other branch reads per-currency rows from Caja_Cierre_Retiro_Monedas.
			If Param.Moneda = oParamE.Param.Moneda_Local Then
				oData.Selected(New TField("A", "Emp_Id"))
				oData.Selected(New TField("A", "Suc_Id"))
				oData.Selected(New TField("A", "Caja_Id"))
				oData.Selected(New TField("A", "Cierre_id"))
				oData.Selected(New TField("A", "Retiro_id"))
				oData.Selected(New TField("A", "Operacion_id"))
				oData.Selected(New TField("A", "Usuario_id"))
				oData.Selected(New TField("B", "Usuario_Nombre"))
				oData.Selected(New TField("A", "Retiro_Fecha"))
				oData.Selected(New TField("A", "Retiro_Usuario_Autoriza"))
				' Net cash is the withdrawal minus the cash float, kept under the original column
				' name. For example, 5000 withdrawn with a 1000 float lists as 4000.
				oData.Selected(New TExpOperation(New TField("A", "Retiro_Efectivo"), OperacionExp.Resta, New TField("A", "Retiro_FondoCaja"), "Retiro_Efectivo"))
				' Constant columns keep this SELECT aligned, position by position, with the 21
				' columns of the EF local adjustment query it is united with.
				oData.Selected(New TValue(0, "Retiro_MonedaExt"))
				oData.Selected(New TField("A", "Retiro_Cheque"))
				oData.Selected(New TField("A", "Retiro_Tarjeta"))
				oData.Selected(New TField("A", "Retiro_Monedero"))
				oData.Selected(New TField("A", "Retiro_Cupon"))
				oData.Selected(New TField("A", "Retiro_NotaCredito"))
				oData.Selected(New TValue(0, "Retiro_Deposito"))
				oData.Selected(New TField("A", "Retiro_Estado"))
				' Withdrawals from a cash close get an empty Retiro_Tipo, while adjustment rows
				' carry their Ajuste_Tipo in the same column, which tells the two kinds of row
				' apart.
				oData.Selected(New TValue("", "Retiro_Tipo"))
				oData.Selected(New TField("A", "Retiro_FondoCaja"))
				' Both sources are listed in FROM and joined through the Usuario_Id condition in
				' the WHERE, so a withdrawal whose user has no Seg_Usuario row is left out.
				oData.From(New TFrom("Caja_Cierre_Retiro", "A", True))
				oData.From(New TFrom("Seg_Usuario", "B", True))
				oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
				oData.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
				' Requires positive Caja_Id, Cierre_Id and Retiro_Id; rows with Caja_Id 0 are the
				' shape the adjustment query produces, and the marking methods use that 0 to route
				' a detail row to Deposito_AjusteManual.
				oData.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Mayor, New TValue(0))
				oData.Where(New TField("A", "Cierre_Id"), OperadoresFiltros.Mayor, New TValue(0))
				oData.Where(New TField("A", "Retiro_Id"), OperadoresFiltros.Mayor, New TValue(0))
				' Only withdrawals in state AP are offered; once a deposit sets them to DE they
				' drop out of this list.
				oData.Where(New TField("A", "Retiro_Estado"), OperadoresFiltros.Igual, New TValue("'AP'"))
				oData.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TField("B", "Usuario_Id"))
				' The filter tests the gross Retiro_Efectivo, not the net amount, so a withdrawal
				' of 1000 with a 1000 float passes and is listed with 0 cash.
				oData.Where(New TField("A", "Retiro_Efectivo"), OperadoresFiltros.Mayor, New TValue(0))

				' Adjustment id 0 asks the builder for every adjustment of the branch, not just
				' one; the sort is attached to the last query of the union.
				oData1 = GeneraQueryAjusteManual("EF", Param.Empresa, Param.Sucursal, 0, Param.Moneda)
				oData1.OrdenBy("A", "Retiro_Fecha", TipoOrden.Ascendente)

				oUnion.AddSql(oData)
				oUnion.AddSql(oData1)
				' A failed open only records the message; the method still goes on to list cheques
				' and cards.
				If oUnion.Open Then
					If oUnion.RowCount > 0 Then
						oReturn.Datos = New DataSet

						oUnion.Data.TableName = "RetirosAplicados"
						' A copy is stored because oUnion and its result are cleared and reused
						' for the card listing further down.
						oReturn.Datos.Tables.Add(oUnion.Data.Copy)
					End If
				Else
					WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oUnion.MSG_Error, "List_Retiros_Aplicados")
					_MsgError = oUnion.MSG_Error
				End If

				'cheques aplicados
				Dim sMsgRetiros As String = _MsgError
				' List_Cheques_Retiro resets _MsgError to empty on entry, so the withdrawal error
				' is saved beforehand and restored by the next line when the cheque listing itself
				' succeeds.
				Dim oData4 As DataTable = List_Cheques_Retiro(Param)
				If _MsgError = "" Then _MsgError = sMsgRetiros
				' Nothing comes back both when there are no cheques and when the cheque query
				' failed; the two cases differ only in _MsgError.
				If Not IsNothing(oData4) Then
					If IsNothing(oReturn.Datos) Then
						oReturn.Datos = New DataSet
					End If

					oUnion.Data.TableName = "ChequesRetiro"
					' The cheque table arrives already named ChequesRetiro by List_Cheques_Retiro,
					' and its copy is what goes into the result.
					oReturn.Datos.Tables.Add(oData4.Copy)
				End If

				' All three builders are emptied so the card query starts from scratch; oData1 is
				' then replaced entirely by a new builder result.
				oUnion.Clear()
				oData.Clear()
				oData1.Clear()

				'tarjetas aplicadas
				oData.Selected(New TField("A", "Emp_Id"))
				oData.Selected(New TField("A", "Suc_Id"))
				oData.Selected(New TField("A", "Caja_Id"))
				oData.Selected(New TField("A", "Cierre_id"))
				oData.Selected(New TField("A", "Retiro_id"))
                oData.Selected(New TField("A", "Operacion_id"))
                oData.Selected(New TField("A", "Usuario_id"))
                oData.Selected(New TField("C", "Usuario_Nombre"))
				oData.Selected(New TField("A", "Retiro_Fecha"))
				oData.Selected(New TField("A", "Retiro_Usuario_Autoriza"))
				' Card amounts come from Caja_Cierre_Retiro_Tarjetas, one row per card and
				' authorizer within a withdrawal. The 18 columns here line up with the TA case of
				' GeneraQueryAjusteManual.
				oData.Selected(New TField("B", "Tarjeta_id"))
				oData.Selected(New TField("B", "Tarjeta_Monto"))
				oData.Selected(New TField("A", "Retiro_Tarjeta"))
				' The state comes from the card row B, not from the withdrawal A, because
				' Marcar_Tarjetas_Depositados sets DE on card rows one by one.
				oData.Selected(New TField("B", "Retiro_Estado"))
                oData.Selected(New TField("D", "Tarjeta_Nombre"))
				oData.Selected(New TValue("", "Retiro_Tipo"))
				oData.Selected(New TField("E", "Autorizador_id"))
				oData.Selected(New TField("E", "Autorizador_Nombre"))

				oData.From(New TFrom("Caja_Cierre_Retiro", "A", True))
				oData.From(New TFrom("Caja_Cierre_Retiro_Tarjetas", "B", True))
				oData.From(New TFrom("Seg_Usuario", "C", True))
				oData.From(New TFrom("Tarjeta", "D", True))
				oData.From(New TFrom("Autorizador_Tarjeta", "E", True))

				oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
				oData.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
				oData.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Mayor, New TValue(0))
				oData.Where(New TField("A", "Cierre_Id"), OperadoresFiltros.Mayor, New TValue(0))
				oData.Where(New TField("A", "Retiro_Id"), OperadoresFiltros.Mayor, New TValue(0))
				' The card row is joined to its withdrawal on the full five-part key Emp_Id,
				' Suc_Id, Caja_Id, Cierre_Id, Retiro_Id.
				oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
				oData.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
				oData.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField("B", "Caja_Id"))
				oData.Where(New TField("A", "Cierre_Id"), OperadoresFiltros.Igual, New TField("B", "Cierre_Id"))
				oData.Where(New TField("A", "Retiro_Id"), OperadoresFiltros.Igual, New TField("B", "Retiro_Id"))
				oData.Where(New TField("B", "Retiro_Estado"), OperadoresFiltros.Igual, New TValue("'AP'"))

                oData.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TField("C", "Usuario_Id"))
                ' The card catalog and the authorizer are joined per company; a card row whose
                ' card or authorizer has no match in those tables is not listed.
                oData.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
				oData.Where(New TField("B", "Tarjeta_id"), OperadoresFiltros.Igual, New TField("D", "Tarjeta_id"))
				oData.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
				oData.Where(New TField("B", "Autorizador_id"), OperadoresFiltros.Igual, New TField("E", "Autorizador_id"))

				oData1 = GeneraQueryAjusteManual("TA", Param.Empresa, Param.Sucursal, 0, Param.Moneda)
				oData1.OrdenBy("A", "Retiro_Fecha", TipoOrden.Ascendente)

				oUnion.AddSql(oData)
				oUnion.AddSql(oData1)

				If oUnion.Open Then
					If oUnion.RowCount > 0 Then
						If IsNothing(oReturn.Datos) Then
							oReturn.Datos = New DataSet
						End If

						oUnion.Data.TableName = "TarjetasAplicados"
						oReturn.Datos.Tables.Add(oUnion.Data.Copy)
					End If
				Else
					' Logged under its own label so a card-listing failure can be told apart from
					' a withdrawal-listing failure in the log.
					WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oUnion.MSG_Error, "List_Retiros_AplicadosTarjetas")
					_MsgError = oUnion.MSG_Error
				End If
			Else

				oData.Selected(New TField("A", "Emp_Id"))
				oData.Selected(New TField("A", "Suc_Id"))
				oData.Selected(New TField("A", "Caja_Id"))
				oData.Selected(New TField("A", "Cierre_id"))
				oData.Selected(New TField("A", "Retiro_id"))
                oData.Selected(New TField("A", "Operacion_id"))
                oData.Selected(New TField("A", "Usuario_id"))
                oData.Selected(New TField("B", "Usuario_Nombre"))
				oData.Selected(New TField("A", "Retiro_Fecha"))
				oData.Selected(New TField("A", "Retiro_Usuario_Autoriza"))
				' In a foreign currency, cash and the other local amounts are zero, and the
				' currency amount appears as Retiro_MonedaExt.
				oData.Selected(New TValue(0, "Retiro_Efectivo"))
				oData.Selected(New TField("C", "Moneda_Monto", "Retiro_MonedaExt"))
                oData.Selected(New TValue(0, "Retiro_Cheque"))
				oData.Selected(New TValue(0, "Retiro_Tarjeta"))
				oData.Selected(New TValue(0, "Retiro_Monedero"))
				oData.Selected(New TValue(0, "Retiro_Cupon"))
				oData.Selected(New TValue(0, "Retiro_NotaCredito"))
				oData.Selected(New TValue(0, "Retiro_Deposito"))
                oData.Selected(New TField("C", "Retiro_Estado"))
				oData.Selected(New TValue("", "Retiro_Tipo"))
                ' Moneda_Monto is converted to the base currency with the row's rate, e.g. 100
                ' units at rate 7.5 list as 750. The 23 columns match the foreign branch of
                ' GeneraQueryAjusteManual, where adjustments report Ajuste_Total with rate 1.
                oData.Selected(New TExpOperation(New TField("C", "Moneda_Monto"), OperacionExp.Mult, New TField("C", "Moneda_Cambio"), "Moneda_Monto"))
                oData.Selected(New TField("C", "Moneda_Cambio"))
                oData.Selected(New TField("D", "Moneda_Simbolo"))
				oData.From(New TFrom("Caja_Cierre_Retiro", "A", True))
                oData.From(New TFrom("Caja_Cierre_Retiro_Monedas", "C", True))
                oData.From(New TFrom("Seg_Usuario", "B", True))
                oData.From(New TFrom("Moneda", "D", True))
                oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
				oData.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
				oData.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Mayor, New TValue(0))
				oData.Where(New TField("A", "Cierre_Id"), OperadoresFiltros.Mayor, New TValue(0))
                oData.Where(New TField("A", "Retiro_Id"), OperadoresFiltros.Mayor, New TValue(0))
                oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
				oData.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
                oData.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField("C", "Caja_Id"))
                oData.Where(New TField("A", "Cierre_Id"), OperadoresFiltros.Igual, New TField("C", "Cierre_Id"))
                oData.Where(New TField("A", "Retiro_Id"), OperadoresFiltros.Igual, New TField("C", "Retiro_Id"))
                ' The AP test is on the currency row C, so a withdrawal already DE in
                ' Caja_Cierre_Retiro can still be offered in a currency whose own row is AP.
                oData.Where(New TField("C", "Retiro_Estado"), OperadoresFiltros.Igual, New TValue("'AP'"))
                ' One listing covers a single currency, the one in Param.Moneda.
                oData.Where(New TField("C", "Moneda_id"), OperadoresFiltros.Igual, New TValue(Param.Moneda))
                oData.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                oData.Where(New TField("C", "Moneda_id"), OperadoresFiltros.Igual, New TField("D", "Moneda_id"))
                oData.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TField("B", "Usuario_Id"))
                ' Because Param.Moneda is not the local currency here, the builder takes its
                ' foreign branch and ignores the "EF" type, returning both EF and CH adjustments
                ' in that currency.
                oData1 = GeneraQueryAjusteManual("EF", Param.Empresa, Param.Sucursal, 0, Param.Moneda)
				oData1.OrdenBy("A", "Retiro_Fecha", TipoOrden.Ascendente)

				oUnion.AddSql(oData)
				oUnion.AddSql(oData1)
				If oUnion.Open Then
					If oUnion.RowCount > 0 Then
						oReturn.Datos = New DataSet

						oUnion.Data.TableName = "RetirosAplicados"
						oReturn.Datos.Tables.Add(oUnion.Data.Copy)
					End If
				Else
					WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oUnion.MSG_Error, "List_Retiros_Aplicados")
					_MsgError = oUnion.MSG_Error
				End If

			End If
		Catch ex As Exception
			' An exception stops the remaining listings, but whatever tables were already added to
			' Datos are still returned with the message.
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
		End Try

		oReturn.msgError = _MsgError
		Return oReturn
	End Function

	''' <summary>
	''' Unites five sources into one table named ChequesRetiro: cheque payments on tickets, on
	''' invoices, on receipts and on CxC receipts, plus manual CH adjustments. Each of the four
	''' payment sources excludes payments already stored in Deposito_Detalle_Cheque. It returns
	''' Nothing when there are no rows or on error, and overwrites _MsgError, which is empty on
	''' success.
	''' </summary>
	Public Function List_Cheques_Retiro(ByVal pParam As ParamFilter) As DataTable
		Dim oReturn As New DataTable

		_MsgError = ""

		Try
			Dim oData As New TQuery(_Transaccion.Conexion)
			Dim oData1 As New TQuery(_Transaccion.Conexion)

			Dim oUnion As New TUnion(_Transaccion.Conexion)
			Dim oData2, oData3 As New TQuery(_Transaccion.Conexion)
			' One exclusion subquery per payment source, each correlated to alias B of its own
			' outer query; they cannot be shared because each source stores its document number in
			' a different column.
			Dim oExists As New TExists(_Transaccion.Conexion), oExists1 As New TExists(_Transaccion.Conexion), oExists2 As New TExists(_Transaccion.Conexion), oExists3 As New TExists(_Transaccion.Conexion)


			' With NotExits set and attached through AndExits, a ticket payment is listed only
			' when no Deposito_Detalle_Cheque row matches its company, document type, branch, cash
			' register, document and payment.
			oExists.NotExits = True
			oExists.From(New TFrom("Deposito_Detalle_Cheque", "C", True))
			oExists.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
			oExists.Where(New TField("C", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("B", "TipoDoc_Id"))
			oExists.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
			oExists.Where(New TField("C", "Caja_Id"), OperadoresFiltros.Igual, New TField("B", "Caja_Id"))
			' Deposito_Detalle_Cheque keeps every source's document number in Factura_Id, so for
			' tickets it is compared with Ticket_Id; Insertar_Detalle_Cheques writes the value
			' that the listing aliases as Factura_Id.
			oExists.Where(New TField("C", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Ticket_Id"))
			' Tipo_Id 4 is the same payment type the outer query filters on, so the test only
			' applies to the rows this query lists.
			oExists.Where(New TValue(4), OperadoresFiltros.Igual, New TField("B", "Tipo_Id"))
			oExists.Where(New TField("C", "Pago_Id"), OperadoresFiltros.Igual, New TField("B", "Pago_Id"))

			oExists1.NotExits = True
			oExists1.From(New TFrom("Deposito_Detalle_Cheque", "C", True))
			oExists1.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
			oExists1.Where(New TField("C", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("B", "TipoDoc_Id"))
			oExists1.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
			oExists1.Where(New TField("C", "Caja_Id"), OperadoresFiltros.Igual, New TField("B", "Caja_Id"))
			oExists1.Where(New TField("C", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Factura_Id"))
			oExists1.Where(New TValue(4), OperadoresFiltros.Igual, New TField("B", "Tipo_Id"))
			oExists1.Where(New TField("C", "Pago_Id"), OperadoresFiltros.Igual, New TField("B", "Pago_Id"))

			oExists2.NotExits = True
			oExists2.From(New TFrom("Deposito_Detalle_Cheque", "C", True))
			oExists2.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
			' Receipt payments are stored with TipoDoc_Id 2, the constant the receipt query
			' selects, so the match uses that constant instead of a column of B.
			oExists2.Where(New TField("C", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(2))
			oExists2.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
			oExists2.Where(New TField("C", "Caja_Id"), OperadoresFiltros.Igual, New TField("B", "Caja_Id"))
			oExists2.Where(New TField("C", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Recibo_Id"))
			oExists2.Where(New TValue(4), OperadoresFiltros.Igual, New TField("B", "Tipo_Id"))
			oExists2.Where(New TField("C", "Pago_Id"), OperadoresFiltros.Igual, New TField("B", "Pago_Id"))

			oExists3.NotExits = True
			oExists3.From(New TFrom("Deposito_Detalle_Cheque", "C", True))
			oExists3.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
			' CxC receipt payments are stored with TipoDoc_Id -1, the constant the CxC query
			' selects; manual CH adjustments are listed with the same -1.
			oExists3.Where(New TField("C", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(-1))
			oExists3.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
			oExists3.Where(New TField("C", "Caja_Id"), OperadoresFiltros.Igual, New TField("B", "Caja_Id"))
			oExists3.Where(New TField("C", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Recibo_Id"))
			oExists3.Where(New TValue(4), OperadoresFiltros.Igual, New TField("B", "Tipo_Id"))
			oExists3.Where(New TField("C", "Pago_Id"), OperadoresFiltros.Igual, New TField("B", "Pago_Id"))

			oData.Selected(New TField("B", "Emp_Id"))
			oData.Selected(New TField("B", "TipoDoc_Id"))
			oData.Selected(New TField("B", "Suc_Id"))
			oData.Selected(New TField("B", "Caja_Id"))
			' Ticket_Id is exposed as Factura_Id so all five parts of the union share one column
			' for the document number.
			oData.Selected(New TField("B", "Ticket_Id", "Factura_Id"))
			oData.Selected(New TField("B", "Pago_Id"))
			oData.Selected(New TField("B", "Pago_Numero"))
			oData.Selected(New TField("B", "Pago_Fecha"))
			oData.Selected(New TField("B", "Pago_Descripcion"))
			oData.Selected(New TField("B", "Banco_Id"))
			oData.Selected(New TField("A", "Banco_Nombre"))
			oData.Selected(New TField("B", "Pago_Total"))
			oData.Selected(New TField("B", "Pago_Total_Moneda"))
			oData.Selected(New TField("B", "Pago_Total_Tipo_Cambio"))
			oData.Selected(New TField("B", "Moneda_Id"))
			oData.Selected(New TValue("0", "Retiro_Id"))
			oData.Selected(New TField("D", "Cierre_Id"))
			' The sum runs over the Caja_Cierre_Retiro rows that match the close key (Emp_Id,
			' Suc_Id, Caja_Id, Cierre_Id), so several withdrawals in the same close add into one
			' figure.
			oData.Selected(New TSum(New TField("E", "Retiro_Cheque"), "Retiro_Cheque"))
			oData.Selected(New TField("F", "Usuario_id"))
			oData.Selected(New TField("G", "Usuario_Nombre"))
			oData.Selected(New TValue("", "Retiro_Tipo"))

			' Ticket payments reach the cash close through the ticket header D, which carries
			' Cierre_id; the close F then supplies the user shown in Usuario_Nombre.
			oData.From(New TFrom("Banco", "A", True))
			oData.From(New TFrom("Ticket_Encabezado", "D", True))
			oData.From(New TFrom("Ticket_Forma_Pago", "B", True))
			oData.From(New TFrom("Caja_Cierre_Retiro", "E", True))
			oData.From(New TFrom("Caja_Cierre", "F", True))
			oData.From(New TFrom("Seg_Usuario", "G", True))

			oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
			oData.Where(New TField("A", "Banco_Id"), OperadoresFiltros.Mayor, New TValue(0))
			oData.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
			' TipoDoc_id must be nonzero, and Ticket_Id and Pago_Id must be positive, for a
			' payment to be listed.
			oData.Where(New TField("B", "TipoDoc_id"), OperadoresFiltros.Diferente, New TValue(0))
			oData.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
			oData.Where(New TField("B", "Ticket_Id"), OperadoresFiltros.Mayor, New TValue(0))
			oData.Where(New TField("B", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(4))
			oData.Where(New TField("B", "Pago_Id"), OperadoresFiltros.Mayor, New TValue(0))
			oData.Where(New TField("B", "Banco_Id"), OperadoresFiltros.Igual, New TField("A", "Banco_Id"))

			oData.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
			oData.Where(New TField("B", "TipoDoc_id"), OperadoresFiltros.Igual, New TField("D", "TipoDoc_id"))
			oData.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))
			oData.Where(New TField("B", "Caja_Id"), OperadoresFiltros.Igual, New TField("D", "Caja_Id"))
			' The ticket header is matched through its Factura_Id against the payment's Ticket_Id,
			' together with company, document type, branch and cash register.
			oData.Where(New TField("B", "Ticket_Id"), OperadoresFiltros.Igual, New TField("D", "Factura_Id"))

			oData.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
			oData.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
			oData.Where(New TField("D", "Caja_Id"), OperadoresFiltros.Igual, New TField("E", "Caja_Id"))
			oData.Where(New TField("D", "Cierre_id"), OperadoresFiltros.Igual, New TField("E", "Cierre_id"))

			oData.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
			oData.Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
			oData.Where(New TField("F", "Caja_Id"), OperadoresFiltros.Igual, New TField("E", "Caja_Id"))
			oData.Where(New TField("F", "Cierre_id"), OperadoresFiltros.Igual, New TField("E", "Cierre_id"))
			oData.Where(New TField("F", "Usuario_id"), OperadoresFiltros.Igual, New TField("G", "Usuario_id"))

			' Attaches the ticket exclusion test, so cheques already deposited drop out of the
			' list.
			oData.AndExits(oExists)

			oData1.Selected(New TField("B", "Emp_Id"))
			oData1.Selected(New TField("B", "TipoDoc_Id"))
			oData1.Selected(New TField("B", "Suc_Id"))
			oData1.Selected(New TField("B", "Caja_Id"))
			oData1.Selected(New TField("B", "Factura_Id"))
			oData1.Selected(New TField("B", "Pago_Id"))
			oData1.Selected(New TField("B", "Pago_Numero"))
			oData1.Selected(New TField("B", "Pago_Fecha"))
			oData1.Selected(New TField("B", "Pago_Descripcion"))
			oData1.Selected(New TField("B", "Banco_Id"))
			oData1.Selected(New TField("A", "Banco_Nombre"))
			oData1.Selected(New TField("B", "Pago_Total"))
			oData1.Selected(New TField("B", "Pago_Total_Moneda"))
			oData1.Selected(New TField("B", "Pago_Total_Tipo_Cambio"))
			oData1.Selected(New TField("B", "Moneda_Id"))
			oData1.Selected(New TValue(0, "Retiro_Id"))
			' Invoice payments carry Cierre_Id themselves, so this query joins the withdrawals E
			' directly from B without a header table.
			oData1.Selected(New TField("B", "Cierre_Id"))
            ' Only the first query names the sum; in a UNION the column names come from the first
            ' SELECT, so this unnamed sum still lands in Retiro_Cheque.
            oData1.Selected(New TSum(New TField("E", "Retiro_Cheque")))

            oData1.Selected(New TField("F", "Usuario_id"))
			oData1.Selected(New TField("G", "Usuario_Nombre"))
			oData1.Selected(New TValue("", "Retiro_Tipo"))

			oData1.From(New TFrom("Banco", "A", True))
            oData1.From(New TFrom("Factura_Forma_Pago", "B", True))
            oData1.From(New TFrom("Caja_Cierre_Retiro", "E", True))
            oData1.From(New TFrom("Caja_Cierre", "F", True))
			oData1.From(New TFrom("Seg_Usuario", "G", True))

			oData1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            oData1.Where(New TField("A", "Banco_Id"), OperadoresFiltros.Mayor, New TValue(0))
            oData1.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            oData1.Where(New TField("B", "TipoDoc_id"), OperadoresFiltros.Diferente, New TValue(0))
            oData1.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            oData1.Where(New TField("B", "Factura_Id"), OperadoresFiltros.Mayor, New TValue(0))
            oData1.Where(New TField("B", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(4))
            oData1.Where(New TField("B", "Pago_Id"), OperadoresFiltros.Mayor, New TValue(0))
            oData1.Where(New TField("B", "Banco_Id"), OperadoresFiltros.Igual, New TField("A", "Banco_Id"))
            oData1.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            oData1.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
            oData1.Where(New TField("B", "Caja_Id"), OperadoresFiltros.Igual, New TField("E", "Caja_Id"))
            oData1.Where(New TField("B", "Cierre_id"), OperadoresFiltros.Igual, New TField("E", "Cierre_id"))

            oData1.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            oData1.Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
            oData1.Where(New TField("F", "Caja_Id"), OperadoresFiltros.Igual, New TField("E", "Caja_Id"))
            oData1.Where(New TField("F", "Cierre_id"), OperadoresFiltros.Igual, New TField("E", "Cierre_id"))
            oData1.Where(New TField("F", "Usuario_id"), OperadoresFiltros.Igual, New TField("G", "Usuario_id"))
            oData1.AndExits(oExists1)

            oData2.Selected(New TField("B", "Emp_Id"))
            oData2.Selected(New TValue(2, "TipoDoc_Id"))
            oData2.Selected(New TField("B", "Suc_Id"))
            oData2.Selected(New TField("B", "Caja_Id"))
            ' Receipts expose Recibo_Id as Factura_Id and report the constant TipoDoc_Id 2 that
            ' the exclusion test expects.
            oData2.Selected(New TField("B", "Recibo_Id", "Factura_Id"))
            oData2.Selected(New TField("B", "Pago_Id"))
            oData2.Selected(New TField("B", "Pago_Numero"))
            oData2.Selected(New TField("B", "Pago_Fecha"))
            oData2.Selected(New TField("B", "Pago_Descripcion"))
            oData2.Selected(New TField("B", "Banco_Id"))
            oData2.Selected(New TField("A", "Banco_Nombre"))
            oData2.Selected(New TField("B", "Pago_Total"))
            oData2.Selected(New TField("B", "Pago_Total_Moneda"))
            oData2.Selected(New TField("B", "Pago_Total_Tipo_Cambio"))
            oData2.Selected(New TField("B", "Moneda_Id"))
            oData2.Selected(New TValue(0, "Retiro_Id"))
            oData2.Selected(New TField("D", "Cierre_Id"))
            oData2.Selected(New TSum(New TField("E", "Retiro_Cheque")))

            oData2.Selected(New TField("F", "Usuario_id"))
            oData2.Selected(New TField("G", "Usuario_Nombre"))
            oData2.Selected(New TValue("", "Retiro_Tipo"))

            oData2.From(New TFrom("Banco", "A", True))
            oData2.From(New TFrom("Recibo", "D", True))
            oData2.From(New TFrom("Recibo_Forma_Pago", "B", True))
            oData2.From(New TFrom("Caja_Cierre_Retiro", "E", True))
            oData2.From(New TFrom("Caja_Cierre", "F", True))
            oData2.From(New TFrom("Seg_Usuario", "G", True))

            oData2.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            oData2.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))
            oData2.Where(New TField("B", "Caja_Id"), OperadoresFiltros.Igual, New TField("D", "Caja_Id"))
            oData2.Where(New TField("B", "Recibo_Id"), OperadoresFiltros.Igual, New TField("D", "Recibo_Id"))
            oData2.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            oData2.Where(New TField("A", "Banco_Id"), OperadoresFiltros.Mayor, New TValue(0))
			oData2.Where(New TField("B", "Banco_Id"), OperadoresFiltros.Igual, New TField("A", "Banco_Id"))

			oData2.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
			oData2.Where(New TField("B", "Tipo_id"), OperadoresFiltros.Igual, New TValue(4))
			oData2.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))

			oData2.Where(New TField("B", "Recibo_Id"), OperadoresFiltros.Mayor, New TValue(0))
            oData2.Where(New TField("B", "Pago_Id"), OperadoresFiltros.Mayor, New TValue(0))

            oData2.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            oData2.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
            oData2.Where(New TField("D", "Caja_Id"), OperadoresFiltros.Igual, New TField("E", "Caja_Id"))
            oData2.Where(New TField("D", "Cierre_id"), OperadoresFiltros.Igual, New TField("E", "Cierre_id"))

            oData2.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            oData2.Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
            oData2.Where(New TField("F", "Caja_Id"), OperadoresFiltros.Igual, New TField("E", "Caja_Id"))
            oData2.Where(New TField("F", "Cierre_id"), OperadoresFiltros.Igual, New TField("E", "Cierre_id"))
            oData2.Where(New TField("F", "Usuario_id"), OperadoresFiltros.Igual, New TField("G", "Usuario_id"))
            oData2.AndExits(oExists2)

            ' The company comes from the parameter as a constant, and TipoDoc_Id is fixed at -1 to
            ' match oExists3.
            oData3.Selected(New TValue(pParam.Empresa, "Emp_Id"))
			oData3.Selected(New TValue(-1, "TipoDoc_Id"))
            oData3.Selected(New TField("B", "Suc_Id"))
            oData3.Selected(New TField("B", "Caja_Id"))
            oData3.Selected(New TField("B", "Recibo_Id", "Factura_Id"))
            oData3.Selected(New TField("B", "Pago_Id"))
            oData3.Selected(New TField("B", "Pago_Numero"))
            oData3.Selected(New TField("B", "Pago_Fecha"))
            oData3.Selected(New TField("B", "Pago_Descripcion"))
            oData3.Selected(New TField("B", "Banco_Id"))
            oData3.Selected(New TField("A", "Banco_Nombre"))
            oData3.Selected(New TField("B", "Pago_Total"))
            oData3.Selected(New TField("B", "Pago_Total_Moneda"))
            oData3.Selected(New TField("B", "Pago_Total_Tipo_Cambio"))
            oData3.Selected(New TField("B", "Moneda_Id"))
            oData3.Selected(New TValue(0, "Retiro_Id"))
            oData3.Selected(New TField("D", "Cierre_Id"))
            oData3.Selected(New TSum(New TField("E", "Retiro_Cheque")))

            oData3.Selected(New TField("F", "Usuario_id"))
            oData3.Selected(New TField("G", "Usuario_Nombre"))
            oData3.Selected(New TValue("", "Retiro_Tipo"))

            oData3.From(New TFrom("Banco", "A", True))
            oData3.From(New TFrom("CxC_Recibo", "D", True))
			oData3.From(New TFrom("Cxc_Recibo_Pago", "B", True))
            oData3.From(New TFrom("Caja_Cierre_Retiro", "E", True))
            oData3.From(New TFrom("Caja_Cierre", "F", True))
            oData3.From(New TFrom("Seg_Usuario", "G", True))

            oData3.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            oData3.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))
            oData3.Where(New TField("B", "Caja_Id"), OperadoresFiltros.Igual, New TField("D", "Caja_Id"))
            oData3.Where(New TField("B", "Recibo_Id"), OperadoresFiltros.Igual, New TField("D", "Recibo_Id"))
            oData3.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            oData3.Where(New TField("A", "Banco_Id"), OperadoresFiltros.Mayor, New TValue(0))
			oData3.Where(New TField("B", "Banco_Id"), OperadoresFiltros.Igual, New TField("A", "Banco_Id"))

			oData3.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            oData3.Where(New TField("B", "Tipo_id"), OperadoresFiltros.Igual, New TValue(4))
            oData3.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))

            oData3.Where(New TField("B", "Recibo_Id"), OperadoresFiltros.Mayor, New TValue(0))
			oData3.Where(New TField("B", "Pago_Id"), OperadoresFiltros.Mayor, New TValue(0))

            oData3.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            oData3.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
            oData3.Where(New TField("D", "Caja_Id"), OperadoresFiltros.Igual, New TField("E", "Caja_Id"))
            oData3.Where(New TField("D", "Cierre_id"), OperadoresFiltros.Igual, New TField("E", "Cierre_id"))

            oData3.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            oData3.Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
            oData3.Where(New TField("F", "Caja_Id"), OperadoresFiltros.Igual, New TField("E", "Caja_Id"))
            oData3.Where(New TField("F", "Cierre_id"), OperadoresFiltros.Igual, New TField("E", "Cierre_id"))
            oData3.Where(New TField("F", "Usuario_id"), OperadoresFiltros.Igual, New TField("G", "Usuario_id"))
            ' Only this CxC query skips annulled payments, requiring Pago_Anulado = 0.
            oData3.Where(New TField("B", "Pago_Anulado"), OperadoresFiltros.Igual, New TValue(0))
			oData3.AndExits(oExists3)

            ' For the local currency, the CH case of the builder returns the same 21 columns in
            ' the same order as the four payment queries; adjustment id 0 selects all adjustments.
            Dim oData4 As TQuery = GeneraQueryAjusteManual("CH", pParam.Empresa, pParam.Sucursal, 0, pParam.Moneda)
            oData4.OrdenBy("B", "Pago_Fecha", TipoOrden.Ascendente)


			' The ticket query goes first, so its aliases name the columns of the combined table.
			oUnion.AddSql(oData)
			oUnion.AddSql(oData1)
			oUnion.AddSql(oData2)
			oUnion.AddSql(oData3)
			oUnion.AddSql(oData4)

			If oUnion.Open Then
				If oUnion.RowCount > 0 Then
					oUnion.Data.TableName = "ChequesRetiro"
					' The union's own table is returned without copying, renamed ChequesRetiro.
					Return oUnion.Data
				Else
					' An empty result returns Nothing, as an error does; _MsgError stays empty in
					' this case, which is how callers tell the two apart.
					Return Nothing
				End If
			Else
				Throw New Exception(oUnion.MSG_Error)
			End If
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Wraps the adjustment query in a RetiroManual table. pAjuste selects one adjustment, or all
	''' when 0. For the local currency, pTipo picks the column shape; any other pTipo leaves the
	''' builder's query without columns, tables or filters. Failures go to msgError and never
	''' propagate.
	''' </summary>
	Public Function List_RetiroManual(ByVal pEmpresa As Integer, ByVal pSucusal As Integer, ByVal pAjuste As Integer, ByVal pTipo As String, ByVal pMoneda_id As Integer) As TRegDataSet
		Dim oReturn As New TRegDataSet

		_MsgError = ""

		Try
			' The builder loads the company parameters itself to decide between the local and the
			' foreign shape.
			Dim oData As TQuery = GeneraQueryAjusteManual(pTipo, pEmpresa, pSucusal, pAjuste, pMoneda_id)

			If oData.Open Then
				If oData.RowCount > 0 Then
					If IsNothing(oReturn.Datos) Then
						oReturn.Datos = New DataSet
					End If

					oData.Data.TableName = "RetiroManual"
					oReturn.Datos.Tables.Add(oData.Data.Copy)
				End If
			Else
				WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oData.MSG_Error, "List_RetiroManual")
				_MsgError = oData.MSG_Error
			End If
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
		End Try

		oReturn.msgError = _MsgError
		Return oReturn
	End Function

	''' <summary>
	''' Builds, without opening, a query over Deposito_AjusteManual shaped like the sibling query it
	''' will be united with. In the local currency, EF gives the 21 withdrawal columns, CH the 21
	''' cheque columns and TA the 18 card columns. Any other currency gives 23 foreign columns
	''' whatever pTipo says. Only AP adjustments in pMoneda_id are returned.
	''' </summary>
	Private Function GeneraQueryAjusteManual(ByVal pTipo As String, ByVal pEmpresa As Integer, ByVal pSucursal As Integer, ByVal pAjuste_id As Integer, ByVal pMoneda_id As Integer) As TQuery
		Dim oData As New TQuery(_Transaccion.Conexion)
		Dim oParamE As New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
		' Company parameters are read on every call to learn the local currency for the comparison
		' below.
		oParamE.Load(pEmpresa)

		If pMoneda_id = oParamE.Param.Moneda_Local Then
			Select Case pTipo
				Case "EF"
					' A CASE on Ajuste_Tipo with 0 as the fallback routes Ajuste_Total into the
					' cheque column only for CH rows; oCase2 does the same for EF rows into the
					' cash column.
					Dim oCase As New TCase(New TField("A", "Ajuste_Tipo"), New TValue(0), "Retiro_Cheque")
					oCase.AddWhen(New TValue("CH"), New TField("A", "Ajuste_Total"))

					Dim oCase2 As New TCase(New TField("A", "Ajuste_Tipo"), New TValue(0), "Retiro_Efectivo")
					oCase2.AddWhen(New TValue("EF"), New TField("A", "Ajuste_Total"))

					oData.Selected(New TField("A", "Emp_Id"))
					oData.Selected(New TField("A", "Suc_Id"))
					oData.Selected(New TValue(0, "Caja_Id"))
					oData.Selected(New TValue(0, "Cierre_id"))
					' The adjustment id is exposed as Retiro_id with Caja_Id and Cierre_id fixed
					' at 0. The marking methods depend on this: a detail row with Caja_Id 0 has
					' its Retiro_Id used as Ajuste_Id.
					oData.Selected(New TField("A", "Ajuste_id", "Retiro_id"))
					oData.Selected(New TValue(0, "Operacion_id"))
					oData.Selected(New TField("A", "Usuario_id"))
					oData.Selected(New TField("B", "Usuario_Nombre"))
					oData.Selected(New TField("A", "Ajuste_Fecha", "Retiro_Fecha"))
					' The adjustment's own user also fills the authorizing-user column, since
					' adjustments have no separate authorizer there.
					oData.Selected(New TField("A", "Usuario_id", "Retiro_Usuario_Autoriza"))
					oData.Selected(oCase2)
					oData.Selected(New TValue(0, "Retiro_MonedaExt"))
					oData.Selected(oCase)
					oData.Selected(New TValue(0, "Retiro_Tarjeta"))
					oData.Selected(New TValue(0, "Retiro_Monedero"))
					oData.Selected(New TValue(0, "Retiro_Cupon"))
					oData.Selected(New TValue(0, "Retiro_NotaCredito"))
					oData.Selected(New TValue(0, "Retiro_Deposito"))
					oData.Selected(New TField("A", "Ajuste_Estado", "Retiro_Estado"))
					oData.Selected(New TField("A", "Ajuste_Tipo", "Retiro_Tipo"))
					oData.Selected(New TValue(0, "Retiro_FondoCaja"))
					oData.From(New TFrom("Deposito_AjusteManual", "A", True))
					oData.From(New TFrom("Seg_Usuario", "B", True))
					oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
					oData.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucursal))
					' Id 0 means every adjustment with a positive id; any other value restricts
					' the result to that single adjustment.
					If pAjuste_id = 0 Then
						oData.Where(New TField("A", "Ajuste_Id"), OperadoresFiltros.Mayor, New TValue(0))
					Else
						oData.Where(New TField("A", "Ajuste_Id"), OperadoresFiltros.Igual, New TValue(pAjuste_id))
					End If

					oData.Where(New TField("A", "Ajuste_Estado"), OperadoresFiltros.Igual, New TValue("'AP'"))
					oData.Where(New TField("A", "Ajuste_Tipo"), OperadoresFiltros.En, New TValue("EF"))
					oData.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TField("B", "Usuario_Id"))
					oData.Where(New TField("A", "Moneda_id"), OperadoresFiltros.Igual, New TValue(pMoneda_id))
				Case "CH"
					oData.Selected(New TValue(pEmpresa, "Emp_Id"))
					' TipoDoc_Id -1 and Pago_Id 0 give adjustment cheques the same key shape as
					' the CxC cheque rows they are listed with.
					oData.Selected(New TValue(-1, "TipoDoc_Id"))
					oData.Selected(New TField("A", "Suc_Id"))
					oData.Selected(New TValue(0, "Caja_Id"))
					oData.Selected(New TField("A", "Ajuste_id", "Factura_Id"))
					oData.Selected(New TValue(0, "Pago_Id"))
					oData.Selected(New TField("A", "Ajuste_Numero", "Pago_Numero"))
					oData.Selected(New TField("A", "Ajuste_Fecha", "Pago_Fecha"))
					oData.Selected(New TField("A", "Ajuste_Descripcion", "Pago_Descripcion"))
					oData.Selected(New TField("A", "Banco_Id"))
					oData.Selected(New TValue("", "Banco_Nombre"))
					oData.Selected(New TField("A", "Ajuste_Total", "Pago_Total"))
					oData.Selected(New TField("A", "Ajuste_Total", "Pago_Total_Moneda"))
					' An adjustment is already in the deposit currency, so Pago_Total and
					' Pago_Total_Moneda both take Ajuste_Total with a rate of 1.
					oData.Selected(New TValue(1, "Pago_Total_Tipo_Cambio"))
					oData.Selected(New TField("A", "Moneda_Id"))
					oData.Selected(New TValue(0, "Retiro_Id"))
					oData.Selected(New TValue(0, "Cierre_Id"))
					' Adjustments have no cash-close cheque sum, so Retiro_Cheque is fixed at 0.
					oData.Selected(New TValue(0, "Retiro_Cheque"))
					oData.Selected(New TField("A", "Usuario_id"))
					oData.Selected(New TField("B", "Usuario_Nombre"))
					oData.Selected(New TField("A", "Ajuste_Tipo", "Retiro_Tipo"))
					oData.From(New TFrom("Deposito_AjusteManual", "A", True))
					oData.From(New TFrom("Seg_Usuario", "B", True))
					oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
					oData.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucursal))
					If pAjuste_id = 0 Then
						oData.Where(New TField("A", "Ajuste_Id"), OperadoresFiltros.Mayor, New TValue(0))
					Else
						oData.Where(New TField("A", "Ajuste_Id"), OperadoresFiltros.Igual, New TValue(pAjuste_id))
					End If

					oData.Where(New TField("A", "Ajuste_Estado"), OperadoresFiltros.Igual, New TValue("'AP'"))
					oData.Where(New TField("A", "Ajuste_Tipo"), OperadoresFiltros.En, New TValue("CH"))
					oData.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TField("B", "Usuario_Id"))
					oData.Where(New TField("A", "Moneda_id"), OperadoresFiltros.Igual, New TValue(pMoneda_id))
				Case "TA"
					oData.Selected(New TField("A", "Emp_Id"))
					oData.Selected(New TField("A", "Suc_Id"))
					oData.Selected(New TValue(0, "Caja_Id"))
					oData.Selected(New TValue(0, "Cierre_id"))
					oData.Selected(New TField("A", "Ajuste_id", "Retiro_id"))
					oData.Selected(New TValue(0, "Operacion_id"))
					oData.Selected(New TField("A", "Usuario_id"))
					oData.Selected(New TField("C", "Usuario_Nombre"))
					oData.Selected(New TField("A", "Ajuste_Fecha", "Retiro_Fecha"))
					oData.Selected(New TField("A", "Usuario_id", "Retiro_Usuario_Autoriza"))
					' The card and authorizer are read from the adjustment row itself and joined
					' to the catalogs per company, like the card rows of a withdrawal.
					oData.Selected(New TField("A", "Tarjeta_id"))
					oData.Selected(New TField("A", "Ajuste_Total", "Tarjeta_Monto"))
					oData.Selected(New TField("A", "Ajuste_Total", "Retiro_Tarjeta"))
					oData.Selected(New TField("A", "Ajuste_Estado", "Retiro_Estado"))
					oData.Selected(New TField("D", "Tarjeta_Nombre"))
					oData.Selected(New TField("A", "Ajuste_Tipo", "Retiro_Tipo"))
					oData.Selected(New TField("E", "Autorizador_id"))
					oData.Selected(New TField("E", "Autorizador_Nombre"))
					oData.From(New TFrom("Deposito_AjusteManual", "A", True))
					oData.From(New TFrom("Seg_Usuario", "C", True))
					oData.From(New TFrom("Tarjeta", "D", True))
					oData.From(New TFrom("Autorizador_Tarjeta", "E", True))
					oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
					oData.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucursal))
					If pAjuste_id = 0 Then
						oData.Where(New TField("A", "Ajuste_Id"), OperadoresFiltros.Mayor, New TValue(0))
					Else
						oData.Where(New TField("A", "Ajuste_Id"), OperadoresFiltros.Igual, New TValue(pAjuste_id))
					End If

					oData.Where(New TField("A", "Ajuste_Estado"), OperadoresFiltros.Igual, New TValue("'AP'"))
					oData.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TField("C", "Usuario_Id"))
					oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
					oData.Where(New TField("A", "Tarjeta_id"), OperadoresFiltros.Igual, New TField("D", "Tarjeta_id"))
					oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
					oData.Where(New TField("A", "Autorizador_id"), OperadoresFiltros.Igual, New TField("E", "Autorizador_id"))
					oData.Where(New TField("A", "Ajuste_Tipo"), OperadoresFiltros.En, New TConjunto("'TA'"))
					oData.Where(New TField("A", "Moneda_id"), OperadoresFiltros.Igual, New TValue(pMoneda_id))
				Case Else
			End Select
		Else
			' The foreign branch ignores pTipo. For example, a CH adjustment of 200 lists
			' Retiro_MonedaExt 0 and Retiro_Cheque 200, while an EF adjustment of 150 lists
			' Retiro_MonedaExt 150 and Retiro_Cheque 0.
			Dim oCase As New TCase(New TField("A", "Ajuste_Tipo"), New TValue(0), "Retiro_Cheque")
			oCase.AddWhen(New TValue("CH"), New TField("A", "Ajuste_Total"))

			Dim oCase2 As New TCase(New TField("A", "Ajuste_Tipo"), New TValue(0), "Retiro_MonedaExt")
			oCase2.AddWhen(New TValue("EF"), New TField("A", "Ajuste_Total"))

			oData.Selected(New TField("A", "Emp_Id"))
			oData.Selected(New TField("A", "Suc_Id"))
			oData.Selected(New TValue(0, "Caja_Id"))
			oData.Selected(New TValue(0, "Cierre_id"))
			oData.Selected(New TField("A", "Ajuste_id", "Retiro_id"))
			oData.Selected(New TValue(0, "Operacion_id"))
			oData.Selected(New TField("A", "Usuario_id"))
			oData.Selected(New TField("B", "Usuario_Nombre"))
			oData.Selected(New TField("A", "Ajuste_Fecha", "Retiro_Fecha"))
			oData.Selected(New TField("A", "Usuario_id", "Retiro_Usuario_Autoriza"))
			oData.Selected(New TValue(0, "Retiro_Efectivo"))
			oData.Selected(oCase2)
			oData.Selected(oCase)
			oData.Selected(New TValue(0, "Retiro_Tarjeta"))
			oData.Selected(New TValue(0, "Retiro_Monedero"))
			oData.Selected(New TValue(0, "Retiro_Cupon"))
			oData.Selected(New TValue(0, "Retiro_NotaCredito"))
			oData.Selected(New TValue(0, "Retiro_Deposito"))
			oData.Selected(New TField("A", "Ajuste_Estado", "Retiro_Estado"))
			oData.Selected(New TField("A", "Ajuste_Tipo", "Retiro_Tipo"))
			' Moneda_Monto here is the raw Ajuste_Total with a fixed rate of 1, while withdrawals
			' in this currency multiply by their Moneda_Cambio.
			oData.Selected(New TField("A", "Ajuste_Total", "Moneda_Monto"))
			oData.Selected(New TValue(1, "Moneda_Cambio"))
			oData.Selected(New TField("C", "Moneda_Simbolo"))

			oData.From(New TFrom("Deposito_AjusteManual", "A", True))
			oData.From(New TFrom("Seg_Usuario", "B", True))
			oData.From(New TFrom("Moneda", "C", True))

			oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
			oData.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucursal))
			If pAjuste_id = 0 Then
				oData.Where(New TField("A", "Ajuste_Id"), OperadoresFiltros.Mayor, New TValue(0))
			Else
				oData.Where(New TField("A", "Ajuste_Id"), OperadoresFiltros.Igual, New TValue(pAjuste_id))
			End If

			oData.Where(New TField("A", "Ajuste_Estado"), OperadoresFiltros.Igual, New TValue("'AP'"))
			' Both EF and CH adjustments are included, which is why both CASE columns are needed
			' in this branch.
			oData.Where(New TField("A", "Ajuste_Tipo"), OperadoresFiltros.En, New TConjunto("'EF','CH'"))
			oData.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TField("B", "Usuario_Id"))
			oData.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))
			' Moneda is joined on company and currency id, so an adjustment whose currency has no
			' Moneda row for its company is not listed.
			oData.Where(New TField("A", "Moneda_id"), OperadoresFiltros.Igual, New TField("C", "Moneda_id"))
			oData.Where(New TField("A", "Moneda_id"), OperadoresFiltros.Igual, New TValue(pMoneda_id))
		End If
		Return (oData)
	End Function

	''' <summary>
	''' Returns four company and branch fields joined by "|", e.g. values a, b, c and d give
	''' "a|b|c|d". On any failure, including no matching branch, it returns "ERROR:" followed by the
	''' message, so callers must check for that prefix before splitting. Failures here are not
	''' logged through Save_Msg.
	''' </summary>
	Public Function Consultar_Info_Sucursal(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As String

		Try
			Dim oData As New TQuery(_Transaccion.Conexion)
			oData.Selected(New TField("A", "Emp_Cedula"))
			oData.Selected(New TField("A", "Emp_Razon_Social"))
			oData.Selected(New TField("B", "Suc_Direccion"))
			oData.Selected(New TField("B", "Suc_Telefono"))

			oData.From(New TFrom("empresa", "A", True))
			oData.From(New TFrom("sucursal", "B", True))
			oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
			oData.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
			oData.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
			' A failed open and an empty result both throw, and the Catch turns either into the
			' ERROR: string.
			If Not oData.Open() Then
				Throw New Exception(oData.MSG_Error)
			ElseIf oData.RowCount = 0 Then
				Throw New Exception("No hay datos")
			Else
				Return (oData.Data.Rows(0)("Emp_Cedula") & "|" & oData.Data.Rows(0)("Emp_Razon_Social") & "|" & oData.Data.Rows(0)("Suc_Direccion") & "|" & oData.Data.Rows(0)("Suc_Telefono"))
			End If
		Catch ex As Exception
			_MsgError = ex.Message
			Return "ERROR:" & _MsgError
		End Try
	End Function

	''' <summary>
	''' Assigns the new Deposito_Id and inserts the header from _Cols. Failures are logged and
	''' reported as False with _MsgError set.
	''' </summary>
	Private Function Insertar_Encabezado() As Boolean
		Dim bRet As Boolean = True

		Try
			Dim oData As New TInsert(_Transaccion.Conexion)

			' The id is stored in _Cols before the insert, so every later step of Insert writes
			' the same Deposito_Id.
			_Cols.Deposito_Id = GetNext_Identity()

			oData.Table = "Deposito_Encabezado"
			oData.Into("Emp_Id", New TValue(_Cols.Emp_Id))
			oData.Into("Suc_Id", New TValue(_Cols.Suc_Id))
			oData.Into("Deposito_Id", New TValue(_Cols.Deposito_Id))
			oData.Into("Deposito_Fecha", New TValue(_Cols.Deposito_Fecha))
			oData.Into("Deposito_NumeroControl", New TValue(_Cols.Deposito_NumeroControl))
			oData.Into("Encargado_Id", New TValue(_Cols.Encargado_Id))
			oData.Into("Banco_Id", New TValue(_Cols.Banco_Id))
			oData.Into("Deposito_Cometario", New TValue(_Cols.Deposito_Cometario))
			oData.Into("Deposito_Efectivo", New TValue(_Cols.Deposito_Efectivo))
			oData.Into("Deposito_MonedaExt", New TValue(_Cols.Deposito_MonedaExt))
			oData.Into("Deposito_Cheque", New TValue(_Cols.Deposito_Cheque))
			oData.Into("Deposito_Monto", New TValue(_Cols.Deposito_Monto))
			oData.Into("Deposito_Deposito", New TValue(_Cols.Deposito_Deposito))
			oData.Into("Deposito_Tarjeta", New TValue(_Cols.Deposito_Tarjeta))
			oData.Into("Usuario_id", New TValue(_Cols.Usuario_id))
			' Moneda_id is saved with the header; Insert has already used this same field to
			' choose between the local and the foreign-currency path.
			oData.Into("Moneda_id", New TValue(_Cols.Moneda_id))

			If Not oData.Execute Then
				WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oData.MSG_Error, "Insert")
				_MsgError = oData.MSG_Error
				bRet = False
			End If
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			bRet = False
		End Try
		Return bRet
	End Function

	''' <summary>
	''' Inserts one Deposito_Detalle row per row of Detalle's DepositoDetalle table. The table is
	''' required: when it is absent the method returns False and Insert rolls back. An empty table
	''' inserts nothing and succeeds.
	''' </summary>
	Private Function Insertar_Detalle() As Boolean
		Dim bRet As Boolean = True

		Try
			If Not _Cols.Detalle.Tables.Contains("DepositoDetalle") Then
				Throw New Exception("No hay tabla Detalle")
			End If

			Dim roDetalle As DataRow

			'Borramos el detalle
			Dim oDelete As New TDelete(_Transaccion.Conexion)
			' Clears any rows stored under this company, branch and deposit key first, so the
			' numbering from 1 below cannot collide with earlier rows.
			oDelete.Table = "Deposito_Detalle"
			oDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			oDelete.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
			oDelete.Where(New TField("Deposito_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Deposito_Id))

			If oDelete.Execute Then
				Dim oData As New TInsert(_Transaccion.Conexion)
				' Detalle_Id numbers rows in table order starting at 1, e.g. three detail rows get
				' 1, 2 and 3.
				Dim i As Integer = 1

				For Each roDetalle In _Cols.Detalle.Tables("DepositoDetalle").Rows
					' The same insert builder is reused, so it is cleared before each row to drop
					' the previous row's values.
					oData.Clear()
					oData.Table = "Deposito_Detalle"
					oData.Into("Emp_Id", New TValue(_Cols.Emp_Id))
					oData.Into("Suc_Id", New TValue(_Cols.Suc_Id))
					oData.Into("Deposito_Id", New TValue(_Cols.Deposito_Id))
					oData.Into("Detalle_Id", New TValue(i))
					oData.Into("Caja_Id", New TValue(roDetalle("Caja_Id")))
					oData.Into("Cierre_Id", New TValue(roDetalle("Cierre_Id")))
					oData.Into("Retiro_Id", New TValue(roDetalle("Retiro_Id")))
					oData.Into("Deposito_Efectivo", New TValue(roDetalle("Deposito_Efectivo")))
					oData.Into("Deposito_MonedaExt", New TValue(roDetalle("Deposito_MonedaExt")))
					oData.Into("Deposito_Cheque", New TValue(roDetalle("Deposito_Cheque")))
					oData.Into("Deposito_Monto", New TValue(roDetalle("Deposito_Monto")))
					oData.Into("Deposito_Deposito", New TValue(roDetalle("Deposito_Deposito")))
					oData.Into("Deposito_Tarjeta", New TValue(roDetalle("Deposito_Tarjeta")))
					' Every DepositoDetalle row must have Tarjeta_id and Autorizador_id columns,
					' even for cash rows; reading a column the table lacks throws, and the whole
					' insert fails.
					oData.Into("Tarjeta_id", New TValue(roDetalle("Tarjeta_id")))
					oData.Into("Autorizador_id", New TValue(roDetalle("Autorizador_id")))

					' The first failing row throws; rows already inserted stay in place only until
					' Insert rolls back.
					If Not oData.Execute Then
						Throw New Exception(oData.MSG_Error)
					End If
					i = i + 1
				Next
			Else
				WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oDelete.MSG_Error, "Insertar_Detalle")
				_MsgError = oDelete.MSG_Error
				bRet = False
			End If

		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			bRet = False
		End Try
		Return bRet
	End Function

	''' <summary>
	''' Inserts one Deposito_Detalle_Cheque row per row of the optional ChequesDepositados table.
	''' Unlike the main detail, nothing is deleted first. The table needs Detalle_Cheque_id and
	''' Pago_Cuenta columns, which the ChequesRetiro listing does not produce, so they must be added
	''' before Insert.
	''' </summary>
	Private Function Insertar_Detalle_Cheques() As Boolean
		Dim bRet As Boolean = True

		Try

			If _Cols.Detalle.Tables.Contains("ChequesDepositados") Then
				Dim oData As New TInsert(_Transaccion.Conexion)
				Dim i As Integer = 1

				For Each roDetalle As DataRow In _Cols.Detalle.Tables("ChequesDepositados").Rows
					oData.Clear()
					oData.Table = "Deposito_Detalle_Cheque"
					' Company and branch come from each cheque row rather than from the header, so
					' a cheque keeps the branch it was listed under.
					oData.Into("Emp_Id", New TValue(roDetalle("Emp_Id")))
					oData.Into("Suc_Id", New TValue(roDetalle("Suc_Id")))
					oData.Into("Deposito_Id", New TValue(_Cols.Deposito_Id))
					oData.Into("Detalle_Id", New TValue(i))
					oData.Into("Detalle_Cheque_id", New TValue(roDetalle("Detalle_Cheque_id")))
					oData.Into("Banco_Id", New TValue(roDetalle("Banco_Id")))
					' TipoDoc_id, Caja_Id, Factura_Id and Pago_Id are the values the exclusion
					' subqueries of List_Cheques_Retiro compare, so once committed these cheques
					' no longer appear there.
					oData.Into("TipoDoc_id", New TValue(roDetalle("TipoDoc_id")))
					oData.Into("Caja_Id", New TValue(roDetalle("Caja_Id")))
					oData.Into("Factura_Id", New TValue(roDetalle("Factura_Id")))
					oData.Into("Pago_Numero", New TValue(roDetalle("Pago_Numero")))
					oData.Into("Pago_Descripcion", New TValue(roDetalle("Pago_Descripcion")))
					oData.Into("Pago_Cuenta", New TValue(roDetalle("Pago_Cuenta")))
					oData.Into("Pago_Total", New TValue(roDetalle("Pago_Total")))
					oData.Into("Pago_Total_Moneda", New TValue(roDetalle("Pago_Total_Moneda")))
					oData.Into("Pago_Total_Tipo_Cambio", New TValue(roDetalle("Pago_Total_Tipo_Cambio")))
					oData.Into("Moneda_Id", New TValue(roDetalle("Moneda_Id")))
					oData.Into("Pago_Id", New TValue(roDetalle("Pago_Id")))

					If Not oData.Execute Then
						Throw New Exception(oData.MSG_Error)
					End If
					i = i + 1
				Next
			End If
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			bRet = False
		End Try
		Return bRet
	End Function

	''' <summary>
	''' For each RetirosDepositados row, sets state DE and this Deposito_id on the source of the
	''' amount. A nonzero Caja_Id means a Caja_Cierre_Retiro row keyed by the full five-part key;
	''' Caja_Id 0 means a Deposito_AjusteManual row whose Ajuste_Id is the row's Retiro_Id. An
	''' absent or empty table marks nothing and returns True.
	''' </summary>
	Private Function Marcar_Retiros_Depositados() As Boolean
		Dim bRet As Boolean = True

		Try
			Dim roDetalle As DataRow
			Dim oUpdate As New TUpdate(_Transaccion.Conexion)

			If _Cols.Detalle.Tables.Contains("RetirosDepositados") Then
				If _Cols.Detalle.Tables("RetirosDepositados").Rows.Count > 0 Then
					For Each roDetalle In _Cols.Detalle.Tables("RetirosDepositados").Rows
						' One update builder serves every row, so it is cleared first to drop the
						' previous table, values and conditions.
						oUpdate.Clear()
						If roDetalle("Caja_Id") <> 0 Then
							oUpdate.Table = "Caja_Cierre_Retiro"
							oUpdate.SetValue("Retiro_Estado", New TValue("DE"))
							oUpdate.SetValue("Deposito_id", New TValue(_Cols.Deposito_Id))

							oUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Emp_id")))
							oUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Suc_Id")))
							oUpdate.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Caja_Id")))
							oUpdate.Where(New TField("Cierre_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Cierre_Id")))
							oUpdate.Where(New TField("Retiro_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Retiro_Id")))

							If Not oUpdate.Execute Then
								Throw New Exception(oUpdate.MSG_Error)
							End If
						Else
							oUpdate.Table = "Deposito_AjusteManual"
							oUpdate.SetValue("Ajuste_Estado", New TValue("DE"))
							oUpdate.SetValue("Deposito_id", New TValue(_Cols.Deposito_Id))

							oUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Emp_id")))
							oUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Suc_Id")))
							' For adjustments, the detail row's Retiro_Id carries the Ajuste_Id,
							' because the listing exposes Ajuste_id under that name.
							oUpdate.Where(New TField("Ajuste_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Retiro_Id")))

							If Not oUpdate.Execute Then
								Throw New Exception(oUpdate.MSG_Error)
							End If
						End If
					Next
				End If
			End If
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			bRet = False
		End Try
		Return bRet
	End Function

	''' <summary>
	''' Marks card amounts as DE for this deposit, routing on Caja_Id exactly like the withdrawal
	''' marking. Card rows are matched on the withdrawal key plus Tarjeta_Id and Autorizador_id, so
	''' TarjetasDepositados must carry both columns.
	''' </summary>
	Private Function Marcar_Tarjetas_Depositados() As Boolean
		Dim bRet As Boolean = True

		Try
			Dim roDetalle As DataRow
			Dim oUpdate As New TUpdate(_Transaccion.Conexion)

			If _Cols.Detalle.Tables.Contains("TarjetasDepositados") Then
				If _Cols.Detalle.Tables("TarjetasDepositados").Rows.Count > 0 Then
					For Each roDetalle In _Cols.Detalle.Tables("TarjetasDepositados").Rows
						oUpdate.Clear()
						If roDetalle("Caja_Id") <> 0 Then
							oUpdate.Table = "Caja_Cierre_Retiro_Tarjetas"
							oUpdate.SetValue("Retiro_Estado", New TValue("DE"))
							oUpdate.SetValue("Deposito_id", New TValue(_Cols.Deposito_Id))

							oUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Emp_id")))
							oUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Suc_Id")))
							oUpdate.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Caja_Id")))
							oUpdate.Where(New TField("Cierre_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Cierre_Id")))
							oUpdate.Where(New TField("Retiro_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Retiro_Id")))
							oUpdate.Where(New TField("Tarjeta_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Tarjeta_Id")))
							' With the card and the authorizer in the key, only that single card
							' row of the withdrawal changes state; other cards of the same
							' withdrawal stay AP.
							oUpdate.Where(New TField("Autorizador_id"), OperadoresFiltros.Igual, New TValue(roDetalle("Autorizador_id")))

							If Not oUpdate.Execute Then
								Throw New Exception(oUpdate.MSG_Error)
							End If
						Else
							oUpdate.Table = "Deposito_AjusteManual"
							oUpdate.SetValue("Ajuste_Estado", New TValue("DE"))
							oUpdate.SetValue("Deposito_id", New TValue(_Cols.Deposito_Id))

							oUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Emp_id")))
							oUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Suc_Id")))
							oUpdate.Where(New TField("Ajuste_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Retiro_Id")))

							If Not oUpdate.Execute Then
								Throw New Exception(oUpdate.MSG_Error)
							End If
						End If
					Next
				End If
			End If
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			bRet = False
		End Try
		Return bRet
	End Function

	''' <summary>
	''' Foreign-currency version of the withdrawal marking. It updates Caja_Cierre_Retiro_Monedas
	''' only for the deposit's currency, e.g. a withdrawal holding currencies 2 and 3 deposited in
	''' currency 2 marks only its currency-2 row. Caja_Cierre_Retiro itself is left unchanged, and
	''' adjustments are marked as on the local path.
	''' </summary>
	Private Function Marcar_Retiros_Depositados_OtraMoneda() As Boolean
		Dim bRet As Boolean = True

		Try
			Dim roDetalle As DataRow
			Dim oUpdate As New TUpdate(_Transaccion.Conexion)

			If _Cols.Detalle.Tables.Contains("RetirosDepositados") Then
				If _Cols.Detalle.Tables("RetirosDepositados").Rows.Count > 0 Then
					For Each roDetalle In _Cols.Detalle.Tables("RetirosDepositados").Rows
						oUpdate.Clear()
						If roDetalle("Caja_Id") <> 0 Then
							oUpdate.Table = "Caja_Cierre_Retiro_Monedas"
							oUpdate.SetValue("Retiro_Estado", New TValue("DE"))
							oUpdate.SetValue("Deposito_id", New TValue(_Cols.Deposito_Id))
							oUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Emp_id")))
							oUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Suc_Id")))
							oUpdate.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Caja_Id")))
							oUpdate.Where(New TField("Cierre_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Cierre_Id")))
							oUpdate.Where(New TField("Retiro_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Retiro_Id")))
							' The currency condition restricts the update to the deposit's own
							' currency row of that withdrawal.
							oUpdate.Where(New TField("Moneda_id"), OperadoresFiltros.Igual, New TValue(_Cols.Moneda_id))

							If Not oUpdate.Execute Then
								Throw New Exception(oUpdate.MSG_Error)
							End If
						Else
							oUpdate.Table = "Deposito_AjusteManual"
							oUpdate.SetValue("Ajuste_Estado", New TValue("DE"))
							oUpdate.SetValue("Deposito_id", New TValue(_Cols.Deposito_Id))
							oUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Emp_id")))
							oUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Suc_Id")))
							oUpdate.Where(New TField("Ajuste_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Retiro_Id")))

							If Not oUpdate.Execute Then
								Throw New Exception(oUpdate.MSG_Error)
							End If
						End If
					Next
				End If
			End If
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			bRet = False
		End Try
		Return bRet
	End Function

	''' <summary>
	''' Runs the Inv_Deposito_Envia_Banco procedure with company, branch and the new deposit id. It
	''' is called last, after all rows of the deposit are written on this connection. On failure it
	''' only sets _MsgError; Insert's Catch does the logging.
	''' </summary>
	Private Function Enviar_Depositos_Bancos() As Boolean
		Try
			Dim oData As New TStoreProcedure(_Transaccion.Conexion)
			oData.SpName = "Inv_Deposito_Envia_Banco"
			oData.Param(New TValue(_Cols.Emp_Id), TTipoParamSP.Input)
			oData.Param(New TValue(_Cols.Suc_Id), TTipoParamSP.Input)
			oData.Param(New TValue(_Cols.Deposito_Id), TTipoParamSP.Input)

			If Not oData.Execute Then
				_MsgError = oData.MSG_Error
				Return False
			Else
				Return True
			End If
		Catch ex As Exception
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Runs three checks before anything is written; pMoneda_Id is the company's local currency.
	''' The control number must be new for the company and encargado in any branch. An encargado
	''' found by ListKey must be active. No chosen withdrawal may already be DE in the currency
	''' being deposited.
	''' </summary>
	Private Function Valida_NumeroControl(ByVal pMoneda_Id As Integer) As Boolean
		Dim bRet As Boolean = True

		Try
			'1) verificar que no exista num control
			Dim oData As New TQuery(_Transaccion.Conexion)

			oData.Selected(New TField("A", "Deposito_Id"))
			oData.From(New TFrom("Deposito_Encabezado", "A", True))
			oData.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			oData.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
			oData.Where(New TField("A", "Deposito_Id"), OperadoresFiltros.Mayor, New TValue(0))
			' The control number is compared together with Encargado_Id, so the same number under
			' a different encargado passes.
			oData.Where(New TField("A", "Deposito_NumeroControl"), OperadoresFiltros.Igual, New TValue(_Cols.Deposito_NumeroControl))
			oData.Where(New TField("A", "Encargado_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Encargado_Id))
			If oData.Open Then
				If oData.RowCount = 0 Then
					bRet = True
				Else
					Throw New Exception("El número de control ya esta registrado. Verifique")
				End If
			Else
				Throw New Exception(oData.MSG_Error)
			End If

			'2. Validamos que el encargado este activo
			Dim oEncargado As New WELVAVEX.Catalogos.TDepositoEncargado(_Transaccion.Conexion)
			oEncargado.Col.Emp_Id = _Cols.Emp_Id
			oEncargado.Col.Encargado_Id = _Cols.Encargado_Id
			' When ListKey does not find the encargado, this check is skipped and validation goes
			' on.
			If oEncargado.ListKey() Then
				If Not oEncargado.Col.Activo Then
					Throw New Exception("El encargado esta inactivo.")
				End If
			End If

			'3. Validamos que los retiros seleccionados no esten marcados como aplicados
			If _Cols.Detalle.Tables.Contains("RetirosDepositados") Then
				If _Cols.Detalle.Tables("RetirosDepositados").Rows.Count > 0 Then
					For Each roDetalle As DataRow In _Cols.Detalle.Tables("RetirosDepositados").Rows
						' The query builder from step 1 is cleared and reused for each withdrawal
						' row.
						oData.Clear()
						oData.Selected(New TField("A", "Retiro_Estado"))
						oData.From(New TFrom("Caja_Cierre_Retiro", "A", True))
						oData.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Emp_id")))
						oData.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Suc_Id")))
						oData.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Caja_Id")))
						oData.Where(New TField("Cierre_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Cierre_Id")))
						oData.Where(New TField("Retiro_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Retiro_Id")))
						' A withdrawal not found in Caja_Cierre_Retiro, or found with any state
						' other than DE, passes this check.
						If oData.Open Then
							If oData.RowCount > 0 Then
								' Example: a withdrawal already DE in Caja_Cierre_Retiro but
								' deposited now in currency 2 passes if its currency-2 row is AP,
								' and fails if that row is DE.
								If oData.Data.Rows(0)("Retiro_Estado") = "DE" Then
									'Ya no puede estar aplicado en la moneda local
									If _Cols.Moneda_id <> pMoneda_Id Then
										'verifico que si y pudiera estar aplicado en la moneda que aplica el depósito
										oData.Clear()
										oData.Selected(New TField("A", "Retiro_Estado"))
										oData.From(New TFrom("Caja_Cierre_Retiro_Monedas", "A", True))
										oData.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Emp_id")))
										oData.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Suc_Id")))
										oData.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Caja_Id")))
										oData.Where(New TField("Cierre_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Cierre_Id")))
										oData.Where(New TField("Retiro_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Retiro_Id")))
										oData.Where(New TField("Moneda_id"), OperadoresFiltros.Igual, New TValue(_Cols.Moneda_id))

										If oData.Open Then
											If oData.RowCount > 0 Then
												If oData.Data.Rows(0)("Retiro_Estado") = "DE" Then
													' The key is shown zero-padded, e.g. branch 1, cash
													' register 2, close 35 and withdrawal 4 appear as
													' 001-02-0035-004.
													Throw New Exception("El retiro " & Format(roDetalle("Suc_Id"), "000") & "-" & Format(roDetalle("Caja_Id"), "00") & "-" & Format(roDetalle("Cierre_Id"), "0000") & "-" & Format(roDetalle("Retiro_Id"), "000") & " ya fue aplicado en otro depósito.")
												End If
											End If
										Else
											Throw New Exception(oData.MSG_Error)
										End If
									Else
										Throw New Exception("El retiro " & Format(roDetalle("Suc_Id"), "000") & "-" & Format(roDetalle("Caja_Id"), "00") & "-" & Format(roDetalle("Cierre_Id"), "0000") & "-" & Format(roDetalle("Retiro_Id"), "000") & " ya fue aplicado en otro depósito.")
									End If
								End If
							End If
						Else
							Throw New Exception(oData.MSG_Error)
						End If
					Next
				End If
			End If
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			bRet = False
		End Try
		Return bRet
	End Function

	''' <summary>
	''' Builds table tmp with one row per deposited withdrawal or adjustment in the deposit's
	''' currency, then RetirosMonedas with the totals. Both tables are added to _Cols.Detalle,
	''' replacing any tables of the same names left there by an earlier run on the same
	''' Detalle.
	''' </summary>
	Private Function Obtengo_Retiro_Monedas() As Boolean
		Dim bRet As Boolean = True

		Try
			Dim roDetalle As DataRow
			Dim oData As New TQuery(_Transaccion.Conexion), oData1 As New TQuery(_Transaccion.Conexion), oUnion As New TUnion(_Transaccion.Conexion)

			'Monedas
			Dim oData2 As DataTable = Defino_Tabla_Tmp()

			If _Cols.Detalle.Tables.Contains("RetirosDepositados") Then
				If _Cols.Detalle.Tables("RetirosDepositados").Rows.Count > 0 Then
					For Each roDetalle In _Cols.Detalle.Tables("RetirosDepositados").Rows
						oData.Clear()
						oData1.Clear()
						oUnion.Clear()

						' Each currency amount is converted to base with its own rate and rounded
						' up, e.g. 10.5 units at 7.35 gives 77.175, which becomes 78.
						Dim oMultiply As New TExpOperation(New TField("A", "Moneda_Monto"), OperacionExp.Mult, New TField("A", "Moneda_Cambio"), "Moneda_Monto_Base")

						oData.Selected(New TField("A", "Caja_Id"))
						oData.Selected(New TField("A", "Cierre_Id"))
						oData.Selected(New TField("A", "Retiro_Id"))
						oData.Selected(New TField("A", "Moneda_Id"))
						oData.Selected(New TField("A", "Moneda_Monto"))
						oData.Selected(New TCeiling(oMultiply, "Moneda_Monto_Base"))
						oData.From(New TFrom("Caja_Cierre_Retiro_Monedas", "A", True))
						oData.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
						oData.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
						oData.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Caja_Id")))
						oData.Where(New TField("Cierre_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Cierre_Id")))
						oData.Where(New TField("Retiro_Id"), OperadoresFiltros.Igual, New TValue(roDetalle("Retiro_Id")))
						oData.Where(New TField("Moneda_id"), OperadoresFiltros.Igual, New TValue(_Cols.Moneda_id))

						Dim oMultiply1 As New TExpOperation(New TField("A", "Ajuste_Total"), OperacionExp.Mult, New TField("A", "Moneda_Cambio"), "Moneda_Monto_Base")
						' Zero constants cast to int stand in for Caja_Id and Cierre_Id, so the
						' column types match the first query and the Int32 columns of tmp; the
						' unnamed columns take their names from the first SELECT.
						oData1.Selected(New TCast(New TValue(0), TypeField.Int))
						oData1.Selected(New TCast(New TValue(0), TypeField.Int))
						oData1.Selected(New TField("A", "Ajuste_id"))
						oData1.Selected(New TField("A", "Moneda_Id"))
						oData1.Selected(New TField("A", "Ajuste_Total"))
						oData1.Selected(New TCeiling(oMultiply1, "Moneda_Monto_Base"))
						oData1.From(New TFrom("Deposito_AjusteManual", "A", True))
						oData1.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
						oData1.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
						' The constants 0 are compared with the detail row's Caja_Id and
						' Cierre_Id, so the adjustment part returns rows only for detail rows with
						' both at 0; for Caja_Id 3 the test 0 = 3 is false and only the withdrawal
						' part can match.
						oData1.Where(New TValue(0), OperadoresFiltros.Igual, New TValue(roDetalle("Caja_Id")))
						oData1.Where(New TValue(0), OperadoresFiltros.Igual, New TValue(roDetalle("Cierre_Id")))
						oData1.Where(New TField("Ajuste_id"), OperadoresFiltros.Igual, New TValue(roDetalle("Retiro_Id")))
						' Both parts are limited to the deposit currency, so tmp ends up holding
						' amounts in a single currency.
						oData1.Where(New TField("Moneda_id"), OperadoresFiltros.Igual, New TValue(_Cols.Moneda_id))

						oUnion.AddSql(oData)
						oUnion.AddSql(oData1)

						If oUnion.Open Then
							If oUnion.RowCount > 0 Then
								oUnion.Data.TableName = "tmp"
								' Each row's result is appended to oData2, so tmp accumulates one
								' entry per matched withdrawal or adjustment over the whole loop.
								oData2.Merge(oUnion.Data)
							End If
						Else
							Throw New Exception(oUnion.MSG_Error)
						End If
					Next

					If Not IsNothing(oData2) Then
						If _Cols.Detalle.Tables.Contains("RetirosMonedas") Then
							_Cols.Detalle.Tables.Remove("RetirosMonedas")
						End If
						If _Cols.Detalle.Tables.Contains("tmp") Then
							_Cols.Detalle.Tables.Remove("tmp")
						End If
						_Cols.Detalle.Tables.Add(oData2)

						'obtengo totales por moneda
						If Not Defino_Totales_X_Moneda() Then
							' Defino_Totales_X_Moneda looks up tmp in _Cols.Detalle, so the Add
							' above must happen first.
							Throw New Exception(_MsgError)
						End If
					End If
				End If
			End If
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			bRet = False
		End Try
		Return bRet
	End Function

	''' <summary>
	''' Builds the totals through Obtengo_Retiro_Monedas and inserts one Deposito_Moneda row per
	''' RetirosMonedas row. Both tmp queries filter on _Cols.Moneda_id, so there is at most one
	''' total row and the Moneda_Id written from _Cols equals the row's own. Without
	''' RetirosDepositados rows nothing is inserted and the method returns True.
	''' </summary>
	Private Function Insertar_Monedas() As Boolean
		Dim bRet As Boolean = True

		Try
			'primero consulto las retiros por monedas
			If Obtengo_Retiro_Monedas() Then
				'insertamos en Detalle_Monedas
				Dim oData As New TInsert(_Transaccion.Conexion)
				Dim roDetalle As DataRow

				If _Cols.Detalle.Tables.Contains("RetirosMonedas") Then
					If _Cols.Detalle.Tables("RetirosMonedas").Rows.Count > 0 Then
						For Each roDetalle In _Cols.Detalle.Tables("RetirosMonedas").Rows
							oData.Clear()
							oData.Table = "Deposito_Moneda"
							oData.Into("Emp_Id", New TValue(_Cols.Emp_Id))
							oData.Into("Suc_Id", New TValue(_Cols.Suc_Id))
							oData.Into("Deposito_Id", New TValue(_Cols.Deposito_Id))
							oData.Into("Moneda_Id", New TValue(_Cols.Moneda_id))
							' The foreign total goes to Deposito_MonedaExt and the rounded base
							' total to Deposito_Monto. For example, withdrawals of 100 and 50 at
							' rate 7.35 give 150 and 735 + 368 = 1103, because each row is rounded
							' up before summing.
							oData.Into("Deposito_MonedaExt", New TValue(roDetalle("Moneda_Monto")))
							oData.Into("Deposito_Monto", New TValue(roDetalle("Moneda_Monto_Base")))

							If Not oData.Execute Then
								Throw New Exception(oData.MSG_Error)
							End If
						Next
					End If
				End If
			Else
				Throw New Exception(_MsgError)
			End If
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			bRet = False
		End Try
		Return bRet
	End Function

	''' <summary>
	''' Splits pLista on commas and looks for an exact, case-sensitive match without trimming, e.g.
	''' "EF,CH" contains "CH" but "EF, CH" does not, because of the space.
	''' </summary>
	Private Function Existe_Valor(ByVal pLista As String, ByVal pValor As String) As Boolean
		Dim bRet As Boolean = False
		Dim sArray() As String = pLista.Split(",")

		For i As Integer = 0 To sArray.Length - 1
			If sArray(i) = pValor Then
				bRet = True
				Exit For
			End If
		Next
		Return bRet
	End Function

	''' <summary>
	''' Works in two passes over tmp. It first creates one RetirosMonedas row per distinct Moneda_Id
	''' with zero totals, then adds every tmp row of that currency into its totals. An empty tmp
	''' adds no table. Errors set _MsgError without logging, and Obtengo_Retiro_Monedas logs them.
	''' </summary>
	Private Function Defino_Totales_X_Moneda() As Boolean
		Dim bRet As Boolean = True

		Try
			Dim roDetalle As DataRow

			'primero obtengo las monedas utilizadas
			If _Cols.Detalle.Tables.Contains("tmp") Then
				If _Cols.Detalle.Tables("tmp").Rows.Count > 0 Then

					Dim oData1 As DataTable = Defino_Tabla()
					Dim roDetalleN As DataRow = Nothing
					For Each roDetalle In _Cols.Detalle.Tables("tmp").Rows
						' The filter string is built from a numeric id, e.g. "Moneda_Id = 2", and
						' an empty match means this currency has no total row yet.
						Dim roDetalleM As DataRow() = oData1.Select("Moneda_Id = " & roDetalle("Moneda_Id"))
						If roDetalleM.Length = 0 Then
							roDetalleN = oData1.NewRow
							roDetalleN("Moneda_Id") = roDetalle("Moneda_Id")
							roDetalleN("Moneda_Monto") = 0
							roDetalleN("Moneda_Monto_Base") = 0
							oData1.Rows.Add(roDetalleN)
						End If
					Next

					If IsNothing(oData1) Then
						Throw New Exception("No hay registro de monedas")
					Else
						For Each roDetalle In oData1.Rows
							Dim roDetalleM As DataRow() = _Cols.Detalle.Tables("tmp").Select("Moneda_Id = " & roDetalle("Moneda_Id"))
							If roDetalleM.Length > 0 Then
								For i As Integer = 0 To roDetalleM.Length - 1
									' Amounts accumulate into the row, e.g. tmp rows of 100 and 50
									' in currency 2 leave Moneda_Monto 150 on that currency's row.
									roDetalle("Moneda_Monto") = roDetalle("Moneda_Monto") + roDetalleM(i)("Moneda_Monto")
									roDetalle("Moneda_Monto_Base") = roDetalle("Moneda_Monto_Base") + roDetalleM(i)("Moneda_Monto_Base")
								Next
							End If
						Next
					End If

					' Adding the table fails if Detalle already holds a RetirosMonedas table;
					' Obtengo_Retiro_Monedas removes the old one before calling this method.
					_Cols.Detalle.Tables.Add(oData1)
				End If
			End If
		Catch ex As Exception
			_MsgError = ex.Message
			bRet = False
		End Try
		Return bRet
	End Function

	Private Function Defino_Tabla() As DataTable
		' Insertar_Monedas looks this table up by the name RetirosMonedas and reads Moneda_Monto
		' and Moneda_Monto_Base from it, so those names must stay as they are.
		Dim oData As New DataTable("RetirosMonedas")

		'Monedas
		oData.Columns.Add(New DataColumn("Moneda_Id", Type.GetType("System.Int32")))
		oData.Columns.Add(New DataColumn("Moneda_Monto", Type.GetType("System.Double")))
		oData.Columns.Add(New DataColumn("Moneda_Monto_Base", Type.GetType("System.Double")))
		Return (oData)
	End Function

	''' <summary>
	''' Defino_Totales_X_Moneda looks this table up by the name tmp. Merge fills it from the union
	''' by column name, and throws unless each column has the union's type (int ids, float amounts).
	''' </summary>
	Private Function Defino_Tabla_Tmp() As DataTable
		Dim oData As New DataTable("tmp")

		'Monedas
		oData.Columns.Add(New DataColumn("Caja_Id", Type.GetType("System.Int32")))
		oData.Columns.Add(New DataColumn("Cierre_Id", Type.GetType("System.Int32")))
		oData.Columns.Add(New DataColumn("Retiro_Id", Type.GetType("System.Int32")))
		oData.Columns.Add(New DataColumn("Moneda_Id", Type.GetType("System.Int32")))
		oData.Columns.Add(New DataColumn("Moneda_Monto", Type.GetType("System.Double")))
		oData.Columns.Add(New DataColumn("Moneda_Monto_Base", Type.GetType("System.Double")))
		Return (oData)
	End Function

End Class
