' Reads and writes rows of the Articulo_Atributo_Detalle table by building insert, update, delete
' and select statements with the WELVAVEX builder types, all on the connection of the inherited
' _Transaccion. Nearly every method takes its parameters from the shared _Cols record rather than
' from arguments, so callers fill Col first, and the batch methods overwrite _Cols on each item.
' On failure the methods log through Save_Msg, store the text in _MsgError and return False or
' Nothing instead of throwing. The batch methods chain Remove, Insert, Modify_All_Base and
' Modify_Base, and they stop at the first failure by throwing into their own Catch.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TArticuloAtributoDetalle : Inherits TManagerTable

	''' <summary>
	''' Single working record: the statements read their filter and column values from it, and
	''' ListKey, through Record_Load, writes the loaded row back into it.
	''' </summary>
	Private _Cols As New TRegArticuloAtributoDetalle

	Sub New(pConexion As Acceso_Generico)
		MyBase.New(pConexion)
	End Sub

	Public Property Col() As TRegArticuloAtributoDetalle
		Get
			Return _Cols
		End Get
		Set(ByVal value As TRegArticuloAtributoDetalle)
			_Cols = value
		End Set
	End Property

	''' <summary>
	''' Writes the parent id, detail id, Valor and Base from _Cols, and stamps Fec_Actualizacion
	''' with the local clock; _Cols.Id is not written here.
	''' </summary>
	Public Overrides Function Insert() As Boolean
		Try
			Dim Sql As New TInsert(_Transaccion.Conexion)
			Sql.Table = "Articulo_Atributo_Detalle"
			Sql.Into("Articulo_Atributo_Id", New TValue(_Cols.Articulo_Atributo_Id))
			Sql.Into("Atributo_Detalle_Id", New TValue(_Cols.Atributo_Detalle_Id))
			Sql.Into("Valor", New TValue(_Cols.Valor))
			Sql.Into("Base", New TValue(_Cols.Base))
			Sql.Into("Fec_Actualizacion", New TValue(Now()))
			If Sql.Execute = True Then
				Insert = True
			Else
				Call Save_Msg(Me, Sql.MSG_Error, "Insert")
				_MsgError = Sql.MSG_Error
				Insert = False
			End If
		Catch ex As Exception
			Call Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Insert = False
		End Try
	End Function

	''' <summary>
	''' Replace-all for one parent: Remove deletes every detail row whose Articulo_Atributo_Id
	''' equals pIdArticuloAtributo, then each list item is inserted under that parent, ignoring the
	''' item's own parent id. Example: parent 7 holds 3 rows and the list has 2 items, so success
	''' leaves exactly those 2 rows. An empty list deletes all rows of the parent and still returns
	''' True.
	''' </summary>
	Public Function ArticuloAtributoDetalle_Insert(ByVal pListaDetalle As List(Of TRegArticuloAtributoDetalle), ByVal pIdArticuloAtributo As Integer) As Boolean
		Try
			_Cols.Articulo_Atributo_Id = pIdArticuloAtributo
			If Remove() = True Then
				'3era parte insertando lo q esta en la tabla para el articulo 
				For Each DetalleArticuloAtributoDetalle As TRegArticuloAtributoDetalle In pListaDetalle
					_Cols.Id = DetalleArticuloAtributoDetalle.Id
					_Cols.Articulo_Atributo_Id = pIdArticuloAtributo
					_Cols.Atributo_Detalle_Id = DetalleArticuloAtributoDetalle.Atributo_Detalle_Id
					_Cols.Valor = DetalleArticuloAtributoDetalle.Valor
					_Cols.Base = DetalleArticuloAtributoDetalle.Base
					' The throw lands in this method's Catch, so the remaining items are skipped
					' and False is returned; rows already deleted or inserted are not undone here.
					If Insert() = False Then
						Throw New Exception(MSG_Error)
					End If
				Next
			Else
				Throw New Exception(MSG_Error)
			End If
			Return True
		Catch ex As Exception
			Call Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' For each item with a nonzero Atributo_Detalle_Id, Base is first cleared on every row of its
	''' parent, then the item's Base is written on the one row matching both ids. An item with
	''' detail id 0 only clears Base for its parent. Example: items (parent 5, detail 3, True) then
	''' (parent 5, detail 8, True) leave only detail 8 with Base True, because the second pass
	''' clears the first.
	''' </summary>
	Public Function ArticuloAtributoDetalle_Update(ByVal pListaDetalle As List(Of TRegArticuloAtributoDetalle)) As Boolean
		Try

			For Each DetalleArticuloAtributoDetalle As TRegArticuloAtributoDetalle In pListaDetalle
				_Cols.Articulo_Atributo_Id = DetalleArticuloAtributoDetalle.Articulo_Atributo_Id
				_Cols.Atributo_Detalle_Id = DetalleArticuloAtributoDetalle.Atributo_Detalle_Id
				If _Cols.Atributo_Detalle_Id <> 0 Then
					If Me.Modify_All_Base() = True Then
						' Valor is copied into _Cols, but Modify_Base writes only Base and
						' Fec_Actualizacion.
						_Cols.Articulo_Atributo_Id = DetalleArticuloAtributoDetalle.Articulo_Atributo_Id
						_Cols.Atributo_Detalle_Id = DetalleArticuloAtributoDetalle.Atributo_Detalle_Id
						_Cols.Valor = DetalleArticuloAtributoDetalle.Valor
						_Cols.Base = DetalleArticuloAtributoDetalle.Base
						If Me.Modify_Base() = False Then
							Throw New Exception(MSG_Error)
						End If
					Else
						Throw New Exception(MSG_Error)
					End If
				Else
					If Me.Modify_All_Base() = False Then
						Throw New Exception(MSG_Error)
					End If

				End If
			Next

			Return True
		Catch ex As Exception
			Call Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Sets Base to False on every row of _Cols.Articulo_Atributo_Id, whatever their detail id;
	''' _Cols.Base is not read.
	''' </summary>
	Public Function Modify_All_Base() As Boolean
		Try
			Dim Sql As New TUpdate(_Transaccion.Conexion)
			Sql.Table = "Articulo_Atributo_Detalle"

			Sql.SetValue("Base", New TValue(False))
			Sql.SetValue("Fec_Actualizacion", New TValue(Now()))
			Sql.Where(New TField("Articulo_Atributo_Id"), , New TValue(_Cols.Articulo_Atributo_Id))

			If Sql.Execute = True Then
				Modify_All_Base = True
			Else
				Call Save_Msg(Me, Sql.MSG_Error, "Modify Base")
				_MsgError = Sql.MSG_Error
				Modify_All_Base = False
			End If
		Catch ex As Exception
			Call Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Modify_All_Base = False
		End Try
	End Function

	''' <summary>
	''' Writes _Cols.Base only on rows matching both _Cols.Articulo_Atributo_Id and
	''' _Cols.Atributo_Detalle_Id.
	''' </summary>
	Public Function Modify_Base() As Boolean
		Try
			Dim Sql As New TUpdate(_Transaccion.Conexion)
			Sql.Table = "Articulo_Atributo_Detalle"

			Sql.SetValue("Base", New TValue(_Cols.Base))
			Sql.SetValue("Fec_Actualizacion", New TValue(Now()))
			Sql.Where(New TField("Articulo_Atributo_Id"), , New TValue(_Cols.Articulo_Atributo_Id))
			Sql.Where(New TField("Atributo_Detalle_Id"), , New TValue(_Cols.Atributo_Detalle_Id))

			If Sql.Execute = True Then
				Modify_Base = True
			Else
				Call Save_Msg(Me, Sql.MSG_Error, "Modify Base")
				_MsgError = Sql.MSG_Error
				Modify_Base = False
			End If
		Catch ex As Exception
			Call Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Modify_Base = False
		End Try
	End Function

	''' <summary>
	''' Filters by parent id alone, so the same Valor is written to every detail row of that parent.
	''' </summary>
	Public Function Modify_Valor() As Boolean
		Try
			Dim Sql As New TUpdate(_Transaccion.Conexion)
			Sql.Table = "Articulo_Atributo_Detalle"

			Sql.SetValue("Valor", New TValue(_Cols.Valor))
			Sql.SetValue("Fec_Actualizacion", New TValue(Now()))
			Sql.Where(New TField("Articulo_Atributo_Id"), , New TValue(_Cols.Articulo_Atributo_Id))

			If Sql.Execute = True Then
				Modify_Valor = True
			Else
				Call Save_Msg(Me, Sql.MSG_Error, "Modify Base")
				_MsgError = Sql.MSG_Error
				Modify_Valor = False
			End If
		Catch ex As Exception
			Call Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Modify_Valor = False
		End Try
	End Function

	''' <summary>
	''' Row-level update keyed by _Cols.Id against Articulo_Atributo_Detalle_Id, writing both Valor
	''' and Base.
	''' </summary>
	Public Overrides Function Modify() As Boolean
		Try
			Dim Sql As New TUpdate(_Transaccion.Conexion)
			Sql.Table = "Articulo_Atributo_Detalle"

			Sql.SetValue("Valor", New TValue(_Cols.Valor))
			Sql.SetValue("Base", New TValue(_Cols.Base))
			Sql.SetValue("Fec_Actualizacion", New TValue(Now()))
			Sql.Where(New TField("Articulo_Atributo_Detalle_Id"), , New TValue(_Cols.Id))

			If Sql.Execute = True Then
				Modify = True
			Else
				Call Save_Msg(Me, Sql.MSG_Error, "Modify")
				_MsgError = Sql.MSG_Error
				Modify = False
			End If
		Catch ex As Exception
			Call Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Modify = False
		End Try
	End Function

	''' <summary>
	''' Deletes by parent id, not by _Cols.Id, so all detail rows of _Cols.Articulo_Atributo_Id are
	''' removed in one statement.
	''' </summary>
	Public Overrides Function Remove() As Boolean
		Try
			Dim Sql As New TDelete(_Transaccion.Conexion)
			Sql.Table = "Articulo_Atributo_Detalle"

			Sql.Where(New TField("Articulo_Atributo_Id"), , New TValue(_Cols.Articulo_Atributo_Id))

			If Sql.Execute = True Then
				Remove = True
			Else
				Call Save_Msg(Me, Sql.MSG_Error, "Remove")
				_MsgError = Sql.MSG_Error
				Remove = False
			End If
		Catch ex As Exception
			Call Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Remove = False
		End Try
	End Function

	''' <summary>
	''' Loads one row by _Cols.Id into _Data and, through Record_Load, into _Cols. When no row is
	''' found it sets _Eof, resets _Cols and returns False with the message "No hay datos".
	''' Articulo_Atributo_Id is not selected, so it keeps the value Initialize gives it.
	''' </summary>
	Public Overrides Function ListKey() As Boolean
		Try
			Dim Sql As New TQuery(_Transaccion.Conexion)
			Sql.Selected(New TField("A", "Articulo_Atributo_Detalle_Id"))
			Sql.Selected(New TField("A", "Atributo_Detalle_Id"))
			Sql.Selected(New TField("A", "Valor"))
			Sql.Selected(New TField("A", "Base"))
			Sql.From(New TFrom("Articulo_Atributo_Detalle", "A", True))
			Sql.Where(New TField("Articulo_Atributo_Detalle_Id"), , New TValue(_Cols.Id))
			If Sql.Open = True Then
				If Sql.RowCount > 0 Then
					_Eof = False
					' The result must become Tables(0), because Record_Load reads the first row of
					' the first table.
					Call Clear()
					_Data.Tables.Add(Sql.Data)
					Call Record_Load()
					Return True
				Else
					_Eof = True
					_MsgError = "No hay datos"
					_Cols.Initialize()
					Return False
				End If
			Else
				Call Save_Msg(Me, Sql.MSG_Error, "ListKey")
				_MsgError = Sql.MSG_Error
				Return False
			End If
		Catch ex As Exception
			Call Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Selects only the row id, aliased Id, and filters only when TipoFiltro is TParam.Id. An empty
	''' result still returns True, with _Eof True; _Cols is reset, so callers read the rows from
	''' _Data.
	''' </summary>
	Public Overrides Function List(Param As ParamFilter) As Boolean
		Dim Sql As TQuery
		Try
			Sql = New TQuery(_Transaccion.Conexion)
			Sql.Selected(New TField("A", "Articulo_Atributo_Detalle_Id", "Id"))
			Sql.From(New TFrom("Articulo_Atributo_Detalle", "A", True))
			If Param.TipoFiltro = TParam.Id Then
				Sql.Where(New TField("A", "Articulo_Atributo_Detalle_Id"), , New TValue(Param.Id))
			End If
			If Sql.Open = True Then
				_Eof = (Sql.RowCount <= 0)
				Call Clear()
				_Data.Tables.Add(Sql.Data)
				_MsgError = ""
				_Cols.Initialize()
				List = True
			Else
				Call Save_Msg(Me, Sql.MSG_Error, "List")
				_MsgError = Sql.MSG_Error
				List = False
			End If
		Catch ex As Exception
			Call Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			List = False
		End Try
	End Function

	''' <summary>
	''' The parent filter and the join to Atributo_Detalle, which supplies Nombre, are both added
	''' only when TipoFiltro is TParam.Id. Returns an empty list when no rows match and Nothing on
	''' error, so callers must tell the two apart.
	''' </summary>
	Public Function Lista(Param As ParamFilter) As List(Of TRegArticuloAtributoDetalle)
		Dim MyLista As List(Of TRegArticuloAtributoDetalle)
		Try
			MyLista = New List(Of TRegArticuloAtributoDetalle)
			Dim Sql As New TQuery(_Transaccion.Conexion)
			Sql.Selected(New TField("A", "Articulo_Atributo_Detalle_Id", "Id"))
			Sql.Selected(New TField("A", "Atributo_Detalle_Id", "AtributoDetalle"))
			Sql.Selected(New TField("A", "Valor", "Valor"))
			Sql.Selected(New TField("A", "Base", "Base"))

			Sql.Selected(New TField("B", "Nombre", "Nombre"))

			Sql.From(New TFrom("Articulo_Atributo_Detalle", "A", True))
			Sql.From(New TFrom("Atributo_Detalle", "B", True))
			If Param.TipoFiltro = TParam.Id Then
				Sql.Where(New TField("A", "Articulo_Atributo_Id"), , New TValue(Param.Id))
				Sql.Where(New TField("A", "Atributo_Detalle_Id"), , New TField("B", "Atributo_Detalle_Id"))
			End If
			If Sql.Open = True Then
				If Sql.Data.Rows.Count > 0 Then
					' The projection reads the aliases given in the Selected calls above, so
					' renaming an alias means changing it here as well.
					MyLista = (From DATA In Sql.Data.Rows Select New TRegArticuloAtributoDetalle With {.Id = DATA("Id"), .Atributo_Detalle_Id = DATA("AtributoDetalle"), .Valor = DATA("Valor"), .Base = DATA("Base"), .Atributo_Nombre = DATA("Nombre")}).ToList
				End If
				Lista = MyLista
			Else
				Call Save_Msg(Me, Sql.MSG_Error, "Lista")
				_MsgError = Sql.MSG_Error
				Lista = Nothing
			End If
		Catch ex As Exception
			Call Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Lista = Nothing
		End Try
	End Function

	''' <summary>
	''' For each item, deletes all detail rows of the item's parent, then inserts one row with
	''' Atributo_Detalle_Id 0 carrying the item's Valor and Base. Because Remove runs per item, two
	''' items with the same parent leave only the second one's row.
	''' </summary>
	Public Function Inserta_Descripcion(ByVal pListaDetalle As List(Of TRegArticuloAtributoDetalle)) As Boolean
		Try

			For Each DetalleArticuloAtributoDetalle As TRegArticuloAtributoDetalle In pListaDetalle
				_Cols.Articulo_Atributo_Id = DetalleArticuloAtributoDetalle.Articulo_Atributo_Id
				If Remove() = True Then
					'3era parte insertando lo q esta en la tabla para el articulo 

					_Cols.Id = DetalleArticuloAtributoDetalle.Id
					_Cols.Atributo_Detalle_Id = 0
					_Cols.Valor = DetalleArticuloAtributoDetalle.Valor
					_Cols.Base = DetalleArticuloAtributoDetalle.Base
					If Insert() = False Then
						Throw New Exception(MSG_Error)
					End If

				Else
					Throw New Exception(MSG_Error)
				End If
			Next
			Return True
		Catch ex As Exception
			Call Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Filters by _Cols.Articulo_Atributo_Id, so set Col before calling. Atributo_Nombre is not
	''' filled. Returns an empty list when no rows match and Nothing on error.
	''' </summary>
	Public Function ListaxArticuloAtributo() As List(Of TRegArticuloAtributoDetalle)
		Dim MyLista As List(Of TRegArticuloAtributoDetalle)
		Try
			MyLista = New List(Of TRegArticuloAtributoDetalle)
			Dim Sql As New TQuery(_Transaccion.Conexion)
			Sql.Selected(New TField("A", "Articulo_Atributo_Detalle_Id", "Id"))
			Sql.Selected(New TField("A", "Atributo_Detalle_Id"))
			Sql.Selected(New TField("A", "Valor"))
			Sql.Selected(New TField("A", "Base"))
			Sql.From(New TFrom("Articulo_Atributo_Detalle", "A", True))
			Sql.Where(New TField("Articulo_Atributo_Id"), , New TValue(_Cols.Articulo_Atributo_Id))
			If Sql.Open = True Then
				If Sql.Data.Rows.Count > 0 Then
					MyLista = (From DATA In Sql.Data.Rows Select New TRegArticuloAtributoDetalle With {.Id = DATA("Id"), .Atributo_Detalle_Id = DATA("Atributo_Detalle_Id"), .Valor = DATA("Valor"), .Base = DATA("Base")}).ToList
				End If
				ListaxArticuloAtributo = MyLista
			Else
				Call Save_Msg(Me, Sql.MSG_Error, "ListaxArticuloAtributo")
				_MsgError = Sql.MSG_Error
				ListaxArticuloAtributo = Nothing
			End If
		Catch ex As Exception
			Call Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			ListaxArticuloAtributo = Nothing
		End Try
	End Function

	''' <summary>
	''' Here Id holds the Atributo_Detalle_Id taken from table B, not the detail row's own id, and
	''' only Id and Atributo_Nombre are set. Detail rows with no matching Atributo_Detalle row are
	''' dropped by the join condition.
	''' </summary>
	Public Function Lista_AtributosDetalle_Articulo(ByVal ArticuloAtributo As TRegArticuloAtributo) As List(Of TRegArticuloAtributoDetalle)
		Dim MyLista As List(Of TRegArticuloAtributoDetalle)
		Try
			MyLista = New List(Of TRegArticuloAtributoDetalle)
			Dim Sql As New TQuery(_Transaccion.Conexion)
			Sql.Selected(New TField("B", "Atributo_Detalle_Id", "Id"))
			Sql.Selected(New TField("B", "Nombre", "Nombre"))
			Sql.From(New TFrom("Articulo_Atributo_Detalle", "A", True))
			Sql.From(New TFrom("Atributo_Detalle", "B", True))
			Sql.Where(New TField("A", "Articulo_Atributo_Id"), , New TValue(ArticuloAtributo.Id))
			Sql.Where(New TField("A", "Atributo_Detalle_Id"), , New TField("B", "Atributo_Detalle_Id"))
			If Sql.Open = True Then
				If Sql.Data.Rows.Count > 0 Then
					MyLista = (From DATA In Sql.Data.Rows Select New TRegArticuloAtributoDetalle With {.Id = DATA("Id"), .Atributo_Nombre = DATA("Nombre")}).ToList
				End If
				Lista_AtributosDetalle_Articulo = MyLista
			Else
				Call Save_Msg(Me, Sql.MSG_Error, "Lista")
				_MsgError = Sql.MSG_Error
				Lista_AtributosDetalle_Articulo = Nothing
			End If
		Catch ex As Exception
			Call Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message
			Lista_AtributosDetalle_Articulo = Nothing
		End Try
	End Function

	''' <summary>
	''' Returns 0; no method in this class calls it.
	''' </summary>
	Protected Overrides Function GetNext_Identity() As Long
		Return 0
	End Function

	''' <summary>
	''' Reads only the first row of Tables(0), using the unaliased column names that ListKey
	''' selects, so it needs at least one row; ListKey checks RowCount before calling it.
	''' </summary>
	Protected Overrides Sub Record_Load()
		Dim MyData As DataRow
		Call _Cols.Initialize()
		MyData = _Data.Tables(0).Rows(0)
		_Cols.Id = MyData("Articulo_Atributo_Detalle_Id")
		_Cols.Atributo_Detalle_Id = MyData("Atributo_Detalle_Id")
		_Cols.Valor = MyData("Valor")
		_Cols.Base = MyData("Base")
		MyData = Nothing
	End Sub

End Class
