' Manages news items in the Noticias table, per company, and their links to branches in
' Noticias_x_Sucursal. Every statement is built with the WELVAVEX.AccesoDatos query objects over
' _Transaccion.Conexion. The current record lives in _Cols: callers set its key fields before
' Insert, Modify, Remove or ListKey, ListKey loads it back through Record_Load, and List and
' ObtenerNiveles reset it. Row sets go into the inherited _Data DataSet, while Lista and
' Lista_Localizacion return typed lists instead. Apart from GetNext_Identity, Record_Load and
' ObtenerNiveles, each method catches failures, returns False or Nothing, stores the message in
' _MsgError and logs it through Save_Msg.
Imports WELVAVEX.AccesoTablas
Public Class TNoticias
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Current record. Its Emp_id and Noticias_id form the key used by Modify, Remove and ListKey,
    ''' and Emp_id scopes GetNext_Identity. Emp_id, Suc_Id and Fecha_Inicial are the inputs of the
    ''' Listado_Noticias_X_Sucursal methods.
    ''' </summary>
    Private _Cols As TRegNoticias = New TRegNoticias
    ''' <summary>
    ''' The setter replaces the record from which every later call reads its key and field values.
    ''' </summary>
    Public Property Col As TRegNoticias
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegNoticias)
            _Cols = value
        End Set
    End Property

#Region " Constructores "

    ''' <summary>
    ''' The connection goes to TManagerTable. Every method here builds its commands on
    ''' _Transaccion.Conexion, which this class uses but does not declare.
    ''' </summary>
    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

#End Region

