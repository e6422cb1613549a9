' Keeps one issuer record of the Emisor table in a TRegEmisor buffer and runs insert, update,
' delete and lookup statements built from it through the WELVAVEX query classes on the main
' connection. Callers fill Col, then call Insert, Modify, Remove or ListKey, which all key on
' IdEmisor; Exists instead matches on NumIdentificacion. ListKey copies the row it finds back into
' Col through Record_Load, while Lista returns a separate list of records. Each method reports
' success as a Boolean (Lista as Nothing), logs failures through Save_Msg and leaves the error
' text in MSG_Error.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TEmisor_FE

	'=== Funciones Generadas
	Private _Cols As WELVAVEX.AccesoTablas.TRegEmisor
	''' <summary>
	''' Result set shared across calls: ListKey clears it before adding its table, while List adds a
	''' table without clearing.
	''' </summary>
	Protected _Data As New DataSet
	''' <summary>
	''' Connection used by every statement in this class.
	''' </summary>
	Protected _Conexion As Acceso_Generico
	Protected _MsgError As String
	''' <summary>
	''' Built from the second constructor argument, separate from the connection in _Conexion.
	''' </summary>
	Private _TransaccionLDCOM As TTransaction

	''' <summary>
	''' The first connection runs all Emisor statements; the second only feeds the TTransaction
	''' object.
	''' </summary>
	Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico, pConexionLDCOM As Acceso_Generico)
		_Conexion = pConexion
		_TransaccionLDCOM = New TTransaction(pConexionLDCOM)
		_Cols = New WELVAVEX.AccesoTablas.TRegEmisor
		_MsgError = ""
	End Sub

	''' <summary>
	''' Holds the tables loaded by ListKey and List; Record_Load reads the first row of its first
	''' table.
	''' </summary>
	Public Property Data As DataSet
		Get
			Return _Data
		End Get
		Set(value As DataSet)
			_Data = value
		End Set
	End Property

	''' <summary>
	''' Text of the last failure; List clears it on success, but the other methods leave an older
	''' message in place when they succeed.
	''' </summary>
	Public ReadOnly Property MSG_Error As String
		Get
			Return _MsgError
		End Get
	End Property

	''' <summary>
	''' Callers set the key or field values here before calling a method, and read the loaded values
	''' afterwards.
	''' </summary>
	Public Property Col As WELVAVEX.AccesoTablas.TRegEmisor
		Get
			Return _Cols
		End Get
		Set(value As WELVAVEX.AccesoTablas.TRegEmisor)
			_Cols = value
		End Set
	End Property

	''' <summary>
	''' Adds a new Emisor row from Col with a freshly computed IdEmisor, which is also written back
	''' into Col.
	''' </summary>
	Public Function Insert() As Boolean
		Try
			Dim Query As New TInsert(_Conexion)
			' Runs before the insert; if reading the maximum fails, GetNext_Identity throws and
			' the Catch below returns False.
			_Cols.IdEmisor = GetNext_Identity()

			Query.Table = "Emisor"

			Query.Into("IdEmisor", New TValue(_Cols.IdEmisor))
			Query.Into("NumIdentificacion", New TValue(_Cols.NumIdentificacion))
			Query.Into("TipoIdentificacion", New TValue(_Cols.TipoIdentificacion))
			Query.Into("NombreComercial", New TValue(_Cols.NombreComercial))
			Query.Into("NumeroAreaTel", New TValue(_Cols.NumeroAreaTel))
			Query.Into("NumeroTel", New TValue(_Cols.NumeroTel))
			Query.Into("NumeroAreaFax", New TValue(_Cols.NumeroAreaFax))
			Query.Into("NumeroFax", New TValue(_Cols.NumeroFax))
			Query.Into("CorreoElectronico", New TValue(_Cols.CorreoElectronico))
			Query.Into("IdProvincia", New TValue(_Cols.IdProvincia))
			Query.Into("IdCanton", New TValue(_Cols.IdCanton))
			Query.Into("IdDistrito", New TValue(_Cols.IdDistrito))
			Query.Into("IdBarrio", New TValue(_Cols.IdBarrio))
			Query.Into("OtrasSenas", New TValue(_Cols.OtrasSenas))
			Query.Into("Nombre", New TValue(_Cols.Nombre))
			Query.Into("NombreCertificado", New TValue(_Cols.NombreCertificado))
			Query.Into("PinCertificado", New TValue(_Cols.PinCertificado))
			Query.Into("IndActivo", New TValue(_Cols.IndActivo))
			Query.Into("UsuarioATV", New TValue(_Cols.UsuarioATV))
			Query.Into("ClaveATV", New TValue(_Cols.ClaveATV))
			Query.Into("Logo", New TValue(_Cols.Logo))
			Query.Into("Pais", New TValue(_Cols.Pais))
			Query.Into("PaginaWeb", New TValue(_Cols.PaginaWeb))
			' Wrapped in TField, like column names, rather than TValue, so GETDATE() goes into the
			' statement as written for the database to evaluate.
			Query.Into("Fec_Actualizacion", New TField("GETDATE()"))
			' On failure the query's own error text is logged under this method's name and copied
			' into MSG_Error.
			If Query.Execute Then
				Return True
			Else
				Save_Msg(Me, Query.MSG_Error, "Insert")
				_MsgError = Query.MSG_Error
				Return False
			End If
		Catch ex As Exception
			Save_Msg(Me, ex.Message, "Insert")
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Writes every column of Col except IdEmisor, which only selects the row through the Where
	''' clause, so Col.IdEmisor must already hold an existing key.
	''' </summary>
	Public Function Modify() As Boolean
		Try
			Dim Query As New TUpdate(_Conexion)
			Query.Table = "Emisor"

			With Query
				.SetValue("NumIdentificacion", New TValue(_Cols.NumIdentificacion))
				.SetValue("TipoIdentificacion", New TValue(_Cols.TipoIdentificacion))
				.SetValue("NombreComercial", New TValue(_Cols.NombreComercial))
				.SetValue("NumeroAreaTel", New TValue(_Cols.NumeroAreaTel))
				.SetValue("NumeroTel", New TValue(_Cols.NumeroTel))
				.SetValue("NumeroAreaFax", New TValue(_Cols.NumeroAreaFax))
				.SetValue("NumeroFax", New TValue(_Cols.NumeroFax))
				.SetValue("CorreoElectronico", New TValue(_Cols.CorreoElectronico))
				.SetValue("IdProvincia", New TValue(_Cols.IdProvincia))
				.SetValue("IdCanton", New TValue(_Cols.IdCanton))
				.SetValue("IdDistrito", New TValue(_Cols.IdDistrito))
				.SetValue("IdBarrio", New TValue(_Cols.IdBarrio))
				.SetValue("OtrasSenas", New TValue(_Cols.OtrasSenas))
				.SetValue("Nombre", New TValue(_Cols.Nombre))
				.SetValue("NombreCertificado", New TValue(_Cols.NombreCertificado))
				.SetValue("PinCertificado", New TValue(_Cols.PinCertificado))
				.SetValue("IndActivo", New TValue(_Cols.IndActivo))
				.SetValue("UsuarioATV", New TValue(_Cols.UsuarioATV))
				.SetValue("ClaveATV", New TValue(_Cols.ClaveATV))
				.SetValue("Logo", New TValue(_Cols.Logo))
				.SetValue("Pais", New TValue(_Cols.Pais))
				.SetValue("PaginaWeb", New TValue(_Cols.PaginaWeb))
				.SetValue("Fec_Actualizacion", New TField("GETDATE()"))

				' Only the row whose IdEmisor equals Col.IdEmisor is changed.
				.Where(New TField("IdEmisor"), OperadoresFiltros.Igual, New TValue(_Cols.IdEmisor))
			End With

			If Query.Execute Then
				Return True
			Else
				Save_Msg(Me, Query.MSG_Error, "Modify")
				_MsgError = Query.MSG_Error
				Return False
			End If
		Catch ex As Exception
			Save_Msg(Me, ex.Message, "Modify")
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Deletes the Emisor row whose IdEmisor equals Col.IdEmisor; no other field of Col is used.
	''' </summary>
	Public Function Remove() As Boolean
		Try
			Dim Query As New TDelete(_Conexion)
			Query.Table = "Emisor"

			Query.Where(New TField("IdEmisor"), OperadoresFiltros.Igual, New TValue(_Cols.IdEmisor))

			If Query.Execute Then
				Return True
			Else
				Save_Msg(Me, Query.MSG_Error, "Remove")
				_MsgError = Query.MSG_Error
				Return False
			End If
		Catch ex As Exception
			Save_Msg(Me, ex.Message, "Remove")
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Looks up the row matching Col.IdEmisor and, when found, replaces Data's tables with the
	''' result and loads it into Col.
	''' </summary>
	Public Function ListKey() As Boolean
		Try
			'Carga los campos de llave en la columnas
			Dim Query As New TQuery(_Conexion)
			Query.Selected(New TField("A", "IdEmisor"))
			Query.Selected(New TField("A", "NumIdentificacion"))
			Query.Selected(New TField("A", "TipoIdentificacion"))
			Query.Selected(New TField("A", "NombreComercial"))
			Query.Selected(New TField("A", "NumeroAreaTel"))
			Query.Selected(New TField("A", "NumeroTel"))
			Query.Selected(New TField("A", "NumeroAreaFax"))
			Query.Selected(New TField("A", "NumeroFax"))
			Query.Selected(New TField("A", "CorreoElectronico"))
			Query.Selected(New TField("A", "IdProvincia"))
			Query.Selected(New TField("A", "IdCanton"))
			Query.Selected(New TField("A", "IdDistrito"))
			Query.Selected(New TField("A", "IdBarrio"))
			Query.Selected(New TField("A", "OtrasSenas"))
			Query.Selected(New TField("A", "Nombre"))
			Query.Selected(New TField("A", "NombreCertificado"))
			Query.Selected(New TField("A", "PinCertificado"))
			Query.Selected(New TField("A", "IndActivo"))
			Query.Selected(New TField("A", "UsuarioATV"))
			Query.Selected(New TField("A", "ClaveATV"))
			Query.Selected(New TField("A", "Logo"))
			Query.Selected(New TField("A", "Pais"))
			Query.Selected(New TField("A", "PaginaWeb"))
			Query.From(New TFrom("Emisor", "A", True))

			Query.Where(New TField("A", "IdEmisor"), OperadoresFiltros.Igual, New TValue(_Cols.IdEmisor))

			If Query.Open Then
				' No matching row is treated as a failure: the exception is thrown with
				' Query.MSG_Error as its text and caught below, so the method returns False.
				If Query.RowCount > 0 Then
					' Clearing first keeps the result at index 0, which Record_Load reads.
					_Data.Tables.Clear()
					_Data.Tables.Add(Query.Data)
					Record_Load()
					Return True
				Else
					Throw New Exception(Query.MSG_Error)
				End If
			Else
				Throw New Exception(Query.MSG_Error)
			End If

		Catch ex As Exception
			Save_Msg(Me, ex.Message, "ListKey")
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Matches on NumIdentificacion, not IdEmisor, and only reports whether a row exists; neither
	''' Col nor Data is changed.
	''' </summary>
	Public Function Exists() As Boolean
		Try
			'Carga los campos de llave en la columnas
			Dim Query As New TQuery(_Conexion)
			Query.Selected(New TField("A", "IdEmisor"))
			Query.Selected(New TField("A", "Nombre"))
			Query.Selected(New TField("A", "TipoIdentificacion"))
			Query.Selected(New TField("A", "NumIdentificacion"))
			Query.Selected(New TField("A", "Pais"))
			Query.Selected(New TField("A", "NombreComercial"))
			Query.Selected(New TField("A", "IdProvincia"))
			Query.Selected(New TField("A", "IdCanton"))
			Query.Selected(New TField("A", "IdDistrito"))
			Query.Selected(New TField("A", "IdBarrio"))
			Query.Selected(New TField("A", "OtrasSenas"))
			Query.Selected(New TField("A", "NumeroAreaTel"))
			Query.Selected(New TField("A", "NumeroTel"))
			Query.Selected(New TField("A", "NumeroAreaFax"))
			Query.Selected(New TField("A", "NumeroFax"))
			Query.Selected(New TField("A", "CorreoElectronico"))
			Query.From(New TFrom("Emisor", "A", True))

			Query.Where(New TField("A", "NumIdentificacion"), OperadoresFiltros.Igual, New TValue(_Cols.NumIdentificacion))

			' A failed query and a missing match both return False. A failure is logged and its
			' text is kept in MSG_Error.
			If Query.Open Then
				If Query.RowCount > 0 Then
					Return True
				Else
					Return False
				End If
			Else
				Save_Msg(Me, Query.MSG_Error, "Exists")
				_MsgError = Query.MSG_Error
				Return False
			End If

		Catch ex As Exception
			' Exceptions are logged and their text is kept in MSG_Error.
			Save_Msg(Me, ex.Message, "Exists")
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Reads from the Receptor table, not Emisor, taking the rows whose IdEmisor equals
	''' Col.IdEmisor; the filter argument is not read.
	''' </summary>
	Public Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
		Try
			'Carga los campos de llave en la columnas
			Dim Query As New TQuery(_Conexion)
			Query.Selected(New TField("A", "Id"))
			Query.Selected(New TField("A", "Nombre"))
			Query.Selected(New TField("A", "TipoIdentificacion"))
			Query.Selected(New TField("A", "NumIdentificacion"))
			Query.Selected(New TField("A", "NumIdentificacionExtranjero"))
			Query.Selected(New TField("A", "NombreComercial"))
			Query.Selected(New TField("A", "IdProvincia"))
			Query.Selected(New TField("A", "IdCanton"))
			Query.Selected(New TField("A", "IdDistrito"))
			Query.Selected(New TField("A", "IdBarrio"))
			Query.Selected(New TField("A", "OtrasSenas"))
			Query.Selected(New TField("A", "CodigoPaisTel"))
			Query.Selected(New TField("A", "NumeroTel"))
			Query.Selected(New TField("A", "CodigoPaisFax"))
			Query.Selected(New TField("A", "NumeroFax"))
			Query.Selected(New TField("A", "CorreoElectronico"))
			Query.From(New TFrom("Receptor", "A", True))

			Query.Where(New TField("A", "IdEmisor"), OperadoresFiltros.Igual, New TValue(_Cols.IdEmisor))


			If Query.Open() Then
				' The result is added next to any tables already in Data, so after earlier calls
				' it is not at index 0.
				_Data.Tables.Add(Query.Data)
				_MsgError = ""
				' Col is reset after loading, so its IdEmisor no longer holds the key used for
				' this query.
				_Cols.Initialize()
				Return True
			Else
				Save_Msg(Me, Query.MSG_Error, "List")
				_MsgError = Query.MSG_Error
				Return False
			End If
		Catch ex As Exception
			Save_Msg(Me, ex.Message, "List")
			_MsgError = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Returns every Emisor row as a new TRegEmisor, or only those matched by name when the filter
	''' asks for it; returns Nothing on any failure.
	''' </summary>
	Public Function Lista(ByVal pParam As ParamFilter) As List(Of TRegEmisor)
		Try
			'Carga los campos de llave en la columna
			Dim Query As New TQuery(_Conexion)
			Query.Selected(New TField("A", "IdEmisor"))
			Query.Selected(New TField("A", "NumIdentificacion"))
			Query.Selected(New TField("A", "TipoIdentificacion"))
			Query.Selected(New TField("A", "NombreComercial"))
			Query.Selected(New TField("A", "NumeroAreaTel"))
			Query.Selected(New TField("A", "NumeroTel"))
			Query.Selected(New TField("A", "NumeroAreaFax"))
			Query.Selected(New TField("A", "NumeroFax"))
			Query.Selected(New TField("A", "CorreoElectronico"))
			Query.Selected(New TField("A", "IdProvincia"))
			Query.Selected(New TField("A", "IdCanton"))
			Query.Selected(New TField("A", "IdDistrito"))
			Query.Selected(New TField("A", "IdBarrio"))
			Query.Selected(New TField("A", "OtrasSenas"))
			Query.Selected(New TField("A", "Nombre"))
			Query.Selected(New TField("A", "NombreCertificado"))
			Query.Selected(New TField("A", "PinCertificado"))
			Query.Selected(New TField("A", "IndActivo"))
			Query.Selected(New TField("A", "UsuarioATV"))
			Query.Selected(New TField("A", "ClaveATV"))
			Query.Selected(New TField("A", "Logo"))
			Query.Selected(New TField("A", "Pais"))
			Query.Selected(New TField("A", "PaginaWeb"))
			Query.From(New TFrom("Emisor", "A", True))

			' For any other TipoFiltro no Where clause is added, so every row is returned.
			If pParam.TipoFiltro = TParam.Nombre Then
				Query.Where(New TField("A", "Nombre"), OperadoresFiltros.Parecido, New TConjunto(pParam.Nombre))
			End If

			' Rows come back sorted by Nombre in ascending order.
			Query.OrdenBy(New TField("A", "Nombre"), TipoOrden.Ascendente)

			If Query.Open Then
				' Each row becomes a new TRegEmisor, so Col and Data stay unchanged; an empty
				' result gives an empty list, not Nothing.
				Dim _ret = (From A In Query.Data.Rows Select New TRegEmisor With {.IdEmisor = A("IdEmisor"),
					.NumIdentificacion = A("NumIdentificacion"),
					.TipoIdentificacion = A("TipoIdentificacion"),
					.NombreComercial = A("NombreComercial"),
					.NumeroAreaTel = A("NumeroAreaTel"),
					.NumeroTel = A("NumeroTel"),
					.NumeroAreaFax = A("NumeroAreaFax"),
					.NumeroFax = A("NumeroFax"),
					.CorreoElectronico = A("CorreoElectronico"),
					.IdProvincia = A("IdProvincia"),
					.IdCanton = A("IdCanton"),
					.IdDistrito = A("IdDistrito"),
					.IdBarrio = A("IdBarrio"),
					.OtrasSenas = A("OtrasSenas"),
					.Nombre = A("Nombre"),
					.NombreCertificado = A("NombreCertificado"),
					.PinCertificado = A("PinCertificado"),
					.IndActivo = A("IndActivo"),
					.UsuarioATV = A("UsuarioATV"),
					.ClaveATV = A("ClaveATV"),
					.Logo = A("Logo"),
					.Pais = A("Pais"),
					.PaginaWeb = A("PaginaWeb")}).ToList
				Return _ret
			Else
				' Thrown so the Catch below logs the error under "Lista" and returns Nothing.
				Throw New Exception(Query.MSG_Error)
			End If
		Catch ex As Exception
			Save_Msg(Me, ex.Message, "Lista")
			_MsgError = ex.Message
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Copies the first row of Data's first table into Col; callers must make sure a table with at
	''' least one row is at index 0, as ListKey does.
	''' </summary>
	Protected Sub Record_Load()
		' Resets Col first so no value from an earlier record is left behind.
		_Cols.Initialize()

		Dim Row As DataRow = _Data.Tables(0).Rows(0)
		_Cols.IdEmisor = Row("IdEmisor")
		_Cols.NumIdentificacion = Row("NumIdentificacion")
		_Cols.TipoIdentificacion = Row("TipoIdentificacion")
		_Cols.NombreComercial = Row("NombreComercial")
		_Cols.NumeroAreaTel = Row("NumeroAreaTel")
		_Cols.NumeroTel = Row("NumeroTel")
		_Cols.NumeroAreaFax = Row("NumeroAreaFax")
		_Cols.NumeroFax = Row("NumeroFax")
		_Cols.CorreoElectronico = Row("CorreoElectronico")
		_Cols.IdProvincia = Row("IdProvincia")
		_Cols.IdCanton = Row("IdCanton")
		_Cols.IdDistrito = Row("IdDistrito")
		_Cols.IdBarrio = Row("IdBarrio")
		_Cols.OtrasSenas = Row("OtrasSenas")
		_Cols.Nombre = Row("Nombre")
		_Cols.NombreCertificado = Row("NombreCertificado")
		_Cols.PinCertificado = Row("PinCertificado")
		_Cols.IndActivo = Row("IndActivo")
		_Cols.UsuarioATV = Row("UsuarioATV")
		_Cols.ClaveATV = Row("ClaveATV")
		_Cols.Logo = Row("Logo")
		_Cols.Pais = Row("Pais")
		_Cols.PaginaWeb = Row("PaginaWeb")


		'Release variables
		Row = Nothing
	End Sub

	'Metodo para obtener el siguiente consecutivo
	Protected Function GetNext_Identity() As Long
		' The next key is the table's current maximum IdEmisor plus one, read in a separate query
		' before the insert.
		Dim myQuery As New TQuery(_Conexion)

		' MAX over the whole table, returned in a column named "Maximo".
		myQuery.Selected(New TMax(New TField("A", "IdEmisor"), "Maximo"))
		myQuery.From(New TFrom("Emisor", "A", True))

		If myQuery.Open Then
			' On an empty table MAX yields NULL, so numbering starts at 1.
			If IsDBNull(myQuery.Data.Rows(0).Item("Maximo")) Then
				GetNext_Identity = 1
			Else
				' For example, if the highest IdEmisor is 41, the new row gets 42.
				GetNext_Identity = myQuery.Data.Rows(0).Item("Maximo") + 1
			End If
		Else
			' Throws instead of returning a value, leaving the caller's Catch to log the error and
			' report it.
			Throw New Exception(myQuery.MSG_Error)
		End If
	End Function
End Class
