' Manages coupon promotions stored in Promocion_Cupon and in their detail tables for articles,
' branches, clients and client types. Every statement is built with the query, insert, update and
' delete builders on the connection held by _Transaccion. The current promotion lives in _Cols
' (exposed as Col), and most methods take Emp_Id and Promocion_Cupon_Id from it, so callers load
' or set it (ListKey, Insert, Salvar_Localizacion) before calling the rest. Query results go into
' _Data.Tables(0), with _Eof marking an empty result, and most errors come back as a False or
' Nothing return plus _MsgError. Multi-step writes (Modify, Remove, Salvar_Localizacion,
' Insertar_Articulos_Asociados) run between BeginTransaction and Commit and call RollBack when any
' step fails.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.BITACORASQL
Imports Welvavex.Parametros

''' <summary>
''' Members not declared here, such as _Transaccion, _Data, _Eof and _MsgError, are the state shared
''' by all methods below: the connection and transaction, the last result set, the empty-result flag
''' and the last error text.
''' </summary>
Public Class TPromocionCupon
    Inherits TManagerTable

#Region "Declaraciones"

    ''' <summary>
    ''' The promotion record that keyed statements read Emp_Id and Promocion_Cupon_Id from; Insert
    ''' writes the new id back into it, ListKey fills it through Record_Load, and the listing
    ''' methods reset it with Initialize.
    ''' </summary>
    Dim _Cols As TRegPromocionCupon
    ''' <summary>
    ''' Collects the delete statements of one Remove call; Remove creates it fresh, and
    ''' EliminarDetallePromo writes into it, so that method depends on Remove having set it first.
    ''' </summary>
    Dim _Bitacora As TBitacoraSQL
    ''' <summary>
    ''' Set to Nothing at the start of Insertar_Articulos_Asociados and rebuilt as an empty
    ''' three-column table by Crear_Estructura_Ya_Asociados.
    ''' </summary>
    Dim _DsArticulos_Ya_Relacionados As DataSet

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Hands the connection to the base class and starts with an empty record, so _Cols is not
    ''' Nothing unless a caller assigns Nothing through Col.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegPromocionCupon
    End Sub

#End Region

#Region "Propiedades"

    ''' <summary>
    ''' Assigning a record here changes which promotion every method that reads keys from _Cols acts
    ''' on, including Modify, Remove and the article and branch helpers.
    ''' </summary>
    Public Property Col As TRegPromocionCupon
        Set(ByVal value As TRegPromocionCupon)
            _Cols = value
        End Set
        Get
            Return _Cols
        End Get
    End Property

#End Region

#Region "Metodos Generador"

    ''' <summary>
    ''' Creates the header row only, outside any transaction; article and branch links are added
    ''' later by their own methods. The id is written into _Cols before the insert, so after a True
    ''' return _Cols.Promocion_Cupon_Id holds the new key. Promocion_Fec_Actualizacion is stamped
    ''' with the current time.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim _Insert As New TInsert(_Transaccion.Conexion)
            ' Emp_Id must already be set, since the maximum is taken per company; if the id query
            ' fails, GetNext_Identity raises and this method's catch turns that into False.
            _Cols.Promocion_Cupon_Id = GetNext_Identity()
            _Insert.Table = "Promocion_Cupon"
            _Insert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            _Insert.Into("Promocion_Cupon_Id", New TValue(_Cols.Promocion_Cupon_Id))
            _Insert.Into("Promocion_Nombre", New TValue(_Cols.Nombre))
            _Insert.Into("Promocion_Cupon_Tipo", New TValue(_Cols.Cupon_Tipo))
            _Insert.Into("Promocion_Fecha_Inicio", New TValue(_Cols.Fecha_Inicio))
            _Insert.Into("Promocion_Fecha_Final", New TValue(_Cols.Fecha_Final))
            _Insert.Into("Promocion_Hora_Inicio", New TValue(_Cols.Hora_Inicio))
            _Insert.Into("Promocion_Hora_Final", New TValue(_Cols.Hora_Final))
            _Insert.Into("Promocion_Dia1", New TValue(_Cols.Dia1))
            _Insert.Into("Promocion_Dia2", New TValue(_Cols.Dia2))
            _Insert.Into("Promocion_Dia3", New TValue(_Cols.Dia3))
            _Insert.Into("Promocion_Dia4", New TValue(_Cols.Dia4))
            _Insert.Into("Promocion_Dia5", New TValue(_Cols.Dia5))
            _Insert.Into("Promocion_Dia6", New TValue(_Cols.Dia6))
            _Insert.Into("Promocion_Dia7", New TValue(_Cols.Dia7))
            _Insert.Into("Promocion_Aplica_Cliente", New TValue(_Cols.Promocion_Aplica_Cliente))
            _Insert.Into("Promocion_Aplica_Tipo_Cliente", New TValue(_Cols.Promocion_Aplica_Tipo_Cliente))
            _Insert.Into("Promocion_Fec_Actualizacion", New TValue(Now))
            ' On failure the builder's message is both logged through Save_Msg and kept in
            ' _MsgError for the caller.
            If _Insert.Execute Then
                Return True
            Else
                Save_Msg(Me, _Insert.MSG_Error, "Insert")
                _MsgError = _Insert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the header fields from _Cols inside a transaction; article, branch and client links
    ''' are not touched. A failure in Modificar_Detalle_Promocion becomes an exception so the inner
    ''' catch logs it, keeps the message and calls RollBack. The outer catch receives only what
    ''' escapes the inner one, such as an exception thrown by RollBack itself.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim ahora As Date
            Try
                ahora = Now
                _Transaccion.BeginTransaction()
                ' Modificar_Detalle_Promocion leaves its reason in _MsgError, which is raised here
                ' so Commit is skipped.
                If Not Modificar_Detalle_Promocion() Then Throw New Exception(_MsgError)
                _Transaccion.Commit()
                Return True
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                _Transaccion.RollBack()
                Return False
            End Try
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Records, for each article link of the current promotion, its Consecutivo under the table
    ''' name Promocion_Cupon_Articulo through TBitTablaBorrar, one insert per row. A blank or
    ''' whitespace-only pArticulo_Id widens it to every article of the promotion: "" records all
    ''' rows, "A01" only that article's rows. A Nothing argument makes Trim raise, which the catch
    ''' turns into False.
    ''' </summary>
    Private Function GuardarBitacoraArticuloBorrar(ByVal pArticulo_Id As String) As Boolean
        Dim _borrar As TBitTablaBorrar
        Dim _Qdetalle As TQuery
        Try
            '***Borrar la imagen de biatacora
            _borrar = New TBitTablaBorrar(_Transaccion.Conexion)
            _Qdetalle = New TQuery(_Transaccion.Conexion)
            _Qdetalle.Selected(New TField("Consecutivo"))
            _Qdetalle.From(New TFrom("Promocion_Cupon_Articulo", "A", True))
            _Qdetalle.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Qdetalle.Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Cupon_Id))
            If pArticulo_Id.Trim <> "" Then _Qdetalle.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
            If Not _Qdetalle.Open Then Throw New Exception(_Qdetalle.MSG_Error)
            ' The same _borrar object is reused; both fields are reassigned before every Insert,
            ' and the first failure stops the loop with the builder's message.
            For Each row As DataRow In _Qdetalle.Data.Rows
                _borrar.Col.Tabla_Nombre = "Promocion_Cupon_Articulo"
                _borrar.Col.Consecutivo = row.Item("Consecutivo")
                If Not _borrar.Insert Then Throw New Exception(_borrar.MSG_Error)
            Next
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same pattern for Promocion_Cupon_Cliente: zero or a negative pCliente_Id records every
    ''' client link of the promotion, while a positive id records only that client's rows.
    ''' </summary>
    Private Function GuardarBitacoraClienteBorrar(ByVal pCliente_Id As Integer) As Boolean
        Dim _borrar As TBitTablaBorrar
        Dim _Qdetalle2 As TQuery
        Try
            '***Borrar la Cliente de biatacora
            _borrar = New TBitTablaBorrar(_Transaccion.Conexion)
            _Qdetalle2 = New TQuery(_Transaccion.Conexion)
            _Qdetalle2.Selected(New TField("Consecutivo"))
            _Qdetalle2.From(New TFrom("Promocion_Cupon_Cliente", "A", True))
            _Qdetalle2.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Qdetalle2.Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Cupon_Id))
            If pCliente_Id > 0 Then _Qdetalle2.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(pCliente_Id))
            If Not _Qdetalle2.Open Then Throw New Exception(_Qdetalle2.MSG_Error)
            For Each row As DataRow In _Qdetalle2.Data.Rows
                _borrar.Col.Tabla_Nombre = "Promocion_Cupon_Cliente"
                _borrar.Col.Consecutivo = row.Item("Consecutivo")
                If Not _borrar.Insert Then Throw New Exception(_borrar.MSG_Error)
            Next
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same pattern for Promocion_Cupon_Tipo_Cliente: zero or below records every client-type link
    ''' of the promotion, a positive id only that type's rows.
    ''' </summary>
    Private Function GuardarBitacoraTipoClienteBorrar(ByVal pTipoCliente_Id As Integer) As Boolean
        Dim _borrar As TBitTablaBorrar
        Dim _Qdetalle2 As TQuery
        Try
            '***Borrar la Cliente de biatacora
            _borrar = New TBitTablaBorrar(_Transaccion.Conexion)
            _Qdetalle2 = New TQuery(_Transaccion.Conexion)
            _Qdetalle2.Selected(New TField("Consecutivo"))
            _Qdetalle2.From(New TFrom("Promocion_Cupon_Tipo_Cliente", "A", True))
            _Qdetalle2.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Qdetalle2.Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Cupon_Id))
            If pTipoCliente_Id > 0 Then _Qdetalle2.Where(New TField("A", "Tipo_Cliente_Id"), OperadoresFiltros.Igual, New TValue(pTipoCliente_Id))
            If Not _Qdetalle2.Open Then Throw New Exception(_Qdetalle2.MSG_Error)
            For Each row As DataRow In _Qdetalle2.Data.Rows
                _borrar.Col.Tabla_Nombre = "Promocion_Cupon_Tipo_Cliente"
                _borrar.Col.Consecutivo = row.Item("Consecutivo")
                If Not _borrar.Insert Then Throw New Exception(_borrar.MSG_Error)
            Next
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Records every row Remove is about to delete, in this order: articles, clients, client types,
    ''' branches and finally the header row. Each helper is called with its all-rows argument ("" or
    ''' 0). It has to run before EliminarDetallePromo deletes anything, because it reads the
    ''' Consecutivo values from rows that still exist.
    ''' </summary>
    Private Function GuardarBitacoraBorrar() As Boolean
        Dim _borrar As TBitTablaBorrar
        Dim _Qdetalle As TQuery
        Dim rowBorrar As DataRow
        Try
            ' Each helper stores its reason in _MsgError, which is raised here so nothing further
            ' is recorded once one table fails.
            If Not GuardarBitacoraArticuloBorrar("") Then Throw New Exception(_MsgError)
            If Not GuardarBitacoraClienteBorrar(0) Then Throw New Exception(_MsgError)
            If Not GuardarBitacoraTipoClienteBorrar(0) Then Throw New Exception(_MsgError)
            '***Borrar la imagen de biatacora
            _borrar = New TBitTablaBorrar(_Transaccion.Conexion)
            _Qdetalle = New TQuery(_Transaccion.Conexion)
            _Qdetalle.Selected(New TField("Consecutivo"))
            _Qdetalle.From(New TFrom("Promocion_Cupon_Sucursal", "A", True))
            _Qdetalle.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Qdetalle.Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Cupon_Id))
            If Not _Qdetalle.Open Then Throw New Exception(_Qdetalle.MSG_Error)
            For Each rowBorrar In _Qdetalle.Data.Rows
                _borrar.Col.Tabla_Nombre = "Promocion_Cupon_Sucursal"
                _borrar.Col.Consecutivo = rowBorrar.Item("Consecutivo")
                If Not _borrar.Insert Then Throw New Exception(_borrar.MSG_Error)
            Next

            ' The query object is cleared and rebuilt for the header table instead of creating a
            ' second one.
            _Qdetalle.Clear()
            _Qdetalle.Selected(New TField("Consecutivo"))
            _Qdetalle.From(New TFrom("Promocion_Cupon", "A", True))
            _Qdetalle.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Qdetalle.Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Cupon_Id))
            If Not _Qdetalle.Open Then Throw New Exception(_Qdetalle.MSG_Error)
            For Each row As DataRow In _Qdetalle.Data.Rows
                _borrar.Col.Tabla_Nombre = "Promocion_Cupon"
                _borrar.Col.Consecutivo = row.Item("Consecutivo")
                If Not _borrar.Insert Then Throw New Exception(_borrar.MSG_Error)
            Next
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the article, client, branch and client-type links of the current promotion, in that
    ''' order, reusing one caller-supplied TDelete between tables. After each successful delete its
    ''' statement text goes into _Bitacora, and only then is the builder cleared for the next table.
    ''' The first failing Execute returns False with the builder's message and leaves later tables
    ''' untouched; undoing the earlier deletes is left to the caller's transaction.
    ''' </summary>
    Public Function EliminarDetallePromo(ByVal _delete As TDelete) As Boolean
        Try
            'articulos
            _delete.Table = "Promocion_Cupon_Articulo"
            _delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _delete.Where(New TField("Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Cupon_Id))
            If Not _delete.Execute() Then
                _MsgError = _delete.MSG_Error
                Return False
            End If
            ' The SQL is read after Execute and before Clear, the only point where the builder
            ' still holds this table's statement.
            _Bitacora.Add("Promocion_Cupon_Articulo", _delete.SQL, _Cols.Emp_Id, 0, 0, 0, "")
            _delete.Clear()
            'clientes
            _delete.Table = "Promocion_Cupon_Cliente"
            _delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _delete.Where(New TField("Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Cupon_Id))
            If Not _delete.Execute() Then
                _MsgError = _delete.MSG_Error
                Return False
            End If
            _Bitacora.Add("Promocion_Cupon_Cliente", _delete.SQL, _Cols.Emp_Id, 0, 0, 0, "")
            _delete.Clear()
            'sucursales
            _delete.Table = "Promocion_Cupon_Sucursal"
            _delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _delete.Where(New TField("Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Cupon_Id))
            If Not _delete.Execute() Then
                _MsgError = _delete.MSG_Error
                Return False
            End If
            _Bitacora.Add("Promocion_Cupon_Sucursal", _delete.SQL, _Cols.Emp_Id, 0, 0, 0, "")
            _delete.Clear()
            'Tipos de clientes
            _delete.Table = "Promocion_Cupon_Tipo_Cliente"
            _delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _delete.Where(New TField("Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Cupon_Id))
            If Not _delete.Execute() Then
                _MsgError = _delete.MSG_Error
                Return False
            End If
            _Bitacora.Add("Promocion_Cupon_Tipo_Cliente", _delete.SQL, _Cols.Emp_Id, 0, 0, 0, "")
            _delete.Clear()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes a promotion entirely inside one transaction: create the log named after this class,
    ''' record the Consecutivo of every row, delete the detail tables, then the header, save the log
    ''' and commit. Detail rows go before the header row, and the log is filled while the rows still
    ''' exist. Any failing step raises, so the catch logs it, sets _MsgError and calls RollBack.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim _Delete As TDelete
            _Transaccion.BeginTransaction()
            ' A new log per call, so statements from an earlier Remove never carry over into this
            ' one.
            _Bitacora = New TBitacoraSQL
            _Bitacora.Concepto = Me.GetType.Name
            If Not GuardarBitacoraBorrar() Then Throw New Exception(_MsgError)
            ' The same TDelete is handed to EliminarDetallePromo and reused for the header; that
            ' method's final Clear leaves it ready for the table set just below.
            _Delete = New TDelete(_Transaccion.Conexion)
            If Not EliminarDetallePromo(_Delete) Then Throw New Exception(_MsgError)
            _Delete.Table = "Promocion_Cupon"
            _Delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Delete.Where(New TField("Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Cupon_Id))
            If Not _Delete.Execute Then
                Throw New Exception(_Delete.MSG_Error)
            End If
            ' The log is saved before the deletions are committed. If saving the log fails, the
            ' RollBack in the catch undoes the deletions.
            'Guardar Bitacora
            If Not _Bitacora.Guardar Then Throw New Exception(_Bitacora.MSG_Error)
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads one promotion by the Emp_Id and Promocion_Cupon_Id already in _Cols and copies its
    ''' columns back into _Cols through Record_Load. Zero rows still returns False, but with _Eof
    ''' True, "No hay datos" in _MsgError and _Cols reset. Callers therefore read _Eof to tell a
    ''' missing promotion from a failed query.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim qFrom As TQuery
            qFrom = New TQuery(_Transaccion.Conexion)
            ' The selected columns are exactly the names Record_Load reads, so a column added to
            ' one has to be added to the other.
            qFrom.Selected(New TField("A", "Emp_Id"))
            qFrom.Selected(New TField("A", "Promocion_Cupon_Id"))
            qFrom.Selected(New TField("A", "Promocion_Nombre"))
            qFrom.Selected(New TField("A", "Promocion_Cupon_Tipo"))
            qFrom.Selected(New TField("A", "Promocion_Fecha_Inicio"))
            qFrom.Selected(New TField("A", "Promocion_Fecha_Final"))
            qFrom.Selected(New TField("A", "Promocion_Hora_Inicio"))
            qFrom.Selected(New TField("A", "Promocion_Hora_Final"))
            qFrom.Selected(New TField("A", "Promocion_Dia1"))
            qFrom.Selected(New TField("A", "Promocion_Dia2"))
            qFrom.Selected(New TField("A", "Promocion_Dia3"))
            qFrom.Selected(New TField("A", "Promocion_Dia4"))
            qFrom.Selected(New TField("A", "Promocion_Dia5"))
            qFrom.Selected(New TField("A", "Promocion_Dia6"))
            qFrom.Selected(New TField("A", "Promocion_Dia7"))
            qFrom.Selected(New TField("A", "Promocion_Aplica_Cliente"))
            qFrom.Selected(New TField("A", "Promocion_Aplica_Tipo_Cliente"))
            qFrom.Selected(New TField("A", "Promocion_Fec_Actualizacion"))
            qFrom.From(New TFrom("Promocion_Cupon", "A", True))
            qFrom.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            qFrom.Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Cupon_Id))
            If qFrom.Open Then
                If qFrom.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads _Data.Tables(0).Rows(0), so this result has to be the
                    ' first table in _Data once it is added.
                    Clear()
                    _Data.Tables.Add(qFrom.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, qFrom.MSG_Error, "ListKey")
                _MsgError = qFrom.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fills _Data with a grid list of promotions for Param.Empresa, narrowed to one id (TParam.Id)
    ''' or a name pattern (TParam.Nombre); any other filter type lists all promotions of the
    ''' company. Unlike ListKey, an empty result still returns True with only _Eof set, and _Cols is
    ''' reset rather than loaded.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            ' Turns the numeric Promocion_Cupon_Tipo into text in column Tipo: 1 gives PORCENTAJE,
            ' 2 gives MONTO FIJO, and PIEZAS NO COBRADAS is the text passed when the case is
            ' built. Lista builds the same case, so a new type needs a branch in both places.
            Dim lTipo As TCase = New TCase(New TField("A", "Promocion_Cupon_Tipo"), New TValue("PIEZAS NO COBRADAS"), "Tipo")
            lTipo.AddWhen(New TValue(1), New TValue("PORCENTAJE"))
            lTipo.AddWhen(New TValue(2), New TValue("MONTO FIJO"))

            Dim Qry As TQuery = New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("A", "Promocion_Cupon_Id", "Id"))
            Qry.Selected(New TField("A", "Promocion_Nombre", "Nombre"))
            Qry.Selected(lTipo)
            ' Dates come back as text in ddMMyyyy form under Inicia and Finaliza, not as Date
            ' values; Lista selects the stored dates instead because it converts them with CDate.
            Qry.Selected(New TDateTOString(New TField("A", "Promocion_Fecha_Inicio"), FormatoFechas.ddMMyyyy, "Inicia"))
            Qry.Selected(New TDateTOString(New TField("A", "Promocion_Fecha_Final"), FormatoFechas.ddMMyyyy, "Finaliza"))
            Qry.From(New TFrom("Promocion_Cupon", "A", True))
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Id Then
                Qry.Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                ' The name filter uses the Parecido operator, where the id filter uses Igual.
                Qry.Where(New TField("A", "Promocion_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            If Qry.Open Then
                ' An empty list is still a success here; only _Eof tells the caller that nothing
                ' matched.
                _Eof = Qry.RowCount <= 0
                Clear()
                _Data.Tables.Add(Qry.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Qry.MSG_Error, "List")
                _MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds the branch tree for Param.Empresa through Obtener_Niveles, then checks
    ''' Promocion_Cupon_Sucursal for Param.Promocion once per branch row and sets Activo to True
    ''' where a link exists. A failed check is logged but the loop goes on, so True is returned even
    ''' when some rows could not be checked and were left False. With no branches (_Eof) it returns
    ''' True with an empty table.
    ''' </summary>
    Public Function Obtener_Localizacion(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Qry As TQuery

            ' When Obtener_Niveles fails, False is returned with its message already in _MsgError,
            ' and _Data is left as it was because Clear runs only on success there.
            If Me.Obtener_Niveles(Param) Then
                If Not _Eof Then
                    Qry = New TQuery(_Transaccion.Conexion)
                    ' Writing Activo works only because Obtener_Niveles made that column writable
                    ' after adding the table.
                    For Each _filaFiltrar As DataRow In _Data.Tables.Item(0).Rows
                        Try
                            Qry.Clear()
                            Qry.Selected(New TField("A", "Emp_Id"))
                            Qry.From(New TFrom("Promocion_Cupon_Sucursal", "A", True))
                            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                            ' Key Suc_id finds the Suc_Id column from Obtener_Niveles because
                            ' DataRow lookup by name falls back to a case-insensitive match.
                            Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_filaFiltrar.Item("Suc_id")))
                            Qry.Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(Param.Promocion))
                            If Qry.Open Then
                                If Qry.RowCount > 0 Then
                                    _filaFiltrar.Item("Activo") = True
                                End If
                            Else
                                ' An Open failure here is only logged; _MsgError keeps whatever it
                                ' held before.
                                Save_Msg(Me, Qry.MSG_Error, "ObtenerLocalizacion")
                            End If
                        Catch ex As Exception
                            Save_Msg(Me, ex.Message, ex.Source)
                            _MsgError = ex.Message
                        End Try
                    Next
                    'end del for
                End If
            Else
                Return False
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Saves which branches carry the promotion and stamps one timestamp, all in a single
    ''' transaction. Guardar_Sucursal_Promocion has to run first: it copies Emp_Id and Promocion_Id
    ''' from the first row of pDt into _Cols, and the two date updates that follow use those keys.
    ''' ahora is taken once so the header and all branch rows share one Promocion_Fec_Actualizacion.
    ''' An empty pDt makes Rows(0) raise, which ends in RollBack and False.
    ''' </summary>
    Public Function Salvar_Localizacion(ByVal pDt As DataTable) As Boolean
        Dim ahora As Date
        Try
            ahora = Now
            _Transaccion.BeginTransaction()
            If Not Guardar_Sucursal_Promocion(pDt, ahora) Then Throw New Exception(_MsgError)
            If Not Modificar_Fecha_Promocion(ahora) Then Throw New Exception(_MsgError)
            If Not Modificar_Sucursales_Promocion(ahora) Then Throw New Exception(_MsgError)
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

#End Region

#Region "Asociar articulos"

    Public Function Consultar_Articulos_Por_Asociar(ByVal Param As ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegArticulo)
        Try
            Dim _Lista As New List(Of WELVAVEX.AccesoTablas.TRegArticulo)
            Dim _Parametros As New TRegParamGenerales
            Dim _pgeneral As New TParametrosGeneral(Me._Transaccion.Conexion)
            ' If the general parameters do not load, _Parametros stays a freshly created record,
            ' and its SubNivelesCategoria still decides the joins below.
            If _pgeneral.Load Then
                _Parametros = _pgeneral.Param
            End If
            Dim _Qry As New TQuery(_Transaccion.Conexion)
            Dim join As TJoin = New TJoin(TTipoJoin.INNER, "SubCategoria_Articulo", "B1", True)
            Dim join2, join3, join4, join5, join6 As TJoin
            With join
                .Where(New TField("A1", "Emp_Id"), OperadoresFiltros.Igual, New TField("B1", "Emp_Id"))
                .Where(New TField("A1", "Categoria_Id"), OperadoresFiltros.Igual, New TField("B1", "Categoria_Id"))
            End With

            join2 = New TJoin(TTipoJoin.INNER, "SubCategoria2_Articulo", "C1", True)
            With join2
                .Where(New TField("C1", "Emp_Id"), OperadoresFiltros.Igual, New TField("B1", "Emp_Id"))
                .Where(New TField("C1", "Categoria_Id"), OperadoresFiltros.Igual, New TField("B1", "Categoria_Id"))
                .Where(New TField("C1", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("B1", "SubCategoria_Id"))
            End With

            join3 = New TJoin(TTipoJoin.INNER, "SubCategoria3_Articulo", "D1", True)
            With join3
                .Where(New TField("D1", "Emp_Id"), OperadoresFiltros.Igual, New TField("C1", "Emp_Id"))
                .Where(New TField("D1", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C1", "Categoria_Id"))
                .Where(New TField("D1", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria_Id"))
                .Where(New TField("D1", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria2_Id"))
            End With

            join4 = New TJoin(TTipoJoin.INNER, "SubCategoria4_Articulo", "E1", True)
            With join4
                .Where(New TField("E1", "Emp_Id"), OperadoresFiltros.Igual, New TField("D1", "Emp_Id"))
                .Where(New TField("E1", "Categoria_Id"), OperadoresFiltros.Igual, New TField("D1", "Categoria_Id"))
                .Where(New TField("E1", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria_Id"))
                .Where(New TField("E1", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria2_Id"))
                .Where(New TField("E1", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria3_Id"))
            End With

            join5 = New TJoin(TTipoJoin.INNER, "Articulo", "A", True)
            With join5
                ' Articulo is joined to the deepest category level in use. With
                ' SubNivelesCategoria = 3 it is matched to C1 on company, category, subcategory
                ' and subcategory 2. A value outside 2 to 5 adds no condition to this join.
                Select Case _Parametros.SubNivelesCategoria
                    Case 5
                        .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E1", "Emp_Id"))
                        .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("E1", "Categoria_Id"))
                        .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria_Id"))
                        .Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria2_Id"))
                        .Where(New TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria3_Id"))
                        .Where(New TField("A", "SubCategoria4_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria4_Id"))
                    Case 4
                        .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D1", "Emp_Id"))
                        .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("D1", "Categoria_Id"))
                        .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria_Id"))
                        .Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria2_Id"))
                        .Where(New TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria3_Id"))
                    Case 3
                        .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C1", "Emp_Id"))
                        .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C1", "Categoria_Id"))
                        .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria_Id"))
                        .Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria2_Id"))
                    Case 2
                        .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B1", "Emp_Id"))
                        .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("B1", "Categoria_Id"))
                        .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("B1", "SubCategoria_Id"))
                End Select
            End With
            join6 = New TJoin(TTipoJoin.INNER, "Articulo_x_Proveedor", "B", True)
            join6.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            _Qry.Selected(New TField("A", "Articulo_Id"))
            _Qry.Selected(New TField("A", "Emp_Id"))
            _Qry.Selected(New TField("A", "Articulo_Nombre"))
            _Qry.From(New TFrom("Categoria_Articulo", "A1", True))
            _Qry.From(join)
            ' join2 to join4 are added only up to the configured depth, which keeps join5's
            ' conditions pointing at aliases that are present; at depth 2 only A1 and B1 come
            ' before Articulo.
            If _Parametros.SubNivelesCategoria >= 3 Then _Qry.From(join2)
            If _Parametros.SubNivelesCategoria >= 4 Then _Qry.From(join3)
            If _Parametros.SubNivelesCategoria >= 5 Then _Qry.From(join4)
            _Qry.From(join5)
            _Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.Casas <> "Todas" Then
                _Qry.Where(New TField("A", "Casa_Id"), OperadoresFiltros.En, New TConjunto(Param.Casas))
            End If
            ' Param.Categorias holds Consecutivo values of the deepest level in use; at depth 4,
            ' for example, they are compared with D1.Consecutivo. A depth outside 2 to 5 applies
            ' no category filter.
            If Param.Categorias <> "Todas" Then
                Select Case _Parametros.SubNivelesCategoria
                    Case 5
                        _Qry.Where(New TField("E1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                    Case 4
                        _Qry.Where(New TField("D1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                    Case 3
                        _Qry.Where(New TField("C1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                    Case 2
                        _Qry.Where(New TField("B1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                End Select
            End If
            If Param.TipoFiltro = TParam.Nombre Then
                ' The field text includes "+ A.Articulo_Id", so the pattern is matched against
                ' name and id joined together and one search text can hit either.
                _Qry.Where(New TField("A", "Articulo_Nombre + A.Articulo_Id"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            _Qry.OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)
            ' Articulo_x_Proveedor is joined on Articulo_Id alone, so an article with several
            ' matching suppliers would come back once per supplier; Distinct collapses those
            ' repeats.
            If Param.Proveedores <> "Todos" Then
                _Qry.Distinct = True
                _Qry.From(join6)
                _Qry.Where(New TField("B", "Prov_Id"), OperadoresFiltros.En, New TConjunto(Param.Proveedores))
            End If
            _Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.Casas <> "Todas" Then
                _Qry.Where(New TField("A", "Casa_Id"), OperadoresFiltros.En, New TConjunto(Param.Casas))
            End If

            _Qry.Where(New TField("A", "Articulo_Servicio_Externo"), OperadoresFiltros.Diferente, New TValue(1))
            If _Qry.Open Then
                ' Each row becomes a TRegArticulo with only Articulo_Id and Nombre set.
                _Lista = (From _row In _Qry.Data.Rows
                         Select New TRegArticulo() With {.Articulo_Id = _row("Articulo_Id"), _
                                                         .Nombre = _row("Articulo_Nombre")}).ToList
            End If
            Return _Lista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista_Filtrar_Asociar")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Replaces the article list of the current promotion in one transaction. It deletes every
    ''' existing link, inserts one row per entry of _Data.Tables(0) with the same five values, then
    ''' stamps the header and branch rows with one shared time. _Data.Tables(0) must hold the chosen
    ''' articles in an "Id" column, the shape Consultar_Articulos_Asociados produces, and _Cols must
    ''' carry the promotion keys. A failure rolls everything back, so the old list survives a failed
    ''' save.
    ''' </summary>
    Public Function Insertar_Articulos_Asociados(ByVal pDescuento As Double, _
                                                 ByVal pPorcentaje As Double, _
                                                 ByVal pMonto As Double, _
                                                 ByVal pPiezasBase As Integer, _
                                                 ByVal pPiezasNoCobrar As Integer) As Boolean
        ' Insertamos los ids de los articulos seleccionados
        ' Ademas se actualiza la fecha de actualizacion de la promocion
        ' y de las sucursales que fueron seleccionadas
        Dim _ahora As Date
        Try
            _ahora = Now
            ' Cleared on every save; only Crear_Estructura_Ya_Asociados builds it again.
            _DsArticulos_Ya_Relacionados = Nothing
            _Transaccion.BeginTransaction()
            ' Removing before inserting means an article kept in the new selection ends up with
            ' one row, not a new row next to its old one.
            If Not Quitar_Articulos_Asociados() Then Throw New Exception(_MsgError)
            If Not Asociar_Articulos(_ahora, pDescuento, pPorcentaje, pMonto, pPiezasBase, pPiezasNoCobrar) Then Throw New Exception(_MsgError)
            If Not Modificar_Fecha_Promocion_Cupon(_ahora) Then Throw New Exception(_MsgError)
            If Not Modificar_Promocion_Sucursales(_ahora) Then Throw New Exception(_MsgError)
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the articles linked to promotion Param.Id of Param.Empresa, with their per-article
    ''' values, into _Data.Tables(0). Articulo_Info is joined through the where clause on company
    ''' and article, so a link whose article has no Articulo_Info row is left out. The article id is
    ''' aliased Id, the column Asociar_Articulos later reads. An empty result returns True with _Eof
    ''' set.
    ''' </summary>
    Public Function Consultar_Articulos_Asociados(ByVal Param As ParamFilter) As Boolean
        Try
            Dim _Qry As New TQuery(_Transaccion.Conexion)
            _Qry.Selected(New TField("A", "Articulo_Id", "Id"))
            _Qry.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            _Qry.Selected(New TField("A", "Promocion_Cupon_Descuento", "Descuento"))
            _Qry.Selected(New TField("A", "Promocion_Cupon_Porcentaje", "Porcentaje"))
            _Qry.Selected(New TField("A", "Promocion_Cupon_Monto", "Monto"))
            _Qry.Selected(New TField("A", "Promocion_Cupon_Piezas_Base", "Piezas_Base"))
            _Qry.Selected(New TField("A", "Promocion_Cupon_Piezas_Nocobradas", "Piezas_No_Cobradas"))

            _Qry.From(New TFrom("Promocion_Cupon_Articulo", "A", True))
            _Qry.From(New TFrom("Articulo_Info", "B", True))
            _Qry.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            _Qry.Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            _Qry.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            _Qry.Where(New TField("B", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
            If _Qry.Open Then
                _Eof = _Qry.RowCount <= 0
                Clear()
                _Data.Tables.Add(_Qry.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, _Qry.MSG_Error, "Consultar_Articulos_Asociados")
                _MsgError = _Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates the values of one article link and stamps it with the current time; company,
    ''' promotion and article keys all come from pDato, not _Cols, and no transaction is opened
    ''' here.
    ''' </summary>
    Public Function Actualizar_Datos_Articulos_Asociados(ByVal pDato As TRegPromoCuponArticulo) As Boolean
        Try
            Dim updt As New TUpdate(_Transaccion.Conexion)
            updt.Table = "Promocion_Cupon_Articulo"
            updt.SetValue("Promocion_Cupon_Descuento", New TValue(pDato.Descuento))
            updt.SetValue("Promocion_Cupon_Porcentaje", New TValue(pDato.Porcentaje))
            updt.SetValue("Promocion_Cupon_Monto", New TValue(pDato.Monto))
            updt.SetValue("Promocion_Cupon_Piezas_Base", New TValue(pDato.PiezaBase))
            updt.SetValue("Promocion_Cupon_Piezas_Nocobradas", New TValue(pDato.PiezaNoCobrada))
            updt.SetValue("Promocion_Fec_Actualizacion", New TValue(Now))
            updt.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pDato.Emp_Id))
            updt.Where(New TField("Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(pDato.Promocion_Id))
            updt.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pDato.Articulo_Id))
            If Not updt.Execute() Then Throw New Exception(updt.MSG_Error)
            If updt.Execute Then
                Return True
            Else
                Save_Msg(Me, updt.MSG_Error, "Modify")
                _MsgError = updt.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts a single article link from pDato without touching the others or opening a
    ''' transaction; failures are only put in _MsgError, not passed to Save_Msg.
    ''' </summary>
    Public Function Agregar_Articulo_Especifico_Promocion(ByVal pDato As TRegPromoCuponArticulo) As Boolean
        Try
            Dim insert As New TInsert(_Transaccion.Conexion)
            insert.Clear()
            insert.Table = "Promocion_Cupon_Articulo"
            insert.Into("Emp_id", New TValue(pDato.Emp_Id))
            insert.Into("Promocion_Cupon_Id", New TValue(pDato.Promocion_Id))
            insert.Into("Articulo_Id", New TValue(pDato.Articulo_Id))
            insert.Into("Promocion_Cupon_Descuento", New TValue(pDato.Descuento))
            insert.Into("Promocion_Cupon_Porcentaje", New TValue(pDato.Porcentaje))
            insert.Into("Promocion_Cupon_Monto", New TValue(pDato.Monto))
            insert.Into("Promocion_Cupon_Piezas_Base", New TValue(pDato.PiezaBase))
            insert.Into("Promocion_Cupon_Piezas_Nocobradas", New TValue(pDato.PiezaNoCobrada))
            insert.Into("Promocion_Fec_Actualizacion", New TValue(Now))
            If Not insert.Execute Then
                _MsgError = insert.MSG_Error
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Removes one article link: company and promotion come from _Cols while the article comes from
    ''' the argument, so _Cols must already point at the right promotion. An article id without a
    ''' link matches no rows.
    ''' </summary>
    Public Function Quitar_Articulo_Especifico_Promocion(ByVal pArticulo_Id As String) As Boolean
        Try
            Dim borrar As New TDelete(_Transaccion.Conexion)
            borrar.Table = "Promocion_Cupon_Articulo"
            borrar.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            borrar.Where(New TField("Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Cupon_Id))
            borrar.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))

            If borrar.Execute Then
                Return True
            Else
                _MsgError = borrar.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same filter and type labels as List, but returns the rows as TRegPromocionCupon objects
    ''' instead of filling _Data. Dates are selected as stored and converted with CDate; a DBNull
    ''' date makes CDate raise, and that or a failed Open ends in the catch, which returns Nothing.
    ''' An empty result gives an empty list.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegPromocionCupon)
        Try
            Dim _Lista As New List(Of TRegPromocionCupon)
            Dim lTipo As TCase = New TCase(New TField("A", "Promocion_Cupon_Tipo"), New TValue("PIEZAS NO COBRADAS"), "Tipo")
            lTipo.AddWhen(New TValue(1), New TValue("PORCENTAJE"))
            lTipo.AddWhen(New TValue(2), New TValue("MONTO FIJO"))

            Dim Qry As TQuery = New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("A", "Promocion_Cupon_Id", "Id"))
            Qry.Selected(New TField("A", "Promocion_Nombre", "Nombre"))
            Qry.Selected(lTipo)
            Qry.Selected(New TField("A", "Promocion_Fecha_Inicio", "Inicia"))
            Qry.Selected(New TField("A", "Promocion_Fecha_Final", "Finaliza"))
            Qry.From(New TFrom("Promocion_Cupon", "A", True))
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Id Then
                Qry.Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Qry.Where(New TField("A", "Promocion_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            If Qry.Open Then

                _Lista = (From _r In Qry.Data.Rows
                          Select New TRegPromocionCupon() With {.Promocion_Cupon_Id = _r("Id"), _
                                                                .Nombre = _r("Nombre"), _
                                                                .Fecha_Inicio = CDate(_r("Inicia")), _
                                                                .Fecha_Final = CDate(_r("Finaliza")), _
                                                                .Tipo = _r("Tipo")}).ToList
            Else
                Throw New Exception(Qry.MSG_Error)
            End If
            Return _Lista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
#End Region
    

#Region "Metodos Generador"

    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into _Cols after resetting it. Only ListKey selects
    ''' all these column names, so running it after List or Obtener_Niveles would raise at the first
    ''' name the table lacks; it also needs at least one row, which ListKey checks first.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Promocion_Cupon_Id = .Item("Promocion_Cupon_Id")
            _Cols.Nombre = .Item("Promocion_Nombre")
            _Cols.Cupon_Tipo = .Item("Promocion_Cupon_Tipo")
            _Cols.Fecha_Inicio = .Item("Promocion_Fecha_Inicio")
            _Cols.Fecha_Final = .Item("Promocion_Fecha_Final")
            _Cols.Hora_Inicio = .Item("Promocion_Hora_Inicio")
            _Cols.Hora_Final = .Item("Promocion_Hora_Final")
            _Cols.Dia1 = .Item("Promocion_Dia1")
            _Cols.Dia2 = .Item("Promocion_Dia2")
            _Cols.Dia3 = .Item("Promocion_Dia3")
            _Cols.Dia4 = .Item("Promocion_Dia4")
            _Cols.Dia5 = .Item("Promocion_Dia5")
            _Cols.Dia6 = .Item("Promocion_Dia6")
            _Cols.Dia7 = .Item("Promocion_Dia7")
            _Cols.Promocion_Aplica_Cliente = .Item("Promocion_Aplica_Cliente")
            _Cols.Promocion_Aplica_Tipo_Cliente = .Item("Promocion_Aplica_Tipo_Cliente")
            _Cols.Fec_Actualizacion = .Item("Promocion_Fec_Actualizacion")
        End With
    End Sub
    ''' <summary>
    ''' Computes the next id as the largest Promocion_Cupon_Id of the company plus one. A company
    ''' whose highest id is 7 gets 8, and one with no promotions, where Maximo comes back as DBNull,
    ''' gets 1. There is no try here, so a failed query raises to the caller, and Insert catches it.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim qry As New TQuery(_Transaccion.Conexion)
        qry.Selected(New TMax(New TField("A", "Promocion_Cupon_Id"), "Maximo"))
        qry.From(New TFrom("Promocion_Cupon", "A", True))
        qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

        If qry.Open Then
            If (IsDBNull(qry.Data.Rows(0).Item("Maximo"))) Then
                Return 1
            Else
                Return qry.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(qry.MSG_Error)
        End If
    End Function
#End Region

#Region "Metodos Localizacion"

    ''' <summary>
    ''' Lists every branch of the company with its three location levels. Empresa, Nivel1, Nivel2,
    ''' Nivel3 and Sucursal are joined through where conditions on their shared keys. Level or
    ''' branch ids of 0 or below are left out, and only branches whose Suc_CEDI equals Param.EsCedi
    ''' are kept. Rows are ordered by company, level and branch names, and each gets a constant
    ''' Activo of False for Obtener_Localizacion to switch on.
    ''' </summary>
    Protected Function Obtener_Niveles(ByVal Param As ParamFilter) As Boolean
        Dim Qry As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

        'Seleccionamos los datos
        Qry.Selected(New TField("A", "Emp_Id"))
        Qry.Selected(New TField("A", "Emp_Nombre"))
        Qry.Selected(New TField("B", "Nivel1_Id"))
        Qry.Selected(New TField("B", "Nivel1_Nombre"))
        Qry.Selected(New TField("C", "Nivel2_Id"))
        Qry.Selected(New TField("C", "Nivel2_Nombre"))
        Qry.Selected(New TField("D", "Nivel3_Id"))
        Qry.Selected(New TField("D", "Nivel3_Nombre"))
        Qry.Selected(New TField("E", "Suc_Id"))
        Qry.Selected(New TField("E", "Suc_Nombre"))
        Qry.Selected(New TValue(False, "Activo"))

        Qry.From(New TFrom("Empresa", "A", True))
        Qry.From(New TFrom("Nivel1", "B", True))
        Qry.From(New TFrom("Nivel2", "C", True))
        Qry.From(New TFrom("Nivel3", "D", True))
        Qry.From(New TFrom("Sucursal", "E", True))

        Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
        Qry.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        Qry.Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Mayor, New TValue(0))
        Qry.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
        Qry.Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("B", "Nivel1_Id"))
        Qry.Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Mayor, New TValue(0))
        Qry.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
        Qry.Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))
        Qry.Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_Id"))
        Qry.Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Mayor, New TValue(0))
        Qry.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
        Qry.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
        ' Param.EsCedi decides whether CEDI branches or the others are listed; one call never
        ' returns both kinds.
        Qry.Where(New TField("E", "Suc_CEDI"), OperadoresFiltros.Igual, New TValue(Param.EsCedi))
        Qry.Where(New TField("E", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_Id"))
        Qry.Where(New TField("E", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel2_Id"))
        Qry.Where(New TField("E", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel3_Id"))

        Qry.OrdenBy(New TField("A", "Emp_Nombre"), TipoOrden.Ascendente)
        Qry.OrdenBy(New TField("B", "Nivel1_Nombre"), TipoOrden.Ascendente)
        Qry.OrdenBy(New TField("C", "Nivel2_Nombre"), TipoOrden.Ascendente)
        Qry.OrdenBy(New TField("D", "Nivel3_Nombre"), TipoOrden.Ascendente)
        Qry.OrdenBy(New TField("E", "Suc_Nombre"), TipoOrden.Ascendente)


        If Qry.Open Then
            _Eof = Qry.RowCount <= 0
            Clear()
            _Data.Tables.Add(Qry.Data)
            ' Activo is made writable so Obtener_Localizacion and callers can set it per row; this
            ' has to come after the table is added to _Data.
            _Data.Tables(0).Columns.Item("Activo").ReadOnly = False
            _MsgError = ""
            _Cols.Initialize()
            Return True
        Else
            Save_Msg(Me, Qry.MSG_Error, "ObtenerNiveles")
            _MsgError = Qry.MSG_Error
            Return False
        End If
    End Function
    ''' <summary>
    ''' Brings Promocion_Cupon_Sucursal in line with pDt: rows with Activo True are inserted when
    ''' not yet linked, and rows with Activo False are deleted whether linked or not. Keys come from
    ''' the first row only and go into _Cols, so every row is treated as belonging to the same
    ''' company and promotion. pDt needs Emp_Id, Promocion_Id, Suc_Id and Activo columns; a DBNull
    ''' in Suc_Id or Activo fails the conversion and returns False.
    ''' </summary>
    Private Function Guardar_Sucursal_Promocion(ByVal pDt As DataTable, ByVal pFecha_Act As Date) As Boolean
        Try
            Dim row As DataRow
            Dim i As Integer = 0
            Dim _Suc_Id As Integer = 0
            Dim _Activo As Boolean = False
            _Cols.Emp_Id = pDt.Rows(0).Item("Emp_Id")
            _Cols.Promocion_Cupon_Id = pDt.Rows(0).Item("Promocion_Id")
            For Each row In pDt.Rows
                ' Rows are read by index i rather than through row; i advances once per pass of
                ' the For Each, so both point at the same row.
                _Suc_Id = pDt.Rows.Item(i).Item("Suc_Id")
                _Activo = pDt.Rows.Item(i).Item("Activo")
                i += 1
                If _Activo Then
                    'si activo verificar si ya esta en tabla, si no, insertar
                    If Not Me.EstaPromocionAsociadoSucursal(_Cols.Emp_Id, _Suc_Id, _Cols.Promocion_Cupon_Id) Then
                        ' InsertarPromocionXSucursal and BorrarPromocionXSucursal set _MsgError and
                        ' raise their errors, so the loop stops and this function returns False.
                        Me.InsertarPromocionXSucursal(_Cols.Emp_Id, _Suc_Id, _Cols.Promocion_Cupon_Id)
                    End If
                Else
                    'si inactivo eliminarla si esta en tabla
                    Me.BorrarPromocionXSucursal(_Cols.Emp_Id, _Suc_Id, _Cols.Promocion_Cupon_Id)
                End If
            Next
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Stamps the header's Promocion_Fec_Actualizacion with the time chosen by Salvar_Localizacion,
    ''' using the keys Guardar_Sucursal_Promocion has just put into _Cols.
    ''' </summary>
    Private Function Modificar_Fecha_Promocion(ByVal pFecha_Act As Date) As Boolean
        Try
            Dim updt As New TUpdate(_Transaccion.Conexion)
            updt.Table = "Promocion_Cupon"
            updt.SetValue("Promocion_Fec_Actualizacion", New TValue(pFecha_Act))
            updt.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            updt.Where(New TField("Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Cupon_Id))
            If updt.Execute Then
                Return True
            Else
                _MsgError = updt.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Stamps every branch link of the promotion with the same time, including rows
    ''' InsertarPromocionXSucursal has just written with Now, so they all end with one value.
    ''' </summary>
    Private Function Modificar_Sucursales_Promocion(ByVal pFecha_Act As Date) As Boolean
        Try
            Dim updt As New TUpdate(_Transaccion.Conexion)
            updt.Table = "Promocion_Cupon_Sucursal"
            updt.SetValue("Promocion_Fec_Actualizacion", New TValue(pFecha_Act))
            updt.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            updt.Where(New TField("Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Cupon_Id))
            If updt.Execute Then
                Return True
            Else
                _MsgError = updt.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' True only when the branch is already linked to the promotion. Failures are raised to the caller.
    ''' </summary>
    Private Function EstaPromocionAsociadoSucursal(ByVal pEmpId As Integer, ByVal pSucId As Integer, ByVal pPromId As Integer) As Boolean
        ' The catch rethrows with a bare Throw, which keeps the original exception and its stack
        ' trace for the caller.
        Try
            Dim qry As New TQuery(_Transaccion.Conexion)
            qry.Selected(New TField("A", "Promocion_Cupon_Id"))
            qry.From(New TFrom("Promocion_Cupon_Sucursal", "A", True))
            qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpId))
            qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucId))
            qry.Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(pPromId))

            ' When Open fails, the error is raised, so the caller does not take the branch as
            ' unlinked.
            If qry.Open Then
                If qry.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Throw New Exception(qry.MSG_Error)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds one branch link stamped with Now; under Salvar_Localizacion that stamp is then replaced
    ''' by the shared time. _MsgError is set before rethrowing, and Guardar_Sucursal_Promocion's
    ''' catch copies the same text from the exception.
    ''' </summary>
    Private Sub InsertarPromocionXSucursal(ByVal pEmpId As Integer, ByVal pSucId As Integer, ByVal pPromId As Integer)
        Try
            Dim qry As New TInsert(_Transaccion.Conexion)
            qry.Table = "Promocion_Cupon_Sucursal"
            qry.Into("Emp_Id", New TValue(pEmpId))
            qry.Into("Promocion_Cupon_Id", New TValue(pPromId))
            qry.Into("Suc_Id", New TValue(pSucId))
            qry.Into("Promocion_Fec_Actualizacion", New TValue(Now))
            If Not qry.Execute() Then
                Throw New Exception(qry.MSG_Error)
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the link for one branch; it is called for every inactive row, so a branch that was
    ''' never linked just matches no rows.
    ''' </summary>
    Private Sub BorrarPromocionXSucursal(ByVal pEmpId As Integer, ByVal pSucId As Integer, ByVal pPromId As Integer)
        Try
            Dim qry As New TDelete(_Transaccion.Conexion)
            qry.Table = "Promocion_Cupon_Sucursal"
            qry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpId))
            qry.Where(New TField("Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(pPromId))
            qry.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucId))
            If Not qry.Execute() Then
                Throw New Exception(qry.MSG_Error)
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Throw
        End Try
    End Sub
#End Region

#Region "Metodos privados Para Articulos"

    ''' <summary>
    ''' Checks whether pArticuloId may join the current promotion. It finds the company's other
    ''' promotions that meet the two date condition pairs, then looks for the article in each one's
    ''' links, returning False at the first promotion that has it, with that promotion's id and name
    ''' joined by "-" in pPromo. pPromo is ByRef and rewritten for each promotion examined, so after
    ''' True it holds the last one checked, or is unchanged if none matched.
    ''' </summary>
    Private Function Se_Puede_Agregar(ByVal pArticuloId As String, ByVal pFecha_Inicial As String, ByVal pFecha_Final As String, ByRef pPromo As String) As Boolean
        Try
            '' La idea es obtener los articulos de las promociones dadas 
            '' y que el articulo elegido no este entre esos articulos
            Dim _Pro_id As Integer = 0 ' id de la promo para evaluar si el articulo ya se encuentra
            Dim qFrom As New TQuery(_Transaccion.Conexion)
            Dim qArt As New TQuery(_Transaccion.Conexion)
            'consultar las promociones ya asociadas
            With qFrom
                .Selected(New TField("A", "Promocion_Cupon_Id"))
                .Selected(New TConcat("A", "Promocion_Cupon_Id", "A", "Promocion_Nombre", "Promocion", "-"))
                .From(New TFrom("Promocion_Cupon", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField(_Cols.Emp_Id))
                .Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Diferente, New TField(_Cols.Promocion_Cupon_Id))
                'fechas se encuentre inicio entre la fecha de otras promociones
                .WhereOR( _
                          New TWhere( _
                            New TField("A", "Promocion_Fecha_Inicio"), _
                            OperadoresFiltros.MenorOIgual, _
                            New TValue(pFecha_Inicial) _
                        ), _
                          New TWhere( _
                            New TField("A", "Promocion_Fecha_Final"), _
                            OperadoresFiltros.MayorOIgual, _
                            New TValue(pFecha_Inicial) _
                        ) _
                        )
                ' parentesis
                .WhereOR( _
                          New TWhere( _
                            New TField("A", "Promocion_Fecha_Inicio"), _
                             OperadoresFiltros.MenorOIgual, _
                            New TValue(pFecha_Final) _
                        ), _
                          New TWhere( _
                            New TField("A", "Promocion_Fecha_Final"), _
                            OperadoresFiltros.MayorOIgual, _
                            New TValue(pFecha_Final) _
                        ) _
                        )
            End With

            ' A failed promotion query returns False, so an unanswered date check refuses the
            ' article rather than allowing it.
            If qFrom.Open Then
                If qFrom.RowCount > 0 Then
                    ' si hay datos verificar los articulos de las promociones ya asociadas
                    For Each r As DataRow In qFrom.Data.Rows
                        _Pro_id = r.Item("Promocion_Cupon_Id")
                        pPromo = r.Item("Promocion")
                        'Consulta del articulo a buscar
                        With qArt
                            .Clear()
                            .Selected(New TField("A", "Articulo_id"))
                            .From(New TFrom("Promocion_Cupon_Articulo", "A", True))
                            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            .Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Pro_id))
                            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticuloId))

                        End With
                        If qArt.Open Then
                            If qArt.RowCount > 0 Then
                                ' Ya se encuentra el articulo en una de las promociones dadas
                                Return False
                            End If
                        Else
                            ' Problema de conexion
                            _MsgError = qArt.MSG_Error
                            Return False
                        End If
                    Next
                End If
                ' No hay promociones o el articulo no esta en ellas
                Return True
            Else
                ' Problemas de conexio para obtener las promociones ya asociadas
                _MsgError = qFrom.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes every article link of the current promotion. There is no try here, so a builder
    ''' exception goes to the caller; Insertar_Articulos_Asociados catches it and rolls back.
    ''' </summary>
    Private Function Quitar_Articulos_Asociados() As Boolean
        ' Quitamos los anteriormente asociados
        Dim delt As New TDelete(_Transaccion.Conexion)
        delt.Table = "Promocion_Cupon_Articulo"
        delt.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        delt.Where(New TField("Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Cupon_Id))
        If delt.Execute Then
            Return True
        Else
            _MsgError = delt.MSG_Error
            Return False
        End If
    End Function
    ''' <summary>
    ''' Deletes every client link of the current promotion by the keys in _Cols; like the article
    ''' version, it lets exceptions reach the caller instead of catching them.
    ''' </summary>
    Private Function Quitar_Clientes_Asociados() As Boolean
        ' Quitamos los anteriormente asociados
        Dim delt As New TDelete(_Transaccion.Conexion)
        delt.Table = "Promocion_Cupon_Cliente"
        delt.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        delt.Where(New TField("Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Cupon_Id))
        If delt.Execute Then
            Return True
        Else
            _MsgError = delt.MSG_Error
            Return False
        End If
    End Function
    ''' <summary>
    ''' Deletes every client-type link of the current promotion by the keys in _Cols, reporting a
    ''' failed Execute through _MsgError and letting exceptions reach the caller.
    ''' </summary>
    Private Function Quitar_Tipos_Clientes_Asociados() As Boolean
        ' Quitamos los anteriormente asociados
        Dim delt As New TDelete(_Transaccion.Conexion)
        delt.Table = "Promocion_Cupon_Tipo_Cliente"
        delt.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        delt.Where(New TField("Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Cupon_Id))
        If delt.Execute Then
            Return True
        Else
            _MsgError = delt.MSG_Error
            Return False
        End If
    End Function
    ''' <summary>
    ''' Replaces _DsArticulos_Ya_Relacionados with a new DataSet holding one empty table of three
    ''' text columns: Promocion, Id and Nombre.
    ''' </summary>
    Private Sub Crear_Estructura_Ya_Asociados()
        'creamos la estructura del DataTable nuevo
        _DsArticulos_Ya_Relacionados = New DataSet
        Dim dt As New DataTable
        dt.Columns.Add("Promocion", Type.GetType("System.String"))
        dt.Columns.Add("Id", Type.GetType("System.String"))        ' cod.art
        dt.Columns.Add("Nombre", Type.GetType("System.String"))    ' nom.art     
        _DsArticulos_Ya_Relacionados.Tables.Add(dt)
    End Sub
    ''' <summary>
    ''' Returns False with a user message when an article of the current promotion is already linked
    ''' to another company promotion that meets the date conditions built from _Cols.Fecha_Inicio
    ''' and _Cols.Fecha_Final. It fetches the other promotions, then this promotion's articles, then
    ''' checks each article against each of them. With 3 promotions and 20 articles that is 3 list
    ''' queries and up to 60 article checks.
    ''' </summary>
    Private Function Es_Valido_Actualizar() As Boolean
        Try
            Dim rw As DataRow = Nothing

            Dim qArt As New TQuery(_Transaccion.Conexion)
            Dim qPromos As New TQuery(_Transaccion.Conexion)
            Dim qArtEsp As New TQuery(_Transaccion.Conexion)

            With qPromos
                .Selected(New TField("A", "Promocion_Cupon_Id"))
                .From(New TFrom("Promocion_Cupon", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField(_Cols.Emp_Id))
                .Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Diferente, New TField(_Cols.Promocion_Cupon_Id))
                'fechas se encuentre inicio entre la fecha de otras promociones
                .WhereOR( _
                           New TWhere( _
                             New TField("A", "Promocion_Fecha_Inicio"), _
                             OperadoresFiltros.MenorOIgual, _
                             New TValue(_Cols.Fecha_Inicio) _
                         ), _
                           New TWhere( _
                             New TField("A", "Promocion_Fecha_Final"), _
                             OperadoresFiltros.MayorOIgual, _
                             New TValue(_Cols.Fecha_Inicio) _
                         ), True _
                         )
                ' parentesis
                .WhereOR( _
                          New TWhere( _
                            New TField("A", "Promocion_Fecha_Inicio"), _
                            OperadoresFiltros.MenorOIgual, _
                            New TValue(_Cols.Fecha_Final) _
                        ), _
                          New TWhere( _
                            New TField("A", "Promocion_Fecha_Final"), _
                            OperadoresFiltros.MayorOIgual, _
                            New TValue(_Cols.Fecha_Final) _
                        ) _
                        )
            End With

            If qPromos.Open Then
                If qPromos.RowCount > 0 Then
                    ''Se encuentra una promocion que incluye las fechas dadas ahora debemos verificar que
                    ''que los articulos no coicidan
                    For Each r1 As DataRow In qPromos.Data.Rows
                        ' hacer esto para cada Promocion
                        'obtener los articulos asociados para ellas:
                        With qArt
                            .Clear()
                            .Selected(New TField("Articulo_Id"))
                            .From(New TFrom("Promocion_Cupon_Articulo", True))
                            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            ' The articles listed come from this promotion, via _Cols; r1 supplies
                            ' the other promotion only in the inner check below.
                            .Where(New TField("Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Cupon_Id))
                        End With

                        If qArt.Open Then
                            If qArt.RowCount > 0 Then
                                For Each r2 As DataRow In qArt.Data.Rows
                                    ' en esta parte verificar si el articulo es igual a algun otro de las demas promociones
                                    With qArtEsp
                                        .Clear()
                                        .Selected(New TField("A", "Articulo_id"))
                                        .From(New TFrom("Promocion_Cupon_Articulo", "A", True))
                                        .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                                        .Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(r1.Item("Promocion_Cupon_Id")))
                                        .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(r2.Item("Articulo_Id")))
                                    End With
                                    If qArtEsp.Open Then
                                        ' One shared article is enough to refuse the whole update,
                                        ' and the message does not say which article or promotion
                                        ' it was.
                                        If qArtEsp.RowCount > 0 Then
                                            ' ya hay articulo con esas promociones
                                            _MsgError = "Existen artículos que ya tiene una promoción asignada dentro del rango de fechas establecido, no se puede continuar con la actualización."
                                            Return False
                                        End If
                                    Else
                                        _MsgError = qArtEsp.MSG_Error
                                        Return False
                                    End If
                                Next
                            End If
                        End If
                    Next

                Else
                    ' No hay promociones entonces no hay conflicto
                    Return True
                End If
            Else
                _MsgError = qPromos.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts one link per row of _Data.Tables(0), taking the article from column Id and giving
    ''' every row the same discount, percentage, amount, base pieces, unpaid pieces and timestamp.
    ''' The first failed insert returns False, and rows already inserted are left to the caller's
    ''' RollBack. An empty table inserts nothing and returns True, so saving an empty selection
    ''' leaves the promotion with no articles.
    ''' </summary>
    Private Function Asociar_Articulos(ByVal pFecha_Act As Date, _
                                       ByVal pDescuento As Double, _
                                       ByVal pPorcentaje As Double, _
                                       ByVal pMonto As Double, _
                                       ByVal pPiezasBase As Integer, _
                                       ByVal pPiezasNoCobrar As Integer) As Boolean
        Try
            Dim inst As New TInsert(_Transaccion.Conexion)
            Dim r As DataRow = Nothing
            For Each r In _Data.Tables(0).Rows
                ' inst is cleared and rebuilt for each row, so one builder serves the whole loop.
                inst.Clear()
                inst.Table = "Promocion_Cupon_Articulo"
                inst.Into("Emp_id", New TValue(_Cols.Emp_Id))
                inst.Into("Promocion_Cupon_Id", New TValue(_Cols.Promocion_Cupon_Id))
                inst.Into("Articulo_Id", New TValue(r.Item("Id")))
                inst.Into("Promocion_Cupon_Descuento", New TValue(pDescuento))
                inst.Into("Promocion_Cupon_Porcentaje", New TValue(pPorcentaje))
                inst.Into("Promocion_Cupon_Monto", New TValue(pMonto))
                inst.Into("Promocion_Cupon_Piezas_Base", New TValue(pPiezasBase))
                inst.Into("Promocion_Cupon_Piezas_Nocobradas", New TValue(pPiezasNoCobrar))
                inst.Into("Promocion_Fec_Actualizacion", New TValue(pFecha_Act))
                If Not inst.Execute Then
                    _MsgError = inst.MSG_Error
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Stamps the header row with the time chosen by Insertar_Articulos_Asociados, so the header
    ''' shows when its article list last changed.
    ''' </summary>
    Private Function Modificar_Fecha_Promocion_Cupon(ByVal pFecha_Act As Date) As Boolean
        Try
            Dim updt As New TUpdate(_Transaccion.Conexion)
            updt.Table = "Promocion_Cupon"
            updt.SetValue("Promocion_Fec_Actualizacion", New TValue(pFecha_Act))
            updt.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            updt.Where(New TField("Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Cupon_Id))
            If updt.Execute Then
                Return True
            Else
                _MsgError = updt.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Stamps all branch links of the promotion with the same time as the header after an article
    ''' save.
    ''' </summary>
    Private Function Modificar_Promocion_Sucursales(ByVal pFecha_Act As Date) As Boolean
        Try
            Dim updt As New TUpdate(_Transaccion.Conexion)
            updt.Table = "Promocion_Cupon_Sucursal"
            updt.SetValue("Promocion_Fec_Actualizacion", New TValue(pFecha_Act))
            updt.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            updt.Where(New TField("Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Cupon_Id))
            If updt.Execute Then
                Return True
            Else
                _MsgError = updt.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Metodos privados"

    ''' <summary>
    ''' Writes every editable header column from _Cols, with Emp_Id and Promocion_Cupon_Id used only
    ''' in the where clause, so the keys cannot change through this update. The update time is taken
    ''' from Now here rather than passed in.
    ''' </summary>
    Private Function Modificar_Detalle_Promocion() As Boolean
        Try
            Dim updt As New TUpdate(_Transaccion.Conexion)
            updt.Table = "Promocion_Cupon"
            updt.SetValue("Promocion_Nombre", New TValue(_Cols.Nombre))
            updt.SetValue("Promocion_Cupon_Tipo", New TValue(_Cols.Cupon_Tipo))
            updt.SetValue("Promocion_Fecha_Inicio", New TValue(_Cols.Fecha_Inicio))
            updt.SetValue("Promocion_Fecha_Final", New TValue(_Cols.Fecha_Final))
            updt.SetValue("Promocion_Hora_Inicio", New TValue(_Cols.Hora_Inicio))
            updt.SetValue("Promocion_Hora_Final", New TValue(_Cols.Hora_Final))
            updt.SetValue("Promocion_Dia1", New TValue(_Cols.Dia1))
            updt.SetValue("Promocion_Dia2", New TValue(_Cols.Dia2))
            updt.SetValue("Promocion_Dia3", New TValue(_Cols.Dia3))
            updt.SetValue("Promocion_Dia4", New TValue(_Cols.Dia4))
            updt.SetValue("Promocion_Dia5", New TValue(_Cols.Dia5))
            updt.SetValue("Promocion_Dia6", New TValue(_Cols.Dia6))
            updt.SetValue("Promocion_Dia7", New TValue(_Cols.Dia7))
            updt.SetValue("Promocion_Aplica_Cliente", New TValue(_Cols.Promocion_Aplica_Cliente))
            updt.SetValue("Promocion_Aplica_Tipo_Cliente", New TValue(_Cols.Promocion_Aplica_Tipo_Cliente))
            updt.SetValue("Promocion_Fec_Actualizacion", New TValue(Now))
            updt.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            updt.Where(New TField("Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Cupon_Id))
            If updt.Execute Then
                Return True
            Else
                Save_Msg(Me, updt.MSG_Error, "Modificar_Detalle_Promocion")
                _MsgError = updt.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Modificar_Detalle_Promocion")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes only the header row of the current promotion, leaving every detail table untouched.
    ''' </summary>
    Private Function Borrar_Detalle() As Boolean
        Try
            Dim dlt As New TDelete(_Transaccion.Conexion)
            dlt.Table = "Promocion_Cupon"
            dlt.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            dlt.Where(New TField("Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Cupon_Id))
            If dlt.Execute Then
                Return True
            Else
                Save_Msg(Me, dlt.MSG_Error, "Borrar_Detalle")
                _MsgError = dlt.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes every branch link of the current promotion by the keys in _Cols, reporting failures
    ''' through _MsgError only.
    ''' </summary>
    Private Function Borrar_Sucursales_Asociadas() As Boolean
        Try
            Dim dlt As New TDelete(_Transaccion.Conexion)
            dlt.Table = "Promocion_Cupon_Sucursal"
            dlt.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            dlt.Where(New TField("Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Cupon_Id))
            If dlt.Execute Then
                Return True
            Else
                _MsgError = dlt.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
