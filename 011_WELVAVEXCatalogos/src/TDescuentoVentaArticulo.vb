' Reads and writes the Descuento_Venta_Articulo rows that link a discount to articles for a
' company, each keyed by Emp_Id, Descuento_Id and Articulo_Id. Every method builds its SQL through
' the TInsert, TUpdate, TDelete or TQuery builders on the shared transaction connection. Key
' values come from Col, and single-row reads are copied back into Col through Record_Load. Remove
' and Eliminar_Articulos_X_Descuento record deleted rows' Consecutivo in Bit_Tabla_Borrar, while
' the wizard methods work in bulk from explicit parameters. Failures are logged with Save_Msg,
' stored in _MsgError and reported as False or Nothing rather than thrown to the caller.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TDescuentoVentaArticulo
	Inherits TManagerTable

	''' <summary>
	''' Holds both the key values the queries filter on and the values loaded by Record_Load, so
	''' callers set the key here before calling any method.
	''' </summary>
	Private _Cols As New TRegDescuentoVentaArticulo

#Region "Propiedades"
	Public Sub New(pConexion As AccesoDatos.Acceso_Generico)
		MyBase.New(pConexion)
	End Sub

	Public Property Col As TRegDescuentoVentaArticulo
		Get
			Return _Cols
		End Get
		Set(value As TRegDescuentoVentaArticulo)
			_Cols = value
		End Set
	End Property

#End Region

