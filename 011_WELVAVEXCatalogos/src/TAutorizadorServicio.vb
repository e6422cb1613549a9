' Reads and writes rows of the Autorizador_Servicio table, identified by the pair Emp_Id and
' Autorizador_Id, through one TRegAutorizadorServicio record held in _Cols. Insert, Modify, Remove
' and Actualiza_Parametrizacion_Cadena take both the key and the values from _Cols and run
' statement builders on the inherited _Transaccion.Conexion. ListKey, List, Conciliacion_List and
' List_WinServices put their result table into the inherited _Data, and ListKey also copies the
' first row back into _Cols through Record_Load. Failures come back as False, Nothing or 1000,
' with the text kept in _MsgError; most paths also pass it to Metodos.Save_Msg. Callers that
' filter by key must fill Col.Emp_Id and Col.Autorizador_Id first.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TAutorizadorServicio
	Inherits TManagerTable
	''' <summary>
	''' The write methods read their input from this record, the key filters take their values from
	''' it, and ListKey fills it with the row it loads.
	''' </summary>
	Private _Cols As New WELVAVEX.AccesoTablas.TRegAutorizadorServicio

	''' <summary>
	''' The connection goes to TManagerTable, and each statement built in this class is then created
	''' on Me._Transaccion.Conexion.
	''' </summary>
	Public Sub New(pConexion As AccesoDatos.Acceso_Generico)
		MyBase.New(pConexion)
	End Sub

	''' <summary>
	''' Setting Col replaces the record that every later statement reads its key and values from.
	''' </summary>
	Public Property Col() As WELVAVEX.AccesoTablas.TRegAutorizadorServicio
		Get
			Return Me._Cols
		End Get
		Set(value As WELVAVEX.AccesoTablas.TRegAutorizadorServicio)
			Me._Cols = value
		End Set
	End Property

	''' <summary>
	''' Autorizador_Id must already be set in _Cols, because Insert writes it as given and does not
	''' itself call GetNext_Identity or Consecutivo to pick a new one.
	''' </summary>
	Public Overrides Function Insert() As Boolean

		Try

			Dim InsertAut As New TInsert(Me._Transaccion.Conexion)

			With InsertAut

				.Table = "Autorizador_Servicio"
				.Into("Emp_Id", New TValue(Me._Cols.Emp_Id))
				.Into("Autorizador_Id", New TValue(Me._Cols.Autorizador_Id))
				.Into("Autorizador_Nombre", New TValue(Me._Cols.Autorizador_Nombre))
				.Into("Autorizador_Nombre_Archivo", New TValue(Me._Cols.Autorizador_Nombre_Archivo))
				.Into("Autorizador_FTP_URL", New TValue(Me._Cols.Autorizador_FTP_URL))
				.Into("Autorizador_FTP_Directorio", New TValue(Me._Cols.Autorizador_FTP_Directorio))
				.Into("Autorizador_FTP_Usuario", New TValue(Me._Cols.Autorizador_FTP_Usuario))
				.Into("Autorizador_FTP_Clave", New TValue(Me._Cols.Autorizador_FTP_Clave))
				' The update stamp is taken from the clock of the running process, not from _Cols,
				' so any value the caller puts in Autorizador_Fec_Actualizacion is ignored.
				.Into("Autorizador_Fec_Actualizacion", New TValue(Now))
				.Into("Autorizador_CodigoInterno", New TValue(Me._Cols.Autorizador_CodigoInterno))
				.Into("Autorizador_URL", New TValue(Me._Cols.Autorizador_URL))
				.Into("Autorizador_Usuario", New TValue(Me._Cols.Autorizador_Usuario))
				.Into("Autorizador_Clave", New TValue(Me._Cols.Autorizador_Clave))
				.Into("Autorizador_Llave", New TValue(Me._Cols.Autorizador_Llave))
				.Into("Usuario_Id", New TValue(Me._Cols.Usuario_Id))
				.Into("Autorizador_Estado", New TValue(Me._Cols.Autorizador_Estado))
				.Into("Autorizador_Terminal", New TValue(Me._Cols.Autorizador_Terminal))
				.Into("Autorizador_Banco", New TValue(Me._Cols.Autorizador_Banco))
				.Into("Autorizador_Agencia", New TValue(Me._Cols.Autorizador_Agencia))
				.Into("Autorizador_Canal", New TValue(Me._Cols.Autorizador_Canal))
				.Into("Autorizador_Parametrizacion_Cadena", New TValue(Me._Cols.Autorizador_Param_Cadena))
				.Into("Autorizador_Conciliacion_Archivo", New TValue(Me._Cols.Autorizador_Conciliacion_Archivo))
				' A new row always starts at 0 here, so List_WinServices, which looks for 1, does
				' not return it until something else sets the flag.
				.Into("Autorizador_Actualiza_Llaves", New TValue(0))
				.Into("Autorizador_Requiere_WebService", New TValue(Me._Cols.Autorizador_Requiere_WebService))
				' Written as 0 whatever _Cols.Autorizador_Requiere_Confirmacion holds.
				.Into("Autorizador_Requiere_Confirmacion", New TValue(0))
				.Into("Autorizador_URL_Paquetes", New TValue(Me._Cols.Autorizador_URL_Paquetes))

				' A failed Execute is logged under the name "Insert" and its text kept in
				' _MsgError. A thrown exception takes the same route through the Catch.
				If .Execute Then

					Return True
				Else

					Metodos.Save_Msg(Me, .MSG_Error, "Insert")
					_MsgError = .MSG_Error

					Return False
				End If
			End With

		Catch ex As Exception

			Metodos.Save_Msg(Me, ex.Message, "Insert")
			_MsgError = ex.Message

			Return False
		End Try

	End Function

	''' <summary>
	''' Deletes every row matching both Emp_Id and Autorizador_Id from _Cols. The result reflects
	''' only whether Execute succeeded; unlike Actualiza_Parametrizacion_Cadena, it does not check
	''' RowAfected.
	''' </summary>
	Public Overrides Function Remove() As Boolean

		Try

			Dim RemoveAut As New TDelete(Me._Transaccion.Conexion)

			With RemoveAut

				.Table = "Autorizador_Servicio"
				.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
				.Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Autorizador_Id))


				If .Execute Then

					Return True
				Else

					Metodos.Save_Msg(Me, .MSG_Error, "Remove")
					_MsgError = .MSG_Error

					Return False
				End If
			End With

		Catch ex As Exception

			Metodos.Save_Msg(Me, ex.Message, "Remove")
			_MsgError = ex.Message


			Return False
		End Try

	End Function

	''' <summary>
	''' Rewrites only the columns listed below for the row matched by the key in _Cols.
	''' Nombre_Archivo, the FTP columns, Llave, Usuario_Id, CodigoInterno, Conciliacion_Archivo and
	''' the two flags that Insert forces to 0 keep their stored values.
	''' </summary>
	Public Overrides Function Modify() As Boolean

		Try

			Dim UpdateAut As New TUpdate(Me._Transaccion.Conexion)

			With UpdateAut
				.Table = "Autorizador_Servicio"
				.SetValue("Autorizador_Nombre", New TValue(Me._Cols.Autorizador_Nombre))
				.SetValue("Autorizador_Usuario", New TValue(Me._Cols.Autorizador_Usuario))
				.SetValue("Autorizador_Clave", New TValue(Me._Cols.Autorizador_Clave))
				.SetValue("Autorizador_URL", New TValue(Me._Cols.Autorizador_URL))
				.SetValue("Autorizador_Terminal", New TValue(Me._Cols.Autorizador_Terminal))
				.SetValue("Autorizador_Estado", New TValue(Me._Cols.Autorizador_Estado))
				.SetValue("Autorizador_Banco", New TValue(Me._Cols.Autorizador_Banco))
				.SetValue("Autorizador_Agencia", New TValue(Me._Cols.Autorizador_Agencia))
				.SetValue("Autorizador_Canal", New TValue(Me._Cols.Autorizador_Canal))
				.SetValue("Autorizador_Parametrizacion_Cadena", New TValue(Me._Cols.Autorizador_Param_Cadena))
				.SetValue("Autorizador_Requiere_WebService", New TValue(Me._Cols.Autorizador_Requiere_WebService))
				' The column and the property have different names. Record_Load maps them the same
				' way in the other direction, and among the writes here only Modify sets this
				' column.
				.SetValue("Autorizador_Codigo_Interfaz", New TValue(Me._Cols.Autorizador_Codigo_SAP))
				.SetValue("Autorizador_Fec_Actualizacion", New TValue(Now))
				.SetValue("Autorizador_URL_Paquetes", New TValue(Me._Cols.Autorizador_URL_Paquetes))
				.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
				.Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Autorizador_Id))

				If .Execute Then
					Return True
				Else
					Metodos.Save_Msg(Me, .MSG_Error, "Modify")
					_MsgError = .MSG_Error

					Return False
				End If
			End With

		Catch ex As Exception

			' The Catch logs ex.Source as the location, not the literal "Modify" used on the
			' Execute-failure path.
			Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message

			Return False
		End Try

	End Function

	''' <summary>
	''' Loads a single full record by the key in _Cols. With several matching rows, only the first
	''' reaches _Cols.
	''' </summary>
	Public Overrides Function ListKey() As Boolean

		Try

			Dim List As New TQuery(Me._Transaccion.Conexion)

			With List
				.Selected(New TField("A", "Emp_Id"))
				.Selected(New TField("A", "Autorizador_Id"))
				.Selected(New TField("A", "Autorizador_Nombre"))
				.Selected(New TField("A", "Autorizador_Nombre_Archivo"))
				.Selected(New TField("A", "Autorizador_FTP_URL"))
				.Selected(New TField("A", "Autorizador_FTP_Directorio"))
				.Selected(New TField("A", "Autorizador_FTP_Usuario"))
				.Selected(New TField("A", "Autorizador_FTP_Clave"))
				.Selected(New TField("A", "Autorizador_Fec_Actualizacion"))
				.Selected(New TField("A", "Autorizador_Terminal"))
				.Selected(New TField("A", "Autorizador_URL"))
				.Selected(New TField("A", "Autorizador_Usuario"))
				.Selected(New TField("A", "Autorizador_Clave"))
				.Selected(New TField("A", "Autorizador_Llave"))
				.Selected(New TField("A", "Usuario_Id"))
				.Selected(New TField("A", "Autorizador_Estado"))
				.Selected(New TField("A", "Autorizador_Banco"))
				.Selected(New TField("A", "Autorizador_Agencia"))
				.Selected(New TField("A", "Autorizador_Canal"))
				.Selected(New TField("A", "Autorizador_Parametrizacion_Cadena"))
				.Selected(New TField("A", "Autorizador_Conciliacion_Archivo"))
				.Selected(New TField("A", "Autorizador_Requiere_WebService"))
				.Selected(New TField("A", "Autorizador_Requiere_Confirmacion"))
				.Selected(New TField("A", "Autorizador_Permite_Consulta_saldo"))
				.Selected(New TField("A", "Autorizador_Codigo_Interfaz"))
				.Selected(New TField("A", "Autorizador_TimeOut"))
				.Selected(New TField("A", "Autorizador_Intentos_TimeOut"))
				.Selected(New TField("A", "Autorizador_Activa_Confirmacion_Recargas"))
				.Selected(New TField("A", "Autorizador_URL_Paquetes"))


				.From(New TFrom("Autorizador_Servicio", "A", True))

				.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
				.Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Autorizador_Id))

				If .Open Then

					' When rows are found, _Eof is set to False, _Data is replaced and the record
					' is copied. When none are found, _Eof becomes True, the message is "No hay
					' datos" and _Cols is reinitialized, so Col should not be read as data after a
					' False result.
					If .RowCount > 0 Then

						_Eof = False

						' Record_Load reads Tables(0).Rows(0), so this result has to be the first
						' table in _Data after Clear.
						Me.Clear()
						Me._Data.Tables.Add(.Data)
						Record_Load()

						Return True

					Else

						_Eof = True

						_MsgError = "No hay datos"

						Me._Cols.Initialize()

						Return False

					End If

				Else

					Metodos.Save_Msg(Me, .MSG_Error, "ListKey")
					_MsgError = .MSG_Error

					Return False
				End If

			End With

		Catch ex As Exception

			Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message

			Return False

		End Try

	End Function

	''' <summary>
	''' Builds a list of ids and names aliased as Id and Nombre, always limited to Param.Empresa.
	''' TipoFiltro adds at most one extra condition, and any value other than Id, Nombre or Estado
	''' adds none.
	''' </summary>
	Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

		Try

			Dim Consulta As New TQuery(Me._Transaccion.Conexion)

			With Consulta
				.Selected(New TField("A", "Autorizador_Id", "Id"))
				.Selected(New TField("A", "Autorizador_Nombre", "Nombre"))

				.From(New TFrom("Autorizador_Servicio", "A", True))

				.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

				If Param.TipoFiltro = TParam.Id Then
					.Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
				ElseIf Param.TipoFiltro = TParam.Nombre Then
					.Where(New TField("A", "Autorizador_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
				ElseIf Param.TipoFiltro = TParam.Estado Then
					' The Estado filter takes nothing from Param; it always matches rows whose
					' state is "A".
					.Where(New TField("A", "Autorizador_Estado"), OperadoresFiltros.Igual, New TValue("A"))
				End If

				' Each flag that is set adds one more Where on its column equal to 1. A flag that
				' is not set leaves the column unfiltered instead of requiring 0.
				If Param.Requiere_WebServices Then
					.Where(New TField("A", "Autorizador_Requiere_WebService"), OperadoresFiltros.Igual, New TValue(1))
				End If

				If Param.ConsultaSaldo Then
					.Where(New TField("A", "Autorizador_Permite_Consulta_saldo"), OperadoresFiltros.Igual, New TValue(1))
				End If

				If .Open Then
					' An empty result still returns True, and only _Eof tells the caller it was
					' empty: zero rows gives _Eof True and a True result. _Cols is reset because
					' these rows hold only Id and Nombre, not a full record.
					_Eof = (.RowCount <= 0)

					Me.Clear()

					Me._Data.Tables.Add(.Data)

					_MsgError = ""

					Me._Cols.Initialize()

					Return True

				Else

					Metodos.Save_Msg(Me, .MSG_Error, "List")
					_MsgError = .MSG_Error

					Return False
				End If

			End With

		Catch ex As Exception

			Metodos.Save_Msg(Me, ex.Message, ex.Source)

			_MsgError = ex.Message

			Return False
		End Try

	End Function

	''' <summary>
	''' Repeats the filter of List exactly, so a change to one filter should be made in the other
	''' too. Instead of touching _Data or _Eof, it returns the rows as records in which only
	''' Autorizador_Id and Autorizador_Nombre are set.
	''' </summary>
	Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegAutorizadorServicio)

		Try

			Dim List As New TQuery(Me._Transaccion.Conexion)
			Dim _List As New List(Of TRegAutorizadorServicio)

			With List
				.Selected(New TField("A", "Autorizador_Id", "Id"))
				.Selected(New TField("A", "Autorizador_Nombre", "Nombre"))

				.From(New TFrom("Autorizador_Servicio", "A", True))

				.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

				If Param.TipoFiltro = TParam.Id Then
					.Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
				ElseIf Param.TipoFiltro = TParam.Nombre Then
					.Where(New TField("A", "Autorizador_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
				ElseIf Param.TipoFiltro = TParam.Estado Then
					.Where(New TField("A", "Autorizador_Estado"), OperadoresFiltros.Igual, New TValue("A"))
				End If

				If Param.Requiere_WebServices Then
					.Where(New TField("A", "Autorizador_Requiere_WebService"), OperadoresFiltros.Igual, New TValue(1))
				End If

				If Param.ConsultaSaldo Then
					.Where(New TField("A", "Autorizador_Permite_Consulta_saldo"), OperadoresFiltros.Igual, New TValue(1))
				End If

				If .Open Then

					' The cells are read by their aliases and assigned through implicit
					' conversion. An empty result gives an empty list, not Nothing.
					_List = (From A In .Data.Rows
							 Select New TRegAutorizadorServicio With {.Autorizador_Id = A("Id"),
							 .Autorizador_Nombre = A("Nombre")}).ToList()

				Else

					' Raised so that the Catch sets _MsgError and returns Nothing. Unlike List,
					' this path does not call Metodos.Save_Msg.
					Throw New Exception(List.MSG_Error)

				End If

			End With

			Return _List

		Catch ex As Exception

			_MsgError = ex.Message

			Return Nothing
		End Try

	End Function

	''' <summary>
	''' Reads the reconciliation columns for exactly Param.Empresa and Param.Id, without looking at
	''' TipoFiltro or the flags. Found rows go to _Data under the aliases shown, and _Cols is
	''' reinitialized in both outcomes.
	''' </summary>
	Public Function Conciliacion_List(ByVal Param As ParamFilter) As Boolean

		Try

			Dim List As New TQuery(Me._Transaccion.Conexion)

			With List
				.Selected(New TField("A", "Autorizador_Id", "Id"))
				.Selected(New TField("A", "Autorizador_Nombre", "Nombre"))
				.Selected(New TField("A", "Autorizador_Parametrizacion_Cadena", "Parametrizacion_Cadena"))
				.Selected(New TField("A", "Autorizador_Conciliacion_Archivo", "Conciliacion_Archivo"))

				.From(New TFrom("Autorizador_Servicio", "A", True))

				.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
				.Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

				If .Open Then

					If .RowCount > 0 Then

						Me.Clear()
						Me._Data.Tables.Add(.Data)

						_MsgError = ""

						Me._Cols.Initialize()

						Return True

					Else

						_Eof = True
						_MsgError = "No hay datos"

						Me._Cols.Initialize()

						Return False

					End If

				Else

					' Raised so that the Catch logs it and returns False, in the same way as any
					' other exception.
					Throw New Exception(List.MSG_Error)

				End If

			End With

		Catch ex As Exception

			Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message

			Return False
		End Try

	End Function

	''' <summary>
	''' Returns the Empresa and Autorizador pairs of every row whose Autorizador_Actualiza_Llaves is
	''' 1, across all companies, without reading _Cols.
	''' </summary>
	Public Function List_WinServices() As Boolean

		Try

			Dim List As New TQuery(Me._Transaccion.Conexion)

			With List
				.Selected(New TField("A", "Emp_Id", "Empresa"))
				.Selected(New TField("A", "Autorizador_Id", "Autorizador"))

				.From(New TFrom("Autorizador_Servicio", "A", True))

				.Where(New TField("A", "Autorizador_Actualiza_Llaves"), OperadoresFiltros.Igual, New TValue(1))

				If .Open Then

					If .RowCount > 0 Then

						Me.Clear()
						Me._Data.Tables.Add(.Data)

						_MsgError = ""

						Return True

					Else

						' When there are no rows, _Data is left as it was and nothing is logged;
						' only _MsgError and the False result report it.
						_MsgError = "No hay datos"

						Return False

					End If

				Else

					Throw New Exception(List.MSG_Error)

				End If

			End With

		Catch ex As Exception

			Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message

			Return False
		End Try

	End Function

	''' <summary>
	''' Changes only the parametrization string of the row matched by the key in _Cols, and does not
	''' refresh Autorizador_Fec_Actualizacion.
	''' </summary>
	Public Function Actualiza_Parametrizacion_Cadena() As Boolean

		Try

			Dim Modify As New TUpdate(Me._Transaccion.Conexion)

			With Modify
				.Table = "Autorizador_Servicio"
				.SetValue("Autorizador_Parametrizacion_Cadena", New TValue(Me._Cols.Autorizador_Param_Cadena))
				.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
				.Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Autorizador_Id))

				If .Execute Then

					' A successful Execute that affected no rows means no row had this key. For
					' example, an Autorizador_Id absent for the company gives RowAfected 0 and
					' returns False with "No hay datos".
					If .RowAfected <> 0 Then

						Return True

					Else

						_MsgError = "No hay datos"

						Return False

					End If

				Else

					Throw New Exception(.MSG_Error)

				End If


			End With

		Catch ex As Exception

			Metodos.Save_Msg(Me, ex.Message, ex.Source)
			_MsgError = ex.Message

			Return False
		End Try

	End Function

	''' <summary>
	''' This applies the same rule as GetNext_Identity, counting only ids from 1000 up within
	''' Col.Emp_Id. A maximum of 1004 gives 1005. Any failure is logged and also returns 1000,
	''' so callers cannot tell an error from a first identifier by the value alone.
	''' </summary>
	Public Function Consecutivo() As Long

		Try

			Dim Query As New TQuery(Me._Transaccion.Conexion)

			With Query

				.Selected(New TMax(New TField("A", "Autorizador_Id"), "Maximo"))

				.From(New TFrom("Autorizador_Servicio", "A", True))

				.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
				.Where(New TField("Autorizador_Id"), OperadoresFiltros.Mayor, New TValue(999))

				If .Open Then

					' MAX over no matching rows still returns one row, holding DBNull; that row,
					' like a result with no rows, falls through to 1000.
					If .RowCount > 0 AndAlso Not IsDBNull(.Data.Rows(0)("Maximo")) Then

						' This adds one to the highest id found from 1000 up, so a maximum of
						' 1010 yields 1011.
						Return CLng(.Data.Rows(0)("Maximo") + 1)

					Else

						Return 1000

					End If

				Else

					Throw New Exception(.MSG_Error)

				End If

			End With

		Catch ex As Exception

			Metodos.Save_Msg(Me, ex.Message, ex.Source)

			_MsgError = ex.Message

			Return 1000
		End Try

	End Function

	''' <summary>
	''' Expects every column read below to be present in Tables(0), which holds only for a table
	''' from ListKey. A column added here must also be added to ListKey's Selected list, or the Item
	''' lookup fails.
	''' </summary>
	Protected Overrides Sub Record_Load()

		' Initialize runs before the copy, so any property of _Cols not assigned below keeps its
		' initialized value and not one left from a previous record.
		Me._Cols.Initialize()

		With Me._Data.Tables(0).Rows(0)

			Me._Cols.Emp_Id = .Item("Emp_Id")
			Me._Cols.Autorizador_Id = .Item("Autorizador_Id")
			Me._Cols.Autorizador_Nombre = .Item("Autorizador_Nombre")
			Me._Cols.Autorizador_Nombre_Archivo = .Item("Autorizador_Nombre_Archivo")
			Me._Cols.Autorizador_FTP_URL = .Item("Autorizador_FTP_URL")
			Me._Cols.Autorizador_FTP_Directorio = .Item("Autorizador_FTP_Directorio")
			Me._Cols.Autorizador_FTP_Usuario = .Item("Autorizador_FTP_Usuario")
			Me._Cols.Autorizador_FTP_Clave = .Item("Autorizador_FTP_Clave")
			Me._Cols.Autorizador_Fec_Actualizacion = .Item("Autorizador_Fec_Actualizacion")
			Me._Cols.Autorizador_Terminal = .Item("Autorizador_Terminal")
			Me._Cols.Autorizador_URL = .Item("Autorizador_URL")
			Me._Cols.Autorizador_Usuario = .Item("Autorizador_Usuario")
			Me._Cols.Autorizador_Clave = .Item("Autorizador_Clave")
			Me._Cols.Autorizador_Llave = .Item("Autorizador_Llave")
			Me._Cols.Usuario_Id = .Item("Usuario_Id")
			Me._Cols.Autorizador_Estado = .Item("Autorizador_Estado")
			Me._Cols.Autorizador_Banco = .Item("Autorizador_Banco")
			Me._Cols.Autorizador_Agencia = .Item("Autorizador_Agencia")
			Me._Cols.Autorizador_Canal = .Item("Autorizador_Canal")
			Me._Cols.Autorizador_Param_Cadena = .Item("Autorizador_Parametrizacion_Cadena")
			Me._Cols.Autorizador_Conciliacion_Archivo = .Item("Autorizador_Conciliacion_Archivo")
			Me._Cols.Autorizador_Requiere_WebService = .Item("Autorizador_Requiere_WebService")
			Me._Cols.Autorizador_Requiere_Confirmacion = .Item("Autorizador_Requiere_Confirmacion")
			Me._Cols.Autorizador_Permite_Consulta_saldo = .Item("Autorizador_Permite_Consulta_saldo")
			Me._Cols.Autorizador_Codigo_SAP = .Item("Autorizador_Codigo_Interfaz")
			Me._Cols.Autorizador_TimeOut = .Item("Autorizador_TimeOut")
			Me._Cols.Autorizador_Intentos_TimeOut = .Item("Autorizador_Intentos_TimeOut")
			Me._Cols.Autorizador_Activa_Confirmacion_Recargas = .Item("Autorizador_Activa_Confirmacion_Recargas")
			Me._Cols.Autorizador_URL_Paquetes = .Item("Autorizador_URL_Paquetes")

		End With

	End Sub

	''' <summary>
	''' Only identifiers of 1000 and above are considered, so low identifiers never move the sequence.
	''' For example, with ids 3, 1001 and 1004 in the company, the maximum is 1004 and the
	''' method returns 1005. If no id is 1000 or above, MAX yields DBNull and 1000 is returned.
	''' </summary>
	Protected Overrides Function GetNext_Identity() As Long

		Dim Sql As New TQuery(Me._Transaccion.Conexion)

		With Sql
			.Selected(New TMax(New TField("A", "Autorizador_Id"), "Maximo"))
			.From(New TFrom("Autorizador_Servicio", "A", True))
			.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
			.Where(New TField("Autorizador_Id"), OperadoresFiltros.Mayor, New TValue(999))

			' This method has no Try, so an exception from building or opening the query reaches
			' the caller, whereas Consecutivo catches it. An Open that reports failure is logged
			' and returns 1000, the same value as an empty company.
			If .Open Then

				If IsDBNull(.Data.Rows(0)("Maximo")) Then

					Return 1000
				Else

					' Rows(0) is read without checking RowCount, which relies on the MAX query
					' always returning one row.
					Return CLng(.Data.Rows(0)("Maximo") + 1)

				End If

			Else

				Metodos.Save_Msg(Me, .MSG_Error, "GetNext_Identity")
				_MsgError = .MSG_Error

				Return 1000

			End If

		End With


	End Function
End Class
