' Keeps the CEDI receipt slips ("boletas"): one header row, its article detail rows and its lot
' rows, stored in live tables and in matching "_Hist" tables. The current key and the loaded
' values sit in _Cols, and the working rows sit in named tables of _Data ("Encabezado", "Detalle",
' "DataMatrix", "Conteos", "DetalleLotes"). Each public write method begins a transaction on
' _Transaccion and runs private helpers in order. A helper reports failure by returning False with
' _MsgError set. The public method then throws, which sends it to its Catch, where it rolls back,
' logs through Save_Msg and returns False. Aplicar and AplicarRecibidoProveedor first run a full
' modify, which commits on its own, and then do further work.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TBoletaCEDI
	Inherits TManagerTable
	''' <summary>
	''' Holds the key and values of the slip being worked on. Record_Load fills it from the loaded
	''' header row, and the write helpers overwrite its key fields from _Data before they build
	''' their SQL.
	''' </summary>
	Private _Cols As New TRegBoletaCEDI()
	Public Property Col As TRegBoletaCEDI
		Get
			Return _Cols
		End Get
		Set(value As TRegBoletaCEDI)
			_Cols = value
		End Set
	End Property
	Public Sub New(pConexion As Acceso_Generico)
		MyBase.New(pConexion)
	End Sub
	''' <summary>
	''' Company parameters filled by Cargar_Moneda. Its Moneda_Local and Moneda_Dolar feed every
	''' dollar conversion on insert and modify.
	''' </summary>
	Private _ParamEmpresa As TRegParamEmpresa
	''' <summary>
	''' Exchange-rate object built by Cargar_Moneda. Aplicar reads its Col.Monto after
	''' Modify_Aplicar has run Cargar_Moneda, so Aplicar depends on that earlier call to set this
	''' field.
	''' </summary>
	Private _Moneda_Tipo_Cambio As Catalogos.TMonedaCambio

	''' <summary>
	''' Loads the approved ("AP") entry counts of type pTipo for the current order that are already
	''' tied to the current Boleta_Id through Documento_Aplica_Conteo. It adds them to _Data as
	''' table "Conteos", which Update_Conteos_Detalle and Remove read.
	''' </summary>
	Public Function LlenarConteosEntrada(pTipo As Short) As Boolean
		Try
			Dim que As New TQuery(_Transaccion.Conexion)
			que.Selected(New TField("A", "Conteo_Id"))
			que.From(New TFrom("INV_Conteo_Entrada_Encabezado", "A", True))
			que.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			que.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
			que.Where(New TField("A", "Conteo_Documento"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
			que.Where(New TField("A", "Conteo_Estado"), OperadoresFiltros.Igual, New TValue("AP"))
			que.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(pTipo))
			' Matches only counts whose Documento_Aplica_Conteo already equals _Cols.Boleta_Id, so
			' _Cols must hold the slip key before this call.
			que.Where(New TField("A", "Documento_Aplica_Conteo "), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
			If que.Open Then
				que.Data.TableName = "Conteos"
				' A DataSet refuses a second table with the same name. If "Conteos" is already
				' present, the Add throws, and the Catch turns that into a False result.
				_Data.Tables.Add(que.Data)
				Return True
			Else
				WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, que.MSG_Error, "LlenarConteosEntrada")
				Return False
			End If
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Links every count listed in the "Conteos" table to this slip by writing _Cols.Boleta_Id into
	''' Documento_Aplica_Conteo. The update is limited to rows of the same company, branch, count
	''' type and order whose id is in the list.
	''' </summary>
	Private Function Update_Conteos_Detalle(pTipo As Short) As Boolean
		Try
			' Reloads the key fields from the header row, because this runs inside Insert after
			' Insertar_Encabezado and needs Pedido_Id for the WHERE clause.
			Dim row As DataRow = _Data.Tables("Encabezado").Rows(0)
			_Cols.Emp_Id = CInt(row("Emp_Id"))
			_Cols.Suc_Id = CInt(row("Suc_Id"))
			_Cols.Bodega_Id = CInt(row("Bodega_Id"))
			_Cols.Pedido_Id = CInt(row("Pedido_Id"))
			Dim Arey As String = Nothing
			Dim lstr As String = Nothing
			If _Data.Tables.Contains("Conteos") Then
				If _Data.Tables("Conteos").Rows.Count >= 1 Then
					Dim reg As DataRow = Nothing
					' Both branches append the id and a comma. For Conteo_Id values 5 and 8, the
					' string becomes "5,8," and TrimEnd gives "5,8".
					For Each reg In _Data.Tables("Conteos").Rows
						If Arey = Nothing Then
							Arey = Arey & reg("Conteo_Id").ToString & ","
						Else
							Arey = Arey & reg("Conteo_Id").ToString & ","
						End If
					Next
					lstr = Arey.TrimEnd(","c)
				End If
			End If
			Dim modate As New TUpdate(_Transaccion.Conexion)
			modate.Table = "INV_Conteo_Entrada_Encabezado"
			modate.SetValue("Documento_Aplica_Conteo", New TValue(_Cols.Boleta_Id))
			modate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			modate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
			modate.Where(New TField("Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(pTipo))
			modate.Where(New TField("conteo_documento"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
			' The comma list becomes an IN set. Insert calls this method only when "Conteos" has
			' at least one row, so the list is filled on that path.
			modate.Where(New TField("", "conteo_id"), OperadoresFiltros.En, New TConjunto(lstr))
			If modate.Execute Then
				Return True
			Else
				WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, modate.MSG_Error, "INV_Conteo_Entrada_Encabezado")
				_MsgError = modate.MSG_Error
				Return False
			End If
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Creates a new slip in one transaction, in this order: duplicate-order check, header (which
	''' assigns the new Boleta_Id), detail rows, lot rows without creating lot masters, and finally
	''' the count links. Any step that fails throws, and the Catch rolls everything back.
	''' </summary>
	Public Overrides Function Insert() As Boolean
		Try
			_Transaccion.BeginTransaction()
			' Existe_Boleta_Cedi returns an empty string when no live slip uses the same company,
			' branch, warehouse, CEDI, order and sub-order. Any text it returns becomes the error
			' message.
			Dim str_Boleta As String = Existe_Boleta_Cedi()

			If str_Boleta <> "" Then
				Throw New Exception(str_Boleta)
			End If
			If Not Insertar_Encabezado() Then
				Throw New Exception(_MsgError)
			End If

			If Not Insertar_Detalle() Then
				Throw New Exception(_MsgError)
			End If

			' False means the lot rows are copied into Boleta_Cedi_Detalle_Lote only.
			' Articulo_Lote master rows are created only on the apply path.
			If Not Insertar_Detalle_Lote(False) Then
				Throw New Exception(_MsgError)
			End If
			' The counts are linked only when the caller filled a "Conteos" table in _Data
			' beforehand. Without one, the slip is saved with no count links.
			If _Data.Tables.Contains("Conteos") Then
				If _Data.Tables("Conteos").Rows.Count >= 1 Then
					If Not Update_Conteos_Detalle(TConteoEntrada.Tipo_Conteo.Cedi) Then
						Throw New Exception(_MsgError)
					End If
				End If
			End If
			_Transaccion.Commit()
			Return True
		Catch ex As Exception
			_Transaccion.RollBack()
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Rewrites an existing slip. It takes the key from the "Encabezado" row, refuses slips that
	''' were already applied, received or removed, and then replaces the header, the detail and the
	''' lot rows inside one transaction.
	''' </summary>
	Public Overrides Function Modify() As Boolean
		Try
			_Transaccion.BeginTransaction()
			Dim row As DataRow = _Data.Tables("Encabezado").Rows(0)
			_Cols.Emp_Id = CInt(row("Emp_Id"))
			_Cols.Suc_Id = CInt(row("Suc_Id"))
			_Cols.Bodega_Id = CInt(row("Bodega_Id"))
			_Cols.Boleta_Id = CInt(row("Boleta_Id"))
			_Cols.Usuario_Crea = CInt(row("Boleta_Usuario_Crea"))
			' Checked inside the transaction and before any write, so a slip changed by another
			' user since it was loaded is rejected with ValidaEstadoBoleta's message.
			Dim Mystr As String = ValidaEstadoBoleta()
			If Mystr <> "" Then
				Throw New Exception(Mystr)
			End If
			If Not Modificar_Encabezado() Then
				Throw New Exception(_MsgError)
			End If

			If Not Modificar_Detalle() Then
				Throw New Exception(_MsgError)
			End If
			If Not Modificar_Detalle_Lotes() Then
				Throw New Exception(_MsgError)
			End If
			_Transaccion.Commit()
			Return True
		Catch ex As Exception
			_Transaccion.RollBack()
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try

	End Function

	''' <summary>
	''' Deletes a slip and clears its count links. No header row is read here, so the key comes from
	''' _Cols as left by an earlier load or write.
	''' </summary>
	Public Overrides Function Remove() As Boolean
		Try
			_Transaccion.BeginTransaction()
			Dim Mystr As String = ValidaEstadoBoleta()
			If Mystr <> "" Then
				Throw New Exception(Mystr)
			End If

			' Detail and lot rows are deleted before the header row. If either child delete fails,
			' the exception skips the header delete, and the Catch rolls back.
			If Not Borrar_Detalle() Then
				Throw New Exception(_MsgError)
			End If
			If Not Borrar_Detalle_Lotes() Then
				Throw New Exception(_MsgError)
			Else
				Dim del As New TDelete(_Transaccion.Conexion)
				del.Table = "Boleta_Cedi_Encabezado"
				del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
				del.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
				del.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
				del.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
				If Not del.Execute Then
					Throw New Exception(del.MSG_Error)
				End If
			End If
			' Loads type-1 counts still tied to this Boleta_Id into "Conteos". The boolean result
			' is not checked, and a missing table simply means nothing is unlinked.
			LlenarConteosEntrada(1)
			Dim lstr As String = Nothing
			If _Data.Tables.Contains("Conteos") Then
				If _Data.Tables("Conteos").Rows.Count >= 1 Then
					Dim Arey As String = Nothing
					Dim reg As DataRow = Nothing
					For Each reg In _Data.Tables("Conteos").Rows
						If Arey = Nothing Then
							Arey = Arey & reg("Conteo_Id").ToString & ","
						Else
							Arey = Arey & reg("Conteo_Id").ToString & ","
						End If
					Next
					lstr = Arey.TrimEnd(","c)
				End If
			End If
			' The update runs only when at least one count id was gathered.
			' Documento_Aplica_Conteo goes back to 0 for those counts.
			If lstr <> Nothing Then
				Dim Mod_conteo As New TUpdate(_Transaccion.Conexion)
				Mod_conteo.Table = "INV_Conteo_Entrada_Encabezado"
				Mod_conteo.SetValue("Documento_Aplica_Conteo", New TValue(0))
				Mod_conteo.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
				Mod_conteo.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
				Mod_conteo.Where(New TField("Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(TConteoEntrada.Tipo_Conteo.Cedi))
				Mod_conteo.Where(New TField("conteo_documento"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
				Mod_conteo.Where(New TField("", "conteo_id"), OperadoresFiltros.En, New TConjunto(lstr))
				If Not Mod_conteo.Execute Then
					WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Mod_conteo.MSG_Error, "INV_Conteo_Entrada_Encabezado")
					_MsgError = Mod_conteo.MSG_Error
					Throw New Exception(_MsgError)
				End If
			End If
			_Transaccion.Commit()
			Return True
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			' Here the Catch logs the message before it rolls back. Otherwise it ends the same way
			' as the other write methods.
			_Transaccion.RollBack()
			Return False
		End Try
	End Function

	''' <summary>
	''' Loads one slip by its full key (company, branch, warehouse, Boleta_Id) from the live table
	''' and then its detail and lot rows. When the live table has no match, it looks in the history
	''' tables instead.
	''' </summary>
	Public Overrides Function ListKey() As Boolean
		Try
			' A left join, so a slip that has no applying user yet is still returned. TIsNull
			' below turns the missing user name into an empty string.
			Dim jnSeg As New TJoin(TTipoJoin.Left, "Seg_Usuario", "U", True)

			jnSeg.Where(New TField("U", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Boleta_Usuario_Aplica"))

			Dim que As New TQuery(_Transaccion.Conexion)
			que.Selected(New TField("A", "Emp_Id"))
			que.Selected(New TField("A", "Suc_Id"))
			que.Selected(New TField("A", "Bodega_Id"))
			que.Selected(New TField("A", "Boleta_Id"))
			que.Selected(New TField("A", "Cedi_Id"))
			' Builds the "Cedi" column from Cedi_Id and the CEDI branch name (Sucursal alias B)
			' joined by " - ". LlenarDetalleBoletaCedi later parses the numeric id back out of
			' this text.
			que.Selected(New TConcat("A", "Cedi_Id", "B", "Suc_Nombre", "Cedi", " - "))
			que.Selected(New TField("C", "Suc_Nombre"))
			que.Selected(New TField("A", "Pedido_Id"))
			que.Selected(New TField("A", "SubPedido_Id"))
			que.Selected(New TField("A", "Guia_Id"))
			que.Selected(New TField("A", "Boleta_Usuario_Crea"))
			que.Selected(New TField("A", "Boleta_Fecha_Crea"))
			que.Selected(New TField("A", "Boleta_Usuario_Aplica"))
			que.Selected(New TField("A", "Boleta_Fecha_Aplica"))
			que.Selected(New TField("A", "Boleta_Costo_Bruto"))
			que.Selected(New TField("A", "Boleta_Descuento"))
			que.Selected(New TField("A", "Boleta_Impuesto"))
			que.Selected(New TField("A", "Boleta_Costo_Neto"))
			que.Selected(New TField("A", "Boleta_Estado"))
			que.Selected(New TField("A", "Prov_distribuye"))
			que.Selected(New TField("A", "Boleta_Cedi_Observacion"))
			que.Selected(New TIsNull(New TField("U", "Usuario_Nombre"), New TValue(""), "Usuario_Aplica"))
			que.From(New TFrom("Sucursal", "B", True))
			' Sucursal appears twice: B is joined on Cedi_Id to name the CEDI, and C is joined on
			' Suc_Id to name the receiving branch.
			que.From(New TFrom("Sucursal", "C", True))
			que.From(New TFrom("Boleta_Cedi_Encabezado", "A", True))
			que.From(jnSeg)
			que.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
			que.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Cedi_Id"))
			que.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
			que.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
			que.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			que.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
			que.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
			que.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
			If que.Open Then
				If que.RowCount > 0 Then
					_Eof = False
					' Clear empties _Data first, so "Encabezado" becomes table 0, which
					' Record_Load reads by index.
					Clear()
					que.Data.TableName = "Encabezado"
					_Data.Tables.Add(que.Data)
					Record_Load()
					' The detail load runs only after Record_Load, because it needs _Cols.Cedi,
					' Pedido_Id and SubPedido_Id from the header.
					If LlenarDetalleBoletaCedi(False) Then
						Return LlenarDetalleBoletaCediLotes(False)
					Else
						Return False
					End If
				Else
					' An empty live result is not an error here. The result of the history search
					' decides the outcome.
					Return BuscarEnHistorico()
				End If
			Else
				WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, que.MSG_Error, "ListKey")
				_MsgError = que.MSG_Error
				Return False
			End If
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	Public Overrides Function List(Param As ParamFilter) As Boolean
		Return True
	End Function

	''' <summary>
	''' Same as Modify except for the lot step. That step passes True, so any article lot missing
	''' from Articulo_Lote is created before the slip's lot rows are inserted.
	''' </summary>
	Public Function Modify_Aplicar() As Boolean
		Try
			_Transaccion.BeginTransaction()
			Dim row As DataRow = _Data.Tables("Encabezado").Rows(0)
			_Cols.Emp_Id = CInt(row("Emp_Id"))
			_Cols.Suc_Id = CInt(row("Suc_Id"))
			_Cols.Bodega_Id = CInt(row("Bodega_Id"))
			_Cols.Boleta_Id = CInt(row("Boleta_Id"))
			_Cols.Usuario_Crea = CInt(row("Boleta_Usuario_Crea"))
			Dim Mystr As String = ValidaEstadoBoleta()
			If Mystr <> "" Then
				Throw New Exception(Mystr)
			End If
			If Not Modificar_Encabezado() Then
				Throw New Exception(_MsgError)
			End If

			If Not Modificar_Detalle() Then
				Throw New Exception(_MsgError)
			End If
			If Not Modificar_Detalle_Lotes_Aplicar() Then
				Throw New Exception(_MsgError)
			End If
			_Transaccion.Commit()
			Return True
		Catch ex As Exception
			_Transaccion.RollBack()
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try

	End Function
	''' <summary>
	''' Estado "TO" lists live and history slips together. Any other value goes to
	''' Listar_Con_Estado, which picks one table by state.
	''' </summary>
	Public Function ListXFechas(pFecha_Inicial As Date, pFecha_Final As Date) As Boolean
		Try
			If _Cols.Estado = "TO" Then
				Return Listar_Sin_Estado(pFecha_Inicial, pFecha_Final)
			Else
				Return Listar_Con_Estado(pFecha_Inicial, pFecha_Final)
			End If
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Applies a slip. It first commits the modifications through Modify_Aplicar and then calls the
	''' stored procedure Inv_Boleta_Cedi_Aplicar with the slip key, CEDI, order and exchange rate.
	''' </summary>
	Public Function Aplicar() As Boolean
		Try
			' Modify_Aplicar commits its own transaction before the procedure runs, so a failing
			' procedure leaves the header, detail and lot changes already saved.
			If Modify_Aplicar() Then
				Dim _tipo_cambio As New Catalogos.TMonedaCambio(_Transaccion.Conexion)

				Dim Pro As New TStoreProcedure(_Transaccion.Conexion)
				Pro.SpName = "Inv_Boleta_Cedi_Aplicar"
				Pro.Param(New TValue(_Cols.Emp_Id))
				Pro.Param(New TValue(_Cols.Suc_Id))
				Pro.Param(New TValue(_Cols.Bodega_Id))
				' After Modificar_Encabezado, _Cols.Cedi holds the plain Cedi_Id text from the
				' header row, so CInt gets a number here and not the "id - name" label.
				Pro.Param(New TValue(CInt(_Cols.Cedi)))
				Pro.Param(New TValue(_Cols.Boleta_Id))
				Pro.Param(New TValue(_Cols.Pedido_Id))
				Pro.Param(New TValue(_Cols.SubPedido_Id))
				' The rate object was filled by Cargar_Moneda inside Modificar_Encabezado during
				' Modify_Aplicar. Calling this procedure without that step leaves the field unset.
				Pro.Param(New TValue(_Moneda_Tipo_Cambio.Col.Monto))
				If Pro.Execute Then
					Return True
				Else
					WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Pro.MSG_Error, "Aplicar")
					_MsgError = Pro.MSG_Error
					Return False
				End If
			Else
				Return False
			End If
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Marks a slip as received from the supplier. It saves the slip through Modify, which commits
	''' separately, and then, in a second transaction, sets the header state to "RP" and marks the
	''' matching distribution-monitor rows as received ("RE").
	''' </summary>
	Public Function AplicarRecibidoProveedor() As Boolean
		Try
			If Modify() Then
				' A new transaction is needed because Modify already committed or rolled back its
				' own.
				_Transaccion.BeginTransaction()
				Dim mod1 As New TUpdate(_Transaccion.Conexion)
				mod1.Table = "Boleta_Cedi_Encabezado"
				mod1.SetValue("Boleta_estado", New TValue("RP"))
				mod1.SetValue("Boleta_Fecha_Recibe_Prov", New TValue(Now))
				mod1.SetValue("Boleta_Usuario_Aplica", New TValue(_Cols.Usuario_Aplica))
				mod1.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
				mod1.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
				mod1.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
				mod1.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
				If Not mod1.Execute Then
					Throw New Exception(mod1.MSG_Error)
				End If

				Dim mod2 As New TUpdate(_Transaccion.Conexion)
				mod2.Table = "Sugerido_Monitor_Distribucion"
				mod2.SetValue("Estado", New TValue("RE"))
				mod2.SetValue("Fecha_Recepcion", New TValue(Now))
				mod2.SetValue("Bodega_Id_Suc_Entrada", New TValue(_Cols.Bodega_Id))
				mod2.SetValue("Boleta_Id_Suc_Entrada", New TValue(_Cols.Boleta_Id))
				mod2.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
				mod2.Where(New TField("Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cedi))
				mod2.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
				mod2.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
				' Rows in state "EL" are left untouched, so only the other monitor rows for this
				' company, CEDI, branch and order are marked received.
				mod2.Where(New TField("Estado"), OperadoresFiltros.Diferente, New TValue("EL"))
				If Not mod2.Execute Then
					Throw New Exception(mod2.MSG_Error)
				End If

				' Both updates must have touched at least one row. For example, if the header
				' update changes 1 row and the monitor update changes 0, both are rolled back and
				' the message says nothing was updated.
				If mod1.RowAfected > 0 And mod2.RowAfected > 0 Then
					_Transaccion.Commit()
					Return True
				Else
					_MsgError = "No se actualizaron registro"
					_Transaccion.RollBack()
					Return False
				End If
			Else
				Return False
			End If
		Catch ex As Exception
			_Transaccion.RollBack()
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Finds the slip already using this company, branch, CEDI, order and sub-order in the live
	''' table. It returns that Boleta_Id as text, "" when none matches, or "Error" when the query
	''' fails.
	''' </summary>
	Public Function ConsultaPedidoEnBoleta() As String
		Dim que As TQuery
		Try
			que = New TQuery(_Transaccion.Conexion)
			que.Selected(New TField("A", "Emp_Id"))
			que.Selected(New TField("A", "Suc_Id"))
			que.Selected(New TField("A", "Bodega_Id"))
			que.Selected(New TField("A", "Boleta_Id"))
			que.Selected(New TField("A", "Pedido_Id"))
			que.Selected(New TField("A", "SubPedido_Id"))
			que.From(New TFrom("Boleta_Cedi_Encabezado", "A", True))
			que.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			que.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
			que.Where(New TField("A", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cedi))
			que.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
			que.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))

			If que.Open Then
				If que.RowCount > 0 Then
					_Eof = False
					' When several slips match, the first row returned decides the result.
					Return CStr(que.Data.Rows(0)("Boleta_Id"))
				Else
					que = New TQuery(_Transaccion.Conexion)
					que.Selected(New TField("A", "Emp_Id"))
					que.Selected(New TField("A", "Suc_Id"))
					que.Selected(New TField("A", "Bodega_Id"))
					que.Selected(New TField("A", "Boleta_Id"))
					que.Selected(New TField("A", "Pedido_Id"))
					que.Selected(New TField("A", "SubPedido_Id"))
					que.From(New TFrom("Boleta_Cedi_Encabezado", "A", True))
					que.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
					que.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
					que.Where(New TField("A", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cedi))
					que.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
					que.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))

					If que.Open Then
						If que.RowCount > 0 Then
							_Eof = False
							Return CStr(que.Data.Rows(0)("Boleta_Id"))
						End If
					End If
				End If
				Return ""
			Else
				WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, que.MSG_Error, "ConsultaPedidoEnBoleta")
				_MsgError = que.MSG_Error
				' Callers tell a failure from "no slip" by the literal "Error". The text itself is
				' kept in _MsgError.
				Return "Error"
			End If
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return "Error"
		End Try
	End Function

	''' <summary>
	''' Copies the first row of table 0 into _Cols after resetting it. Callers must have cleared
	''' _Data and added the header table first, so that index 0 is the header.
	''' </summary>
	Protected Overrides Sub Record_Load()
		_Cols.Initialize()
		Dim row As DataRow = _Data.Tables(0).Rows(0)
		_Cols.Emp_Id = CInt(row("Emp_Id"))
		_Cols.Suc_Id = CInt(row("Suc_Id"))
		_Cols.Bodega_Id = CInt(row("Bodega_Id"))
		_Cols.Boleta_Id = CInt(row("Boleta_Id"))
		' The header queries fill this column through TConcat, so _Cols.Cedi holds the "id - name"
		' label and not a bare number.
		_Cols.Cedi = CStr(row("Cedi"))
		_Cols.Pedido_Id = CInt(row("Pedido_Id"))
		_Cols.SubPedido_Id = CInt(row("SubPedido_Id"))
		_Cols.Guia_Id = CInt(row("Guia_Id"))
		_Cols.Usuario_Crea = CInt(row("Boleta_Usuario_Crea"))
		_Cols.Fecha_Crea = CDate(row("Boleta_Fecha_Crea"))
		_Cols.Usuario_Aplica = CInt(row("Boleta_Usuario_Aplica"))
		_Cols.Fecha_Aplica = CDate(row("Boleta_Fecha_Aplica"))
		_Cols.Costo_Bruto = CDbl(row("Boleta_Costo_Bruto"))
		_Cols.Descuento = CDbl(row("Boleta_Descuento"))
		_Cols.Impuesto = CDbl(row("Boleta_Impuesto"))
		_Cols.Costo_Neto = CDbl(row("Boleta_Costo_Neto"))
		_Cols.Estado = CStr(row("Boleta_Estado"))
		' Each column is converted directly, so a DBNull in any of these fields makes the
		' conversion throw, and the exception reaches whichever caller invoked Record_Load.
		_Cols.Prov_distribuye = CBool(row("Prov_distribuye"))
		_Cols.Observacion = CStr(row("Boleta_Cedi_Observacion"))
		row = Nothing
	End Sub
	''' <summary>
	''' The next Boleta_Id is one more than the highest id in either the live or the history table
	''' for the same Emp/Suc/Bodega, so ids moved to history are not reused. For example, a live max
	''' of 7 and a history max of 12 gives 13. When both tables are empty the result is 1.
	''' </summary>
	Protected Overrides Function GetNext_Identity() As Long
		Dim Boleta_Id As Long = 1
		Dim Boleta_Id_Hits As Long = 1
		Dim qmax As New TQuery(_Transaccion.Conexion)
		qmax.Selected(New TMax(New TField("A", "Boleta_Id"), "Maximo"))
		qmax.From(New TFrom("Boleta_Cedi_Encabezado", "A", True))
		qmax.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
		qmax.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
		qmax.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))

		If qmax.Open Then
			If Not IsDBNull(qmax.Data.Rows(0)("Maximo")) Then
				Boleta_Id = CLng(qmax.Data.Rows(0)("Maximo") + 1)
			End If
			' The same query object is reused for the history table after Clear resets its
			' columns, source and filters.
			qmax.Clear()
			qmax.Selected(New TMax(New TField("A", "Boleta_Id"), "Maximo"))
			qmax.From(New TFrom("Boleta_Cedi_Encabezado_Hist", "A", True))
			qmax.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			qmax.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
			qmax.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))

			If qmax.Open Then
				If Not IsDBNull(qmax.Data.Rows(0)("Maximo")) Then
					Boleta_Id_Hits = CLng(qmax.Data.Rows(0)("Maximo") + 1)
				End If
			End If
			' When both values are equal, the history value is returned, which is the same number.
			If Boleta_Id > Boleta_Id_Hits Then
				Return Boleta_Id
			Else
				Return Boleta_Id_Hits
			End If
		Else
			' This throw has no local Catch. It reaches Insertar_Encabezado, whose Catch stores
			' the message and returns False.
			Throw New Exception(qmax.MSG_Error)
		End If

	End Function

	''' <summary>
	''' Lists slips of one state created between the two dates, both ends included. "AP" and "AN"
	''' slips are read from the history table, and every other state from the live table.
	''' </summary>
	Private Function Listar_Con_Estado(pFecha_Inicial As Date, pFecha_Final As Date) As Boolean
		Try
			Dim que As New TQuery(_Transaccion.Conexion)
			que.Selected(New TField("A", "Emp_Id"))
			que.Selected(New TField("A", "Suc_Id"))
			que.Selected(New TField("A", "Bodega_Id"))
			que.Selected(New TField("B", "Bodega_Nombre"))
			que.Selected(New TField("A", "Boleta_Id", "Id"))
			que.Selected(New TField("A", "Cedi_Id"))
			que.Selected(New TField("C", "Suc_Nombre"))
			que.Selected(New TField("A", "Pedido_Id"))
			que.Selected(New TField("A", "SubPedido_Id"))
			que.Selected(New TField("A", "Guia_Id"))
			que.Selected(New TField("A", "Boleta_Usuario_Crea"))
			que.Selected(New TField("A", "Boleta_Fecha_Crea", "Fecha"))
			que.Selected(New TField("A", "Boleta_Usuario_Aplica"))
			que.Selected(New TField("A", "Boleta_Fecha_Aplica"))
			que.Selected(New TField("A", "Boleta_Costo_Bruto"))
			que.Selected(New TField("A", "Boleta_Descuento"))
			que.Selected(New TField("A", "Boleta_Impuesto"))
			que.Selected(New TField("A", "Boleta_Costo_Neto"))
			que.Selected(New TField("A", "Boleta_Estado"))
			que.Selected(New TField("A", "Prov_distribuye"))
			que.Selected(New TField("A", "Boleta_Cedi_Observacion"))

			' Applied and "AN" slips are listed from Boleta_Cedi_Encabezado_Hist. Any other state
			' is looked up among live slips only.
			If _Cols.Estado = "AP" Or _Cols.Estado = "AN" Then
				que.From(New TFrom("Boleta_Cedi_Encabezado_Hist", "A", True))
			Else
				que.From(New TFrom("Boleta_Cedi_Encabezado", "A", True))
			End If

			que.From(New TFrom("Sucursal", "C", True))
			que.From(New TFrom("Bodega", "B", True))
			que.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			que.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
			' ListXFechas sends "TO" to the union method, so on this path the state filter is
			' applied.
			If _Cols.Estado <> "TO" Then
				que.Where(New TField("A", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue(_Cols.Estado))
			End If
			que.Where(New TField("A", "Boleta_Fecha_Crea"), OperadoresFiltros.MayorOIgual, New TValue(pFecha_Inicial))
			que.Where(New TField("A", "Boleta_Fecha_Crea"), OperadoresFiltros.MenorOIgual, New TValue(pFecha_Final))
			que.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
			que.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
			que.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
			que.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
			que.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))

			que.OrdenBy("A", "Boleta_Id", TipoOrden.Ascendente)
			If que.Open Then
				' An empty result still returns True. Callers check _Eof to see whether any rows
				' came back.
				_Eof = que.RowCount <= 0
				Clear()
				_Data.Tables.Add(que.Data)
				_MsgError = ""
				' _Cols is reset after listing, so a later write must reload the key from a header
				' row or through ListKey.
				_Cols.Initialize()
				Return True
			Else
				WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, que.MSG_Error, "Listar_Con_Estado")
				_MsgError = que.MSG_Error
				Return False
			End If
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Lists every slip of the branch created in the date range from the history and live tables
	''' combined. Both queries select the same columns in the same order, which the UNION requires.
	''' </summary>
	Private Function Listar_Sin_Estado(pFecha_Inicial As Date, pFecha_Final As Date) As Boolean
		Try
			Dim uni As New TUnion(_Transaccion.Conexion)
			Dim qAp As New TQuery(_Transaccion.Conexion)
			Dim qTo As New TQuery(_Transaccion.Conexion)

			qAp.Selected(New TField("A", "Emp_Id"))
			qAp.Selected(New TField("A", "Suc_Id"))
			qAp.Selected(New TField("A", "Bodega_Id"))
			qAp.Selected(New TField("B", "Bodega_Nombre"))
			qAp.Selected(New TField("A", "Boleta_Id", "Id"))
			qAp.Selected(New TField("A", "Cedi_Id"))
			qAp.Selected(New TField("C", "Suc_Nombre"))
			qAp.Selected(New TField("A", "Pedido_Id"))
			qAp.Selected(New TField("A", "SubPedido_Id"))
			qAp.Selected(New TField("A", "Guia_Id"))
			qAp.Selected(New TField("A", "Boleta_Usuario_Crea"))
			qAp.Selected(New TField("A", "Boleta_Fecha_Crea", "Fecha"))
			qAp.Selected(New TField("A", "Boleta_Usuario_Aplica"))
			qAp.Selected(New TField("A", "Boleta_Fecha_Aplica"))
			qAp.Selected(New TField("A", "Boleta_Costo_Bruto"))
			qAp.Selected(New TField("A", "Boleta_Descuento"))
			qAp.Selected(New TField("A", "Boleta_Impuesto"))
			qAp.Selected(New TField("A", "Boleta_Costo_Neto"))
			qAp.Selected(New TField("A", "Boleta_Estado"))
			qAp.Selected(New TField("A", "Prov_distribuye"))
			qAp.Selected(New TField("A", "Boleta_Cedi_Observacion"))

			' qAp reads history and qTo reads live slips, and neither filters by state.
			qAp.From(New TFrom("Boleta_Cedi_Encabezado_Hist", "A", True))
			qAp.From(New TFrom("Sucursal", "C", True))
			qAp.From(New TFrom("Bodega", "B", True))

			qAp.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			qAp.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
			qAp.Where(New TField("A", "Boleta_Fecha_Crea"), OperadoresFiltros.MayorOIgual, New TValue(pFecha_Inicial))
			qAp.Where(New TField("A", "Boleta_Fecha_Crea"), OperadoresFiltros.MenorOIgual, New TValue(pFecha_Final))
			qAp.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
			qAp.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
			qAp.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
			qAp.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
			qAp.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))

			qTo.Selected(New TField("A", "Emp_Id"))
			qTo.Selected(New TField("A", "Suc_Id"))
			qTo.Selected(New TField("A", "Bodega_Id"))
			qTo.Selected(New TField("B", "Bodega_Nombre"))
			qTo.Selected(New TField("A", "Boleta_Id", "Id"))
			qTo.Selected(New TField("A", "Cedi_Id"))
			qTo.Selected(New TField("C", "Suc_Nombre"))
			qTo.Selected(New TField("A", "Pedido_Id"))
			qTo.Selected(New TField("A", "SubPedido_Id"))
			qTo.Selected(New TField("A", "Guia_Id"))
			qTo.Selected(New TField("A", "Boleta_Usuario_Crea"))
			qTo.Selected(New TField("A", "Boleta_Fecha_Crea", "Fecha"))
			qTo.Selected(New TField("A", "Boleta_Usuario_Aplica"))
			qTo.Selected(New TField("A", "Boleta_Fecha_Aplica"))
			qTo.Selected(New TField("A", "Boleta_Costo_Bruto"))
			qTo.Selected(New TField("A", "Boleta_Descuento"))
			qTo.Selected(New TField("A", "Boleta_Impuesto"))
			qTo.Selected(New TField("A", "Boleta_Costo_Neto"))
			qTo.Selected(New TField("A", "Boleta_Estado"))
			qTo.Selected(New TField("A", "Prov_distribuye"))
			qTo.Selected(New TField("A", "Boleta_Cedi_Observacion"))

			qTo.From(New TFrom("Boleta_Cedi_Encabezado", "A", True))
			qTo.From(New TFrom("Sucursal", "C", True))
			qTo.From(New TFrom("Bodega", "B", True))

			qTo.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			qTo.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
			qTo.Where(New TField("A", "Boleta_Fecha_Crea"), OperadoresFiltros.MayorOIgual, New TValue(pFecha_Inicial))
			qTo.Where(New TField("A", "Boleta_Fecha_Crea"), OperadoresFiltros.MenorOIgual, New TValue(pFecha_Final))
			qTo.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
			qTo.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
			qTo.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
			qTo.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
			qTo.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))

			uni.AddSql(qAp)
			uni.AddSql(qTo)
			If uni.Open Then
				_Eof = uni.RowCount <= 0
				Clear()
				_Data.Tables.Add(uni.Data)
				_MsgError = ""
				_Cols.Initialize()
				Return True
			Else
				WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, uni.MSG_Error, "ListXFechas")
				_MsgError = uni.MSG_Error
				Return False
			End If
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Returns the Guia_Id of the dispatch that matches the CEDI, order and sub-order. On no match
	''' or a query failure, it returns 0 and leaves the reason in _MsgError.
	''' </summary>
	Private Function Consultar_Guia(pCedi_Id As Integer) As Integer
		Try
			Dim que As New TQuery(_Transaccion.Conexion)

			que.Selected(New TField("Guia_Id"))
			que.From(New TFrom("Inv_Despacho_Encabezado", True))
			que.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			que.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
			que.Where(New TField("Cedi_Id"), OperadoresFiltros.Igual, New TValue(pCedi_Id))
			que.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
			que.Where(New TField("SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))

			If que.Open Then
				If que.RowCount = 0 Then
					Throw New Exception("El pedido no fue encontrado.")
				Else
					' Reads the first column of the first row. With several dispatches for the
					' same order, only the first one returned is used.
					Return CInt(que.Data.Rows(0)(0))
				End If
			Else
				Throw New Exception(que.MSG_Error)
			End If
		Catch ex As Exception
			_MsgError = ex.Message
			Return 0
		End Try
	End Function

	''' <summary>
	''' Inserts the header row for a new slip. It takes the key from the "Encabezado" row, assigns
	''' the next Boleta_Id, looks up the dispatch guide and stores the net cost converted to
	''' dollars.
	''' </summary>
	Private Function Insertar_Encabezado() As Boolean
		Try
			' Cleared first, because the guide check below treats a 0 guide as an error only when
			' _MsgError was set by Consultar_Guia during this call.
			_MsgError = ""
			Dim lMoneda_Cambio As New Catalogos.TMonedaCambio(_Transaccion.Conexion)
			Dim Sqlst As New TInsert(_Transaccion.Conexion)
			Dim row As DataRow = _Data.Tables("Encabezado").Rows(0)
			_Cols.Emp_Id = CInt(row("Emp_Id"))
			_Cols.Suc_Id = CInt(row("Suc_Id"))
			_Cols.Bodega_Id = CInt(row("Bodega_Id"))
			_Cols.Pedido_Id = CInt(row("Pedido_Id"))
			_Cols.SubPedido_Id = CInt(row("SubPedido_Id"))
			' The new id is set in _Cols before any detail or lot insert, because those helpers
			' read _Cols.Boleta_Id.
			_Cols.Boleta_Id = CInt(GetNext_Identity())
			_Cols.Usuario_Crea = CInt(row("Boleta_Usuario_Crea"))

			_Cols.Guia_Id = Consultar_Guia(CInt(row("Cedi_Id")))

			If _Cols.Guia_Id = 0 And _MsgError <> "" Then
				Throw New Exception(_MsgError)
			End If

			' Must run before the Into calls that use _ParamEmpresa and _Moneda_Tipo_Cambio.
			Cargar_Moneda()
			Sqlst.Table = "Boleta_Cedi_Encabezado"
			Sqlst.Into("Emp_Id", New TValue(_Cols.Emp_Id))
			Sqlst.Into("Suc_Id", New TValue(_Cols.Suc_Id))
			Sqlst.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
			Sqlst.Into("Boleta_Id", New TValue(_Cols.Boleta_Id))
			Sqlst.Into("Cedi_Id", New TValue(row("Cedi_Id")))
			Sqlst.Into("Pedido_Id", New TValue(_Cols.Pedido_Id))
			Sqlst.Into("SubPedido_Id", New TValue(_Cols.SubPedido_Id))
			Sqlst.Into("Guia_Id", New TValue(_Cols.Guia_Id))
			Sqlst.Into("Boleta_Usuario_Crea", New TValue(row("Boleta_Usuario_Crea")))
			Sqlst.Into("Boleta_Fecha_Crea", New TValue(Now()))
			Sqlst.Into("Boleta_Costo_Bruto", New TValue(row("Boleta_Costo_Bruto")))
			Sqlst.Into("Boleta_Descuento", New TValue(row("Boleta_Descuento")))
			Sqlst.Into("Boleta_Impuesto", New TValue(row("Boleta_Impuesto")))
			Sqlst.Into("Boleta_Costo_Neto", New TValue(row("Boleta_Costo_Neto")))
			Sqlst.Into("Boleta_Estado", New TValue(row("Boleta_Estado")))
			' The dollar cost comes from Aplica_Cambio with local and dollar currencies, factor 1,
			' the loaded rate Monto and the header's Boleta_Costo_Neto.
			Sqlst.Into("Boleta_Costo_Neto_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1, _Moneda_Tipo_Cambio.Col.Monto, CDbl(row("Boleta_Costo_Neto")))))
			Sqlst.Into("Prov_distribuye", New TValue(row("Prov_distribuye")))
			Sqlst.Into("Boleta_Cedi_Observacion", New TValue(row("Boleta_Cedi_Observacion")))

			If Sqlst.Execute Then
				Return True
			Else
				WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sqlst.MSG_Error, "List")
				_MsgError = Sqlst.MSG_Error
				Return False
			End If
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Inserts one Boleta_Cedi_Detalle row per row of the "Detalle" table, numbering Detalle_Id
	''' from 1 in row order. An empty table inserts nothing and returns True.
	''' </summary>
	Private Function Insertar_Detalle() As Boolean
		Try
			Dim lMoneda_Cambio As New Catalogos.TMonedaCambio(_Transaccion.Conexion)
			Dim Sqlst As New TInsert(_Transaccion.Conexion)
			Dim row As DataRow
			Dim Detalle_Id As Integer = 1
			For Each row In _Data.Tables("Detalle").Rows
				Sqlst.Table = "Boleta_Cedi_Detalle"
				Sqlst.Into("Emp_Id", New TValue(_Cols.Emp_Id))
				Sqlst.Into("Suc_Id", New TValue(_Cols.Suc_Id))
				Sqlst.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
				Sqlst.Into("Boleta_Id", New TValue(_Cols.Boleta_Id))
				Sqlst.Into("Detalle_Id", New TValue(Detalle_Id))
				Sqlst.Into("Articulo_Id", New TValue(row("Articulo_Id")))
				Sqlst.Into("Detalle_Fecha", New TValue(Now))
				Sqlst.Into("Detalle_Bulto", New TValue(row("Detalle_Bulto")))
				' The audited quantity goes into Detalle_Cantidad, and the row's Detalle_Cantidad
				' goes into Detalle_Cantidad_Recibida. LlenarDetalleBoletaCedi aliases that stored
				' column back to Detalle_Cantidad, so a load-then-save keeps the received figure
				' in place.
				Sqlst.Into("Detalle_Cantidad", New TValue(row("Detalle_Cantidad_Auditada")))
				Sqlst.Into("Detalle_Costo_Bruto", New TValue(row("Detalle_Costo_Bruto")))
				Sqlst.Into("Detalle_Descuento", New TValue(row("Detalle_Descuento")))
				Sqlst.Into("Detalle_Impuesto", New TValue(row("Detalle_Impuesto")))
				Sqlst.Into("Detalle_Costo_Neto", New TValue(row("Detalle_Costo_Neto")))
				' Each line gets its own dollar net cost and the rate used. Cargar_Moneda must
				' have run earlier in the same operation, through the header insert or modify.
				Sqlst.Into("Detalle_Costo_Neto_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1, _Moneda_Tipo_Cambio.Col.Monto, CDbl(row("Detalle_Costo_Neto")))))
				Sqlst.Into("Detalle_Tipo_Cambio", New TValue(_Moneda_Tipo_Cambio.Col.Monto))
				Sqlst.Into("Detalle_Cantidad_Recibida", New TValue(row("Detalle_Cantidad")))
				If Sqlst.Execute Then
					' The same insert object serves every row, so it is cleared after each
					' execute, and the table is set again at the start of the loop.
					Sqlst.Clear()
				Else
					WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sqlst.MSG_Error, "Insertar_Detalle")
					_MsgError = Sqlst.MSG_Error
					Return False
				End If
				Detalle_Id = Detalle_Id + 1
			Next
			Return True
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Inserts the slip's lot rows from the optional "DataMatrix" table. Without that table, it
	''' does nothing and returns True. With pAplica True, it first creates any Articulo_Lote master
	''' row that does not exist yet.
	''' </summary>
	Private Function Insertar_Detalle_Lote(pAplica As Boolean) As Boolean
		Try
			Dim lMoneda_Cambio As New Catalogos.TMonedaCambio(_Transaccion.Conexion)
			Dim Sqlst As New TInsert(_Transaccion.Conexion)
			Dim row As DataRow
			Dim Detalle_Id As Integer = 1
			Dim lfechaVencimiento As Date
			If _Data.Tables.Contains("DataMatrix") Then
				For Each row In _Data.Tables("DataMatrix").Rows
					' Every lot row must have a Fecha_Vencimiento that converts to a date.
					' Otherwise CDate throws and the Catch returns False.
					lfechaVencimiento = CDate(row("Fecha_Vencimiento"))
					If pAplica Then
						' A missing master lot is created with state 1, its expiry date and the
						' current time as the entry date.
						If Not Existe_Articulo_Lote(CStr(row("Articulo_Id")), CStr(row("Lote"))) Then
							Sqlst.Clear()
							Sqlst.Table = "Articulo_Lote"
							Sqlst.Into("Emp_Id", New TValue(_Cols.Emp_Id))
							Sqlst.Into("Articulo_Id", New TValue(row("Articulo_Id")))
							Sqlst.Into("Lote_Numero", New TValue(row("Lote")))
							Sqlst.Into("Lote_Estado", New TValue(1))
							Sqlst.Into("Lote_Fecha_Vencimiento", New TValue(lfechaVencimiento))
							Sqlst.Into("Lote_Fecha_Ingreso", New TValue(Now()))
							If Not Sqlst.Execute Then
								Throw New Exception("Insertar_Articulo_Lote " + Sqlst.MSG_Error + " " + Sqlst.SQL)
							End If
						End If
					End If
					Sqlst.Clear()
					Sqlst.Table = "Boleta_Cedi_Detalle_Lote"
					Sqlst.Into("Emp_Id", New TValue(_Cols.Emp_Id))
					Sqlst.Into("Suc_Id", New TValue(_Cols.Suc_Id))
					Sqlst.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
					Sqlst.Into("Boleta_Id", New TValue(_Cols.Boleta_Id))
					Sqlst.Into("Articulo_Id", New TValue(row("Articulo_Id")))
					Sqlst.Into("Lote_Numero", New TValue(row("Lote")))
					Sqlst.Into("Lote_Cantidad", New TValue(row("Cantidad")))
					Sqlst.Into("Lote_Vence", New TValue(row("Vence")))
					Sqlst.Into("Lote_Fecha_Vencimiento", New TValue(lfechaVencimiento))
					Sqlst.Into("Usuario_Id", New TValue(_Cols.Usuario_Crea))
					Sqlst.Into("Fecha_Actualizacion", New TValue(Now()))
					' Lote_Cant_Diferencia is required in "DataMatrix". The "DetalleLotes" table
					' loaded by LlenarDetalleBoletaCediLotes does not select it.
					Sqlst.Into("Lote_Cantidad_Diferencia", New TValue(row("Lote_Cant_Diferencia")))
					If Sqlst.Execute Then
						Sqlst.Clear()
					Else
						WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sqlst.MSG_Error, "Insertar_Detalle")
						_MsgError = Sqlst.MSG_Error
						Return False
					End If
					Detalle_Id = Detalle_Id + 1
				Next
			End If
			Return True
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Reports whether the company already has the article/lot pair in Articulo_Lote. A failed
	''' query also returns False, with _MsgError set.
	''' </summary>
	Private Function Existe_Articulo_Lote(pArticulo As String, pLoteNumero As String) As Boolean
		Dim sel As TQuery
		Try
			sel = New TQuery(_Transaccion.Conexion)
			sel.Selected(New TField("A", "Articulo_Id", "Id"))
			sel.From(New TFrom("Articulo_Lote", "A", True))
			sel.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			sel.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo))
			sel.Where(New TField("A", "Lote_Numero"), OperadoresFiltros.Igual, New TValue(pLoteNumero))
			If sel.Open Then
				Return sel.RowCount > 0
			Else
				WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, sel.MSG_Error, "Existe_Articulo_Lote")
				_MsgError = sel.MSG_Error
				Return False
			End If
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Existe_Articulo_Lote")
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Updates the header row from "Encabezado" and reloads Cargar_Moneda so the dollar cost can be
	''' recomputed. Boleta_Fecha_Crea is reset to the current time on every modify.
	''' </summary>
	Private Function Modificar_Encabezado() As Boolean
		Try
			Dim lMoneda_Cambio As New Catalogos.TMonedaCambio(_Transaccion.Conexion)
			Dim row As DataRow = _Data.Tables("Encabezado").Rows(0)
			_Cols.Emp_Id = CInt(row("Emp_Id"))
			_Cols.Suc_Id = CInt(row("Suc_Id"))
			_Cols.Bodega_Id = CInt(row("Bodega_Id"))
			_Cols.Pedido_Id = CInt(row("Pedido_Id"))
			_Cols.SubPedido_Id = CInt(row("SubPedido_Id"))
			_Cols.Boleta_Id = CInt(row("Boleta_Id"))
			' Sets _Cols.Cedi to the bare Cedi_Id, which Aplicar later converts with CInt.
			_Cols.Cedi = CStr(row("Cedi_Id"))
			Cargar_Moneda()
			Dim modda As New TUpdate(_Transaccion.Conexion)
			modda.Table = "Boleta_CEDI_Encabezado"
			modda.SetValue("Pedido_Id", New TValue(_Cols.Pedido_Id))
			modda.SetValue("SubPedido_Id", New TValue(row("SubPedido_Id")))
			modda.SetValue("Guia_Id", New TValue(row("Guia_Id")))
			modda.SetValue("Boleta_Usuario_Crea", New TValue(row("Boleta_Usuario_Crea")))
			modda.SetValue("Boleta_Fecha_Crea", New TValue(Now))
			' An "AP" state is never written by this update. The stored state is kept, and only
			' other states from the row are saved.
			If row("Boleta_Estado") <> "AP" Then
				modda.SetValue("Boleta_Estado", New TValue(row("Boleta_Estado")))
			End If
			modda.SetValue("Boleta_Usuario_Aplica", New TValue(row("Boleta_Usuario_Aplica")))
			modda.SetValue("Boleta_Costo_Bruto", New TValue(row("Boleta_Costo_Bruto")))
			modda.SetValue("Boleta_Descuento", New TValue(row("Boleta_Descuento")))
			modda.SetValue("Boleta_Impuesto", New TValue(row("Boleta_Impuesto")))
			modda.SetValue("Boleta_Costo_Neto", New TValue(row("Boleta_Costo_Neto")))
			modda.SetValue("Boleta_Costo_Neto_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1, _Moneda_Tipo_Cambio.Col.Monto, CDbl(row("Boleta_Costo_Neto")))))
			modda.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			modda.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
			modda.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
			modda.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))

			If Not modda.Execute Then
				Throw New Exception(modda.MSG_Error)
			End If
			Return True
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Replaces the detail by deleting all rows of the slip and inserting the current "Detalle"
	''' rows, so Detalle_Id values are renumbered from 1.
	''' </summary>
	Private Function Modificar_Detalle() As Boolean
		Try
			If Borrar_Detalle() Then
				Return Insertar_Detalle()
			Else
				Return False
			End If
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Deletes every detail row of the slip identified by _Cols. Zero deleted rows still counts as
	''' success.
	''' </summary>
	Private Function Borrar_Detalle() As Boolean
		Try
			Dim del As New TDelete(_Transaccion.Conexion)
			del.Table = "Boleta_CEDI_Detalle"
			del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			del.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
			del.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
			del.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
			If del.Execute Then
				Return True
			Else
				WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, del.MSG_Error, "Borrar_Detalle")
				_MsgError = del.MSG_Error
				Return False
			End If
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function
	''' <summary>
	''' Replaces the lot rows without creating Articulo_Lote masters.
	''' </summary>
	Private Function Modificar_Detalle_Lotes() As Boolean
		Try
			If Borrar_Detalle_Lotes() Then
				Return Insertar_Detalle_Lote(False)
			Else
				Return False
			End If
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Replaces the lot rows and creates any missing Articulo_Lote master on the way. This is the
	''' step used by Modify_Aplicar.
	''' </summary>
	Private Function Modificar_Detalle_Lotes_Aplicar() As Boolean
		Try
			If Borrar_Detalle_Lotes() Then
				Return Insertar_Detalle_Lote(True)
			Else
				Return False
			End If
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Deletes every lot row of the slip identified by _Cols. Zero deleted rows still counts as
	''' success.
	''' </summary>
	Private Function Borrar_Detalle_Lotes() As Boolean
		Try
			Dim del As New TDelete(_Transaccion.Conexion)
			del.Table = "Boleta_Cedi_Detalle_Lote"
			del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			del.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
			del.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
			del.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
			If del.Execute Then
				Return True
			Else
				WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, del.MSG_Error, "Borrar_Detalle_Lotes")
				_MsgError = del.MSG_Error
				Return False
			End If
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Loads the slip's detail rows, from the live or the history table, joined to article info and
	''' to the dispatch detail of the same CEDI, order and sub-order. The result is added to _Data
	''' as "Detalle".
	''' </summary>
	Private Function LlenarDetalleBoletaCedi(pEsHist As Boolean) As Boolean
		Try
			' Parses the CEDI id out of the "id - name" label. For "12 - Central", IndexOf("-") is
			' 3, so Substring(0, 2) gives "12". A label without a hyphen makes Substring throw,
			' and the Catch returns False.
			Dim _Cedi_Id As Integer = CInt(_Cols.Cedi.Substring(0, _Cols.Cedi.IndexOf("-") - 1))
			Dim que As New TQuery(_Transaccion.Conexion)
			que.Selected(New TField("A", "Emp_Id"))
			que.Selected(New TField("A", "Suc_Id"))
			que.Selected(New TField("A", "Bodega_Id"))
			que.Selected(New TField("A", "Boleta_Id"))
			que.Selected(New TField("A", "Detalle_Id"))
			que.Selected(New TField("A", "Articulo_Id"))
			que.Selected(New TField("B", "Articulo_Nombre"))
			que.Selected(New TField("A", "Detalle_Fecha"))
			que.Selected(New TField("A", "Detalle_Bulto"))
			que.Selected(New TField("A", "Detalle_Costo_Bruto"))
			que.Selected(New TField("A", "Detalle_Descuento"))
			que.Selected(New TField("A", "Detalle_Impuesto"))
			que.Selected(New TField("A", "Detalle_Costo_Neto"))
			que.Selected(New TField("C", "Detalle_Cantidad_Auditada"))
			' Aliased to Detalle_Cantidad so that Insertar_Detalle reads it back from that name on
			' the next save.
			que.Selected(New TField("A", "Detalle_Cantidad_Recibida", "Detalle_Cantidad"))
			que.Selected(New TField("B", "Articulo_Decimales"))
			que.Selected(New TField("B", "Articulo_Aplica_Lote"))
			que.Selected(New TField("B", "Articulo_Vence"))
			que.Selected(New TField("B", "Articulo_Dias_Vence"))
			que.Selected(New TField("B", "Articulo_Codigo_Principal"))
			If Not pEsHist Then
				que.From(New TFrom("Boleta_CEDI_Detalle", "A", True))
			Else
				que.From(New TFrom("Boleta_CEDI_Detalle_Hist", "A", True))
			End If
			que.From(New TFrom("Articulo_Info", "B", True))
			' Detail lines whose article is missing from the dispatch detail for this order are
			' not returned, because of this inner join on Articulo_Id.
			que.From(New TFrom("Inv_Despacho_Detalle", "C", True))
			que.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			que.Where(New TField("C", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cedi_Id))
			que.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
			que.Where(New TField("C", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
			que.Where(New TField("C", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))
			que.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			que.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
			que.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
			que.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
			que.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
			que.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
			que.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
			If que.Open Then
				que.Data.TableName = "Detalle"
				_Data.Tables.Add(que.Data)
				Return True
			Else
				WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, que.MSG_Error, "LlenarDetalleBoletaCedi")
				_MsgError = que.MSG_Error
				Return False
			End If
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Loads the slip's lot rows, from the live or the history table, with article info and the
	''' dispatched audited quantity, into _Data as "DetalleLotes". The CEDI id is parsed from the
	''' label the same way as in LlenarDetalleBoletaCedi.
	''' </summary>
	Private Function LlenarDetalleBoletaCediLotes(pEsHist As Boolean) As Boolean
		Try
			Dim _Cedi_Id As Integer = CInt(_Cols.Cedi.Substring(0, _Cols.Cedi.IndexOf("-") - 1))
			Dim que As New TQuery(_Transaccion.Conexion)
			que.Selected(New TField("A", "Emp_Id"))
			que.Selected(New TField("A", "Suc_Id"))
			que.Selected(New TField("A", "Bodega_Id"))
			que.Selected(New TField("A", "Boleta_Id"))
			que.Selected(New TField("A", "Articulo_Id"))
			' The aliases Lote, Cantidad, Fecha_Vencimiento and Vence match the column names that
			' Insertar_Detalle_Lote reads from "DataMatrix".
			que.Selected(New TField("A", "Lote_Numero", "Lote"))
			que.Selected(New TField("A", "Lote_Cantidad", "Cantidad"))
			que.Selected(New TField("A", "Lote_Fecha_Vencimiento", "Fecha_Vencimiento"))
			que.Selected(New TField("A", "Lote_Vence", "Vence"))
			que.Selected(New TField("B", "Articulo_Decimales"))
			que.Selected(New TField("B", "Articulo_Nombre"))
			que.Selected(New TField("B", "Articulo_Codigo_Principal", "Principal"))
			que.Selected(New TField("C", "Detalle_Cantidad_Auditada"))
			If Not pEsHist Then
				que.From(New TFrom("Boleta_Cedi_Detalle_Lote", "A", True))
			Else
				que.From(New TFrom("Boleta_Cedi_Detalle_Lote_Hist", "A", True))
			End If
			que.From(New TFrom("Articulo_Info", "B", True))
			que.From(New TFrom("Inv_Despacho_Detalle", "C", True))
			que.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			que.Where(New TField("C", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cedi_Id))
			que.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
			que.Where(New TField("C", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
			que.Where(New TField("C", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))
			que.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			que.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
			que.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
			que.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
			que.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
			que.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
			que.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
			If que.Open Then
				que.Data.TableName = "DetalleLotes"
				_Data.Tables.Add(que.Data)
				Return True
			Else
				WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, que.MSG_Error, "LlenarDetalleBoletaCediLote")
				_MsgError = que.MSG_Error
				Return False
			End If
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Fallback for ListKey. It runs the same header query against Boleta_Cedi_Encabezado_Hist and,
	''' on a match, loads the detail and lot rows from their history tables.
	''' </summary>
	Private Function BuscarEnHistorico() As Boolean
		Dim jnSeg As New TJoin(TTipoJoin.Left, "Seg_Usuario", "U", True)

		jnSeg.Where(New TField("U", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Boleta_Usuario_Aplica"))

		Dim que As New TQuery(_Transaccion.Conexion)
		que.Selected(New TField("A", "Emp_Id"))
		que.Selected(New TField("A", "Suc_Id"))
		que.Selected(New TField("A", "Bodega_Id"))
		que.Selected(New TField("A", "Boleta_Id"))
		que.Selected(New TConcat("A", "Cedi_Id", "B", "Suc_Nombre", "Cedi", " - "))
		que.Selected(New TField("C", "Suc_Nombre"))
		que.Selected(New TField("A", "Pedido_Id"))
		que.Selected(New TField("A", "SubPedido_Id"))
		que.Selected(New TField("A", "Guia_Id"))
		que.Selected(New TField("A", "Boleta_Usuario_Crea"))
		que.Selected(New TField("A", "Boleta_Fecha_Crea"))
		que.Selected(New TField("A", "Boleta_Usuario_Aplica"))
		que.Selected(New TField("A", "Boleta_Fecha_Aplica"))
		que.Selected(New TField("A", "Boleta_Costo_Bruto"))
		que.Selected(New TField("A", "Boleta_Descuento"))
		que.Selected(New TField("A", "Boleta_Impuesto"))
		que.Selected(New TField("A", "Boleta_Costo_Neto"))
		que.Selected(New TField("A", "Boleta_Estado"))
		que.Selected(New TField("A", "Prov_distribuye"))
		que.Selected(New TField("A", "Boleta_Cedi_Observacion"))
		que.Selected(New TIsNull(New TField("U", "Usuario_Nombre"), New TValue(""), "Usuario_Aplica"))
		que.From(New TFrom("Sucursal", "B", True))
		que.From(New TFrom("Sucursal", "C", True))
		que.From(New TFrom("Boleta_Cedi_Encabezado_Hist", "A", True))
		que.From(jnSeg)
		que.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
		que.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Cedi_Id"))
		que.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
		que.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
		que.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
		que.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
		que.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
		que.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
		If que.Open Then
			If que.RowCount > 0 Then
				_Eof = False
				Clear()
				que.Data.TableName = "Encabezado"
				_Data.Tables.Add(que.Data)
				Record_Load()
				' When the history detail load fails, the function reaches its end without a
				' Return and yields the default False.
				If LlenarDetalleBoletaCedi(True) Then
					Return LlenarDetalleBoletaCediLotes(True)
				End If
			Else
				' No slip in either table: _Eof is set, _Cols is reset and "No hay datos" is left
				' in _MsgError.
				_Eof = True
				_MsgError = "No hay datos"
				_Cols.Initialize()
				Return False
			End If
		Else
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, que.MSG_Error, "BuscarEnHistorico")
			_MsgError = que.MSG_Error
			Return False
		End If
	End Function

	''' <summary>
	''' Loads the company parameters and the dollar rate for the current time into the shared
	''' fields. It sets no return value, and callers ignore its result.
	''' </summary>
	Private Function Cargar_Moneda() As Boolean
		Dim lParametros As New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)

		' If Load fails, _ParamEmpresa keeps its earlier value. On a first call that is Nothing,
		' so reading Moneda_Dolar below throws, and the calling helper's Catch returns False.
		If lParametros.Load(_Cols.Emp_Id) Then
			_ParamEmpresa = lParametros.Param
		End If
		_Moneda_Tipo_Cambio = New Catalogos.TMonedaCambio(_Transaccion.Conexion)
		_Moneda_Tipo_Cambio.Devuelve_Diferencial(_Cols.Emp_Id, Now, _ParamEmpresa.Moneda_Dolar)
	End Function
	''' <summary>
	''' Returns an empty string when the slip can still be changed. Otherwise it returns the message
	''' that the caller throws: already applied ("AP"), already received from the supplier ("RP"),
	''' or no longer found.
	''' </summary>
	Private Function ValidaEstadoBoleta() As String
		Try
			Dim Estado As String = ""
			' ListBoleta also returns False after a query error, which leads to the same
			' "eliminada" message as a missing slip.
			If ListBoleta(Estado) Then
				If Estado = "AP" Then
					Throw New Exception("La Boleta CEDI " & _Cols.Boleta_Id & " ya fue aplicada por otro usuario.")
				ElseIf Estado = "RP" Then
					Throw New Exception("La Boleta CEDI " & _Cols.Boleta_Id & " fue recibida proveedor por otro usuario.")
				End If
			Else
				Throw New Exception("La Boleta CEDI " & _Cols.Boleta_Id & " fue eliminada por otro usuario.")
			End If
			Return ""
		Catch ex As Exception
			Return ex.Message
		End Try
	End Function
	''' <summary>
	''' Reads the slip's state through pEstado, trying the live table first and the history table
	''' second. It returns True only when a row was found in one of them.
	''' </summary>
	Private Function ListBoleta(ByRef pEstado As String) As Boolean
		Try
			Dim que As New TQuery(_Transaccion.Conexion)
			que.Selected(New TField("A", "Boleta_Estado"))
			que.From(New TFrom("Boleta_Cedi_Encabezado", "A", True))
			que.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			que.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
			que.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
			que.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
			If que.Open Then
				If que.RowCount > 0 Then
					pEstado = CStr(que.Data.Rows(0)("Boleta_Estado"))
					Return True
				Else
					que.Clear()
					que.Selected(New TField("A", "Boleta_Estado"))
					que.From(New TFrom("Boleta_Cedi_Encabezado_Hist", "A", True))
					que.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
					que.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
					que.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
					que.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
					If que.Open Then
						If que.RowCount > 0 Then
							pEstado = CStr(que.Data.Rows(0)("Boleta_Estado"))
							Return True
						Else
							Return False
						End If
					Else
						Throw New Exception(que.MSG_Error)
					End If
				End If
			Else
				Throw New Exception(que.MSG_Error)
			End If
		Catch ex As Exception
			WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function
	''' <summary>
	''' Returns a message when a live slip already uses the same company, branch, warehouse, CEDI,
	''' order and sub-order as the "Encabezado" row. It returns "" otherwise, including when the
	''' query does not open.
	''' </summary>
	Private Function Existe_Boleta_Cedi() As String
		Try
			Dim que As New TQuery(_Transaccion.Conexion)
			Dim row As DataRow = _Data.Tables("Encabezado").Rows(0)
			que.Selected(New TField("A", "Emp_Id"))
			que.From(New TFrom("Boleta_Cedi_Encabezado", "A", True))
			que.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(row("Emp_Id")))
			que.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(row("Suc_Id")))
			que.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(row("Bodega_Id")))
			que.Where(New TField("A", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(row("Cedi_Id")))
			que.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(row("Pedido_Id")))
			que.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(row("SubPedido_Id")))
			If que.Open Then
				If que.RowCount > 0 Then
					Return "El Pedido ya está siendo utilizado por otra Boleta."
				Else
					Return ""
				End If
			End If
			Return ""
		Catch ex As Exception
			Return ex.Message
		End Try
	End Function
End Class
