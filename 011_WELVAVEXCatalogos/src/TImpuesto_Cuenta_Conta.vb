' Keeps the account code and name assigned to each row of Cadena_Impuesto_Cuenta_Conta, keyed by
' Emp_id, Cadena_id, Impuesto_id and Impuesto_Tipo, using the base manager's _Data dataset,
' _Transaccion connection and the _Cols record. Insert upserts every row of the first table in
' _Data inside one transaction, while Modify and Remove act on the single key held in _Cols.
' ListKey replaces _Data with one keyed result and copies it into _Cols through Record_Load. List
' fills _Data with all rows for one company, chain and type and resets _Cols. Errors are logged
' through MENSAJES, stored in _MsgError and reported as a False return.
Imports WELVAVEX.AccesoTablas

Public Class TImpuesto_Cuenta_Conta
	Inherits WELVAVEX.AccesoTablas.TManagerTable
	''' <summary>
	''' Current record: Modify, Remove and ListKey read their four key values from it, and
	''' Record_Load fills it.
	''' </summary>
	Private _Cols As New TRegImpuesto_Cuenta_Conta

	Public Sub New(pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
		MyBase.New(pConexion)
	End Sub

	''' <summary>
	''' Setting this replaces the whole record object, so callers put the key values here before
	''' calling Modify, Remove or ListKey.
	''' </summary>
	Public Property Col() As TRegImpuesto_Cuenta_Conta
		Get
			Return _Cols
		End Get
		Set(ByVal value As TRegImpuesto_Cuenta_Conta)
			_Cols = value
		End Set
	End Property
	''' <summary>
	''' Upsert driven by _Data.Tables(0), not by _Cols. Each row must supply the source columns
	''' Cuenta_ID, Cuenta_Nombre, Fecha, Usuario_Id and the four key columns; these names differ
	''' from the table's own column names.
	''' </summary>
	Public Overrides Function Insert() As Boolean
		Try

			' The transaction opens before the loop, so the rows commit or roll back together; the
			' first failing row throws and the catch undoes every row already written.
			_Transaccion.BeginTransaction()
			' Both builders are made once and reused, so each pass clears and rebuilds them.
			Dim pInsert As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
			Dim Update As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
			Dim pRow As DataRow
			For Each pRow In _Data.Tables(0).Rows
				' Clearing first keeps the previous row's values and filters out of this row's
				' statement.
				Update.Clear()
				Update.Table = "Cadena_Impuesto_Cuenta_Conta"
				Update.SetValue("Impuesto_Cuenta_Conta", New WELVAVEX.AccesoDatos.TValue(pRow("Cuenta_ID")))
				Update.SetValue("Impuesto_Cuenta_Nombre", New WELVAVEX.AccesoDatos.TValue(pRow("Cuenta_Nombre")))
				Update.SetValue("Impuesto_Fecha_Modifica", New WELVAVEX.AccesoDatos.TValue(pRow("Fecha")))
				Update.SetValue("Impuesto_Usuario_Modifica", New WELVAVEX.AccesoDatos.TValue(pRow("Usuario_Id")))
				' The refresh stamp is the time of execution, separate from the row's own Fecha
				' value.
				Update.SetValue("Impuesto_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
				Update.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pRow("Emp_id")))
				Update.Where(New WELVAVEX.AccesoDatos.TField("Cadena_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pRow("Cadena_id")))
				Update.Where(New WELVAVEX.AccesoDatos.TField("Impuesto_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pRow("Impuesto_id")))
				Update.Where(New WELVAVEX.AccesoDatos.TField("Impuesto_Tipo"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pRow("Impuesto_Tipo")))
				' Example: for key (1, 5, 3, 2) an existing row is updated with RowAfected 1 and
				' no insert follows; a missing row gives 0 and is inserted. An update writes only
				' the modify columns; an insert writes only the create columns.
				If Update.Execute() Then
					' If the four filters match several rows, all of them are updated and nothing
					' is inserted.
					If Update.RowAfected = 0 Then
						pInsert.Clear()
						pInsert.Table = "Cadena_Impuesto_Cuenta_Conta"
						pInsert.Into("Emp_id", New WELVAVEX.AccesoDatos.TValue(pRow("Emp_id")))
						pInsert.Into("Cadena_id", New WELVAVEX.AccesoDatos.TValue(pRow("Cadena_id")))
						pInsert.Into("Impuesto_id", New WELVAVEX.AccesoDatos.TValue(pRow("Impuesto_id")))
						pInsert.Into("Impuesto_Tipo", New WELVAVEX.AccesoDatos.TValue(pRow("Impuesto_Tipo")))
						pInsert.Into("Impuesto_Cuenta_Conta", New WELVAVEX.AccesoDatos.TValue(pRow("Cuenta_ID")))
						pInsert.Into("Impuesto_Cuenta_Nombre", New WELVAVEX.AccesoDatos.TValue(pRow("Cuenta_Nombre")))
						pInsert.Into("Impuesto_Fecha_Crea", New WELVAVEX.AccesoDatos.TValue(pRow("Fecha")))
						pInsert.Into("Impuesto_Usuario_Crea", New WELVAVEX.AccesoDatos.TValue(pRow("Usuario_Id")))
						pInsert.Into("Impuesto_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

						' Throwing here sends control to the catch, which rolls back the whole
						' batch.
						If pInsert.Execute() = False Then
							Throw New Exception(pInsert.MSG_Error)
						End If
					End If
				Else
					Throw New Exception(Update.MSG_Error)
				End If
			Next

			' Reached only after every row succeeds; an empty table commits without writing and
			' still returns True.
			_Transaccion.Commit()
			Return True
		Catch ex As Exception
			MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			' Rollback runs after the message is logged and stored, so _MsgError keeps the cause.
			_Transaccion.RollBack()
			Return False
		End Try
	End Function


	''' <summary>
	''' Single update by the _Cols key, with no transaction opened here. It also overwrites the
	''' creation date and user with whatever _Cols holds, so _Cols should be loaded first, for
	''' example by ListKey.
	''' </summary>
	Public Overrides Function Modify() As Boolean
		Try

			Dim query As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
			query.Table = "Cadena_Impuesto_Cuenta_Conta"
			query.SetValue("Impuesto_Cuenta_Conta", New WELVAVEX.AccesoDatos.TValue(_Cols.Cuenta_Conta))
			query.SetValue("Impuesto_Cuenta_Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Cuenta_Nombre))
			query.SetValue("Impuesto_Fecha_Crea", New WELVAVEX.AccesoDatos.TValue(_Cols.Fecha_Crea))
			query.SetValue("Impuesto_Usuario_Crea", New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario_Crea))
			query.SetValue("Impuesto_Fecha_Modifica", New WELVAVEX.AccesoDatos.TValue(_Cols.Fecha_Modifica))
			query.SetValue("Impuesto_Usuario_Modifica", New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario_Modifica))

			query.SetValue("Impuesto_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
			query.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
			query.Where(New WELVAVEX.AccesoDatos.TField("Cadena_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Cadena_id))
			query.Where(New WELVAVEX.AccesoDatos.TField("Impuesto_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Impuesto_id))
			query.Where(New WELVAVEX.AccesoDatos.TField("Impuesto_Tipo"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Tipo))
			' Success does not check RowAfected, so a key that matches no row still returns True.
			If query.Execute() Then
				Return True
			Else
				MENSAJES.Metodos.Save_Msg(Me, query.MSG_Error, "Modify")
				_MsgError = query.MSG_Error

				Return False
			End If
		Catch ex As Exception
			MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try

	End Function
	''' <summary>
	''' Deletes by the four-part key in _Cols; as in Modify, a key that matches nothing still
	''' returns True.
	''' </summary>
	Public Overrides Function Remove() As Boolean
		Try
			Dim query As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
			query.Table = "Cadena_Impuesto_Cuenta_Conta"
			query.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
			query.Where(New WELVAVEX.AccesoDatos.TField("Cadena_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Cadena_id))
			query.Where(New WELVAVEX.AccesoDatos.TField("Impuesto_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Impuesto_id))
			query.Where(New WELVAVEX.AccesoDatos.TField("Impuesto_Tipo"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Tipo))
			If query.Execute() Then
				Return True
			Else
				MENSAJES.Metodos.Save_Msg(Me, query.MSG_Error, "Remove")
				_MsgError = query.MSG_Error

				Return False
			End If
		Catch ex As Exception
			MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function
	''' <summary>
	''' Loads one record by the _Cols key. False means either no match (_Eof True, "No hay datos")
	''' or a query failure; _MsgError tells which.
	''' </summary>
	Public Overrides Function ListKey() As Boolean
		Try
			Dim query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
			query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"))
			query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cadena_id"))
			query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_id"))
			query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Tipo"))
			query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Cuenta_Conta"))
			query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Cuenta_Nombre"))
			query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Fecha_Crea"))
			query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Usuario_Crea"))
			query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Fecha_Modifica"))
			query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Usuario_Modifica"))
			query.From(New WELVAVEX.AccesoDatos.TFrom("Cadena_Impuesto_Cuenta_Conta", "A", True))
			query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
			query.Where(New WELVAVEX.AccesoDatos.TField("A", "Cadena_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Cadena_id))
			query.Where(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Impuesto_id))
			query.Where(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Tipo"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Tipo))
			If query.Open Then
				If query.RowCount > 0 Then
					_Eof = False
					' The old tables are cleared before the add so that Tables(0) is this result,
					' which Record_Load reads.
					Clear()
					_Data.Tables.Add(query.Data)
					' If several rows match, only the first is copied into _Cols.
					Record_Load()
					Return True
				Else
					' On no match _Cols is reset, so its key values are lost after this call.
					_Eof = True
					_MsgError = "No hay datos"
					_Cols.Initialize()
					Return False
				End If
			Else
				MENSAJES.Metodos.Save_Msg(Me, query.MSG_Error, "ListKey")
				_MsgError = query.MSG_Error
				Return False
			End If
		Catch ex As Exception
			MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function
	''' <summary>
	''' Param.Id filters Cadena_id and Param.TipoElemento filters Impuesto_Tipo. Impuesto_id is not
	''' filtered, so every tax for that company, chain and type is returned. Impuesto_Tipo is
	''' filtered but not selected, so the result has no such column.
	''' </summary>
	Public Overrides Function List(Param As ParamFilter) As Boolean
		Try
			Dim query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
			query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"))
			query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cadena_id"))
			query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_id"))
			query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Cuenta_Conta"))
			query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Cuenta_Nombre"))
			query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Fecha_Crea"))
			query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Usuario_Crea"))
			query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Fecha_Modifica"))
			query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Usuario_Modifica"))
			query.From(New WELVAVEX.AccesoDatos.TFrom("Cadena_Impuesto_Cuenta_Conta", "A", True))
			query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
			query.Where(New WELVAVEX.AccesoDatos.TField("A", "Cadena_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Id))
			query.Where(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Tipo"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.TipoElemento))

			If query.Open Then
				' Unlike ListKey, an empty result is still a success: True is returned and _Eof is
				' set.
				_Eof = (query.RowCount <= 0)
				Clear()
				_Data.Tables.Add(query.Data)
				_MsgError = ""
				' No single record is current after a list, so _Cols returns to its initial
				' values.
				_Cols.Initialize()
				Return True
			Else
				MENSAJES.Metodos.Save_Msg(Me, query.MSG_Error, "List")
				_MsgError = query.MSG_Error
				Return False
			End If
		Catch ex As Exception
			MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function
	''' <summary>
	''' Copies row 0 of _Data.Tables(0) into _Cols. The caller must ensure at least one row exists;
	''' ListKey checks RowCount first.
	''' </summary>
	Protected Overrides Sub Record_Load()
		Dim pRow As DataRow

		_Cols.Initialize()
		pRow = _Data.Tables(0).Rows(0)

		' The key, account, creation date and creation user columns are converted without null
		' checks, so a DBNull in any of them throws here.
		_Cols.Emp_id = CInt(pRow("Emp_id"))
		_Cols.Cadena_id = CInt(pRow("Cadena_id"))
		_Cols.Impuesto_id = CInt(pRow("Impuesto_id"))
		_Cols.Tipo = CInt(pRow("Impuesto_Tipo"))
		_Cols.Cuenta_Conta = CStr(pRow("Impuesto_Cuenta_Conta"))
		_Cols.Cuenta_Nombre = CStr(pRow("Impuesto_Cuenta_Nombre"))
		_Cols.Fecha_Crea = CDate(pRow("Impuesto_Fecha_Crea"))
		_Cols.Usuario_Crea = CLng(pRow("Impuesto_Usuario_Crea"))
		' The modify fields may be null; when they are, they keep the values Initialize gave them.
		If Not IsDBNull(pRow("Impuesto_Fecha_Modifica")) Then _Cols.Fecha_Modifica = CDate(pRow("Impuesto_Fecha_Modifica"))
		If Not IsDBNull(pRow("Impuesto_Usuario_Modifica")) Then _Cols.Usuario_Modifica = CLng(pRow("Impuesto_Usuario_Modifica"))

		pRow = Nothing

	End Sub
	''' <summary>
	''' Returns 1 on every call without a query; no method in this class calls it.
	''' </summary>
	Protected Overrides Function GetNext_Identity() As Long
		Return 1
	End Function

End Class
