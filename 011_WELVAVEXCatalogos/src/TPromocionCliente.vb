' Manages the table of links between promotion coupons and clients. Each instance keeps the
' current link in the record behind Col, and every query builds its filter from that record's
' company, coupon and client ids. List and Lista return rows for one company; Lista also joins
' Cliente to get names. ListKey and Record_Load fill the record back from one row.
' Insertar_Clientes and Eliminar_Clientes run a child instance per list item inside one
' transaction, so a single failure rolls back the whole batch.
Imports WELVAVEX.AccesoDatos
Imports System.Data
Imports WELVAVEX.AccesoTablas

Public Class TPromocionCliente
	Inherits TManagerTable

	''' <summary>
	''' Current link record. Insert, Remove, ListKey and ExisteClienteAsociado all read their key
	''' values from it, so set it through Col before calling them.
	''' </summary>
	Private _Cols As New WELVAVEX.AccesoTablas.TRegPromocionCliente
	Public Sub New(ByVal pConexion As Acceso_Generico)
		MyBase.New(pConexion)
	End Sub

	Public Property Col() As TRegPromocionCliente
		Get
			Col = _Cols
		End Get
		Set(ByVal pRec As TRegPromocionCliente)
			_Cols = pRec
		End Set
	End Property

	''' <summary>
	''' Writes the company, coupon and client ids from the current record and stamps
	''' Promocion_Fec_Actualizacion with the current time. Consecutivo is not written here. On
	''' failure the error goes to MSG_Error and the method returns False; it never throws.
	''' </summary>
	Public Overrides Function Insert() As Boolean
		Try
			Dim Sql As New TInsert(_Transaccion.Conexion)
			Sql.Table = "Promocion_Cupon_Cliente"

			Sql.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
			Sql.Into("Promocion_Cupon_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Promocion_Cupon_Id))
			Sql.Into("Cliente_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Cliente_Id))
			Sql.Into("Promocion_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

			If Sql.Execute Then
				Insert = True
			Else
				Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Insert")
				_MsgError = Sql.MSG_Error
				Insert = False
			End If

		Catch ex As Exception
			Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Insert = False
		End Try
	End Function


	Public Overrides Function Modify() As Boolean
		Try

			Dim Sql As New TUpdate(_Transaccion.Conexion)
			Sql.Table = "Promocion_Cupon_Cliente"
			If Sql.Execute Then
				Modify = True
			Else
				Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Modify")
				_MsgError = Sql.MSG_Error
				Modify = False
			End If

		Catch ex As Exception
			Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Modify = False
		End Try
	End Function


	''' <summary>
	''' Deletes the link whose three ids match the current record, after first logging it in
	''' Bit_Tabla_Borrar. _Data is replaced by the lookup result, so anything loaded earlier is
	''' lost.
	''' </summary>
	Public Overrides Function Remove() As Boolean
		Try

			_Data = New DataSet


			Dim Sql1 As New TQuery(_Transaccion.Conexion)
			Sql1.Selected(New TField("Consecutivo"))
			Sql1.From(New TFrom("Promocion_Cupon_Cliente", True))
			Sql1.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))
			Sql1.Where(New TField("Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Cupon_Id))
			Sql1.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			Dim Consecutivo As Integer = 0
			' The lookup must succeed and return a row before anything is written. When no row
			' matches, _Eof is set, the record is reset and the method returns False, so neither
			' the log insert nor the delete runs.
			If Sql1.Open Then
				If Sql1.RowCount > 0 Then
					_Eof = False
					_Data.Tables.Add(Sql1.Data)
					With _Data.Tables(0).Rows(0)
						Consecutivo = CInt(.Item("Consecutivo"))
					End With
				Else
					_Eof = True
					_MsgError = "No hay datos"
					_Cols.Initialize()
					Return (False)
				End If
			Else
				Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql1.MSG_Error, "ListKey")
				_MsgError = Sql1.MSG_Error
				Return (False)
			End If

			Dim Sql As New TInsert(_Transaccion.Conexion)
			Sql.Table = "Bit_Tabla_Borrar"
			Sql.Into("Tabla_Nombre", New WELVAVEX.AccesoDatos.TValue("Promocion_Cupon_Cliente"))
			Sql.Into("Consecutivo", New WELVAVEX.AccesoDatos.TValue(Consecutivo))
			Sql.Into("Tabla_Fec_Borra", New WELVAVEX.AccesoDatos.TValue(Now))
			' Throwing here sends control to the handler, so the delete is skipped whenever the
			' log row could not be written.
			If Not Sql.Execute Then Throw New Exception(Sql.MSG_Error)

			Dim Sql2 As New TDelete(_Transaccion.Conexion)
			Sql2.Table = "Promocion_Cupon_Cliente"
			Sql2.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			Sql2.Where(New TField("Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Cupon_Id))
			Sql2.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))
			If Sql2.Execute Then
				Remove = True
			Else
				Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql2.MSG_Error, "Remove")
				_MsgError = Sql2.MSG_Error
				Remove = False
			End If

		Catch ex As Exception
			Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Remove = False
		End Try
	End Function


	''' <summary>
	''' Loads one link by its full key. The inner join to Cliente (alias B, matched on Emp_Id and
	''' Cliente_Id) supplies Cliente_Nombre, so a link whose client is missing from Cliente is
	''' reported as "No hay datos".
	''' </summary>
	Public Overrides Function ListKey() As Boolean
		Try
			Dim AliasCliente As New WELVAVEX.AccesoDatos.TJoin(TTipoJoin.Inner, "Cliente", "B", True)
			With AliasCliente
				.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
				.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TField("B", "Cliente_Id"))
			End With
			Dim Sql As New TQuery(_Transaccion.Conexion)
			Sql.Selected(New TField("A", "Emp_Id"))
			Sql.Selected(New TField("A", "Consecutivo", "Consecutivo"))
			Sql.Selected(New TField("A", "Promocion_Cupon_Id", "Promocion_Cupon_Id"))
			Sql.Selected(New TField("B", "Cliente_Nombre", "Cliente_Nombre"))
			Sql.From(New TFrom("Promocion_Cupon_Cliente", "A", True))
			Sql.From(AliasCliente)
			Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			Sql.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))
			Sql.Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Cupon_Id))

			If Sql.Open Then
				' Record_Load reads _Data.Tables(0).Rows(0), so it is called only after the result
				' table has been added and only when at least one row came back.
				If Sql.RowCount > 0 Then
					_Eof = False
					Clear()
					_Data.Tables.Add(Sql.Data)
					Record_Load()
					ListKey = True
				Else
					_Eof = True
					_MsgError = "No hay datos"
					_Cols.Initialize()
					ListKey = False
				End If

			Else
				Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "ListKey")
				_MsgError = Sql.MSG_Error
				ListKey = False
			End If

		Catch ex As Exception
			Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			ListKey = False
		End Try

	End Function


	''' <summary>
	''' Lists every link for the company in Param.Empresa, with the coupon id aliased as Id. An
	''' empty result still returns True, and only _Eof shows that there were no rows. The current
	''' record is reset after the load.
	''' </summary>
	Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
		Try
			Dim Sql As New TQuery(_Transaccion.Conexion)
			Sql.Selected(New TField("A", "Promocion_Cupon_Id", "Id"))
			Sql.Selected(New TField("A", "Cliente_Id", "Cliente_Id"))
			Sql.From(New TFrom("Promocion_Cupon_Cliente", "A", True))
			Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

			If Sql.Open Then
				_Eof = Not (Sql.RowCount > 0)
				Clear()
				_Data.Tables.Add(Sql.Data)
				_MsgError = ""
				_Cols.Initialize()
				List = True
			Else
				Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "List")
				_MsgError = Sql.MSG_Error
				List = False
			End If

		Catch ex As Exception
			Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			List = False
		End Try
	End Function


	''' <summary>
	''' Returns typed records for one company and one coupon, sorted by client name.
	''' Param.TipoFiltro adds either a Parecido match on the client name or an exact client id
	''' match; any other value adds no extra filter. A query with no rows returns an empty list.
	''' Nothing is returned only when an error is caught, with the message kept in MSG_Error.
	''' </summary>
	Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegPromocionCliente)
		Try


			'Alias   
			Dim AliasCliente As New WELVAVEX.AccesoDatos.TJoin(TTipoJoin.Inner, "Cliente", "B", True)
			With AliasCliente
				.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
				.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TField("B", "Cliente_Id"))
			End With

			Dim Sql As New TQuery(_Transaccion.Conexion)
			Dim Resultado As New List(Of TRegPromocionCliente)
			Sql.Selected(New TField("A", "Promocion_Cupon_Id", "Id"))
			Sql.Selected(New TField("A", "Consecutivo", "Consecutivo"))
			Sql.Selected(New TField("B", "Cliente_Nombre", "Cliente_Nombre"))
			Sql.Selected(New TField("A", "Cliente_Id", "Cliente_Id"))
			Sql.From(New TFrom("Promocion_Cupon_Cliente", "A", True))


			Sql.From(AliasCliente)

			Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
			Sql.Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(Param.Promocion))

			If Param.TipoFiltro = TParam.Nombre Then
				Sql.Where(New TField("B", "Cliente_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
			ElseIf Param.TipoFiltro = TParam.Id Then
				Sql.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
			End If


			Sql.OrdenBy(New TField("B", "Cliente_Nombre"), TipoOrden.Ascendente)

			If Sql.Open Then

				' Converts each DataRow to a new record. The column names used here are the
				' aliases given in the Selected calls above.
				Resultado = Sql.Data.Rows.Cast(Of Object).Select(Function(A As Object) New TRegPromocionCliente() With {
								.Promocion_Cupon_Id = CInt(A("Id")),
								.Consecutivo = CInt(A("Consecutivo")),
								.Cliente_Nombre = CStr(A("Cliente_Nombre")),
								.Cliente_Id = CInt(A("Cliente_Id"))
								}).ToList
			Else
				Throw New Exception(Sql.MSG_Error)
			End If

			Return Resultado

		Catch ex As Exception
			Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Lista = Nothing
		End Try
	End Function


	''' <summary>
	''' Checks whether a link with the current record's three ids already exists. A failed query
	''' also returns False, just like a missing row, and the two cases can be told apart only by
	''' MSG_Error.
	''' </summary>
	Public Function ExisteClienteAsociado() As Boolean
		Try
			Dim Sql As New TQuery(_Transaccion.Conexion)
			Sql.Selected(New TField("A", "Emp_Id"))
			Sql.From(New TFrom("Promocion_Cupon_Cliente", "A", True))
			Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			Sql.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))
			Sql.Where(New TField("Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Cupon_Id))

			If Sql.Open Then
				If Sql.RowCount > 0 Then
					ExisteClienteAsociado = True
				Else
					ExisteClienteAsociado = False
				End If
			Else
				Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "ExisteClienteAsociado")
				_MsgError = Sql.MSG_Error
				ExisteClienteAsociado = False
			End If

		Catch ex As Exception
			Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			ExisteClienteAsociado = False
		End Try
	End Function

	''' <summary>
	''' Opens a transaction and inserts each list item through its own child instance. Items whose
	''' link already exists are skipped, so resending a list that partly exists adds only the new
	''' pairs. The first failed insert throws, which rolls back every insert made in this call and
	''' returns False.
	''' </summary>
	Public Function Insertar_Clientes(ByVal pClientes As List(Of TRegPromocionCliente)) As Boolean
		Try


			_Transaccion.BeginTransaction()

			Dim Tcliente As TPromocionCliente

			For Each A In pClientes

				' The child is built from the connection of this instance's transaction, and the
				' Commit after the loop or the RollBack in the handler closes that transaction for
				' all children.
				Tcliente = New TPromocionCliente(_Transaccion.Conexion)
				Tcliente.Col = A

				If Not Tcliente.ExisteClienteAsociado() Then
					If Not Tcliente.Insert() Then
						Throw New Exception(Tcliente.MSG_Error)
					End If
				End If
			Next

			_Transaccion.Commit()
			Return True
		Catch ex As Exception
			Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			_Transaccion.RollBack()
			Return False
		End Try
	End Function


	''' <summary>
	''' Opens a transaction and removes each item through a child instance's Remove, which also
	''' writes the Bit_Tabla_Borrar log row. An item with no matching link makes Remove return
	''' False, which throws and rolls back the whole batch, including the earlier deletes.
	''' </summary>
	Public Function Eliminar_Clientes(ByVal pClientes As List(Of TRegPromocionCliente)) As Boolean
		Try


			_Transaccion.BeginTransaction()

			Dim Tcliente As TPromocionCliente

			For Each A In pClientes

				Tcliente = New TPromocionCliente(_Transaccion.Conexion)
				Tcliente.Col = A

				If Not Tcliente.Remove() Then
					Throw New Exception(Tcliente.MSG_Error)
				End If
			Next

			_Transaccion.Commit()
			Eliminar_Clientes = True
		Catch ex As Exception
			Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			_Transaccion.RollBack()
			Eliminar_Clientes = False
		End Try
	End Function


	''' <summary>
	''' Copies the first row of the first table in _Data into the current record. A null
	''' Cliente_Nombre becomes an empty string. The other three columns are converted with CInt and
	''' need non-null values.
	''' </summary>
	Protected Overrides Sub Record_Load()

		_Cols.Initialize()

		With _Data.Tables(0).Rows(0)
			_Cols.Emp_Id = CInt(.Item("Emp_Id"))
			_Cols.Consecutivo = CInt(.Item("Consecutivo"))
			_Cols.Promocion_Cupon_Id = CInt(.Item("Promocion_Cupon_Id"))
			_Cols.Cliente_Nombre = CStr(IIf(Not IsDBNull(.Item("Cliente_Nombre")), .Item("Cliente_Nombre"), ""))

		End With
	End Sub

	''' <summary>
	''' Computes the next id as the column maximum plus one, counting only rows of the current
	''' company. For example, a maximum of 7 gives 8. When there are no rows the maximum is DBNull
	''' and the result is 1; a failed query also returns 1.
	''' </summary>
	Protected Overrides Function GetNext_Identity() As Long
		Dim Sql As New TQuery(_Transaccion.Conexion)
		Sql.Selected(New TMax(New TField("A", "Aduana_id"), "Maximo"))
		Sql.From(New TFrom("Promocion_Cupon_Cliente", "A", True))
		Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

		If Sql.Open Then
			If Not IsDBNull(Sql.Data.Rows(0).Item("Maximo")) Then
				Return (CLng(Sql.Data.Rows(0).Item("Maximo") + 1))
			Else
				Return (1)
			End If
		Else
			Return (1)
		End If

	End Function

End Class