#Region " Metodos Basicos "

    ''' <summary>
    ''' Writes _Cols as a new row. Emp_id must be set beforehand, because GetNext_Identity computes
    ''' the new id within that company. Any failure, including one raised by GetNext_Identity,
    ''' returns False with the reason in _MsgError.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            Dim Insertar As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

            ' The new id is stored in _Cols before the insert runs, so after a successful call the
            ' caller reads the assigned key from Col. For example, if the company's highest id is
            ' 7, the row gets 8. If the insert then fails, _Cols keeps that id anyway.
            _Cols.Noticias_id = GetNext_Identity()
            Insertar.Table = "Noticias"

            Insertar.Into("Emp_id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
            Insertar.Into("Noticias_id", New WELVAVEX.AccesoDatos.TValue(_Cols.Noticias_id))
            Insertar.Into("Noticias_Descripcion", New WELVAVEX.AccesoDatos.TValue(_Cols.Descripcion))
            Insertar.Into("Noticias_Activo", New WELVAVEX.AccesoDatos.TValue(_Cols.Activo))
            Insertar.Into("Noticias_Fecha_Inicial", New WELVAVEX.AccesoDatos.TValue(_Cols.Fecha_Inicial))
            Insertar.Into("Noticias_Fecha_Final", New WELVAVEX.AccesoDatos.TValue(_Cols.Fecha_Final))
            ' The last-update stamp comes from this machine's clock through Now, not from the
            ' database.
            Insertar.Into("Fec_Ult_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

            If Insertar.Execute Then

                Return True


            End If
            ' Reached only when Execute returned False; the label passed to Save_Msg names the
            ' operation in the log.
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Insertar.MSG_Error, "Insert")
            _MsgError = Insertar.MSG_Error
            Return False
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Updates the description, the active flag and both dates of the row matching _Cols.Emp_id and
    ''' _Cols.Noticias_id. The key columns appear only in the WHERE clause, so this method cannot
    ''' change them.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim Update As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            Update.Table = "Noticias"

            Update.SetValue("Noticias_Descripcion", New WELVAVEX.AccesoDatos.TValue(_Cols.Descripcion))
            Update.SetValue("Noticias_Activo", New WELVAVEX.AccesoDatos.TValue(_Cols.Activo))
            Update.SetValue("Noticias_Fecha_Inicial", New WELVAVEX.AccesoDatos.TValue(_Cols.Fecha_Inicial))
            Update.SetValue("Noticias_Fecha_Final", New WELVAVEX.AccesoDatos.TValue(_Cols.Fecha_Final))
            Update.SetValue("Fec_Ult_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

            ' Both key parts are needed. GetNext_Identity numbers ids per company, so filtering by
            ' Noticias_id alone would also match the same id in other companies.
            Update.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
            Update.Where(New WELVAVEX.AccesoDatos.TField("Noticias_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Noticias_id))

            If Update.Execute Then
                Return True
            End If
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Update.MSG_Error, "Update")
            _MsgError = Update.MSG_Error
            Return False
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the Noticias row with the company and id held in _Cols. This method issues no
    ''' statement against Noticias_x_Sucursal.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try

            Dim Delete As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)

            Delete.Table = "Noticias"

            Delete.Where(New AccesoDatos.TField("Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
            Delete.Where(New AccesoDatos.TField("Noticias_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Noticias_id))

            If Delete.Execute Then
                Return True
            End If
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Delete.MSG_Error, "Remove")
            _MsgError = Delete.MSG_Error
            Return False


        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads one news item by the key in _Cols into _Data and then into _Cols. It returns True only
    ''' when a row was found. Zero rows set _Eof, put No hay datos in _MsgError, reset _Cols and
    ''' return False. A query error leaves _Eof unchanged, so callers can tell not-found from
    ''' failure through _Eof.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            Query.Selected(New AccesoDatos.TField("A", "Emp_id"))
            Query.Selected(New AccesoDatos.TField("A", "Noticias_id"))
            Query.Selected(New AccesoDatos.TField("A", "Noticias_Descripcion"))
            Query.Selected(New AccesoDatos.TField("A", "Noticias_Activo"))
            Query.Selected(New AccesoDatos.TField("A", "Noticias_Fecha_Inicial"))
            Query.Selected(New AccesoDatos.TField("A", "Noticias_Fecha_Final"))
            Query.Selected(New AccesoDatos.TField("A", "Fec_Ult_Actualizacion"))

            Query.From(New AccesoDatos.TFrom("Noticias", "A", True))

            Query.Where(New AccesoDatos.TField("A", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
            Query.Where(New AccesoDatos.TField("A", "Noticias_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Noticias_id))

            If Query.Open Then
                If Query.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the result is added so that the result becomes
                    ' _Data.Tables(0), which Record_Load reads. The RowCount check above
                    ' guarantees the Rows(0) that Record_Load needs.
                    Clear()
                    _Data.Tables.Add(Query.Data)
                    Record_Load()
                    Return True
                End If
                _Eof = True
                _MsgError = "No hay datos"
                _Cols.Initialize()
                Return False
            End If

            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "ListKey")
            _MsgError = Query.MSG_Error
            Return False
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Fills _Data with the news of Param.Empresa, shaped by Param.TipoFiltro. Unlike ListKey, it
    ''' returns True even for zero rows and signals emptiness through _Eof. It also resets _Cols
    ''' instead of loading a record into it.
    ''' </summary>
    Public Overrides Function List(Param As AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            ' Only the ClaveForanea mode adds the active flag, both dates and the update time
            ' (aliased Actualizacion), placed ahead of Id and Noticia.
            If Param.TipoFiltro = TParam.ClaveForanea Then

                Query.Selected(New AccesoDatos.TField("A", "Noticias_Activo"))
                Query.Selected(New AccesoDatos.TField("A", "Noticias_Fecha_Inicial"))
                Query.Selected(New AccesoDatos.TField("A", "Noticias_Fecha_Final"))
                Query.Selected(New AccesoDatos.TField("A", "Fec_Ult_Actualizacion", "Actualizacion"))

            End If

            Query.Selected(New AccesoDatos.TField("A", "Noticias_id", "Id"))

            ' ClaveForanea returns the full description. Every other mode wraps it in TSubString
            ' with arguments 0 and 60 under the same alias Noticia, so the column name is the same
            ' in all modes.
            If Param.TipoFiltro = TParam.ClaveForanea Then
                Query.Selected(New AccesoDatos.TField("A", "Noticias_Descripcion", "Noticia"))
            Else
                Query.Selected(New AccesoDatos.TSubString(New AccesoDatos.TField("A", "Noticias_Descripcion", "Noticia"), 0, 60, "Noticia"))

            End If

            Query.From(New AccesoDatos.TFrom("Noticias", "A", True))

            ' Noticias_x_Sucursal becomes a second source aliased B, tied to A by the equality
            ' conditions added below.
            If Param.TipoFiltro = TParam.ClaveForanea Then

                Query.From(New AccesoDatos.TFrom("Noticias_x_Sucursal", "B", True))

            End If

            Query.Where(New AccesoDatos.TField("A", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))


            If Param.TipoFiltro = TParam.ClaveForanea Then

                ' A row qualifies when it is active (compared with 1), Now falls between its start
                ' and end dates as compared through TDateTOString, and B links it to
                ' Param.Sucursal in the same company. For example, an item running from the 1st to
                ' the 10th and linked to branch 3 appears for Sucursal 3 on the 5th but not on the
                ' 11th.
                Query.Where(New AccesoDatos.TField("A", "Noticias_Activo"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(1))
                Query.Where(New AccesoDatos.TDateTOString(New AccesoDatos.TField("A", "Noticias_Fecha_Inicial")), WELVAVEX.AccesoDatos.OperadoresFiltros.MenorOIgual, New WELVAVEX.AccesoDatos.TValue(Now))
                Query.Where(New AccesoDatos.TDateTOString(New AccesoDatos.TField("A", "Noticias_Fecha_Final")), WELVAVEX.AccesoDatos.OperadoresFiltros.MayorOIgual, New WELVAVEX.AccesoDatos.TValue(Now))

                Query.Where(New AccesoDatos.TField("B", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_id"))
                Query.Where(New AccesoDatos.TField("B", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Sucursal))
                Query.Where(New AccesoDatos.TField("A", "Noticias_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Noticias_Id"))

            End If

            ' Only one of these branches can match a given TipoFiltro. A mode other than
            ' ClavePrimaria, Nombre or ClaveForanea keeps just the company filter and lists all of
            ' that company's news.
            If Param.TipoFiltro = TParam.ClavePrimaria Then

                Query.Where(New AccesoDatos.TField("A", "Noticias_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Id))

            ElseIf Param.TipoFiltro = TParam.Nombre Then
                ' Nombre compares the description with Param.Nombre, wrapped in TConjunto, using
                ' the Parecido operator instead of Igual.
                Query.Where(New AccesoDatos.TField("A", "Noticias_Descripcion"), WELVAVEX.AccesoDatos.OperadoresFiltros.Parecido, New WELVAVEX.AccesoDatos.TConjunto(Param.Nombre))
            End If

            If Query.Open Then
                ' _Eof is computed from this query before Clear runs. _MsgError is emptied so that
                ' a message from an earlier call does not linger after a success.
                Me._Eof = Query.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            End If

            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "List")
            _MsgError = Query.MSG_Error
            Return False
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the same query as List for the same Param but returns the rows as TRegNoticias
    ''' objects, leaving _Data, _Eof and _Cols untouched. An empty result gives an empty list. A
    ''' failed query is turned into an exception, caught below, and yields Nothing, so callers must
    ''' check for Nothing before using the list.
    ''' </summary>
    Public Function Lista(Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegNoticias)
        Try
            Dim Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim Noticias As New List(Of WELVAVEX.AccesoTablas.TRegNoticias)

            ' The column selection and filters mirror List step for step. The mapping below reads
            ' these exact aliases, so a change to one method must be carried to the other.
            If Param.TipoFiltro = TParam.ClaveForanea Then

                Query.Selected(New AccesoDatos.TField("A", "Noticias_Activo"))
                Query.Selected(New AccesoDatos.TField("A", "Noticias_Fecha_Inicial"))
                Query.Selected(New AccesoDatos.TField("A", "Noticias_Fecha_Final"))
                Query.Selected(New AccesoDatos.TField("A", "Fec_Ult_Actualizacion", "Actualizacion"))

            End If

            Query.Selected(New AccesoDatos.TField("A", "Noticias_id", "Id"))

            If Param.TipoFiltro = TParam.ClaveForanea Then
                Query.Selected(New AccesoDatos.TField("A", "Noticias_Descripcion", "Noticia"))
            Else
                Query.Selected(New AccesoDatos.TSubString(New AccesoDatos.TField("A", "Noticias_Descripcion", "Noticia"), 0, 60, "Noticia"))

            End If

            Query.From(New AccesoDatos.TFrom("Noticias", "A", True))

            If Param.TipoFiltro = TParam.ClaveForanea Then

                Query.From(New AccesoDatos.TFrom("Noticias_x_Sucursal", "B", True))

            End If

            Query.Where(New AccesoDatos.TField("A", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))


            If Param.TipoFiltro = TParam.ClaveForanea Then

                Query.Where(New AccesoDatos.TField("A", "Noticias_Activo"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(1))
                Query.Where(New AccesoDatos.TDateTOString(New AccesoDatos.TField("A", "Noticias_Fecha_Inicial")), WELVAVEX.AccesoDatos.OperadoresFiltros.MenorOIgual, New WELVAVEX.AccesoDatos.TValue(Now))
                Query.Where(New AccesoDatos.TDateTOString(New AccesoDatos.TField("A", "Noticias_Fecha_Final")), WELVAVEX.AccesoDatos.OperadoresFiltros.MayorOIgual, New WELVAVEX.AccesoDatos.TValue(Now))

                Query.Where(New AccesoDatos.TField("B", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_id"))
                Query.Where(New AccesoDatos.TField("B", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Sucursal))
                Query.Where(New AccesoDatos.TField("A", "Noticias_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Noticias_Id"))

            End If


            If Param.TipoFiltro = TParam.ClavePrimaria Then

                Query.Where(New AccesoDatos.TField("A", "Noticias_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Id))

            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Query.Where(New AccesoDatos.TField("A", "Noticias_Descripcion"), WELVAVEX.AccesoDatos.OperadoresFiltros.Parecido, New WELVAVEX.AccesoDatos.TConjunto(Param.Nombre))
            End If

            If Query.Open Then


                ' Only ClaveForanea selects the flag, the dates and Actualizacion, so only this
                ' mode reads them. Reading them in the other modes would throw, because a DataRow
                ' rejects a column name its table does not have.
                If Param.TipoFiltro = TParam.ClaveForanea Then

                    Noticias = (From row As Object In Query.Data.Rows
                                Select New WELVAVEX.AccesoTablas.TRegNoticias With {
                                    .Noticias_id = row("Id"),
                                    .Descripcion = row("Noticia"),
                                    .Activo = row("Noticias_Activo"),
                                    .Fecha_Inicial = row("Noticias_Fecha_Inicial"),
                                    .Fecha_Final = row("Noticias_Fecha_Final"),
                                    .Ult_Actualizacion = row("Actualizacion")
                                    }).ToList


                Else


                    ' In the other modes only Noticias_id and the TSubString-cut description are
                    ' filled. The remaining TRegNoticias fields keep whatever its constructor
                    ' gives them.
                    Noticias = (From row As Object In Query.Data.Rows
                                Select New WELVAVEX.AccesoTablas.TRegNoticias With {
                                    .Noticias_id = row("Id"),
                                    .Descripcion = row("Noticia")
                                    }).ToList


                End If

            Else

                ' Throwing sends the query's error into the Catch block, so logging and the
                ' Nothing result are handled in one place.
                Throw New Exception(Query.MSG_Error)


            End If

            Return Noticias

        Catch ex As Exception
            ' Here the exception's Source, not the method name, is the label passed to Save_Msg.
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

#End Region

#Region " Metodos Complementarios "

    ''' <summary>
    ''' Replaces the branch links of one news item with the rows currently in _Data.Tables(0). That
    ''' table must have Emp_Id, Suc_Id and Noticias_Id columns and at least one row. An empty table
    ''' makes Rows(0) throw; the exception is caught and the method returns False.
    ''' </summary>
    Public Function Salvar_Localizaciones() As Boolean
        Try
            ' Noticias_Id is taken from the first row only and reused for every insert below, so
            ' every row is saved under that one news item whatever its own Noticias_Id holds.
            _Cols.Noticias_id = _Data.Tables(0).Rows(0)("Noticias_Id")

            Dim Delete As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            Delete.Table = "Noticias_x_Sucursal"
            ' Noticias_Id and the Emp_Id of the first row filter this delete, so every branch link
            ' of that news item in that company is removed. The rows of _Data.Tables(0) then become
            ' the complete new set of links.
            Delete.Where(New AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Data.Tables(0).Rows(0)("Emp_Id")))
            Delete.Where(New AccesoDatos.TField("Noticias_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Noticias_id))

            If Delete.Execute Then

                ' A single TInsert serves every row. Clear after each successful Execute drops the
                ' previous row's values, and Table is set again at the start of each pass.
                Dim Insert As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

                For Each row As DataRow In _Data.Tables(0).Rows()

                    Insert.Table = "Noticias_x_Sucursal"

                    Insert.Into("Emp_Id", New AccesoDatos.TValue(row("Emp_Id")))
                    Insert.Into("Suc_Id", New AccesoDatos.TValue(row("Suc_Id")))
                    Insert.Into("Noticias_Id", New AccesoDatos.TValue(_Cols.Noticias_id))
                    Insert.Into("NxS_Fec_Actualizacion", New AccesoDatos.TValue(Now))

                    ' The first failed insert stops the loop and returns False. The delete and any
                    ' inserts already executed are not undone here, so whether they persist
                    ' depends on the transaction behind _Transaccion.
                    If Insert.Execute Then
                        Insert.Clear()
                    Else
                        Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Insert.MSG_Error, "Salvar_Localizaciones")
                        _MsgError = Insert.MSG_Error
                        Return False
                    End If

                Next

                Return True
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Delete.MSG_Error, "Salvar_Localizaciones")
                _MsgError = Delete.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the branch links of news Param.Id in Param.Empresa as TRegNoticiaSucursal objects.
    ''' It gives an empty list when no links exist, and Nothing with the message in _MsgError when
    ''' the query fails.
    ''' </summary>
    Public Function Lista_Localizacion(Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegNoticiaSucursal)
        Try
            Dim Noticias_localizacion As New List(Of WELVAVEX.AccesoTablas.TRegNoticiaSucursal)

            Dim Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            Query.Selected(New AccesoDatos.TField("A", "Noticias_Id"))
            Query.Selected(New AccesoDatos.TField("A", "Suc_Id"))
            Query.Selected(New AccesoDatos.TField("A", "Emp_Id"))
            Query.From(New AccesoDatos.TFrom("Noticias_x_Sucursal", "A", True))
            ' The filter is by company and news id, so only links of that company are returned.
            Query.Where(New AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
            Query.Where(New AccesoDatos.TField("A", "Noticias_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Id))

            If Query.Open Then

                ' The lookup by Emp_ID finds the selected Emp_Id column because DataRow column
                ' names are matched without regard to case.
                Noticias_localizacion =
                    (From row As Object In Query.Data.Rows
                     Select New WELVAVEX.AccesoTablas.TRegNoticiaSucursal With {
                                    .Emp_Id = row("Emp_ID"),
                                    .Noticia_Id = row("Noticias_Id"),
                                    .Suc_Id = row("Suc_Id")
                            }).ToList

            Else
                Throw New Exception(Query.MSG_Error)
            End If

            Return Noticias_localizacion

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Appends to _Data a table of every active news item, with the description aliased Noticia and
    ''' the start date aliased Fecha. No company filter is applied, and _Data is not cleared first,
    ''' so the table is placed after any tables already held.
    ''' </summary>
    Public Function Listado_Noticias() As Boolean
        Try

            Dim Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            Query.Selected(New AccesoDatos.TField("A", "Noticias_Descripcion", "Noticia"))
            Query.Selected(New AccesoDatos.TField("A", "Noticias_Fecha_Inicial", "Fecha"))

            Query.From(New AccesoDatos.TFrom("Noticias", "A", True))

            Query.Where(New AccesoDatos.TField("A", "Noticias_Activo"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(True))


            If Query.Open Then
                _Data.Tables.Add(Query.Data)
                Return True
            Else
                _MsgError = Query.MSG_Error
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _MsgError, "Listado_Noticias")
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _MsgError, "Listado_Noticias")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends to _Data the id and description of active news linked to branch _Cols.Suc_Id of
    ''' company _Cols.Emp_id and in force on the date in _Cols.Fecha_Inicial, so those three fields
    ''' must be set first. _Data is not cleared beforehand.
    ''' </summary>
    Public Function Listado_Noticias_X_Sucursal() As Boolean
        Try
            Dim Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            Query.Selected(New AccesoDatos.TField("A", "Noticias_id"))
            Query.Selected(New AccesoDatos.TField("A", "Noticias_Descripcion"))

            Query.From(New AccesoDatos.TFrom("Noticias", "A", True))
            Query.From(New AccesoDatos.TFrom("Noticias_x_Sucursal", "B", True))

            ' The first two conditions tie A to B on company and news id. The next three restrict
            ' the result to one company, one branch and active news.
            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Emp_id"))
            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Noticias_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Noticias_id"))
            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("B", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Noticias_Activo"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(True))

            ' Both date columns pass through TConvertToString with arguments 112 and 8 before
            ' comparison, and _Cols.Fecha_Inicial is the reference for both bounds. An item
            ' qualifies when it starts on or before that date and ends on or after it. For
            ' example, with a reference of the 5th, an item running from the 1st to the 10th is
            ' listed, while one that ended on the 4th is not.
            Query.Where(New WELVAVEX.AccesoDatos.TConvertToString(New WELVAVEX.AccesoDatos.TField("A", "Noticias_Fecha_Inicial"), "112", "Noticias_Fecha_Inicial", 8), WELVAVEX.AccesoDatos.OperadoresFiltros.MenorOIgual, New WELVAVEX.AccesoDatos.TValue(_Cols.Fecha_Inicial))
            Query.Where(New WELVAVEX.AccesoDatos.TConvertToString(New WELVAVEX.AccesoDatos.TField("A", "Noticias_Fecha_Final"), "112", "Noticias_Fecha_Final", 8), WELVAVEX.AccesoDatos.OperadoresFiltros.MayorOIgual, New WELVAVEX.AccesoDatos.TValue(_Cols.Fecha_Inicial))

            If Query.Open Then
                _Data.Tables.Add(Query.Data)
                Return True
            Else
                _MsgError = Query.MSG_Error
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _MsgError, "Listado_Noticias_Sucursal")

                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _MsgError, "Listado_Noticias_Sucursal")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same link and filters as Listado_Noticias_X_Sucursal without the date conditions.
    ''' It lists every active news item linked to the branch, whatever its dates, and also returns
    ''' the active flag and both dates.
    ''' </summary>
    Public Function Listado_Noticias_X_Sucursal_Todas() As Boolean
        Try
            Dim Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            Query.Selected(New AccesoDatos.TField("A", "Noticias_id"))
            Query.Selected(New AccesoDatos.TField("A", "Noticias_Descripcion"))
            Query.Selected(New AccesoDatos.TField("A", "Noticias_Activo"))
            Query.Selected(New AccesoDatos.TField("A", "Noticias_Fecha_Inicial"))
            Query.Selected(New AccesoDatos.TField("A", "Noticias_Fecha_Final"))

            Query.From(New AccesoDatos.TFrom("Noticias", "A", True))
            Query.From(New AccesoDatos.TFrom("Noticias_x_Sucursal", "B", True))

            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Emp_id"))
            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Noticias_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Noticias_id"))
            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("B", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Noticias_Activo"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(True))

            If Query.Open Then
                _Data.Tables.Add(Query.Data)
                Return True
            Else
                _MsgError = Query.MSG_Error
                ' Failures are logged under the same label as Listado_Noticias_X_Sucursal, so log
                ' entries from the two methods share one label.
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _MsgError, "Listado_Noticias_Sucursal")
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _MsgError, "Listado_Noticias_Sucursal")
            Return False
        End Try
    End Function

#End Region

#Region " Metodos Protegidos "

    ''' <summary>
    ''' Resets _Cols and then copies the first row of _Data.Tables(0) into it. The table must exist
    ''' and have at least one row holding every column named here. ListKey ensures this by selecting
    ''' all of them and checking RowCount before the call.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Noticias_id = .Item("Noticias_id")
            _Cols.Descripcion = .Item("Noticias_Descripcion")
            _Cols.Activo = .Item("Noticias_Activo")
            _Cols.Fecha_Inicial = .Item("Noticias_Fecha_Inicial")
            _Cols.Fecha_Final = .Item("Noticias_Fecha_Final")
            _Cols.Ult_Actualizacion = .Item("Fec_Ult_Actualizacion")

        End With
    End Sub

    ''' <summary>
    ''' The next id is the largest Noticias_Id for _Cols.Emp_id plus one, so ids are counted per
    ''' company. For example, a maximum of 7 gives 8. With no news yet, MAX is DBNull and the result
    ''' is 1. A failed query throws an exception carrying the query's error message.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        Query.Selected(New WELVAVEX.AccesoDatos.TMax(New WELVAVEX.AccesoDatos.TField("A", "Noticias_Id"), "Maximo"))
        Query.From(New WELVAVEX.AccesoDatos.TFrom("Noticias", "A", True))
        Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
        If Query.Open Then
            If IsDBNull(Query.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Query.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(Query.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Fills _Data with the company's location tree: one row per branch, carrying its company and
    ''' its Nivel1, Nivel2 and Nivel3 ancestors, plus an Asociado flag. Unlike the other query
    ''' methods it has no exception handler, so an exception thrown while building or opening the
    ''' query reaches the caller.
    ''' </summary>
    Protected Function ObtenerNiveles(ByVal Param As AccesoTablas.ParamFilter) As Boolean
        Dim Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

        Query.Selected(New AccesoDatos.TField("A", "Emp_Id"))
        Query.Selected(New AccesoDatos.TField("A", "Emp_Nombre"))
        Query.Selected(New AccesoDatos.TField("B", "Nivel1_Id"))
        Query.Selected(New AccesoDatos.TField("B", "Nivel1_Nombre"))
        Query.Selected(New AccesoDatos.TField("C", "Nivel2_Id"))
        Query.Selected(New AccesoDatos.TField("C", "Nivel2_Nombre"))
        Query.Selected(New AccesoDatos.TField("D", "Nivel3_Id"))
        Query.Selected(New AccesoDatos.TField("D", "Nivel3_Nombre"))
        Query.Selected(New AccesoDatos.TField("E", "Suc_Id"))
        Query.Selected(New AccesoDatos.TField("E", "Suc_Nombre"))
        ' A constant selected with the alias Asociado gives every branch row a flag that starts as
        ' False.
        Query.Selected(New AccesoDatos.TValue(False, "Asociado"))

        Query.From(New AccesoDatos.TFrom("Empresa", "A", True))
        Query.From(New AccesoDatos.TFrom("Nivel1", "B", True))
        Query.From(New AccesoDatos.TFrom("Nivel2", "C", True))
        Query.From(New AccesoDatos.TFrom("Nivel3", "D", True))
        Query.From(New AccesoDatos.TFrom("Sucursal", "E", True))

        Query.Where(New AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Empresa))
        Query.Where(New AccesoDatos.TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Emp_Id"))
        ' At every level an id of 0 is excluded by the Mayor 0 condition. Each child must also
        ' match its parent on the company and on every higher level id, so a branch appears only
        ' under the complete chain it belongs to.
        Query.Where(New AccesoDatos.TField("B", "Nivel1_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Mayor, New AccesoDatos.TValue(0))
        Query.Where(New AccesoDatos.TField("C", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Emp_Id"))
        Query.Where(New AccesoDatos.TField("C", "Nivel1_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Nivel1_Id"))
        Query.Where(New AccesoDatos.TField("C", "Nivel2_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Mayor, New AccesoDatos.TValue(0))
        Query.Where(New AccesoDatos.TField("D", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Emp_Id"))
        Query.Where(New AccesoDatos.TField("D", "Nivel1_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Nivel1_Id"))
        Query.Where(New AccesoDatos.TField("D", "Nivel2_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Nivel2_Id"))
        Query.Where(New AccesoDatos.TField("D", "Nivel3_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Mayor, New AccesoDatos.TValue(0))
        Query.Where(New AccesoDatos.TField("E", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("D", "Emp_Id"))
        Query.Where(New AccesoDatos.TField("E", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Mayor, New AccesoDatos.TValue(0))
        Query.Where(New AccesoDatos.TField("E", "Nivel1_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("D", "Nivel1_Id"))
        Query.Where(New AccesoDatos.TField("E", "Nivel2_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("D", "Nivel2_Id"))
        Query.Where(New AccesoDatos.TField("E", "Nivel3_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("D", "Nivel3_Id"))

        ' Rows are sorted by name at each level, from company down to branch, so the branches of
        ' the same Nivel3 come out together.
        Query.OrdenBy(New AccesoDatos.TField("A", "Emp_Nombre"), WELVAVEX.AccesoDatos.TipoOrden.Ascendente)
        Query.OrdenBy(New AccesoDatos.TField("B", "Nivel1_Nombre"), WELVAVEX.AccesoDatos.TipoOrden.Ascendente)
        Query.OrdenBy(New AccesoDatos.TField("C", "Nivel2_Nombre"), WELVAVEX.AccesoDatos.TipoOrden.Ascendente)
        Query.OrdenBy(New AccesoDatos.TField("D", "Nivel3_Nombre"), WELVAVEX.AccesoDatos.TipoOrden.Ascendente)
        Query.OrdenBy(New AccesoDatos.TField("E", "Suc_Nombre"), WELVAVEX.AccesoDatos.TipoOrden.Ascendente)

        If Query.Open Then
            Me._Eof = Query.RowCount <= 0
            Me.Clear()
            _Data.Tables.Add(Query.Data)
            ' _Data was cleared just before, so Tables(0) is this result. Its Asociado column is
            ' made writable so the flag can be changed row by row.
            _Data.Tables(0).Columns("Asociado").ReadOnly = False
            _MsgError = ""
            _Cols.Initialize()
            Return True
        Else
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "ObtenerNiveles")
            _MsgError = Query.MSG_Error
            Return False
        End If
    End Function

#End Region

End Class
