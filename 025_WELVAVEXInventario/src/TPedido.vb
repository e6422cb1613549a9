' Reads and writes order headers and their lines by building SQL through TQuery, TJoin and TField
' objects against Pedido_Encabezado, Pedido_Detalle, Sucursal, Articulo_Info and
' Articulo_Imagenes. Each query is keyed by company, branch and order id, taken either from a
' ParamFilter or from the header record in _Cols. Insert, Modify and Remove each open a
' transaction on _Transaccion and run their header and detail steps in a fixed order. A failed
' step becomes an exception, so one catch rolls back, logs through Metodos.Save_Msg and keeps the
' text in _MsgError. ListKey loads the header into the "Encabezado" table of _Data, which is the
' same table Modify reads its keys from.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Data.SqlClient
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES

Partial Public Class TPedido
	Inherits TManagerTable
	''' <summary>
	''' Header record of the current order; ListKey, Detalle_Lista_Entrada_Inventario and the write
	''' methods take their company, branch and order keys from it.
	''' </summary>
	Private _Cols As TRegPedidoEncabezado
	Private _ParamEmpresa As TRegParamEmpresa
	Private _Moneda_Tipo_Cambio As TMonedaCambio
	''' <summary>
	''' The header record is created here, so the query methods have a record to read keys from even
	''' before a caller sets Col.
	''' </summary>
	Sub New(ByVal pConexion As Acceso_Generico)
		MyBase.New(pConexion)
		_Cols = New TRegPedidoEncabezado
	End Sub
	''' <summary>
	''' Callers set the order keys and the optional state filter through this property before
	''' calling ListKey or Detalle_Lista_Entrada_Inventario.
	''' </summary>
	Public Property Col() As TRegPedidoEncabezado
		Get
			Return _Cols
		End Get
		Set(ByVal value As TRegPedidoEncabezado)
			_Cols = value
		End Set
	End Property


	''' <summary>
	''' Checks whether the ordering branch and its CEDI branch belong to the same chain. Sucursal is
	''' joined twice: alias B on the order's Suc_Id and alias C on its Cedi_Id. C's Cadena_Id is
	''' renamed CadenaCedi, so both chain ids sit in one row and can be compared. Example: if branch
	''' 5 orders from CEDI 1 and both have Cadena_Id 3, the result is True. A different chain, a
	''' failed query or an exception gives False.
	''' </summary>
	Public Function ValidaCadenaPedido(ByVal pParam As ParamFilter) As Boolean
		Try
			Dim Join As New TJoin(TTipoJoin.Left, "Sucursal", "B", True)
			Join.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
			Join.Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
			Dim Join2 As New TJoin(TTipoJoin.Left, "Sucursal", "C", True)
			Join2.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
			Join2.Where(New TField("C", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Cedi_Id"))

			Dim Query As New TQuery(_Transaccion.Conexion)
			Query.Selected(New TField("A", "Suc_id"))
			Query.Selected(New TField("B", "Cadena_Id"))
			Query.Selected(New TField("A", "Cedi_Id"))
			Query.Selected(New TField("C", "Cadena_Id", "CadenaCedi"))


			Query.From(New TFrom("Pedido_Encabezado", "A", True))
			Query.From(Join)
			Query.From(Join2)

			Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
			Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
			Query.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(pParam.Id))

			If Query.Open Then
				' _Eof records whether any header row matched the three keys; the chain comparison
				' below reads only the first row.
				_Eof = Not (Query.RowCount > 0)
				If Query.Data.Rows(0)("Cadena_Id") = Query.Data.Rows(0)("CadenaCedi") Then
					Return True
				Else
					Return False
				End If
			Else
				Return False
			End If

		Catch ex As Exception
			Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try

	End Function

	''' <summary>
	''' Runs the same chain check as ValidaCadenaPedido and, only when the chains match, looks up
	''' pParam.Articulo among the order's lines. It returns True only when the chains match and the
	''' article is not yet on the order. Example: if article 120 is already a line of the order,
	''' QueryB finds a row and the result is False. A chain mismatch, any failed query or an
	''' exception also gives False.
	''' </summary>
	Public Function ValidarPedidos_CEDI(ByVal pParam As ParamFilter) As Boolean
		Try
			Dim Join As New TJoin(TTipoJoin.Left, "Sucursal", "B", True)
			Join.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
			Join.Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
			Dim Join2 As New TJoin(TTipoJoin.Left, "Sucursal", "C", True)
			Join2.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
			Join2.Where(New TField("C", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Cedi_Id"))

			Dim Query As New TQuery(_Transaccion.Conexion)
			Query.Selected(New TField("A", "Suc_id"))
			Query.Selected(New TField("B", "Cadena_Id"))
			Query.Selected(New TField("A", "Cedi_Id"))
			Query.Selected(New TField("C", "Cadena_Id", "CadenaCedi"))


			Query.From(New TFrom("Pedido_Encabezado", "A", True))
			Query.From(Join)
			Query.From(Join2)

			Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
			Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
			Query.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(pParam.Id))

			If Query.Open Then
				_Eof = Not (Query.RowCount > 0)
				If Query.Data.Rows(0)("Cadena_Id") = Query.Data.Rows(0)("CadenaCedi") Then
					' All four keys are filtered here, so any returned row means this exact
					' article is already a line of this order.
					Dim QueryB As New TQuery(_Transaccion.Conexion)
					QueryB.Selected(New TField("A", "Articulo_Id"))
					QueryB.From(New TFrom("Pedido_Detalle", "A", True))
					QueryB.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
					QueryB.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
					QueryB.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(pParam.Id))
					QueryB.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pParam.Articulo))

					If QueryB.Open Then
						If QueryB.RowCount > 0 Then
							Return False
						Else
							Return True
						End If
					Else
						Return False
					End If
				Else
					Return False
				End If
			Else
				Return False
			End If

		Catch ex As Exception
			Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Lists the lines of the order keyed by _Cols into a table named "Detalle" in _Data. The join
	''' on Articulo_Imagenes is a left join on Imagen_Principal = 1, so a line whose article has no
	''' main image is listed with an empty Imagen_Url.
	''' </summary>
	Public Function Detalle_Lista_Entrada_Inventario() As Boolean
		Try

			Dim join As New TJoin(TTipoJoin.Left, "Articulo_Imagenes", "I", True)
			join.Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
			join.Where(New TField("I", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
			join.Where(New TField("I", "Imagen_Principal"), OperadoresFiltros.Igual, New TValue(1))

			Dim Query As New TQuery(_Transaccion.Conexion)
			Query.Selected(New TField("A", "Emp_Id"))
			Query.Selected(New TField("A", "Suc_Id"))
			' Pedido_Id is exposed as Documento_Id, so the result carries that column name instead
			' of the order column name.
			Query.Selected(New TField("A", "Pedido_Id", "Documento_Id"))
			Query.Selected(New TField("A", "Detalle_Id"))
			Query.Selected(New TField("A", "Articulo_Id"))
			Query.Selected(New TField("B", "Articulo_Codigo_Principal"))
			Query.Selected(New TField("B", "Articulo_Nombre"))
			Query.Selected(New TField("A", "Detalle_Cantidad"))
			Query.Selected(New TField("A", "Detalle_Estado"))
			Query.Selected(New TField("B", "Articulo_Decimales"))
			' A missing main image row or a null Imagen_Path becomes an empty string here.
			Query.Selected(New TIsNull(New TField("I", "Imagen_Path", "Imagen_Url"), New TValue(""), "Imagen_Url"))

			Query.From(New TFrom("Pedido_Detalle", "A", True))
			Query.From(join)
			Query.From(New TFrom("Articulo_Info", "B", True))

			Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
			Query.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))

			' Articulo_Info is tied to the line through WHERE rather than a join, so a line whose
			' article has no Articulo_Info row for that company is left out of the list.
			Query.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
			Query.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

			' A non-empty Estado excludes lines in that state rather than selecting them. Example:
			' with Estado "A", every line whose Detalle_Estado is "A" is dropped, and an empty
			' Estado lists all lines.
			If _Cols.Estado <> "" Then
				Query.Where(New TField("A", "Detalle_Estado"), OperadoresFiltros.Diferente, New TValue(_Cols.Estado))
			End If

			If Query.Open Then
				' Callers find the result in _Data under the name Detalle. A DataSet rejects a
				' second table with the same name, so a repeat call without clearing _Data ends in
				' the catch.
				Query.Data.TableName = "Detalle"
				_Data.Tables.Add(Query.Data)
				Return True
			Else
				Metodos.Save_Msg(Me, Query.MSG_Error, "Detalle_Lista_Entrada_Inventario")
				Return False
			End If

		Catch ex As Exception
			Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Inserts the header before the lines inside one transaction. A step that returns False is
	''' rethrown with its own _MsgError, so the rollback keeps that step's message.
	''' </summary>
	Public Overrides Function Insert() As Boolean
		Try
			_Transaccion.BeginTransaction()
			If Not InsertarEncabezado() Then Throw New Exception(_MsgError)
			If Not InsertarDetalle() Then Throw New Exception(_MsgError)
			_Transaccion.Commit()
			Return True
		Catch ex As Exception
			_Transaccion.RollBack()
			Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Copies the keys from the first row of _Data's Encabezado table into _Cols, replacing any
	''' keys set through Col, so that table must already be loaded. ValidaEstadoPedido must then
	''' return an empty string. Any other text becomes the error and rolls the transaction back
	''' before the header or lines are touched. If it passes, the header is modified before the
	''' lines.
	''' </summary>
	Public Overrides Function Modify() As Boolean
		Try
			_Transaccion.BeginTransaction()

			With _Data.Tables("Encabezado").Rows(0)
				_Cols.Emp_Id = .Item("Emp_Id")
				_Cols.Suc_Id = .Item("Suc_Id")
				_Cols.CEDI_Id = .Item("CEDI_Id")
				_Cols.Pedido_Id = .Item("Pedido_Id")
			End With

			Dim ValidaProcesoPedido As String

			ValidaProcesoPedido = Me.ValidaEstadoPedido()

			If Not ValidaProcesoPedido = "" Then Throw New Exception(ValidaProcesoPedido)

			If Not ModificarEncabezado() Then Throw New Exception(_MsgError)

			If Not ModificarDetalle() Then Throw New Exception(_MsgError)


			_Transaccion.Commit()
			Return True
		Catch ex As Exception
			_Transaccion.RollBack()
			Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Runs the same state check as Modify but uses the keys already in _Cols without reloading
	''' them from _Data. It removes the lines before the header, the reverse of the order Insert
	''' uses.
	''' </summary>
	Public Overrides Function Remove() As Boolean
		Try
			_Transaccion.BeginTransaction()
			Dim ValidaProcesoPedido As String = Me.ValidaEstadoPedido()

			If ValidaProcesoPedido <> "" Then

				Throw New Exception(ValidaProcesoPedido)
			End If

			If Not RemoverDetalle() Then Throw New Exception(_MsgError)
			If Not RemoverEncabezado() Then Throw New Exception(_MsgError)
			_Transaccion.Commit()
			Return True
		Catch ex As Exception
			_Transaccion.RollBack()
			Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Fetches one header by the Emp_Id, Suc_Id and Pedido_Id in _Cols. On a match, Clear runs
	''' before the new Encabezado table is added, and Record_Load and LlenarDetallePedido follow in
	''' that order. When no row matches, the method sets _Eof, stores "No hay datos" and resets
	''' _Cols through Initialize, so the keys are lost. A failed query leaves _Cols unchanged and
	''' returns the query's error text.
	''' </summary>
	Public Overrides Function ListKey() As Boolean
		Try
			Dim Query As New TQuery(_Transaccion.Conexion)
			Query.Selected(New TField("A", "Emp_Id"))
			Query.Selected(New TField("A", "Suc_Id"))
			Query.Selected(New TField("A", "Pedido_Id"))
			Query.Selected(New TField("A", "CEDI_Id"))
			Query.Selected(New TField("A", "Bodega_Cedi"))
			Query.Selected(New TField("A", "Pedido_Tipo"))
			Query.Selected(New TField("A", "Pedido_PreFactura"))
			Query.Selected(New TField("A", "Pedido_Costo_Bruto"))
			Query.Selected(New TField("A", "Pedido_Descuento"))
			Query.Selected(New TField("A", "Pedido_Impuesto"))
			Query.Selected(New TField("A", "Pedido_Costo_Neto"))
			Query.Selected(New TField("A", "Pedido_Estado"))
			Query.Selected(New TField("A", "Pedido_Usuario_Crea"))
			Query.Selected(New TField("A", "Pedido_Fecha_Crea"))
			Query.Selected(New TField("A", "Pedido_Fecha_Aplica"))
			Query.Selected(New TField("A", "Pedido_Usuario_Aplica"))
			Query.Selected(New TField("A", "Pedido_Fecha_Anula"))
			Query.Selected(New TField("A", "Pedido_Usuario_Anula"))
			Query.Selected(New TField("A", "Pedido_Fecha_Prepara"))
			Query.Selected(New TField("A", "Pedido_Usuario_Prepara"))
			Query.Selected(New TField("A", "Pedido_Lineas"))
			Query.Selected(New TField("A", "Pedido_Cantidad"))
			Query.Selected(New TField("A", "Pedido_Costo_Neto_Dolar"))
			Query.Selected(New TField("A", "Pedido_Tipo_Transito"))
			Query.Selected(New TField("A", "Pedido_Observacion"))
			Query.Selected(New TField("A", "Pedido_Sugerido"))
			Query.Selected(New TField("A", "Tipo_PVD"))
			Query.Selected(New TField("A", "Pedido_Saldo_CEDI"))
			Query.Selected(New TField("A", "Pedido_Estado_Interfaz"))
			Query.Selected(New TField("A", "Tipo_Articulo_id"))

			Query.From(New TFrom("Pedido_Encabezado", "A", True))

			Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
			Query.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))

			If Query.Open Then
				If Query.RowCount > 0 Then
					_Eof = False
					Clear()
					Query.Data.TableName = "Encabezado"
					_Data.Tables.Add(Query.Data)
					Record_Load()

					LlenarDetallePedido()

					Return True
				Else
					_Eof = True
					_MsgError = "No hay datos"
					_Cols.Initialize()
					Return False
				End If
			Else
				Metodos.Save_Msg(Me, Query.MSG_Error, "ListKey")
				_MsgError = Query.MSG_Error
				Return False
			End If
		Catch ex As Exception
			Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

End Class