#Region "Metodos y Funciones"

	Public Overrides Function Insert() As Boolean
		Try
			Dim Tr As New TInsert(_Transaccion.Conexion)
			With Tr
				.Table = "Descuento_Venta_Articulo"
				.Into("Emp_Id", New TValue(_Cols.Emp_Id))
				.Into("Descuento_Id", New TValue(_Cols.Descuento_Id))
				.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
				' The timestamp is sent as the server expression GetDate(), so Col's
				' Fec_Actualizacion is ignored on insert.
				.Into("Descuento_Fec_Actualizacion", New TField("GetDate()"))
				.Into("Descuento_Porcentaje", New TValue(_Cols.Porcentaje))

				If Not .Execute Then
					Throw New System.Exception("Insert: " & .MSG_Error)
				End If
			End With

			Return True
		Catch ex As Exception
			Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	Public Overrides Function Modify() As Boolean
		Try
			Dim Tr As New TUpdate(_Transaccion.Conexion)
			With Tr
				.Table = "Descuento_Venta_Articulo"

				' Only the percentage and timestamp change; the three key columns are used solely
				' as filters. Zero matched rows still returns True, because only Execute's success
				' is checked.
				.SetValue("Descuento_Porcentaje", New TValue(_Cols.Porcentaje))
				.SetValue("Descuento_Fec_Actualizacion", New TField("GetDate()"))

				.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
				.Where(New TField("Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))
				.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

				If Not .Execute Then
					Throw New System.Exception(.MSG_Error)
				End If
			End With

			Return True

		Catch ex As Exception
			Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try


	End Function

	Public Overrides Function Remove() As Boolean
		Try
			Dim vEmp_Id = _Cols.Emp_Id
			Dim vDescuento_Id = _Cols.Descuento_Id
			Dim vArticulo_Id = _Cols.Articulo_Id
			' A ListKey that finds no row calls _Cols.Initialize, which wipes the key, so the
			' saved values are put back before the delete is built. On success ListKey also loads
			' Consecutivo, which the deletion log needs.
			If Not ListKey() Then
				_Cols.Emp_Id = vEmp_Id
				_Cols.Descuento_Id = vDescuento_Id
				_Cols.Articulo_Id = vArticulo_Id
			End If
			Dim Tr As New TDelete(_Transaccion.Conexion)
			With Tr
				.Table = "Descuento_Venta_Articulo"

				.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
				.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
				.Where(New TField("Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))

				If .Execute Then
					' The deletion is logged only when a row was actually removed. Deleting a
					' missing key still returns True without a log entry.
					If .RowAfected > 0 Then
						Dim TrBorra As New TBitTablaBorrar(_Transaccion.Conexion)
						With TrBorra
							.Col.Tabla_Nombre = "Descuento_Venta_Articulo"
							.Col.Consecutivo = _Cols.Consecutivo
							If Not .Insert Then
								Throw New Exception("BitTablaBorrar: " & .MSG_Error)
							End If
						End With
					End If
					Return True
				Else
					Throw New System.Exception("Remove: " & .MSG_Error)
				End If
			End With
		Catch ex As Exception
			Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
			_MsgError = ex.Message
			Return False
		End Try

	End Function

	Public Overrides Function ListKey() As Boolean
		Try
			Dim Tr As New TQuery(_Transaccion.Conexion)
			With Tr
				.Selected(New TField("A", "Emp_Id"))
				.Selected(New TField("A", "Descuento_Id"))
				.Selected(New TField("A", "Articulo_Id"))
				.Selected(New TField("A", "Descuento_Fec_Actualizacion"))
				.Selected(New TField("A", "Consecutivo"))
				.Selected(New TField("A", "Descuento_Porcentaje"))
				.From(New TFrom("Descuento_Venta_Articulo", "A", True))

				' These filters use Col's three key values, so at most the one matching row is
				' expected. Record_Load then reads only the first returned row.
				.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
				.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
				.Where(New TField("Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))

				If .Open Then
					If .RowCount > 0 Then
						_Eof = False
						' Clear empties _Data before the result is added, so the new table becomes
						' Tables(0), the table Record_Load reads.
						Call Me.Clear()
						_Data.Tables.Add(.Data)
						Me.Record_Load()
						Return True
					Else
						_Eof = True
						_MsgError = "No hay datos"
						' Col is reset on no data, so callers see empty values and _Eof is True
						' instead of values from an earlier read.
						_Cols.Initialize()
						Return False
					End If
				Else
					Throw New Exception("ListKey: " & .MSG_Error)
				End If
			End With
		Catch ex As Exception
			Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
			_MsgError = ex.Message
			Return False
		End Try

	End Function


	Public Overrides Function List(pParam As ParamFilter) As Boolean
		Try
			Dim Tr As New TQuery(_Transaccion.Conexion)
			With Tr
				.Selected(New TField("A", "Emp_Id"))
				.Selected(New TField("A", "Descuento_Id"))
				.Selected(New TField("A", "Articulo_Id"))

				.From(New TFrom("Descuento_Venta_Articulo", "A", True))
				' All three key columns are filtered here as well. This returns the same rows
				' ListKey would, but only their key columns.
				.Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
				.Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))
				.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

				If .Open Then
					' Zero rows is still a success: _Eof turns True and the method returns True.
					' Col is reset instead of loaded, so results are read from _Data.
					_Eof = (.RowCount <= 0)
					Call Me.Clear()
					_Data.Tables.Add(.Data)
					_MsgError = ""
					_Cols.Initialize()
					Return True
				Else
					Call MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "List")
					_MsgError = .MSG_Error
					Return False
				End If
			End With
		Catch ex As Exception
			Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	Public Function Lista() As List(Of TRegDescuentoVentaArticulo)
		Try
			Dim Lst As New List(Of TRegDescuentoVentaArticulo)
			Dim Tr As New TQuery(_Transaccion.Conexion)

			With Tr
				.Selected(New TField("A", "Descuento_Id"))
				.Selected(New TField("A", "Articulo_Id"))
				.Selected(New TField("B", "Articulo_Nombre"))
				.Selected(New TField("A", "Descuento_Porcentaje"))
				.Selected(New TField("A", "Descuento_Fec_Actualizacion"))

				.From(New TFrom("Descuento_Venta_Articulo", "A", True))
				' Listing two sources and matching A.Articulo_Id to B.Articulo_Id below acts as an
				' inner join, so links whose article is missing from Articulo are left out.
				.From(New TFrom("Articulo", "B", True))

				.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
				.Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))
				.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

				If .Open Then

					' Each row becomes a new record object; Emp_Id and Consecutivo are not
					' selected and stay unset. No rows gives an empty list, while a query failure
					' returns Nothing.
					Lst = (From A As Object In .Data.Rows
						  Select New TRegDescuentoVentaArticulo With {
												.Descuento_Id = A("Descuento_Id"),
												.Articulo_Id = A("Articulo_Id"),
												.Articulo_Nombre = A("Articulo_Nombre"),
												.Porcentaje = A("Descuento_Porcentaje"),
												.Fec_Actualizacion = A("Descuento_Fec_Actualizacion")
												}).ToList
				Else
					Throw New Exception(.MSG_Error)
				End If


			End With
			Return Lst
		Catch ex As Exception
			Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Lista")
			Me._MsgError = ex.Message
			Return Nothing
		End Try
	End Function


	Public Function Eliminar_Articulos_X_Descuento() As Boolean
		Try
			' This is an insert-from-select: one Bit_Tabla_Borrar row is written per matching
			' Descuento_Venta_Articulo row, copying its Consecutivo, with the client clock's Now
			' as the delete date. It must run before the delete below, or there would be no rows
			' left to copy.
			Dim Tr As New TInsert(_Transaccion.Conexion)
			With Tr
				.Table = "Bit_Tabla_Borrar"
				.Into("Tabla_Nombre", New TValue("Descuento_Venta_Articulo"))
				.Into("Consecutivo", New TField("Consecutivo"))
				.Into("Tabla_Fec_Borra", New TValue(Now))
				.From(New TFrom("Descuento_Venta_Articulo", True))
				.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
				.Where(New TField("Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))
				If Not .Execute Then
					Throw New Exception(.MSG_Error)
				End If
			End With

			Dim Trs As New TDelete(_Transaccion.Conexion)
			With Trs
				.Table = "Descuento_Venta_Articulo"

				' Removes every article link of the discount for the company, whatever its
				' Articulo_Id.
				.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
				.Where(New TField("Descuento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Descuento_Id))

				If .Execute Then
					Return True
				Else
					Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Remove")
					_MsgError = .MSG_Error
					Return False
				End If
			End With
		Catch ex As Exception
			Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
			_MsgError = ex.Message
			Return False
		End Try

	End Function

	Public Function Delete_Articulo_Wizard(pEmp_Id As Integer, pDescuento As Integer) As Boolean
		' The function name is assigned True up front, so reaching the end without an exception
		' returns True.
		Delete_Articulo_Wizard = True
		Try
			Dim TD As New TDelete(_Transaccion.Conexion)
			With TD
				.Table = "Descuento_Venta_Articulo"
				.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
				.Where(New TField("Descuento_Id"), OperadoresFiltros.Igual, New TValue(pDescuento))
				' Only rows with Articulo_Id above zero are deleted, so rows with zero or negative
				' ids survive. Unlike Remove, nothing is written to Bit_Tabla_Borrar.
				.Where(New TField("Articulo_Id"), OperadoresFiltros.Mayor, New TValue(0))
				If Not .Execute Then
					Throw New Exception(.MSG_Error)
				End If
			End With
		Catch ex As Exception
			Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Delete_Clientes_Wizard")
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	Public Function Insert_Articulo_Wizard(pEmp_Id As Integer, pDescuento As Integer, pDatos As DataSet) As Boolean
		Insert_Articulo_Wizard = True
		Try
			Dim TI As New TInsert(_Transaccion.Conexion)

			' A Nothing dataset, a dataset without tables and an empty first table each raise
			' their own message, so any of them returns False.
			If Not IsNothing(pDatos) Then
				If pDatos.Tables.Count > 0 Then
					If pDatos.Tables(0).Rows.Count > 0 Then
						For Each dr As DataRow In pDatos.Tables(0).Rows
							' The single builder is reused, so Clear drops the previous row's
							' columns before each insert. A failed row stops the loop, and rows
							' inserted before it are not undone here. Descuento_Porcentaje is not
							' written.
							TI.Clear()
							TI.Table = "Descuento_Venta_Articulo"
							TI.Into("Emp_Id", New TValue(pEmp_Id))
							TI.Into("Descuento_Id", New TValue(pDescuento))
							' Article ids are read from the "Id" column of the first table in the
							' dataset.
							TI.Into("Articulo_Id", New TValue(dr("Id")))
							TI.Into("Descuento_Fec_Actualizacion", New TValue(Now))
							If Not TI.Execute Then
								Throw New Exception(TI.MSG_Error)
							End If
						Next
					Else
						Throw New Exception("no hay registros para insertar (rows)")
					End If
				Else
					Throw New Exception("no hay registros para insertar (datatable)")
				End If
			Else
				Throw New Exception("no hay registros para insertar (dataset)")
			End If

		Catch ex As Exception
			Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

#End Region

#Region " Funciones Transaccionales "

	Protected Overrides Sub Record_Load()
		_Cols.Initialize()
		' Assumes ListKey has just placed a non-empty result in _Data.Tables(0); only row 0 is
		' copied into Col.
		With _Data.Tables(0).Rows(0)
			_Cols.Emp_Id = .Item("Emp_Id")
			_Cols.Descuento_Id = .Item("Descuento_Id")
			_Cols.Articulo_Id = .Item("Articulo_Id")
			_Cols.Fec_Actualizacion = .Item("Descuento_Fec_Actualizacion")
			_Cols.Consecutivo = .Item("Consecutivo")
			_Cols.Porcentaje = .Item("Descuento_Porcentaje")
		End With
	End Sub

#End Region

	''' No se toma en cuenta
	Protected Overrides Function GetNext_Identity() As Long
		' Returns a fixed 1, and no method in this class calls it.
		Return 1
	End Function
End Class
