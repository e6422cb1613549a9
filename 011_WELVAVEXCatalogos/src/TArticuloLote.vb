' Stores and queries item lots in the Articulo_Lote table through the data layer's query builders.
' The current record lives in _Cols and is exposed as Col. Insert, Modify, Remove,
' ArticuloXLotesUpdate and the key lookups read their keys and values from it, and ListKey and
' ListDetalle copy the first row found back into it through Record_Load. List fills _Data for the
' caller, while Lista and ListaLotesXArticulo build and return new TRegArticuloLote objects
' without touching _Cols. Each data method except GetNext_Identity catches its own failures, logs
' them with Save_Msg, stores the text in _MsgError and returns False or Nothing, so callers check
' the result first and then read the message.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TArticuloLote
    Inherits TManagerTable
    ''' <summary>
    ''' Shared working record: it is the input of every write and key lookup, the output of
    ''' Record_Load, and GetNext_Identity reads its Emp_Id to scope numbering per company.
    ''' </summary>
    Private _Cols As New TRegArticuloLote

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' The setter replaces the instance, so a reference taken earlier from Col does not see records
    ''' loaded afterwards.
    ''' </summary>
    Public Property Col() As TRegArticuloLote
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegArticuloLote)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' Writes six columns and stamps Fecha_Actualizacion with the application's local clock (Now),
    ''' not with a value from _Cols. Consecutivo and Lote_Usuario_Modifica are not among the
    ''' inserted columns. It returns True only when Execute succeeds; otherwise the error is logged
    ''' under "Insert" and kept in _MsgError.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim ObjData As New TInsert(_Transaccion.Conexion)
            With ObjData
                .Table = "Articulo_Lote"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
                .Into("Lote_Numero", New TValue(_Cols.Lote_Numero))
                .Into("Lote_Estado", New TValue(_Cols.Lote_Estado))
                .Into("Lote_Fecha_Vencimiento", New TValue(_Cols.Lote_Fecha_Vencimiento))
                .Into("Fecha_Actualizacion", New TValue(Now))
                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Insert")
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
    ''' Finds the row by the composite of Emp_Id, Articulo_Id and Lote_Numero and changes only the
    ''' state, the modifying user and the timestamp. The expiry date is left as it is here, whereas
    ''' ArticuloXLotesUpdate also writes it.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim ObjData As New TUpdate(_Transaccion.Conexion)
            With ObjData
                .Table = "Articulo_Lote"
                .SetValue("Lote_Estado", New TValue(_Cols.Lote_Estado))
                .SetValue("Lote_Usuario_Modifica", New TValue(_Cols.Lote_Usuario_Modifica))
                .SetValue("Fecha_Actualizacion", New TValue(Now))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                .Where(New TField("Lote_Numero"), OperadoresFiltros.Igual, New TValue(_Cols.Lote_Numero))
                If .Execute Then
                    Return True
                Else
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
    ''' Unlike Modify, this targets the row by Emp_Id plus Consecutivo taken from Id_Lote, so
    ''' Id_Lote must be set first, for example from a Lista or ListaLotesXArticulo result, whose Id
    ''' column is Consecutivo.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim ObjData As New TDelete(_Transaccion.Conexion)
            With ObjData
                .Table = "Articulo_Lote"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.Id_Lote))
                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Remove")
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
    ''' Looks the lot up by Emp_Id and Consecutivo (Id_Lote). With one or more rows it replaces
    ''' _Data with the result and loads the first row into _Cols. With zero rows it sets _Eof,
    ''' stores "No hay datos", reinitializes _Cols and returns False, so False here does not always
    ''' mean a database error.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim ObjData As New TQuery(_Transaccion.Conexion)
            With ObjData
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Lote_Numero"))
                .Selected(New TField("A", "Lote_Estado"))
                .Selected(New TField("A", "Lote_Fecha_Vencimiento"))
                .Selected(New TField("A", "Fecha_Actualizacion"))
                .From(New TFrom("Articulo_Lote", "A", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.Id_Lote))
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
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
    ''' Fills _Data with an id, code and lot number list for the company, ordered by article code
    ''' descending.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim ObjData As New TQuery(_Transaccion.Conexion)
            With ObjData
                .Selected(New TField("A", "Consecutivo", "Id"))
                .Selected(New TField("A", "Articulo_Id", "ArticuloId"))
                .Selected(New TField("A", "Lote_Numero", "Numero"))
                .From(New TFrom("Articulo_Lote", "A", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                ' A Nombre filter matches Articulo_Id with Parecido against Param.Nombre, and an
                ' Id filter matches Consecutivo exactly. Any other TipoFiltro leaves only the
                ' company filter, returning every lot of the company.
                If Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("A", "Consecutivo"), OperadoresFiltros.Igual, New TValue(Param.Id))
                End If

                .OrdenBy(New TField("A", "Articulo_Id"), TipoOrden.Descendente)
                If .Open Then
                    ' Unlike ListKey, an empty result still returns True; emptiness is reported
                    ' only through _Eof. _Cols is reinitialized rather than loaded because the
                    ' aliased columns Id, ArticuloId and Numero are not the names Record_Load
                    ' reads.
                    _Eof = (.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(.Data)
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
    ''' Returns the company's lots joined to Articulo. The inner join on company and code drops lots
    ''' with no matching article row. The method returns an empty list when nothing matches and
    ''' Nothing when the query or the mapping fails.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegArticuloLote)
        Try
            Dim ObjData As New TQuery(_Transaccion.Conexion)

            Dim Art As New TJoin(TTipoJoin.Inner, "Articulo", "B", True)
            Art.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Art.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            Dim ListaLote As New List(Of TRegArticuloLote)

            With ObjData

                .Selected(New TField("A", "Consecutivo", "Id"))
                ' A raw expression with no table alias that joins code and name, so "A01" and
                ' "Tornillo" give "A01 - Tornillo".
                .Selected(New TField("", "B.Articulo_Id +' - '+ B.Articulo_Nombre", "Nombre"))
                .Selected(New TField("A", "Lote_Numero", "Numero"))
                .Selected(New TField("A", "Lote_Fecha_Vencimiento", "FechaVencimiento"))
                .Selected(New TField("A", "Lote_Estado", "Estado"))

                .From(New TFrom("Articulo_Lote", "A", True))
                .From(Art)

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                ' With TipoFiltro Id, the text in Param.Nombre is matched with Parecido against
                ' lot number, article code and article name concatenated, so one search term
                ' covers all three fields.
                If Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("A", "Lote_Numero + B.Articulo_Id + B.Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If
                ' An article filter here uses Parecido, whereas ListaLotesXArticulo requires an
                ' exact code match.
                If Param.Articulo <> "" Then
                    .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Parecido, New TConjunto(Param.Articulo))
                End If

                .OrdenBy(New TField("A", "Articulo_Id"), TipoOrden.Descendente)
                If .Open Then
                    ' Each result's Articulo_Id receives the "code - name" text from Nombre rather
                    ' than the bare code, and Emp_Id is not filled.
                    ListaLote = (From A In .Data.Rows
                                  Select New TRegArticuloLote() With
                                     {
                                      .Id_Lote = A("Id"),
                                       .Articulo_Id = A("Nombre"),
                                       .Lote_Numero = A("Numero"),
                                       .Lote_Fecha_Vencimiento = A("FechaVencimiento"),
                                       .Lote_Estado = A("Estado")
 }).ToList()

                    Return ListaLote

                Else
                    ' Throwing sends a failed Open into the Catch, so logging and the Nothing
                    ' return share one path.
                    Throw New Exception(.MSG_Error)
                End If

            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Same flow as ListKey but keyed by Emp_Id, Articulo_Id and Lote_Numero, the key that Modify
    ''' and ArticuloXLotesUpdate use, so it can reload the row they changed. An Open failure is
    ''' thrown into the Catch and logged with "ListDetalle" as its source instead of ex.Source.
    ''' </summary>
    Public Function ListDetalle() As Boolean
        Try
            Dim ObjData As New TQuery(_Transaccion.Conexion)
            With ObjData
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Lote_Numero"))
                .Selected(New TField("A", "Lote_Estado"))
                .Selected(New TField("A", "Lote_Fecha_Vencimiento"))
                .Selected(New TField("A", "Fecha_Actualizacion"))
                .From(New TFrom("Articulo_Lote", "A", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                .Where(New TField("Lote_Numero"), OperadoresFiltros.Igual, New TValue(_Cols.Lote_Numero))
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(.Data)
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
            Save_Msg(Me, ex.Message, "ListDetalle")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Like Lista, but it returns code and name separately, adds the entry date, a SI/NO expiry
    ''' flag and the modifying user's name. A left join to Seg_Usuario keeps lots that have no
    ''' modifying user, and for those TIsNull puts "Sin Definir" in UsuarioNombre.
    ''' </summary>
    Public Function ListaLotesXArticulo(ByVal Param As ParamFilter) As List(Of TRegArticuloLote)
        Try
            Dim ObjData As New TQuery(_Transaccion.Conexion)

            Dim Art As New TJoin(TTipoJoin.Inner, "Articulo", "B", True)
            Art.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Art.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            Dim US As New TJoin(TTipoJoin.Left, "Seg_Usuario", "C", True)
            US.Where(New TField("A", "Lote_Usuario_Modifica"), OperadoresFiltros.Igual, New TField("C", "Usuario_Id"))

            ' Builds the ArticuloVence column from B.Articulo_Vence, with a "SI" branch when it
            ' equals True and the "NO" value given at construction.
            Dim VenceIf As New TCase(New TField("B", "Articulo_Vence"), New TValue("NO"), "ArticuloVence")
            VenceIf.AddWhen(New TValue(True), New TValue("SI"))

            Dim ListaLote As New List(Of TRegArticuloLote)

            With ObjData

                .Selected(New TField("A", "Consecutivo", "Id"))
                .Selected(New TField("B", "Articulo_Id", "Articulo_Id"))
                .Selected(New TField("", "B.Articulo_Id +' - '+ B.Articulo_Nombre", "Nombre"))
                .Selected(New TField("A", "Lote_Numero", "Numero"))
                .Selected(New TField("A", "Lote_Fecha_Ingreso", "FechaIngreso"))
                .Selected(New TField("A", "Lote_Fecha_Vencimiento", "FechaVencimiento"))
                .Selected(New TField("A", "Lote_Estado", "Estado"))
                .Selected(VenceIf)
                .Selected(New TIsNull(New TField("C", "Usuario_Nombre"), New TValue("Sin Definir"), "UsuarioNombre"))

                .From(New TFrom("Articulo_Lote", "A", True))
                .From(Art)
                .From(US)

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                ' An exact match: a partial code returns no lots, unlike the Parecido filter in
                ' Lista.
                If Param.Articulo <> "" Then
                    .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
                End If

                .OrdenBy(New TField("A", "Articulo_Id"), TipoOrden.Descendente)


                If .Open Then
                    ListaLote = (From A In .Data.Rows
                                  Select New TRegArticuloLote() With
                                     {
                                      .Id_Lote = A("Id"),
                                       .Articulo_Id = A("Articulo_Id"),
                                       .Articulo_Nombre = A("Nombre"),
                                       .Lote_Numero = A("Numero"),
                                       .Lote_Fecha_Vencimiento = A("FechaVencimiento"),
                                       .Lote_Estado = A("Estado"),
                                       .Lote_Fecha_Ingreso = A("FechaIngreso"),
                                       .Lote_Usuario_Nombre = A("UsuarioNombre"),
                                       .Lote_Articulo_Vence = A("ArticuloVence")
 }).ToList()

                    Return ListaLote

                Else
                    Throw New Exception(.MSG_Error)
                End If

            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the same composite key as Modify but also writes Lote_Fecha_Vencimiento. Failures are
    ''' logged under the label "ArticuloXLotesActualizarFechaVence", not under the method's own
    ''' name.
    ''' </summary>
    Public Function ArticuloXLotesUpdate() As Boolean
        Try
            Dim ObjData As New TUpdate(_Transaccion.Conexion)
            With ObjData
                .Table = "Articulo_Lote"
                .SetValue("Lote_Estado", New TValue(_Cols.Lote_Estado))
                .SetValue("Lote_Fecha_Vencimiento", New TValue(_Cols.Lote_Fecha_Vencimiento))
                .SetValue("Lote_Usuario_Modifica", New TValue(_Cols.Lote_Usuario_Modifica))
                .SetValue("Fecha_Actualizacion", New TValue(Now))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                .Where(New TField("Lote_Numero"), OperadoresFiltros.Igual, New TValue(_Cols.Lote_Numero))
                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "ArticuloXLotesActualizarFechaVence")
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
    ''' Reads row 0 of table 0, so callers must first add a non-empty table, as ListKey and
    ''' ListDetalle do after checking RowCount. Emp_Id and Articulo_Id are copied without a DBNull
    ''' check, while the other columns fall back to defaults. Id_Lote is not assigned here, and the
    ''' loading queries do not select Consecutivo.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Articulo_Id = .Item("Articulo_Id")
            _Cols.Lote_Numero = IIf(Not IsDBNull(.Item("Lote_Numero")), .Item("Lote_Numero"), "")
            _Cols.Lote_Estado = IIf(Not IsDBNull(.Item("Lote_Estado")), .Item("Lote_Estado"), False)
            ' A null expiry falls back to the text "19000101". IIf evaluates both branches, which
            ' is harmless here because both are constants or column reads.
            _Cols.Lote_Fecha_Vencimiento = IIf(Not IsDBNull(.Item("Lote_Fecha_Vencimiento")), .Item("Lote_Fecha_Vencimiento"), "19000101")
            ' A null timestamp becomes the current local time, so afterwards it cannot be told
            ' apart from a real update time.
            _Cols.Fec_Actualizacion = IIf(Not IsDBNull(.Item("Fecha_Actualizacion")), .Item("Fecha_Actualizacion"), Now)
        End With
    End Sub

    ''' <summary>
    ''' Returns one more than the highest Consecutivo of the company, so numbering is per company. An
    ''' empty set gives DBNull and yields 1; a maximum of 41 yields 42. A failed Open also returns 1
    ''' without logging, and since there is no Try, exceptions reach the caller.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim ObjData As New TQuery(_Transaccion.Conexion)
        With ObjData
            .Selected(New TMax(New TField("A", "Consecutivo"), "Maximo"))
            .From(New TFrom("Articulo_Lote", "A", True))
            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            If .Open Then
                If IsDBNull(.Data.Rows(0)("Maximo")) Then
                    Return 1
                Else
                    Return .Data.Rows(0)("Maximo") + 1
                End If
            Else
                Return 1
            End If
        End With
    End Function

End Class
