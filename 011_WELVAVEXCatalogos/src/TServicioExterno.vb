' Maintains the Servicio_Externo catalog: it inserts, updates, deletes and loads single services,
' and builds the lists that other screens and processes read. A TRegServicioExterno held in _Cols
' is the shared record. Callers fill its key (Emp_Id, Autorizador_Id, Servicio_Id) and values,
' then call Insert, Modify, Remove, ListKey or the other write methods, which build SQL with the
' TInsert, TUpdate, TDelete, TQuery and TUnion builders on the inherited transaction connection.
' Query methods replace the inherited _Data set with their result table and set _Eof when it is
' empty, and ListKey also copies its single row back into _Cols through Record_Load. On failure
' the code logs with Save_Msg, keeps the text in _MsgError and returns False (1 for Consecutivo,
' Nothing for Lista).
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports System.Runtime.InteropServices.Marshal
Imports System.Diagnostics.Eventing.Reader
Imports WELVAVEX.Torverix
Imports WELVAVEX.Precio
Imports WELVAVEX.CuentasXCobrar
Imports System.Math
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.Torverix.TTorverixServicios
Imports WELVAVEX.MENSAJES

''' <summary>
''' _Transaccion, _Data, _Eof, _MsgError, Clear and Save_Msg come from TManagerTable. This class
''' supplies the table-specific SQL and the mapping between rows and TRegServicioExterno.
''' </summary>
Public Class TServicioExterno
	Inherits WELVAVEX.AccesoTablas.TManagerTable

	''' <summary>
	''' The current record. It is the input for key lookups and writes and the output of
	''' Record_Load, so every method that reads _Cols shares this one instance.
	''' </summary>
	Private _Cols As WELVAVEX.AccesoTablas.TRegServicioExterno
	''' <summary>
	''' The connection goes to the base class, and the record starts as a fresh TRegServicioExterno,
	''' so _Cols is set as soon as the object exists.
	''' </summary>
	Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
		MyBase.New(pConexion)
		_Cols = New WELVAVEX.AccesoTablas.TRegServicioExterno
	End Sub

	''' <summary>
	''' Assigning a new record changes the key and values used by every later Insert, Modify, Remove
	''' or lookup. The getter returns the same instance, so edits made through it are seen by the
	''' next call.
	''' </summary>
	Public Property Col() As WELVAVEX.AccesoTablas.TRegServicioExterno
		Get
			Return _Cols
		End Get
		Set(ByVal value As WELVAVEX.AccesoTablas.TRegServicioExterno)
			_Cols = value
		End Set
	End Property

	''' <summary>
	''' Writes _Cols as a new row. Set Emp_Id and Autorizador_Id first, because the new Servicio_Id
	''' is numbered within that pair. After a True result the caller can read the assigned id from
	''' Col. Imagen_Path and Servicio_Impresion_Especial are not written here; ActualizarImagen
	''' writes the image path.
	''' </summary>
	Public Overrides Function Insert() As Boolean
		Try
			Dim SentenciaSQL As TInsert

			SentenciaSQL = New TInsert(_Transaccion.Conexion)
			' The id is stored into _Cols before the column list is built, so the same value
			' reaches the INSERT and stays on the record. CInt narrows the Long, so a value above
			' Integer.MaxValue throws OverflowException and ends in the Catch.
			_Cols.Servicio_Id = CInt(GetNext_Identity())
			With SentenciaSQL
				.Table = "Servicio_Externo"
				.Into("Emp_Id", New TValue(_Cols.Emp_Id))
				.Into("Autorizador_Id", New TValue(_Cols.Autorizador_Id))
				.Into("Servicio_Id", New TValue(_Cols.Servicio_Id))

				.Into("Servicio_Tipo", New TValue(_Cols.Servicio_Tipo))
				.Into("Servicio_Nombre", New TValue(_Cols.Servicio_Nombre))
				.Into("Servicio_Movimiento", New TValue(_Cols.Servicio_Movimiento))
				.Into("Servicio_Codigo_Externo", New TValue(_Cols.Servicio_Codigo_Externo))
				.Into("Servicio_Moneda", New TValue(_Cols.Servicio_Moneda))
				.Into("Servicio_Proveedor_Servicio_Activo", New TValue(_Cols.Servicio_Proveedor_Servicio_Activo))
				.Into("Servicio_Activo", New TValue(_Cols.Servicio_Activo))
				.Into("Servicio_Permite_Reversion", New TValue(_Cols.Servicio_Permite_Reversion))
				.Into("Servicio_Permite_Cobro_Tardio", New TValue(_Cols.Servicio_Permite_Cobro_Tardio))
				.Into("Servicio_Tipo_Monto_Permitido", New TValue(_Cols.Servicio_Tipo_Monto_Permitido))
				.Into("Servicio_Paga_Montos_Mayores", New TValue(_Cols.Servicio_Paga_Montos_Mayores))
				.Into("Servicio_Paga_Montos_Menores", New TValue(_Cols.Servicio_Paga_Montos_Menores))
				.Into("Servicio_Monto_Minimo", New TValue(_Cols.Servicio_Monto_Minimo))
				.Into("Servicio_Monto_Maximo", New TValue(_Cols.Servicio_Monto_Maximo))
				.Into("Servicio_Pago_Efectivo", New TValue(_Cols.Servicio_Pago_Efectivo))
				.Into("Servicio_Pago_Tarjeta", New TValue(_Cols.Servicio_Pago_Tarjeta))
				.Into("Servicio_Pago_Extranjera", New TValue(_Cols.Servicio_Pago_Extranjera))
				.Into("Servicio_Pago_Cheque", New TValue(_Cols.Servicio_Pago_Cheque))
				.Into("Servicio_Pie_Pagina", New TValue(_Cols.Servicio_Pie_Pagina))
				.Into("Servicio_Articulo_Id", New TValue(_Cols.Servicio_Articulo_Id))
				.Into("Servicio_Monto", New TValue(_Cols.Servicio_Monto))
				' The update stamp comes from the local clock (Now) and not from the record, so
				' each insert records when it ran.
				.Into("Servicio_Fec_Actualizacion", New TValue(Now))
				.Into("Servicio_Antiguedad_Cobro", New TValue(_Cols.Servicio_Antiguedad_Cobro))
				.Into("Servicio_Empresa_Servicio_Id", New TValue(_Cols.Servicio_Empresa_Servicio_Id))
				.Into("Servicio_Empresa_Servicio_Nombre", New TValue(_Cols.Servicio_Empresa_Servicio_Nombre))
				.Into("Servicio_Nombre_Proveedor", New TValue(_Cols.Servicio_Nombre_Proveedor))
				.Into("Servicio_Venta_Paquetes", New TValue(_Cols.Servicio_Venta_Paquetes))
				.Into("Servicio_Formato_Busqueda", New TValue(_Cols.Servicio_Formato_Busqueda))
				.Into("Servicio_Etiqueta_Busqueda", New TValue(_Cols.Servicio_Etiqueta_Busqueda))

				' A failed Execute is turned into an exception, so the one Catch below logs it and
				' returns False like any other error.
				If .Execute Then
					Return True
				Else
					Throw New Exception(.MSG_Error)
				End If
			End With

		Catch ex As Exception
			' Save_Msg logs the failure with the exception source, and _MsgError keeps the text
			' for the caller. The method itself signals failure only through its False result.
			Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Updates the row named by the three key columns in _Cols. This method never writes
	''' Servicio_Permite_Reversion, Servicio_Permite_Cobro_Tardio, Servicio_Paga_Montos_Mayores,
	''' Servicio_Paga_Montos_Menores, Servicio_Antiguedad_Cobro or Servicio_Empresa_Servicio_Id, so
	''' those keep their stored values.
	''' </summary>
	Public Overrides Function Modify() As Boolean
		Try
			Dim SentenciaSQL As TUpdate

			SentenciaSQL = New TUpdate(_Transaccion.Conexion)

			With SentenciaSQL
				.Table = "Servicio_Externo"

				.SetValue("Servicio_Tipo", New TValue(_Cols.Servicio_Tipo))
				.SetValue("Servicio_Articulo_Id", New TValue(_Cols.Servicio_Articulo_Id))
				.SetValue("Servicio_Movimiento", New TValue(_Cols.Servicio_Movimiento))
				.SetValue("Servicio_Pago_Efectivo", New TValue(_Cols.Servicio_Pago_Efectivo))
				.SetValue("Servicio_Pago_Tarjeta", New TValue(_Cols.Servicio_Pago_Tarjeta))
				.SetValue("Servicio_Pago_Extranjera", New TValue(_Cols.Servicio_Pago_Extranjera))
				.SetValue("Servicio_Pago_Cheque", New TValue(_Cols.Servicio_Pago_Cheque))
				.SetValue("Servicio_Activo", New TValue(_Cols.Servicio_Activo))
				.SetValue("Servicio_Proveedor_Servicio_Activo", New TValue(_Cols.Servicio_Proveedor_Servicio_Activo))
				.SetValue("Servicio_Pie_Pagina", New TValue(_Cols.Servicio_Pie_Pagina))
				.SetValue("Servicio_Fec_Actualizacion", New TValue(Now))
				.SetValue("Servicio_Codigo_Externo", New TValue(_Cols.Servicio_Codigo_Externo))
				.SetValue("Servicio_Venta_Paquetes", New TValue(_Cols.Servicio_Venta_Paquetes))
				.SetValue("Servicio_Formato_Busqueda", New TValue(_Cols.Servicio_Formato_Busqueda))
				.SetValue("Servicio_Etiqueta_Busqueda", New TValue(_Cols.Servicio_Etiqueta_Busqueda))
				' Name, currency, provider names and amount limits are overwritten only when
				' Servicio_Creacion_Manual is set on the record. For example, with the flag False,
				' a changed Servicio_Monto on _Cols is ignored and the stored amount stays.
				If _Cols.Servicio_Creacion_Manual Then
					.SetValue("Servicio_Nombre", New TValue(_Cols.Servicio_Nombre))
					.SetValue("Servicio_Moneda", New TValue(_Cols.Servicio_Moneda))
					.SetValue("Servicio_Empresa_Servicio_Nombre", New TValue(_Cols.Servicio_Empresa_Servicio_Nombre))
					.SetValue("Servicio_Nombre_Proveedor", New TValue(_Cols.Servicio_Nombre_Proveedor))
					.SetValue("Servicio_Tipo_Monto_Permitido", New TValue(_Cols.Servicio_Tipo_Monto_Permitido))
					.SetValue("Servicio_Monto_Minimo", New TValue(_Cols.Servicio_Monto_Minimo))
					.SetValue("Servicio_Monto_Maximo", New TValue(_Cols.Servicio_Monto_Maximo))
					.SetValue("Servicio_Monto", New TValue(_Cols.Servicio_Monto))
				End If

				' All three key conditions are needed. Dropping one would update every service
				' that shares the remaining key parts.
				.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
				.Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Autorizador_Id))
				.Where(New TField("Servicio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Servicio_Id))

				If .Execute Then
					Return True
				Else
					Throw New Exception(.MSG_Error)
				End If
			End With

		Catch ex As Exception
			Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Deletes the row matching the three key columns of _Cols. The key triple is the same as in
	''' Modify and ListKey, so a record loaded by ListKey can be removed without changing it.
	''' </summary>
	Public Overrides Function Remove() As Boolean
		Try
			Dim SentenciaSQL As TDelete

			SentenciaSQL = New TDelete(_Transaccion.Conexion)

			With SentenciaSQL
				.Table = "Servicio_Externo"
				.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
				.Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Autorizador_Id))
				.Where(New TField("Servicio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Servicio_Id))

				If .Execute Then
					Return True
				Else
					Throw New Exception(.MSG_Error)
				End If
			End With

		Catch ex As Exception
			Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Loads one service by its full key. On a hit the result replaces _Data and Record_Load copies
	''' row 0 into _Cols. With no row, the method sets _Eof, resets _Cols and returns False with "No
	''' hay datos". A query error also returns False, but through the Catch.
	''' </summary>
	Public Overrides Function ListKey() As Boolean
		Try
			Dim SentenciaSQL As TQuery

			SentenciaSQL = New TQuery(_Transaccion.Conexion)

			With SentenciaSQL
				' This column list must include every column that Record_Load reads. A column
				' added to Record_Load but not selected here makes the load fail.
				.Selected(New TField("A", "Emp_Id"))
				.Selected(New TField("A", "Autorizador_Id"))
				.Selected(New TField("A", "Servicio_Id"))
				.Selected(New TField("A", "Servicio_Tipo"))
				.Selected(New TField("A", "Servicio_Nombre"))
				.Selected(New TField("A", "Servicio_Movimiento"))
				.Selected(New TField("A", "Servicio_Codigo_Externo"))
				.Selected(New TField("A", "Servicio_Moneda"))
				.Selected(New TField("A", "Servicio_Proveedor_Servicio_Activo"))
				.Selected(New TField("A", "Servicio_Activo"))
				.Selected(New TField("A", "Servicio_Permite_Reversion"))
				.Selected(New TField("A", "Servicio_Permite_Cobro_Tardio"))
				.Selected(New TField("A", "Servicio_Tipo_Monto_Permitido"))
				.Selected(New TField("A", "Servicio_Paga_Montos_Mayores"))
				.Selected(New TField("A", "Servicio_Paga_Montos_Menores"))
				.Selected(New TField("A", "Servicio_Monto_Minimo"))
				.Selected(New TField("A", "Servicio_Monto_Maximo"))
				.Selected(New TField("A", "Servicio_Pago_Efectivo"))
				.Selected(New TField("A", "Servicio_Pago_Tarjeta"))
				.Selected(New TField("A", "Servicio_Pago_Extranjera"))
				.Selected(New TField("A", "Servicio_Pago_Cheque"))
				.Selected(New TField("A", "Servicio_Pie_Pagina"))
				.Selected(New TField("A", "Servicio_Articulo_Id"))
				.Selected(New TField("A", "Imagen_Path"))
				.Selected(New TField("A", "Servicio_Monto"))
				.Selected(New TField("A", "Servicio_Empresa_Servicio_Id"))
				.Selected(New TField("A", "Servicio_Empresa_Servicio_Nombre"))
				.Selected(New TField("A", "Servicio_Antiguedad_Cobro"))
				.Selected(New TField("A", "Servicio_Nombre_Proveedor"))
				.Selected(New TField("A", "Servicio_Impresion_Especial"))
				.Selected(New TField("A", "Servicio_Venta_Paquetes"))
				.Selected(New TField("A", "Servicio_Etiqueta_Busqueda"))
				.Selected(New TField("A", "Servicio_Formato_Busqueda"))
				.From(New TFrom("Servicio_Externo", "A", True))
				.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
				.Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Autorizador_Id))
				.Where(New TField("Servicio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Servicio_Id))

				If .Open Then
					If .RowCount > 0 Then
						_Eof = False
						' Clear runs before the new table is added, so Tables(0) in Record_Load is
						' this query's result and not an older one. Record_Load reads row 0, so it
						' is called only after RowCount has confirmed a row exists.
						Clear()
						_Data.Tables.Add(SentenciaSQL.Data)
						Record_Load()
						Return True
					Else
						_Eof = True
						_MsgError = "No hay datos"
						_Cols.Initialize()
						Return False
					End If
				Else
					Throw New Exception(.MSG_Error)
				End If
			End With

		Catch ex As Exception
			Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	'Listado para catalogos genericos
	Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
		Try
			Dim SentenciaSQL As TQuery
			SentenciaSQL = New TQuery(_Transaccion.Conexion)

			With SentenciaSQL

				' The columns are aliased Id and Nombre to give the generic two-column catalog
				' shape. Nothing is loaded into _Cols, which is reset after the query.
				.Selected(New TField("A", "Servicio_Id", "Id"))
				.Selected(New TField("A", "Servicio_Nombre", "Nombre"))

				.From(New TFrom("Servicio_Externo", "A", True))

				.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
				.Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Param.Autorizador))

				' TipoFiltro picks the extra filter: Codigo matches Servicio_Id exactly, and
				' Nombre applies the Parecido operator to the name. Any other value adds nothing,
				' so every service of the company and authorizer is returned.
				If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Codigo Then
					.Where(New TField("A", "Servicio_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
				ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
					.Where(New TField("A", "Servicio_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
				End If

				If .Open Then
					' An empty result still returns True, so callers learn there are no rows only
					' through _Eof.
					_Eof = SentenciaSQL.RowCount <= 0
					Clear()
					_Data.Tables.Add(SentenciaSQL.Data)
					_MsgError = ""
					_Cols.Initialize()
					Return True
				Else
					Throw New Exception(.MSG_Error)
				End If
			End With

		Catch ex As Exception
			Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function


	''' <summary>
	''' Returns one row per distinct Servicio_Codigo_Externo for the company and authorizer, aliased
	''' Id. For example, three services that share code X and one with code Y give two rows.
	''' </summary>
	Public Function ListConciliacion(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
		Try
			Dim SentenciaSQL As TQuery
			SentenciaSQL = New TQuery(_Transaccion.Conexion)

			With SentenciaSQL

				.Selected(New TField("A", "Servicio_Codigo_Externo", "Id"))

				.From(New TFrom("Servicio_Externo", "A", True))

				.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
				.Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Param.Autorizador))

				.GroupBy("A", "Servicio_Codigo_Externo")

				If .Open Then

					_Eof = .RowCount <= 0
					Clear()
					_Data.Tables.Add(SentenciaSQL.Data)
					_MsgError = ""
					_Cols.Initialize()
					Return True

				Else
					' Here an Open failure is logged directly instead of being thrown into the
					' Catch. The fixed source "List" is used, so the log entry does not name this
					' method.
					Save_Msg(Me, .MSG_Error, "List")
					_MsgError = .MSG_Error
					Return False
				End If

			End With

		Catch ex As Exception
			Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Joins each service to its type row by company and by Tipo_Id = Servicio_Tipo, filtering the
	''' type side by company and the service side by authorizer. A service whose Servicio_Tipo has
	''' no matching Servicio_Externo_Tipo row is left out.
	''' </summary>
	Public Function ServicioExternoTipo_List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
		Try

			Dim SentenciaSQL As TQuery
			SentenciaSQL = New TQuery(_Transaccion.Conexion)

			With SentenciaSQL

				.Selected(New TField("B", "Servicio_Id", "Id"))
				.Selected(New TField("B", "Servicio_Nombre", "Nombre"))
				.Selected(New TField("A", "Tipo_Id", "Tipo"))
				' The alias contains a space, so it is bracketed to remain a valid column name in
				' the generated SQL.
				.Selected(New TField("A", "Tipo_Nombre", "[Tipo Nombre]"))

				.From(New TFrom("Servicio_Externo_Tipo", "A", True))
				.From(New TFrom("Servicio_Externo", "B", True))
				.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
				.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TField("B", "Servicio_Tipo"))
				.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
				.Where(New TField("B", "Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Param.Autorizador))

				If .Open Then

					_Eof = .RowCount <= 0
					Clear()
					_Data.Tables.Add(SentenciaSQL.Data)
					_MsgError = ""
					_Cols.Initialize()
					Return True

				Else
					Save_Msg(Me, .MSG_Error, "List")
					_MsgError = .MSG_Error
					Return False
				End If

			End With

		Catch ex As Exception
			Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function


	''' <summary>
	''' Lists only the company's types whose Tipo_Activo_Quiosco equals 1, without looking at any
	''' service or authorizer.
	''' </summary>
	Public Function ServicioExternoTipo_Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
		Try

			Dim SentenciaSQL As TQuery
			SentenciaSQL = New TQuery(_Transaccion.Conexion)

			With SentenciaSQL

				.Selected(New TField("A", "Tipo_Id", "Tipo"))
				.Selected(New TField("A", "Tipo_Nombre", "Tipo_Nombre"))

				.From(New TFrom("Servicio_Externo_Tipo", "A", True))
				.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
				.Where(New TField("A", "Tipo_Activo_Quiosco"), OperadoresFiltros.Igual, New TValue(1))

				If .Open Then

					_Eof = .RowCount <= 0
					Clear()
					_Data.Tables.Add(SentenciaSQL.Data)
					_MsgError = ""
					_Cols.Initialize()
					Return True

				Else
					Save_Msg(Me, .MSG_Error, "List")
					_MsgError = .MSG_Error
					Return False
				End If

			End With

		Catch ex As Exception
			Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function


	''' <summary>
	''' Lists the company's articles whose Articulo_Servicio_Externo flag equals 1. It uses the same
	''' Codigo, Nombre or no-filter choice as List.
	''' </summary>
	Public Function ServicioExternoArticulo_List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
		Try
			Dim SentenciaSQL As TQuery
			SentenciaSQL = New TQuery(_Transaccion.Conexion)

			With SentenciaSQL

				.Selected(New TField("A", "Articulo_Id", "Id"))
				.Selected(New TField("A", "Articulo_Nombre", "Nombre"))

				.From(New TFrom("Articulo", "A", True))

				.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
				.Where(New TField("Articulo_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(1))

				If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Codigo Then
					' Param.Id is turned into text before it is compared with Articulo_Id,
					' matching the String article key taken by ServicioExterno_CargarArticulo.
					.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Id.ToString))
				ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
					.Where(New TField("A", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
				End If

				If .Open Then
					_Eof = .RowCount <= 0
					Clear()
					_Data.Tables.Add(SentenciaSQL.Data)
					_MsgError = ""
					_Cols.Initialize()
					Return True

				Else
					Save_Msg(Me, .MSG_Error, "List")
					_MsgError = .MSG_Error
					Return False
				End If
			End With

		Catch ex As Exception
			Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Reports which kinds of document have used Param.Servicio. Each branch finds rows in
	''' Autorizador_Servicio_Bitacora for the company, authorizer and service whose Bitacora_Estado
	''' is not "ER", and matches them to a detail row by company, branch, register and document id.
	''' Tickets and invoices both give Tipo "1", and receipts give "2".
	''' </summary>
	Public Function ServicioExterno_ValidaTipoDocumento(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
		Try
			Dim sqlRecibos As TQuery
			Dim sqlFacturas As TQuery
			Dim sqlTickets As TQuery
			Dim SentenciaSQL As TUnion

			sqlTickets = New TQuery(_Transaccion.Conexion)
			sqlFacturas = New TQuery(_Transaccion.Conexion)
			sqlRecibos = New TQuery(_Transaccion.Conexion)
			SentenciaSQL = New TUnion(_Transaccion.Conexion)


			With sqlTickets
				' DISTINCT collapses every matching log row of this branch into at most one
				' constant row, so a large log does not enlarge the result.
				.Distinct = True
				.Selected(New TValue("1", "Tipo"))

				.From(New TFrom("Autorizador_Servicio_Bitacora", "A", True))
				.From(New TFrom("Ticket_Detalle_ServExterno", "B", True))

				.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
				.Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Param.Autorizador))
				.Where(New TField("A", "Servicio_Id"), OperadoresFiltros.Igual, New TValue(Param.Servicio))
				.Where(New TField("A", "Bitacora_Estado"), OperadoresFiltros.Diferente, New TValue("ER"))

				.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
				.Where(New TField("B", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(1))
				.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
				.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField("B", "Caja_Id"))
				' Tickets and invoices link through Factura_Id and require TipoDoc_Id = 1 on the
				' detail row.
				.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Factura_Id"))

			End With

			With sqlFacturas
				.Distinct = True
				.Selected(New TValue("1", "Tipo"))

				.From(New TFrom("Autorizador_Servicio_Bitacora", "A", True))
				.From(New TFrom("Factura_Detalle_ServExterno", "B", True))

				.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
				.Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Param.Autorizador))
				.Where(New TField("A", "Servicio_Id"), OperadoresFiltros.Igual, New TValue(Param.Servicio))
				.Where(New TField("A", "Bitacora_Estado"), OperadoresFiltros.Diferente, New TValue("ER"))

				.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
				.Where(New TField("B", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(1))
				.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
				.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField("B", "Caja_Id"))
				.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Factura_Id"))

			End With

			With sqlRecibos
				.Distinct = True
				.Selected(New TValue("2", "Tipo"))

				.From(New TFrom("Autorizador_Servicio_Bitacora", "A", True))
				.From(New TFrom("CxC_Recibo_ServExterno", "B", True))

				.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
				.Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Param.Autorizador))
				.Where(New TField("A", "Servicio_Id"), OperadoresFiltros.Igual, New TValue(Param.Servicio))
				.Where(New TField("A", "Bitacora_Estado"), OperadoresFiltros.Diferente, New TValue("ER"))

				.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
				.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
				.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField("B", "Caja_Id"))
				' For receipts, the log's Factura_Id is matched against Recibo_Id, and the receipt
				' row must have Tipo_Id = 3.
				.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Recibo_Id"))
				.Where(New TField("B", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(3))

			End With

			With SentenciaSQL
				' With Aplicar_Union_All False, the branches are joined by a plain union, which
				' removes duplicates. Usage in both tickets and invoices still gives one "1" row,
				' so the result has zero, one or two rows. For example, a service used in one
				' ticket and one receipt returns "1" and "2".
				.Aplicar_Union_All = False
				.AddSql(sqlTickets)
				.AddSql(sqlFacturas)
				.AddSql(sqlRecibos)

				If .Open Then
					_Eof = .RowCount <= 0
					Clear()
					_Data.Tables.Add(SentenciaSQL.Data)
					_MsgError = ""
					_Cols.Initialize()
					Return True
				Else
					Throw New Exception(.MSG_Error)
				End If
			End With

		Catch ex As Exception
			Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function


	''' <summary>
	''' Loads one article by company and id, leaving its name and Articulo_Servicio_Externo flag in
	''' _Data rather than in _Cols. False means either there is no such article (with "No hay
	''' datos") or the query failed.
	''' </summary>
	Public Function ServicioExterno_CargarArticulo(ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As Boolean
		Try
			Dim SentenciaSQL As WELVAVEX.AccesoDatos.TQuery

			SentenciaSQL = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

			With SentenciaSQL

				.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
				.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Nombre"))
				.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Servicio_Externo"))

				.From(New TFrom("Articulo", "A", True))

				.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
				.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))

				If .Open Then
					If .RowCount > 0 Then
						' Inside this branch RowCount is above zero, so _Eof is always set False
						' here.
						_Eof = .RowCount <= 0
						Clear()
						_Data.Tables.Add(SentenciaSQL.Data)
						_MsgError = ""
						_Cols.Initialize()
						Return True
					Else
						_Eof = True
						_MsgError = "No hay datos"
						_Cols.Initialize()
						Return False
					End If
				Else
					Save_Msg(Me, .MSG_Error, "ListKey")
					_MsgError = .MSG_Error
					Return False
				End If
			End With

		Catch ex As Exception
			Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function
	''' <summary>
	''' Lists active services of type Param.Id that branch Param.Sucursal can offer. Both branches
	''' require Servicio_Activo and the provider flag to equal 1, a Autorizador_Servicio_x_Sucursal
	''' row for that branch with a non-empty AxS_CodigoInterno, and the authorizer's
	''' Autorizador_Estado equal to "A".
	''' </summary>
	Public Function ServicioExternoList_Activos(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
		Try
			Dim rsTemp As TQuery
			Dim rsTemp_Cadena As TQuery

			Dim SentenciaSQL As TUnion

			SentenciaSQL = New TUnion(_Transaccion.Conexion)
			rsTemp = New TQuery(_Transaccion.Conexion)
			rsTemp_Cadena = New TQuery(_Transaccion.Conexion)

			With rsTemp
				.Selected(New TField("A", "Autorizador_Id", "Autorizador"))
				.Selected(New TField("A", "Servicio_Id", "Id"))
				.Selected(New TField("A", "Servicio_Nombre", "Nombre"))

				.From(New TFrom("Servicio_Externo", "A", True))
				.From(New TFrom("Autorizador_Servicio_x_Sucursal", "B", True))
				.From(New TFrom("Autorizador_Servicio", "C", True))


				.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
				.Where(New TField("A", "Servicio_Tipo"), OperadoresFiltros.Igual, New TValue(Param.Id))
				.Where(New TField("A", "Servicio_Activo"), OperadoresFiltros.Igual, New TValue(1))
				.Where(New TField("A", "Servicio_Proveedor_Servicio_Activo"), OperadoresFiltros.Igual, New TValue(1))

				.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
				.Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("B", "Autorizador_Id"))
				.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
				' The comparison with an empty string drops branch rows whose internal code is
				' blank. Under SQL rules a NULL code is dropped too, because NULL <> '' is not
				' true.
				.Where(New TField("B", "AxS_CodigoInterno"), OperadoresFiltros.Diferente, New TValue(""))

				.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
				.Where(New TField("B", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("C", "Autorizador_Id"))
				.Where(New TField("C", "Autorizador_Estado"), OperadoresFiltros.Igual, New TValue("A"))
			End With

			' This branch also joins through Sucursal to Autorizador_Servicio_x_Cadena, so the
			' authorizer must be enabled for the branch's Cadena_Id.
			With rsTemp_Cadena
				.Selected(New TField("A", "Autorizador_Id", "Autorizador"))
				.Selected(New TField("A", "Servicio_Id", "Id"))
				.Selected(New TField("A", "Servicio_Nombre", "Nombre"))

				.From(New TFrom("Servicio_Externo", "A", True))
				.From(New TFrom("Autorizador_Servicio_x_Sucursal", "B", True))
				.From(New TFrom("Sucursal", "C", True))
				.From(New TFrom("Autorizador_Servicio_x_Cadena", "D", True))
				.From(New TFrom("Autorizador_Servicio", "E", True))

				.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
				.Where(New TField("A", "Servicio_Tipo"), OperadoresFiltros.Igual, New TValue(Param.Id))
				.Where(New TField("A", "Servicio_Activo"), OperadoresFiltros.Igual, New TValue(1))
				.Where(New TField("A", "Servicio_Proveedor_Servicio_Activo"), OperadoresFiltros.Igual, New TValue(1))

				.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
				.Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("B", "Autorizador_Id"))
				.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
				.Where(New TField("B", "AxS_CodigoInterno"), OperadoresFiltros.Diferente, New TValue(""))

				.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
				.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))

				.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))

				.Where(New TField("B", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("D", "Autorizador_Id"))
				.Where(New TField("C", "Cadena_Id"), OperadoresFiltros.Igual, New TField("D", "Cadena_Id"))

				.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
				.Where(New TField("D", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("E", "Autorizador_Id"))
				.Where(New TField("E", "Autorizador_Estado"), OperadoresFiltros.Igual, New TValue("A"))
			End With

			With SentenciaSQL
				.AddSql(rsTemp)
				.AddSql(rsTemp_Cadena)

				' A plain union removes rows returned by both branches, so each service and
				' authorizer pair appears once.
				.Aplicar_Union_All = False

				If .Open Then

					_Eof = .RowCount <= 0
					Clear()
					_Data.Tables.Add(SentenciaSQL.Data)
					_MsgError = ""
					_Cols.Initialize()
					Return True

				Else
					Save_Msg(Me, .MSG_Error, "ServicioExternoList_Activos")
					_MsgError = .MSG_Error
					Return False
				End If
			End With

		Catch ex As Exception
			Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Writes only Imagen_Path and the update stamp for the key in _Cols. The image can therefore
	''' change without touching the columns that Insert and Modify write.
	''' </summary>
	Public Function ActualizarImagen() As Boolean
		Try
			Dim SentenciaSQL As TUpdate

			SentenciaSQL = New TUpdate(_Transaccion.Conexion)

			With SentenciaSQL
				.Table = "Servicio_Externo"
				SentenciaSQL.SetValue("Imagen_Path", New TValue(_Cols.Imagen_Path))
				SentenciaSQL.SetValue("Servicio_Fec_Actualizacion", New TValue(Now))
				.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
				.Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Autorizador_Id))
				.Where(New TField("Servicio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Servicio_Id))

				If .Execute Then
					Return True
				Else

					' Here the failure is logged with the source "Modify" instead of going through
					' an exception.
					Save_Msg(Me, .MSG_Error, "Modify")
					_MsgError = .MSG_Error
					Return False
				End If
			End With

		Catch ex As Exception
			Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function
	''' <summary>
	''' Lists the company's and authorizer's services with their optional key from
	''' Servicio_Externo_Llave_Consulta. The left join keeps services that have no key row, and a
	''' service with two key rows appears twice.
	''' </summary>
	Public Function List_Servicio_Empresa(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
		Try
			Dim xJoin As New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Left, "Servicio_Externo_Llave_Consulta", "B", True)
			Dim SentenciaSQL As WELVAVEX.AccesoDatos.TQuery

			SentenciaSQL = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

			With xJoin
				.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
				.Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("B", "Autorizador_Id"))
				.Where(New TField("A", "Servicio_Id"), OperadoresFiltros.Igual, New TField("B", "Servicio_Id"))
			End With

			With SentenciaSQL

				.Selected(New TField("A", "Servicio_Id", "Id"))
				.Selected(New TField("A", "Servicio_Codigo_Externo", "Codigo_Externo"))
				.Selected(New TField("A", "Servicio_Nombre", "Nombre"))
				.Selected(New TField("A", "Servicio_Empresa_Servicio_Id", "Empresa"))
				' ISNULL replaces a missing Servicio_Llave_Id with 0. For example, service 4 with
				' no row in Servicio_Externo_Llave_Consulta comes back with Llave 0 instead of
				' NULL.
				.Selected(New TIsNull(New TField("B", "Servicio_Llave_Id"), New TValue(0), "Llave"))

				.From(New TFrom("Servicio_Externo", "A", True))
				.From(xJoin)

				.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
				.Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Param.Autorizador))

				If .Open Then
					' On success _Eof and _Cols are left as they were; only the empty case resets
					' them.
					If .RowCount > 0 Then
						Clear()
						_Data.Tables.Add(SentenciaSQL.Data)
						_MsgError = ""
						Return True
					Else
						_Eof = True
						_MsgError = "No hay datos"
						_Cols.Initialize()
						Return False
					End If
				Else
					Throw New Exception(.MSG_Error)
				End If
			End With

		Catch ex As Exception
			Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function


	''' <summary>
	''' Applies provider data from _Cols to the keyed row. When the provider flag is set, it copies
	''' the name, company-service name, provider name, late-charge flag, currency, charge age and
	''' amount type. When the flag is not set, it writes only the flag itself (now False), so the
	''' stored provider details are kept.
	''' </summary>
	Public Function Actualizacion_DatosWinServices() As Boolean
		Try
			Dim SentenciaSQL As TUpdate

			SentenciaSQL = New TUpdate(_Transaccion.Conexion)

			With SentenciaSQL
				.Table = "Servicio_Externo"

				If _Cols.Servicio_Proveedor_Servicio_Activo Then
					' Servicio_Nombre receives the provider name, not _Cols.Servicio_Nombre, so
					' this update replaces the stored name with the provider's.
					.SetValue("Servicio_Nombre", New TValue(_Cols.Servicio_Nombre_Proveedor))
					.SetValue("Servicio_Empresa_Servicio_Nombre", New TValue(_Cols.Servicio_Empresa_Servicio_Nombre))
					.SetValue("Servicio_Nombre_Proveedor", New TValue(_Cols.Servicio_Nombre_Proveedor))

					.SetValue("Servicio_Permite_Cobro_Tardio", New TValue(_Cols.Servicio_Permite_Cobro_Tardio))

					.SetValue("Servicio_Moneda", New TValue(_Cols.Servicio_Moneda))

					.SetValue("Servicio_Antiguedad_Cobro", New TValue(_Cols.Servicio_Antiguedad_Cobro))

					.SetValue("Servicio_Proveedor_Servicio_Activo", New TValue(_Cols.Servicio_Proveedor_Servicio_Activo))
					.SetValue("Servicio_Tipo_Monto_Permitido", New TValue(_Cols.Servicio_Tipo_Monto_Permitido))

				Else
					.SetValue("Servicio_Proveedor_Servicio_Activo", New TValue(_Cols.Servicio_Proveedor_Servicio_Activo))

				End If

				' The stamp is written in both branches, so every update is recorded even when
				' only the flag changes.
				.SetValue("Servicio_Fec_Actualizacion", New TValue(Now))


				.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
				.Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Autorizador_Id))
				.Where(New TField("Servicio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Servicio_Id))

				If .Execute Then
					Return True
				Else
					Throw New Exception(.MSG_Error)
				End If
			End With

		Catch ex As Exception
			Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Computes the same MAX(Servicio_Id) + 1 within Emp_Id and Autorizador_Id as GetNext_Identity.
	''' A query error, however, is logged and answered with 1 instead of an exception, so 1 means
	''' either no services yet or a failure. With stored ids 3 and 7 it returns 8.
	''' </summary>
	Public Function Consecutivo() As Long
		Try
			Dim SentenciaSQL As TQuery

			SentenciaSQL = New TQuery(_Transaccion.Conexion)

			With SentenciaSQL
				.Selected(New TMax(New TField("A", "Servicio_Id"), "Maximo"))
				.From(New TFrom("Servicio_Externo", "A", True))
				.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
				.Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Autorizador_Id))

				If .Open Then
					' MAX over no matching rows still returns one row holding NULL, and the
					' IsDBNull check maps that to 1.
					If .RowCount > 0 AndAlso Not IsDBNull(.Data.Rows(0).Item("Maximo")) Then
						Return .Data.Rows(0).Item("Maximo") + 1
					Else
						Return 1
					End If
				Else
					Throw New Exception(.MSG_Error)
				End If
			End With

		Catch ex As Exception
			Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return 1
		End Try
	End Function

	''' <summary>
	''' Builds a list of light records holding only Servicio_Id, Servicio_Nombre and Autorizador_Id,
	''' filtered by Emp_Id and Servicio_Tipo from _Cols. It does not touch _Data or _Eof. No rows
	''' give an empty list, and an error gives Nothing, so callers must check for Nothing before
	''' iterating.
	''' </summary>
	Public Function Lista() As List(Of TRegServicioExterno)
		Lista = New List(Of TRegServicioExterno)

		Try
			Dim SentenciaSQL As WELVAVEX.AccesoDatos.TQuery

			SentenciaSQL = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

			With SentenciaSQL
				.Selected(New WELVAVEX.AccesoDatos.TField("A", "Servicio_Id", "Id"))
				.Selected(New WELVAVEX.AccesoDatos.TField("A", "Servicio_Nombre", "Nombre"))
				.Selected(New WELVAVEX.AccesoDatos.TField("A", "Autorizador_Id", "Autorizador"))

				.From(New TFrom("Servicio_Externo", "A", True))

				.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
				' Services with Autorizador_Id "2" are excluded. Only rows with
				' Servicio_Tipo_Monto_Permitido and Servicio_Pago_App equal to 1 are kept, and
				' they are sorted by name.
				.Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Diferente, New TValue("2"))
				.Where(New TField("A", "Servicio_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Servicio_Tipo))
				.Where(New TField("A", "Servicio_Tipo_Monto_Permitido"), OperadoresFiltros.Igual, New TValue(1))
				.Where(New TField("A", "Servicio_Pago_App"), OperadoresFiltros.Igual, New TValue(1))

				.OrdenBy(New TField("A", "Servicio_Nombre"), TipoOrden.Ascendente)

				If .Open Then
					If .RowCount > 0 Then
						For Each xRow As DataRow In .Data.Rows
							Dim _Reg As New WELVAVEX.AccesoTablas.TRegServicioExterno
							With _Reg
								.Servicio_Id = xRow("Id")
								.Servicio_Nombre = xRow("Nombre")
								.Autorizador_Id = xRow("Autorizador")
							End With
							Lista.Add(_Reg)
						Next
					End If
				Else
					Throw New Exception(.MSG_Error)
				End If
			End With

		Catch ex As Exception
			Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Lista = Nothing
		End Try
	End Function

	''' <summary>
	''' Puts into _Data all services of _Cols.Emp_Id and _Cols.Servicio_Tipo whose quiosco-active,
	''' active and provider-active flags all equal 1, sorted by name. Any authorizer is included,
	''' and _Cols is reset afterwards.
	''' </summary>
	Public Function ListKeyServicio() As Boolean
		Try
			Dim SentenciaSQL As TQuery

			SentenciaSQL = New TQuery(_Transaccion.Conexion)

			With SentenciaSQL
				.Selected(New TField("A", "Emp_Id"))
				.Selected(New TField("A", "Autorizador_Id"))
				.Selected(New TField("A", "Servicio_Id"))
				.Selected(New TField("A", "Servicio_Tipo"))
				.Selected(New TField("A", "Servicio_Nombre"))
				.Selected(New TField("A", "Servicio_Movimiento"))
				.Selected(New TField("A", "Servicio_Codigo_Externo"))
				.Selected(New TField("A", "Servicio_Moneda"))
				.Selected(New TField("A", "Servicio_Proveedor_Servicio_Activo"))
				.Selected(New TField("A", "Servicio_Activo"))
				.Selected(New TField("A", "Servicio_Permite_Reversion"))
				.Selected(New TField("A", "Servicio_Permite_Cobro_Tardio"))
				.Selected(New TField("A", "Servicio_Tipo_Monto_Permitido"))
				.Selected(New TField("A", "Servicio_Paga_Montos_Mayores"))
				.Selected(New TField("A", "Servicio_Paga_Montos_Menores"))
				.Selected(New TField("A", "Servicio_Monto_Minimo"))
				.Selected(New TField("A", "Servicio_Monto_Maximo"))
				.Selected(New TField("A", "Servicio_Pago_Efectivo"))
				.Selected(New TField("A", "Servicio_Pago_Tarjeta"))
				.Selected(New TField("A", "Servicio_Pago_Extranjera"))
				.Selected(New TField("A", "Servicio_Pago_Cheque"))
				.Selected(New TField("A", "Servicio_Pie_Pagina"))
				.Selected(New TField("A", "Servicio_Articulo_Id"))
				.Selected(New TField("A", "Imagen_Path"))
				.Selected(New TField("A", "Servicio_Monto"))
				.Selected(New TField("A", "Servicio_Empresa_Servicio_Id"))
				.Selected(New TField("A", "Servicio_Empresa_Servicio_Nombre"))
				.Selected(New TField("A", "Servicio_Antiguedad_Cobro"))
				.Selected(New TField("A", "Servicio_Nombre_Proveedor"))
				.Selected(New TField("A", "Servicio_Impresion_Especial"))
				.Selected(New TField("A", "Servicio_Venta_Paquetes"))
				' This column list omits Servicio_Formato_Busqueda and Servicio_Etiqueta_Busqueda,
				' so these rows lack two of the columns that Record_Load reads.
				.From(New TFrom("Servicio_Externo", "A", True))
				.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
				.Where(New TField("A", "Servicio_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Servicio_Tipo))
				.Where(New TField("A", "Servicio_Activo_Quiosco"), OperadoresFiltros.Igual, New TValue(1))
				.Where(New TField("A", "Servicio_Activo"), OperadoresFiltros.Igual, New TValue(1))
				.Where(New TField("A", "Servicio_Proveedor_Servicio_Activo"), OperadoresFiltros.Igual, New TValue(1))
				.OrdenBy(New TField("A", "Servicio_Nombre"), TipoOrden.Ascendente)

				If .Open Then
					_Eof = .RowCount <= 0
					Clear()
					_Data.Tables.Add(SentenciaSQL.Data)
					_MsgError = ""
					_Cols.Initialize()

					Return True
				Else

					Save_Msg(Me, .MSG_Error, "List")
					_MsgError = .MSG_Error
					Return False
				End If
			End With

		Catch ex As Exception
			Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

    ''' <summary>
    ''' Copies row 0 of the first table in _Data into _Cols. That table must contain every column
    ''' read below; ListKey selects them all.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Servicio_Creacion_Manual is not read below, so after a load it holds whatever Initialize
        ' leaves. Modify then sees that value when deciding which columns to write.
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Autorizador_Id = .Item("Autorizador_Id")
            _Cols.Servicio_Id = .Item("Servicio_Id")

            _Cols.Servicio_Tipo = .Item("Servicio_Tipo")
            _Cols.Servicio_Nombre = .Item("Servicio_Nombre")
            _Cols.Servicio_Movimiento = .Item("Servicio_Movimiento")
            _Cols.Servicio_Codigo_Externo = .Item("Servicio_Codigo_Externo")
            _Cols.Servicio_Moneda = .Item("Servicio_Moneda")
            _Cols.Servicio_Proveedor_Servicio_Activo = .Item("Servicio_Proveedor_Servicio_Activo")
            _Cols.Servicio_Activo = .Item("Servicio_Activo")
            _Cols.Servicio_Permite_Reversion = .Item("Servicio_Permite_Reversion")
            _Cols.Servicio_Permite_Cobro_Tardio = .Item("Servicio_Permite_Cobro_Tardio")
            _Cols.Servicio_Tipo_Monto_Permitido = .Item("Servicio_Tipo_Monto_Permitido")
            _Cols.Servicio_Paga_Montos_Mayores = .Item("Servicio_Paga_Montos_Mayores")
            _Cols.Servicio_Paga_Montos_Menores = .Item("Servicio_Paga_Montos_Menores")
            _Cols.Servicio_Monto_Minimo = .Item("Servicio_Monto_Minimo")
            _Cols.Servicio_Monto_Maximo = .Item("Servicio_Monto_Maximo")
            _Cols.Servicio_Pago_Efectivo = .Item("Servicio_Pago_Efectivo")
            _Cols.Servicio_Pago_Tarjeta = .Item("Servicio_Pago_Tarjeta")
            _Cols.Servicio_Pago_Extranjera = .Item("Servicio_Pago_Extranjera")
            _Cols.Servicio_Pago_Cheque = .Item("Servicio_Pago_Cheque")
            _Cols.Servicio_Pie_Pagina = .Item("Servicio_Pie_Pagina")
            _Cols.Servicio_Articulo_Id = .Item("Servicio_Articulo_Id")
            _Cols.Imagen_Path = .Item("Imagen_Path")
            _Cols.Servicio_Monto = .Item("Servicio_Monto")
            _Cols.Servicio_Empresa_Servicio_Id = .Item("Servicio_Empresa_Servicio_Id")
            _Cols.Servicio_Empresa_Servicio_Nombre = .Item("Servicio_Empresa_Servicio_Nombre")
            _Cols.Servicio_Antiguedad_Cobro = .Item("Servicio_Antiguedad_Cobro")
            _Cols.Servicio_Nombre_Proveedor = .Item("Servicio_Nombre_Proveedor")
            _Cols.Servicio_Impresion_Especial = .Item("Servicio_Impresion_Especial")
            _Cols.Servicio_Venta_Paquetes = .Item("Servicio_Venta_Paquetes")
            _Cols.Servicio_Formato_Busqueda = .Item("Servicio_Formato_Busqueda")
            _Cols.Servicio_Etiqueta_Busqueda = .Item("Servicio_Etiqueta_Busqueda")

        End With
    End Sub

    ''' <summary>
    ''' The next key is MAX(Servicio_Id) + 1 within one Emp_Id and Autorizador_Id pair, so numbering
    ''' restarts for each authorizer. With ids 1, 2 and 5 already stored it returns 6. An authorizer
    ''' with no services returns 1. A failed Open raises an exception carrying the query's error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

		Dim SentenciaSQL As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

        With SentenciaSQL
            .Selected(New WELVAVEX.AccesoDatos.TMax(New WELVAVEX.AccesoDatos.TField("A", "Servicio_Id"), "Maximo"))
            .From(New WELVAVEX.AccesoDatos.TFrom("Servicio_Externo", "A", True))
            .Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            .Where(New WELVAVEX.AccesoDatos.TField("Autorizador_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Autorizador_Id))

            If .Open Then
                ' No RowCount check is needed here, because an aggregate without GROUP BY returns
                ' one row even when nothing matches.
                If IsDBNull(.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return .Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                ' The error propagates to the caller; in Insert, the Catch turns it into a logged
                ' False result.
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function

End Class
