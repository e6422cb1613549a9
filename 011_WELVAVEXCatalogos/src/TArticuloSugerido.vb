' Maintains the Articulo_Sugerido table, which links an article to its suggested substitute
' articles within a company, and the free-text suggestion message stored on the Articulo table.
' Each method builds a statement or query object on the shared transaction connection and filters
' it either by the key held in _Cols or by a ParamFilter. On success a method returns True or
' loads its result into _Data; failures are logged through Metodos.Save_Msg and copied into
' _MsgError rather than thrown. _Cols is the current record: callers set Emp_Id and Articulo_Id,
' plus Sustituto_Id for single-pair operations, before calling Insert, Modify, Remove, ListKey or
' AgregarSugeridos. Lista and ArticuloSugerido_ListaEcommerce return typed lists instead of
' filling _Data.
Imports System.Math
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros
Imports WELVAVEX.MENSAJES

Public Class TArticuloSugerido
	Inherits TManagerTable

	Public Sub New(pConexion As Acceso_Generico)
		MyBase.New(pConexion)
	End Sub

	''' <summary>
	''' Current record shared by every method; the key fields set here decide which rows the write
	''' and key-lookup methods touch.
	''' </summary>
	Private _Cols As New TRegArticuloSugerido
	Public Property Col() As TRegArticuloSugerido
		Get
			Return _Cols
		End Get
		Set(value As TRegArticuloSugerido)
			_Cols = value
		End Set
	End Property

	''' <summary>
	''' Adds the (Emp_Id, Articulo_Id, Sustituto_Id) triple from _Cols. An existing pair is reported
	''' as "Artículo Ya existe" and returns False without executing any statement.
	''' </summary>
	Public Overrides Function Insert() As Boolean
		Try
			'Validar que no exista la asociación
			If Not ExisteArticulo() Then

				Dim MyStmt As New TInsert(_Transaccion.Conexion)
				MyStmt.Table = "Articulo_Sugerido"
				MyStmt.Into("Emp_Id", New TValue(_Cols.Emp_Id))
				MyStmt.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
				MyStmt.Into("Sustituto_Id", New TValue(_Cols.Sustituto_Id))
				' The timestamp is taken from the local clock at call time, not from the database
				' server.
				MyStmt.Into("Articulo_Fec_Actualizacion", New TValue(Now))

				If MyStmt.Execute Then
					Return True
				Else
					Metodos.Save_Msg(Me, MyStmt.MSG_Error, "Insert")
					_MsgError = MyStmt.MSG_Error
					Return False
				End If
			Else
				Metodos.Save_Msg(Me, "Artículo Ya existe", "Insert")
				_MsgError = "Artículo Ya existe"
				Return False
			End If
		Catch ex As Exception
			Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' The WHERE clause uses all three key columns, and SET only touches the timestamp. The net
	''' effect is to refresh Articulo_Fec_Actualizacion on one existing pair.
	''' </summary>
	Public Overrides Function Modify() As Boolean
		Try
			Dim MyStmt As New TUpdate(_Transaccion.Conexion)
			MyStmt.Table = "Articulo_Sugerido"

			MyStmt.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			MyStmt.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
			MyStmt.Where(New TField("Sustituto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sustituto_Id))
			MyStmt.SetValue("Articulo_Fec_Actualizacion", New TValue(Now))

			If MyStmt.Execute Then
				Return True
			Else
				Metodos.Save_Msg(Me, MyStmt.MSG_Error, "Modify")
				_MsgError = MyStmt.MSG_Error
				Return False
			End If
		Catch ex As Exception
			Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Deletes exactly one article-substitute pair. To clear every substitute of an article, use
	''' EliminarSugeridos, which filters on only two key columns.
	''' </summary>
	Public Overrides Function Remove() As Boolean
		Try
			Dim MyStmt As New TDelete(_Transaccion.Conexion)
			MyStmt.Table = "Articulo_Sugerido"

			MyStmt.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			MyStmt.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
			MyStmt.Where(New TField("Sustituto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sustituto_Id))

			If MyStmt.Execute Then
				Return True
			Else
				Metodos.Save_Msg(Me, MyStmt.MSG_Error, "Remove")
				_MsgError = MyStmt.MSG_Error
				Return False
			End If
		Catch ex As Exception
			Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Looks up one pair by the full key in _Cols. On zero rows it sets _Eof, returns False and
	''' calls _Cols.Initialize, so the caller's key values are reset after a miss.
	''' </summary>
	Public Overrides Function ListKey() As Boolean
		Try
			Dim MyQuery As New TQuery(_Transaccion.Conexion)
			MyQuery.Selected(New TField("A", "Emp_Id"))
			MyQuery.Selected(New TField("A", "Articulo_Id"))
			MyQuery.Selected(New TField("A", "Sustituto_Id"))

			MyQuery.From(New TFrom("Articulo_Sugerido", "A", True))

			MyQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			MyQuery.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
			MyQuery.Where(New TField("A", "Sustituto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sustituto_Id))

			If MyQuery.Open Then
				If MyQuery.RowCount > 0 Then
					_Eof = False
					Clear()
					' Record_Load reads Tables(0).Rows(0), so this result is added after Clear so
					' that Record_Load reads it. The RowCount check above guarantees that row
					' exists.
					_Data.Tables.Add(MyQuery.Data)
					Record_Load()
					Return True
				Else
					_Eof = True
					_MsgError = "No hay datos"
					_Cols.Initialize()
					Return False
				End If
			Else
				Metodos.Save_Msg(Me, MyQuery.MSG_Error, "ListKey")
				_MsgError = MyQuery.MSG_Error
				Return False
			End If
		Catch ex As Exception
			Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Lists the substitutes of Param.Articulo in Param.Empresa with their names. The Articulo_Info
	''' join matches B.Articulo_Id to A.Sustituto_Id, so "Nombre" is the substitute's name, not the
	''' base article's.
	''' </summary>
	Public Overrides Function List(Param As ParamFilter) As Boolean
		Try
			Dim MyQuery As New TQuery(_Transaccion.Conexion)
			MyQuery.Selected(New TField("A", "Sustituto_Id", "Id"))
			MyQuery.Selected(New TField("B", "Articulo_Nombre", "Nombre"))

			MyQuery.From(New TFrom("Articulo_Sugerido", "A", True))
			MyQuery.From(New TFrom("Articulo_Info", "B", True))

			MyQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
			MyQuery.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))

			MyQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
			MyQuery.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Sustituto_Id"))

			If MyQuery.Open Then
				' An empty result is still a success: it returns True with _Eof set and an empty
				' table in _Data.
				_Eof = MyQuery.RowCount <= 0
				Clear()
				_Data.Tables.Add(MyQuery.Data)
				_MsgError = ""
				_Cols.Initialize()
				Return True
			Else
				Metodos.Save_Msg(Me, MyQuery.MSG_Error, "List")
				_MsgError = MyQuery.MSG_Error
				Return False
			End If
		Catch ex As Exception
			Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Runs the same query as List but maps rows into TRegArticuloSugerido objects with only
	''' Sustituto_Id and Articulo_Nombre filled. No rows gives an empty list, and a failed query
	''' gives Nothing with _MsgError set.
	''' </summary>
	Public Function Lista(Param As ParamFilter) As List(Of TRegArticuloSugerido)
		Try
			Dim MyQuery As New TQuery(_Transaccion.Conexion)
			Dim regs As New List(Of TRegArticuloSugerido)
			MyQuery.Selected(New TField("A", "Sustituto_Id", "Id"))
			MyQuery.Selected(New TField("B", "Articulo_Nombre", "Nombre"))

			MyQuery.From(New TFrom("Articulo_Sugerido", "A", True))
			MyQuery.From(New TFrom("Articulo_Info", "B", True))

			MyQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
			MyQuery.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))

			MyQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
			MyQuery.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Sustituto_Id"))

			If MyQuery.Open Then
				regs = (From A In MyQuery.Data.Rows
						Select New TRegArticuloSugerido With {
						.Sustituto_Id = A("Id"),
						.Articulo_Nombre = A("Nombre")
						}).ToList()
			Else
				' Thrown only to reach the Catch below, which turns the query error into a Nothing
				' return.
				Throw New Exception(MyQuery.MSG_Error)
			End If

			Return regs
		Catch ex As Exception
			_MsgError = ex.Message
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Reads the article's suggestion message, aliased "Mensaje", into _Data. ActualizarSugerencia
	''' writes the same column.
	''' </summary>
	Public Function ObtenerSugerencia(Param As ParamFilter) As Boolean
		Try
			Dim MyQuery As New TQuery(_Transaccion.Conexion)
			MyQuery.Selected(New TField("A", "Articulo_Sugerencia", "Mensaje"))

			MyQuery.From(New TFrom("Articulo", "A", True))

			MyQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
			MyQuery.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))

			If MyQuery.Open Then
				_Eof = MyQuery.RowCount <= 0
				Clear()
				_Data.Tables.Add(MyQuery.Data)
				_MsgError = ""
				_Cols.Initialize()
				Return True
			Else
				Metodos.Save_Msg(Me, MyQuery.MSG_Error, "ObtenerSugerencia")
				_MsgError = MyQuery.MSG_Error
				Return False
			End If
		Catch ex As Exception
			Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Lists the substitutes of Param.Articulo with their short names and stock in the branch's
	''' billing warehouse. The empty-result case behaves as in List.
	''' </summary>
	Public Function ObtenerSugerenciaDetalle(Param As ParamFilter) As Boolean
		Try
			Dim MyQuery As New TQuery(_Transaccion.Conexion)
			Dim Parametros_Suc As New TParametrosSucursal(_Transaccion.Conexion)
			' The warehouse id comes from branch parameters loaded with _Cols.Emp_Id and
			' _Cols.Suc_Id. Those fields must be set before the call, separately from the Param
			' values used in the filters.
			Parametros_Suc.Load(_Cols.Emp_Id, _Cols.Suc_Id)

			MyQuery.Selected(New TField("B", "Sustituto_Id"))
			MyQuery.Selected(New TField("A", "Articulo_Nombre_Corto"))
			MyQuery.Selected(New TField("C", "AxB_Existencia"))

			MyQuery.From(New TFrom("Articulo", "A", True))
			MyQuery.From(New TFrom("Articulo_Sustituto", "B", True))
			MyQuery.From(New TFrom("Articulo_x_Bodega", "C", True))

			' Joins Articulo (A) to the substitute id in Articulo_Sustituto (B), so the short name
			' describes the substitute.
			MyQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
			MyQuery.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Sustituto_Id"))

			' Articulo_x_Bodega (C) is matched on the substitute id as well, then narrowed to one
			' branch and one warehouse below. This gives at most one stock row per substitute if
			' that key is unique there.
			MyQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
			MyQuery.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Sustituto_Id"))

			MyQuery.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
			MyQuery.Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Parametros_Suc.Param.Bodega_Facturacion))

			MyQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
			MyQuery.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))

			If MyQuery.Open Then
				_Eof = MyQuery.RowCount <= 0
				Clear()
				_Data.Tables.Add(MyQuery.Data)
				_MsgError = ""
				_Cols.Initialize()
				Return True
			Else
				Metodos.Save_Msg(Me, MyQuery.MSG_Error, "ObtenerSugerenciaDetalle")
				_MsgError = MyQuery.MSG_Error
				Return False
			End If
		Catch ex As Exception
			Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Overwrites the suggestion message for one article and stamps the update time. A key that
	''' matches no row goes to whatever TUpdate.Execute reports for zero affected rows.
	''' </summary>
	Public Function ActualizarSugerencia(Param As ParamFilter) As Boolean
		Try
			Dim MyStmt As New TUpdate(_Transaccion.Conexion)
			MyStmt.Table = "Articulo"
			MyStmt.SetValue("Articulo_Sugerencia", New TValue(Param.Mensaje))
			MyStmt.SetValue("Articulo_Fec_Actualizacion", New TValue(Now))

			MyStmt.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
			MyStmt.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))

			If MyStmt.Execute Then
				Return True
			Else
				Metodos.Save_Msg(Me, MyStmt.MSG_Error, "ActualizarSugerencia")
				_MsgError = MyStmt.MSG_Error
				Return False
			End If
		Catch ex As Exception
			Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Replaces the whole substitute set of the article in _Cols with the "Id" column of pData.
	''' Example: with Emp_Id 1, Articulo_Id 50 and rows Id 7 and Id 9, every (1, 50, *) row is
	''' deleted, then (1, 50, 7) and (1, 50, 9) are inserted.
	''' </summary>
	Public Function AgregarSugeridos(pData As DataTable) As Boolean
		Try
			'Eliminar todos los sugeridos
			_MsgError = ""
			EliminarSugeridos()
			If _MsgError <> "" Then Return False

			' A Nothing table leaves the article with no substitutes, because the delete has
			' already run.
			If Not IsNothing(pData) Then
				Dim Row As DataRow = Nothing
				For Each Row In pData.Rows
					' Each iteration reuses _Cols, changing only Sustituto_Id. A duplicate Id in
					' pData makes the second Insert take its "already exists" branch, and the loop
					' carries on.
					_Cols.Sustituto_Id = Row.Item("Id")
					Call Insert()
				Next
			End If
			Return True
		Catch ex As Exception
			Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Returns True only when the query succeeds and finds the triple. A query failure returns
	''' False with _MsgError set.
	''' </summary>
	Private Function ExisteArticulo() As Boolean
		Try
			Dim MyQuery As New TQuery(_Transaccion.Conexion)
			MyQuery.Selected(New TField("A", "Emp_Id"))

			MyQuery.From(New TFrom("Articulo_Sugerido", "A", True))

			MyQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			MyQuery.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
			MyQuery.Where(New TField("A", "Sustituto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sustituto_Id))

			If MyQuery.Open Then
				Return MyQuery.RowCount > 0
			Else
				Metodos.Save_Msg(Me, MyQuery.MSG_Error, "ExisteArticulo")
				_MsgError = MyQuery.MSG_Error
				Return False
			End If
		Catch ex As Exception
			Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Deletes every substitute row of the _Cols article. As a Sub, it signals failure only through
	''' _MsgError.
	''' </summary>
	Private Sub EliminarSugeridos()
		Try
			Dim MyStmt As New TDelete(_Transaccion.Conexion)
			MyStmt.Table = "Articulo_Sugerido"

			MyStmt.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
			MyStmt.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

			If Not MyStmt.Execute Then
				Metodos.Save_Msg(Me, MyStmt.MSG_Error, "EliminarSugeridos")
				_MsgError = MyStmt.MSG_Error
			End If
		Catch ex As Exception
			Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
		End Try
	End Sub

	''' <summary>
	''' Copies the three key columns of the first loaded row into _Cols. It expects the ListKey
	''' column layout.
	''' </summary>
	Protected Overrides Sub Record_Load()
		_Cols.Initialize()
		With _Data.Tables(0).Rows(0)
			_Cols.Emp_Id = .Item("Emp_Id")
			_Cols.Articulo_Id = .Item("Articulo_Id")
			_Cols.Sustituto_Id = .Item("Sustituto_Id")
		End With
	End Sub

	''' <summary>
	''' Returns the constant 1. Insert does not call it; rows are identified by the three key
	''' columns.
	''' </summary>
	Protected Overrides Function GetNext_Identity() As Long
		Return 1
	End Function

	''' <summary>
	''' Returns the pairs where both the base article (A) and the substitute (B) have
	''' Articulo_Venta_Ecommerce = 1. The pData parameter pEmp_Id is not used in the filters, so all
	''' companies are included.
	''' </summary>
	Public Function ArticuloSugerido_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegArticuloSugerido)
		Try
			Dim MyQuery As New TQuery(_Transaccion.Conexion)
			Dim regs As New List(Of TRegArticuloSugerido)
			MyQuery.Selected(New TField("S", "Emp_Id", "EmpId"))
			MyQuery.Selected(New TField("S", "Articulo_Id", "ArticuloId"))
			MyQuery.Selected(New TField("S", "Sustituto_Id", "SustitutoId"))

			MyQuery.From(New TFrom("Articulo_Sugerido", "S", True))
			MyQuery.From(New TFrom("Articulo", "A", True))
			MyQuery.From(New TFrom("Articulo", "B", True))

			MyQuery.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
			MyQuery.Where(New TField("S", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
			MyQuery.Where(New TField("A", "Articulo_Venta_Ecommerce"), OperadoresFiltros.Igual, New TValue(1))
			MyQuery.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
			MyQuery.Where(New TField("S", "Sustituto_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
			MyQuery.Where(New TField("B", "Articulo_Venta_Ecommerce"), OperadoresFiltros.Igual, New TValue(1))

			If MyQuery.Open Then
				' With zero rows the list stays the empty one created above, so callers can tell
				' "no pairs" (empty list) from a failed query (Nothing).
				If MyQuery.RowCount > 0 Then
					regs = (From A In MyQuery.Data.Rows
							Select New TRegArticuloSugerido With {
							.Emp_Id = A("EmpId"),
							.Articulo_Id = A("ArticuloId"),
							.Sustituto_Id = A("SustitutoId")
							}).ToList()
				End If
			Else
				' This branch does not log or set _MsgError, unlike the Catch below.
				regs = Nothing
			End If

			Return regs
		Catch ex As Exception
			Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return Nothing
		End Try
	End Function
End Class
