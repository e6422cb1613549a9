' Maintains the per-company, per-category favorite articles in PV_Favoritos_Articulos, where
' Articulo_Orden holds each article's display position, counted from 1, and builds a priced list
' of those favorites. Insert, removal and the move methods keep positions contiguous by shifting
' neighbouring rows with UPDATE statements built through the query builder on
' _Transaccion.Conexion. Deleted rows are logged through TBitTablaBorrar by their Consecutivo.
' Most write methods take their keys from the _Cols record, so callers set Emp_Id, Categoria_Id
' and Articulo_Id first, and ListKey loads the stored order and Consecutivo that Remove needs.
' Precio_Articulo chains queries for base price, taxes, price lists and several discount sources,
' keeping comma lists for IN filters in private string fields; failures elsewhere come back as
' False or Nothing with the message in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

''' <summary>
''' Manager for one favorites row at a time, built on TManagerTable. It relies on the base members
''' used throughout: _Transaccion for the connection, _Data as the result DataSet, _Eof as the
''' empty-result flag, _MsgError for the last error, and Clear to reset _Data before a new table is
''' added.
''' </summary>
Public Class TArticuloFavoritos
    Inherits AccesoTablas.TManagerTable

    ''' <summary>
    ''' Current record that Insert, Modify, Remove, the move methods and GetNext_Identity read their
    ''' keys from. ListKey and Record_Load overwrite it from the database, while List, HayDefinidos,
    ''' Agrega_Todos and Remove_Lista reset or overwrite it, so set the keys again after calling any
    ''' of those.
    ''' </summary>
    Private _Cols As AccesoTablas.TRegArticuloFavoritos
    ''' <summary>
    ''' Comma list of quoted article ids for every article in the priced list, built by
    ''' Obtiene_Articulos and used in the IN filters of the tax and price-list queries. It is a
    ''' field and not a local because List.ForEach passes a single item to its callback, so the
    ''' Obtiene_* helpers append to shared fields.
    ''' </summary>
    Private _Articulos As String = String.Empty
    ''' <summary>
    ''' Comma list of quoted ids of the articles whose Cliente_Lista_Precio_Id is still 0, meaning
    ''' no price list replaced their branch price. Precio_Articulo sets it to '' (two quotes) when
    ''' no article qualifies, so the IN filter never receives an empty list.
    ''' </summary>
    Private _Articulos_Sin_Lista_Precio As String = String.Empty
    ''' <summary>
    ''' Distinct category ids, unquoted and comma separated, of the articles without a price list;
    ''' set to "0" when none qualify, so the category discount IN filter stays valid.
    ''' </summary>
    Private _Categorias As String = String.Empty
    ''' <summary>
    ''' Distinct department ids, unquoted and comma separated, of the articles without a price list;
    ''' set to "0" when none qualify, for the same reason as _Categorias.
    ''' </summary>
    Private _Departamentos As String = String.Empty
    ''' <summary>
    ''' Comma list of the ids of the branch discounts active right now, filled by
    ''' Obtiene_Descuentos. It feeds the IN filters of the article, category, department and
    ''' supplier discount queries, and it is "0" when no discount is active.
    ''' </summary>
    Private _Descuentos As String = String.Empty

    ''' <summary>
    ''' Hands the connection to the base manager and starts with an empty record. Every command in
    ''' this class is then built on _Transaccion.Conexion, so all of them run on the same
    ''' connection.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New AccesoTablas.TRegArticuloFavoritos
    End Sub

    ''' <summary>
    ''' Gives callers the record itself rather than a copy of its fields, so keys set through Col
    ''' are exactly what Insert, Modify, Remove and the move methods read. Assigning a new record
    ''' replaces the one that ListKey would otherwise refresh.
    ''' </summary>
    Public Property Col() As AccesoTablas.TRegArticuloFavoritos
        Get
            Return Me._Cols
        End Get
        Set(ByVal value As AccesoTablas.TRegArticuloFavoritos)
            Me._Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Appends the article at the end of its category: Articulo_Orden becomes one past the current
    ''' maximum. For example, a category holding orders 1 to 3 gets the new row at 4, and an empty
    ''' category gets 1. Duplicates of the three-column key are not checked here.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim pCommand As TInsert = New TInsert(_Transaccion.Conexion)
            ' GetNext_Identity filters on _Cols.Emp_Id and _Cols.Categoria_Id, so both must be set
            ' before Insert. CInt narrows the Long it returns.
            _Cols.Articulo_Orden = CInt(GetNext_Identity())

            With pCommand
                .Table = "PV_Favoritos_Articulos"

                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Categoria_Id", New TValue(_Cols.Categoria_Id))
                .Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
                .Into("Articulo_Orden", New TValue(_Cols.Articulo_Orden))
                ' Now is the local clock of the machine running this code, not the database
                ' server's clock. The same holds for every update stamp in this class.
                .Into("Articulo_Fec_Actualizacion", New TValue(Now))

                .Into("Usuario_Id", New TValue(_Cols.Usuario_Id))

                ' A failed Execute is logged under the method name and copied to _MsgError, while
                ' exceptions from GetNext_Identity or the builder land in the catch and are logged
                ' with their source.
                If (.Execute) Then
                    Return True
                Else
                    Metodos.Save_Msg(Me, .MSG_Error, "Insert")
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
    ''' Rewrites only the order, date and user of the row matched by company, category and article;
    ''' the key columns cannot change here. Setting Articulo_Orden directly does not shift the
    ''' neighbouring rows, so a value that collides with another row leaves two articles at the same
    ''' position. Use the move methods when positions must stay contiguous.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim pCommand As TUpdate = New TUpdate(_Transaccion.Conexion)
            With pCommand
                .Table = "PV_Favoritos_Articulos"

                .SetValue("Articulo_Orden", New TValue(_Cols.Articulo_Orden))
                .SetValue("Articulo_Fec_Actualizacion", New TValue(Now))
                .SetValue("Usuario_Id", New TValue(_Cols.Usuario_Id))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

                If (.Execute) Then
                    Return True
                Else
                    Metodos.Save_Msg(Me, .MSG_Error, "Modify")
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
    ''' Deletes one favorite and closes the gap it leaves, then logs the deletion. For example,
    ''' removing the article at order 2 from orders 1 to 4 deletes it and moves the rows at 3 and 4
    ''' to 2 and 3.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            ' Reloads _Cols from the database so that Articulo_Orden and Consecutivo hold the
            ' stored values used by the shift and the log below. Its return value is not used.
            ListKey()

            Dim pCommand As TDelete = New TDelete(_Transaccion.Conexion)
            With pCommand
                .Table = "PV_Favoritos_Articulos"
                ' ahora los campos de la condicion
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

                ' Rows are shifted only after the delete succeeds, so a failed delete leaves every
                ' position as it was.
                If (.Execute) Then

                    Dim pUpdate As TUpdate = New TUpdate(_Transaccion.Conexion)
                    With pUpdate
                        .Table = "PV_Favoritos_Articulos"
                        ' The decrement is computed in SQL from each row's current value, so one
                        ' statement moves every later row up by one.
                        .SetValue("Articulo_Orden", New TExpOperation(New TField("Articulo_Orden"), OperacionExp.Resta, New TValue(1)))

                        ' ahora los campos de la condicion
                        .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                        .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                        .Where(New TField("Articulo_Id"), OperadoresFiltros.Diferente, New TValue(""))
                        ' Only rows after the deleted position move. With the deleted order at 2,
                        ' rows at 3 and 4 change and the row at 1 stays.
                        .Where(New TField("Articulo_Orden"), OperadoresFiltros.Mayor, New TValue(_Cols.Articulo_Orden))

                        If (.Execute) Then

                            ' Records the deleted row's Consecutivo for the table log. If the log
                            ' insert fails, the exception reaches the catch and the method returns
                            ' False, although the delete and the shift have already executed on
                            ' the connection.
                            Dim pBit1 As New TBitTablaBorrar(_Transaccion.Conexion)
                            With pBit1
                                .Col.Tabla_Nombre = "PV_Favoritos_Articulos"
                                .Col.Consecutivo = _Cols.Consecutivo
                                If (.Insert = False) Then
                                    Throw New Exception(.MSG_Error)
                                End If
                            End With

                            Return True
                        Else
                            Metodos.Save_Msg(Me, .MSG_Error, "Update Articulo Orden")
                            _MsgError = .MSG_Error
                            Return False
                        End If
                    End With

                Else
                    Metodos.Save_Msg(Me, .MSG_Error, "Remove")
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
    ''' Loads the single row for the key in _Cols into _Data and copies it back into _Cols through
    ''' Record_Load. It returns False both when no row exists and when the query fails; when no row
    ''' exists it also sets _Eof and clears _Cols, which wipes the keys the caller had set.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)

            With Query
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Categoria_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Articulo_Orden"))
                .Selected(New TField("A", "Articulo_Fec_Actualizacion"))
                .Selected(New TField("A", "Usuario_Id"))
                ' Consecutivo is selected here because Record_Load reads it, and Remove and
                ' Remove_Lista pass it to the deletion log.
                .Selected(New TField("A", "Consecutivo"))

                .From(New TFrom("PV_Favoritos_Articulos", "A", True))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

                If (.Open = True) Then
                    ' Clear has to run before the new table is added, because Record_Load reads
                    ' Tables(0) and would otherwise see an older result.
                    If (.RowCount > 0) Then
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
    ''' Lists one category's favorites with their article names, ordered by position. The favorites
    ''' table is joined to Articulo through the equality conditions on Emp_Id and Articulo_Id. The
    ''' result columns are aliased as Id, Nombre and Orden.
    ''' </summary>
    Public Overrides Function List(ByVal Param As AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)

            With Query
                .Selected(New TField("A", "Articulo_Id", "Id"))
                .Selected(New TField("B", "Articulo_Nombre", "Nombre"))
                .Selected(New TField("A", "Articulo_Orden", "Orden"))

                .From(New TFrom("PV_Favoritos_Articulos", "A", True))
                .From(New TFrom("Articulo", "B", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Categoria))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

                ' The filter type chooses an extra condition: PorId matches one article id and
                ' PorNombre applies a Parecido match on the article name. Any other type lists the
                ' whole category.
                If (Param.TipoFiltro = AccesoTablas.TParam.PorId) Then
                    .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                ElseIf (Param.TipoFiltro = AccesoTablas.TParam.PorNombre) Then
                    .Where(New TField("B", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If
                .OrdenBy(New TField("A", "Articulo_Orden"), TipoOrden.Ascendente)

                If (.Open = True) Then
                    ' A successful query returns True even when it finds no rows. Callers tell the
                    ' two apart through _Eof, which is True when nothing was found.
                    _Eof = If(.RowCount > 0, False, True)
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    ' _Cols is reset because these rows carry only the aliased columns, not the
                    ' ones Record_Load reads, so no current record can be loaded from them.
                    _Cols.Initialize()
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
    ''' Returns a category's article ids and positions as records, ordered by position, with no join
    ''' to Articulo. Only Param.Empresa and Param.Categoria are used. On failure it returns Nothing
    ''' rather than an empty list, so callers must check for Nothing.
    ''' </summary>
    Public Function Lista(ByVal Param As AccesoTablas.ParamFilter) As List(Of AccesoTablas.TRegArticuloFavoritos)
        Try
            Dim lista_Articulos As New List(Of AccesoTablas.TRegArticuloFavoritos)
            Dim Query As New TQuery(_Transaccion.Conexion)

            With Query
                .Selected(New TField("A", "Articulo_Id", "Id"))
                .Selected(New TField("A", "Articulo_Orden", "Orden"))

                .From(New TFrom("PV_Favoritos_Articulos", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Categoria))

                .OrdenBy(New TField("A", "Articulo_Orden"), TipoOrden.Ascendente)

                If (.Open = True) Then

                    ' Rows are cast to Object, so r("Id") and r("Orden") are resolved by late
                    ' binding, and each value is converted when assigned to the record's property.
                    ' A category with no rows yields an empty list.
                    lista_Articulos =
                    (From r In .Data.Rows.Cast(Of Object)()
                     Select New AccesoTablas.TRegArticuloFavoritos With {.Articulo_Id = r("Id"), .Articulo_Orden = r("Orden")}).ToList

                Else
                    ' A failed query becomes an exception so that the catch logs it and returns
                    ' Nothing.
                    Throw New Exception(.MSG_Error)
                End If

                Return lista_Articulos
            End With
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds every article row of the given DataTable to favorites, skipping articles that are
    ''' already favorites, and gives the new rows consecutive positions after the current maximum.
    ''' The table needs the columns Emp_Id, Categoria_Id, Articulo_Id and Usuario_Id.
    ''' </summary>
    Public Function Agrega_Todos(ByVal pDtArticulosaAsociar As DataTable) As Boolean
        Try
            ' The first row sets the company and category used to compute the starting position,
            ' so the table must hold at least one row; an empty table makes Rows(0) throw and the
            ' method returns False. Every row is expected to share that company and category.
            Dim Fila As DataRow = pDtArticulosaAsociar.Rows(0)
            _Cols.Initialize()
            _Cols.Emp_Id = Fila.Item("Emp_Id")
            _Cols.Categoria_Id = Fila.Item("Categoria_Id")
            Fila = Nothing
            ' obtener el proximo id de la columna Consecutivo
            Dim pConsecutivo As Integer = GetNext_Identity()

            Dim pCommand As New TInsert(_Transaccion.Conexion)
            For Each Fila In pDtArticulosaAsociar.Rows

                _Cols.Initialize()
                _Cols.Emp_Id = Fila.Item("Emp_Id")
                _Cols.Categoria_Id = Fila.Item("Categoria_Id")
                _Cols.Articulo_Id = Fila.Item("Articulo_Id")

                ' ListKey works as an existence check. True means the article is already a
                ' favorite and is skipped. It also overwrites _Cols, so after the loop _Cols
                ' reflects the last row checked.
                If (ListKey() = False) Then

                    With pCommand
                        .Clear()
                        .Table = "PV_Favoritos_Articulos"
                        ' ahora los campos y los valores
                        .Into("Emp_Id", New TValue(Fila.Item("Emp_Id")))
                        .Into("Categoria_Id", New TValue(Fila.Item("Categoria_Id")))
                        .Into("Articulo_Id", New TValue(Fila.Item("Articulo_Id")))
                        ' The position comes from the running counter and not from
                        ' _Cols.Articulo_Orden, which ListKey may have reset.
                        .Into("Articulo_Orden", New TValue(pConsecutivo))

                        .Into("Articulo_Fec_Actualizacion", New TValue(Now))
                        .Into("Usuario_Id", New TValue(Fila.Item("Usuario_Id")))
                        ' The first failed insert throws and ends the loop, so the method returns
                        ' False; the rows inserted before it are not undone here.
                        If (.Execute = False) Then
                            Throw New Exception(.MSG_Error)
                        End If

                        ' The counter advances only after an insert, so skipped articles take no
                        ' position. For example, with a maximum of 3 and rows A, B (already a
                        ' favorite) and C, A gets 4 and C gets 5.
                        pConsecutivo += 1
                        .Clear()

                    End With
                End If
            Next

            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every favorite of _Cols.Emp_Id and _Cols.Categoria_Id and writes one deletion log
    ''' entry per deleted row. Both ids must be set beforehand.
    ''' </summary>
    Public Function Elimina_Todos() As Boolean
        Try
            ' The Consecutivo values have to be read into _Data before the delete runs, since
            ' afterwards there is nothing left to read them from. The loop below relies on this,
            ' and the return value of Lista is not checked.
            Lista()

            ' ok el row lo tengo, primero tengo que bajar de prioridad todos los registros para abajo 
            ' y luego elimino el que estan pidiendo.
            Dim pCommand As TDelete = New TDelete(_Transaccion.Conexion)
            With pCommand
                .Table = "PV_Favoritos_Articulos"
                ' ahora los campos de la condicion
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                ' ahora ejecuto la sentencia
                If (.Execute) Then
                    ' bitacora
                    For Each Fila As DataRow In _Data.Tables(0).Rows
                        Dim pBit1 As New TBitTablaBorrar(_Transaccion.Conexion)
                        With pBit1
                            .Col.Tabla_Nombre = "PV_Favoritos_Articulos"
                            .Col.Consecutivo = CInt(Fila.Item("Consecutivo"))
                            If (.Insert = False) Then
                                Throw New Exception(.MSG_Error)
                            End If
                        End With
                    Next
                    Return True

                Else
                    ' A failed delete is thrown so that the catch records the message, and nothing
                    ' is logged.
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
    ''' Moves the article one position up by swapping it with the row just above it. For example, an
    ''' article at 3 puts the row at 2 on 3 and then takes 2 itself. It returns True without changes
    ''' when the article is already at 1, and False without a message when the article is not a
    ''' favorite.
    ''' </summary>
    Public Function Subir_Nivel() As Boolean
        Try
            ' busca el actual
            Dim pOrdenAct As Integer = 0
            Dim pOrdenSig As Integer = 1

            ' buscar el privilegio actual
            Dim Query As TQuery = New TQuery(_Transaccion.Conexion)
            With Query
                .Selected(New TField("A", "Articulo_Orden"))

                .From(New TFrom("PV_Favoritos_Articulos", "A", True))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

                If (.Open) Then

                    If (.RowCount > 0) Then
                        pOrdenAct = .Data.Rows(0).Item("Articulo_Orden")
                        pOrdenSig = pOrdenAct - 1
                        ' pOrdenSig below 1 means the article already holds position 1, so there
                        ' is nothing to swap.
                        If (pOrdenSig < 1) Then
                            Return True
                        End If

                        ' ahora hay que buscar los opuestos
                        Dim pUpdate As TUpdate = New TUpdate(_Transaccion.Conexion)
                        With pUpdate
                            .Table = "PV_Favoritos_Articulos"
                            ' The neighbour moves first and is found by its position. If the
                            ' article moved first, two rows would share pOrdenSig and this update
                            ' would move both. The second update finds the article by its id, so
                            ' it is not affected by the shared position.
                            .SetValue("Articulo_Orden", New TValue(pOrdenAct))
                            .SetValue("Articulo_Fec_Actualizacion", New TValue(Now))

                            ' ahora los campos de la condicion
                            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                            .Where(New TField("Articulo_Orden"), OperadoresFiltros.Igual, New TValue(pOrdenSig))

                            If (.Execute) Then

                                Dim pUpdate2 As New TUpdate(_Transaccion.Conexion)
                                With pUpdate2

                                    .Table = "PV_Favoritos_Articulos"
                                    .SetValue("Articulo_Orden", New TValue(pOrdenSig))
                                    .SetValue("Articulo_Fec_Actualizacion", New TValue(Now))

                                    ' ahora los campos de la condicion
                                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                                    .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                                    .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

                                    If (.Execute) Then
                                        Return True
                                    Else
                                        Throw New Exception(.MSG_Error)
                                    End If
                                End With
                            Else
                                Throw New Exception(.MSG_Error)
                            End If
                        End With

                    Else
                        ' Not finding the article's row returns False without setting _MsgError,
                        ' unlike the query failures, which are thrown.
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
    ''' Moves the article to position 1 and pushes down every row that was above it. For example,
    ''' with orders 1 to 5 and the article at 4, rows 1, 2 and 3 become 2, 3 and 4, and the article
    ''' becomes 1. An article already at 1 matches no rows in the shift and is just restamped.
    ''' </summary>
    Public Function Subir_Inicio() As Boolean
        Try
            ' busca el actual
            Dim pOrdenAct As Integer = 0
            ' pOrdenSig stays at 1 here, the first position, and serves as the lower bound of the
            ' shift.
            Dim pOrdenSig As Integer = 1

            ' buscar el privilegio actual
            Dim Query As TQuery = New TQuery(_Transaccion.Conexion)
            With Query
                .Selected(New TField("A", "Articulo_Orden"))

                .From(New TFrom("PV_Favoritos_Articulos", "A", True))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

                If (.Open) Then

                    If (.RowCount > 0) Then
                        pOrdenAct = .Data.Rows(0).Item("Articulo_Orden")

                        ' ahora hay que buscar los opuestos
                        Dim pUpdate As TUpdate = New TUpdate(_Transaccion.Conexion)
                        With pUpdate
                            .Table = "PV_Favoritos_Articulos"
                            ' The increment is computed in SQL from each row's own value, so every
                            ' row from 1 up to just before the article's old position moves down
                            ' one place in a single statement.
                            .SetValue("Articulo_Orden", New TExpOperation(New TField("Articulo_Orden"), OperacionExp.Suma, New TValue(1)))
                            .SetValue("Articulo_Fec_Actualizacion", New TValue(Now))

                            ' ahora los campos de la condicion
                            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))

                            .Where(New TField("Articulo_Orden"), OperadoresFiltros.MayorOIgual, New TValue(pOrdenSig))
                            ' The strict upper bound leaves out the article itself and every row
                            ' after it, whose positions do not change.
                            .Where(New TField("Articulo_Orden"), OperadoresFiltros.Menor, New TValue(pOrdenAct))
                            If (.Execute) Then

                                Dim pUpdate2 As New TUpdate(_Transaccion.Conexion)
                                With pUpdate2

                                    .Table = "PV_Favoritos_Articulos"
                                    ' Position 1 is free because the shift above vacated it. This
                                    ' update finds the article by id, so it is unaffected by the
                                    ' temporary duplicate.
                                    .SetValue("Articulo_Orden", New TValue(1))
                                    .SetValue("Articulo_Fec_Actualizacion", New TValue(Now))

                                    ' ahora los campos de la condicion
                                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                                    .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                                    .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

                                    If (.Execute) Then
                                        Return True
                                    Else
                                        Throw New Exception(.MSG_Error)
                                    End If
                                End With
                            Else
                                Throw New Exception(.MSG_Error)
                            End If
                        End With

                    Else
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
    ''' Moves the article to the last position and pulls up every row that was after it. For
    ''' example, with orders 1 to 5 and the article at 2, rows 3, 4 and 5 become 2, 3 and 4, and the
    ''' article becomes 5. An article already last matches no rows in the shift and keeps its
    ''' position.
    ''' </summary>
    Public Function Bajar_Final() As Boolean
        Try
            ' busca el actual
            Dim pOrdenAct As Integer = 0
            Dim pOrdenSig As Integer = 0

            ' buscar el privilegio actual
            Dim Query As TQuery = New TQuery(_Transaccion.Conexion)
            With Query
                .Selected(New TField("A", "Articulo_Orden"))

                .From(New TFrom("PV_Favoritos_Articulos", "A", True))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

                If (.Open) Then

                    If (.RowCount > 0) Then
                        pOrdenAct = .Data.Rows(0).Item("Articulo_Orden")

                        Dim v_Max_Oden As New TQuery(_Transaccion.Conexion)
                        With v_Max_Oden

                            ' The maximum is read before anything changes, so it is the article's
                            ' target position. The article itself exists, so the maximum is not
                            ' null on this path.
                            .Selected(New TMax(New TField("A", "Articulo_Orden"), "Articulo_Orden"))
                            .From(New TFrom("PV_Favoritos_Articulos", "A", True))
                            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))

                            If (.Open) Then

                                If (.RowCount > 0) Then
                                    pOrdenSig = .Data.Rows(0).Item("Articulo_Orden")
                                    ' ahora hay que buscar los opuestos
                                    Dim pUpdate As TUpdate = New TUpdate(_Transaccion.Conexion)
                                    With pUpdate
                                        .Table = "PV_Favoritos_Articulos"
                                        .SetValue("Articulo_Orden", New TExpOperation(New TField("Articulo_Orden"), OperacionExp.Resta, New TValue(1)))
                                        .SetValue("Articulo_Fec_Actualizacion", New TValue(Now))

                                        ' ahora los campos de la condicion
                                        .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                                        .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                                        ' Only rows after the article move up. The article keeps
                                        ' its old value until the next update, which puts it at
                                        ' the maximum read earlier.
                                        .Where(New TField("Articulo_Orden"), OperadoresFiltros.Mayor, New TValue(pOrdenAct))

                                        If (.Execute) Then

                                            Dim pUpdate2 As New TUpdate(_Transaccion.Conexion)
                                            With pUpdate2

                                                .Table = "PV_Favoritos_Articulos"
                                                .SetValue("Articulo_Orden", New TValue(pOrdenSig))
                                                .SetValue("Articulo_Fec_Actualizacion", New TValue(Now))

                                                ' ahora los campos de la condicion
                                                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                                                .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                                                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

                                                If (.Execute) Then
                                                    Return True
                                                Else
                                                    Throw New Exception(.MSG_Error)
                                                End If
                                            End With
                                        Else
                                            Throw New Exception(.MSG_Error)
                                        End If
                                    End With
                                Else
                                    ' This branch, like the one for a missing article, returns
                                    ' False without setting _MsgError.
                                    Return False
                                End If
                            Else
                                Throw New Exception(.MSG_Error)
                            End If
                        End With
                    Else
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
    ''' Moves the article one position down by swapping it with the row just below it. For example,
    ''' an article at 3 puts the row at 4 on 3 and takes 4 itself. An article already last returns
    ''' True unchanged, and a missing article returns False without a message.
    ''' </summary>
    Public Function Bajar_Nivel() As Boolean
        Try
            ' busca el actual
            Dim pOrdenAct As Integer = 0
            Dim pOrdenSig As Integer = 1

            ' buscar el privilegio actual
            Dim Query As TQuery = New TQuery(_Transaccion.Conexion)
            With Query
                .Selected(New TField("A", "Articulo_Orden"))

                .From(New TFrom("PV_Favoritos_Articulos", "A", True))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

                If (.Open) Then

                    If (.RowCount > 0) Then
                        pOrdenAct = .Data.Rows(0).Item("Articulo_Orden")
                        pOrdenSig = pOrdenAct + 1
                        ' GetNext_Identity gives the maximum plus one, so this test means the
                        ' article is already last. For example, with a maximum of 5 and the
                        ' article at 5, pOrdenSig is 6, which is not below 6, so nothing is done.
                        If (pOrdenSig >= GetNext_Identity()) Then
                            Return True
                        End If

                        ' ahora hay que buscar los opuestos
                        Dim pUpdate As TUpdate = New TUpdate(_Transaccion.Conexion)
                        With pUpdate
                            .Table = "PV_Favoritos_Articulos"
                            ' The neighbour is moved first, found by its position, for the same
                            ' reason as in Subir_Nivel: a second row at pOrdenSig would otherwise
                            ' be moved as well.
                            .SetValue("Articulo_Orden", New TValue(pOrdenAct))
                            .SetValue("Articulo_Fec_Actualizacion", New TValue(Now))

                            ' ahora los campos de la condicion
                            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                            .Where(New TField("Articulo_Orden"), OperadoresFiltros.Igual, New TValue(pOrdenSig))

                            If (.Execute) Then

                                Dim pUpdate2 As New TUpdate(_Transaccion.Conexion)
                                With pUpdate2

                                    .Table = "PV_Favoritos_Articulos"
                                    .SetValue("Articulo_Orden", New TValue(pOrdenSig))
                                    .SetValue("Articulo_Fec_Actualizacion", New TValue(Now))

                                    ' ahora los campos de la condicion
                                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                                    .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                                    .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

                                    If (.Execute) Then
                                        Return True
                                    Else
                                        Throw New Exception(.MSG_Error)
                                    End If
                                End With
                            Else
                                Throw New Exception(.MSG_Error)
                            End If
                        End With

                    Else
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
    ''' Inserts each record of the list at the end of its own company and category. A Nothing or
    ''' empty list throws and returns False with a message. The first failed insert stops the loop
    ''' and returns False, and rows already inserted stay as executed.
    ''' </summary>
    Public Function Insert_Lista(ByVal pArticulosFavoritos As List(Of AccesoTablas.TRegArticuloFavoritos)) As Boolean
        Try
            Dim Result As Boolean = True

            If (Not IsNothing(pArticulosFavoritos)) AndAlso (pArticulosFavoritos.Count > 0) Then

                Dim pCommand As New TInsert(_Transaccion.Conexion)
                For Each Registro As AccesoTablas.TRegArticuloFavoritos In pArticulosFavoritos


                    ' obtenermos el próximo Id de detalle.
                    _Cols.Emp_Id = Registro.Emp_Id
                    _Cols.Categoria_Id = Registro.Categoria_Id
                    ' The position is read again for every record, so each insert sees the ones
                    ' before it on the same connection. For example, with a maximum of 2, three
                    ' records in one category get 3, 4 and 5. Records of different categories each
                    ' get the next position of their own category.
                    _Cols.Articulo_Orden = GetNext_Identity()


                    ' The same TInsert object is reused, so Clear has to remove the previous
                    ' record's table and values before the new ones are added.
                    pCommand.Clear()
                    With pCommand
                        .Table = "PV_Favoritos_Articulos"

                        .Into("Emp_Id", New TValue(Registro.Emp_Id))
                        .Into("Categoria_Id", New TValue(Registro.Categoria_Id))
                        .Into("Articulo_Id", New TValue(Registro.Articulo_Id))
                        .Into("Articulo_Orden", New TValue(_Cols.Articulo_Orden))

                        .Into("Articulo_Fec_Actualizacion", New TValue(Now))

                        .Into("Usuario_Id", New TValue(Registro.Usuario_Id))
                        If Not .Execute Then
                            Metodos.Save_Msg(Me, .MSG_Error, "Insert")
                            _MsgError = .MSG_Error
                            Result = False

                            ' Exit For leaves the remaining records untouched. Result, already set
                            ' to False, is what the method returns.
                            Exit For

                        End If
                    End With

                Next
            Else
                Throw New Exception("No se encontraron artículos a agregar.")
            End If

            Return Result

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Removes each listed favorite the same way Remove does: delete, shift the later rows up, then
    ''' log. Each record needs Emp_Id, Categoria_Id and Articulo_Id. A failed delete stops the loop,
    ''' while a failed shift only sets Result to False and carries on with the next record.
    ''' </summary>
    Public Function Remove_Lista(ByVal pArticulosFavoritos As List(Of AccesoTablas.TRegArticuloFavoritos)) As Boolean
        Try
            Dim Result As Boolean = True

            If (Not IsNothing(pArticulosFavoritos)) AndAlso (pArticulosFavoritos.Count > 0) Then

                Dim ArticuloFavorito As New TArticuloFavoritos(_Transaccion.Conexion)
                Dim Param As New AccesoTablas.ParamFilter

                For Each Registro As AccesoTablas.TRegArticuloFavoritos In pArticulosFavoritos

                    _Cols.Emp_Id = Registro.Emp_Id
                    _Cols.Categoria_Id = Registro.Categoria_Id
                    _Cols.Articulo_Id = Registro.Articulo_Id

                    ' Loads the stored position and Consecutivo of the current record into _Cols,
                    ' which the shift and the log below read. Its return value is not used.
                    ListKey()
                    ' ok el row lo tengo, primero tengo que bajar de prioridad todos los registros para abajo 
                    ' y luego elimino el que estan pidiendo.
                    Dim pCommand As TDelete = New TDelete(_Transaccion.Conexion)
                    With pCommand
                        .Table = "PV_Favoritos_Articulos"
                        ' ahora los campos de la condicion
                        .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                        .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                        .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))


                        If (.Execute) Then

                            Dim pUpdate As TUpdate = New TUpdate(_Transaccion.Conexion)
                            With pUpdate
                                .Table = "PV_Favoritos_Articulos"
                                .SetValue("Articulo_Orden", New TExpOperation(New TField("Articulo_Orden"), OperacionExp.Resta, New TValue(1)))
                                ' ahora los campos de la condicion
                                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                                .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                                .Where(New TField("Articulo_Id"), OperadoresFiltros.Diferente, New TValue(""))
                                ' Uses the position ListKey loaded for this record, so each
                                ' removal closes its own gap before the next record is processed.
                                .Where(New TField("Articulo_Orden"), OperadoresFiltros.Mayor, New TValue(_Cols.Articulo_Orden))

                                If (.Execute) Then

                                    ' A failed log insert throws out of the loop and the method
                                    ' returns False; deletions already executed for earlier
                                    ' records stay as they are.
                                    Dim pBit1 As New TBitTablaBorrar(_Transaccion.Conexion)
                                    With pBit1
                                        .Col.Tabla_Nombre = "PV_Favoritos_Articulos"
                                        .Col.Consecutivo = _Cols.Consecutivo
                                        If (.Insert = False) Then
                                            Throw New Exception(.MSG_Error)
                                        End If
                                    End With

                                Else

                                    ' A failed shift skips the log entry for this record and lets
                                    ' the loop continue, so the method still returns False at the
                                    ' end.
                                    Metodos.Save_Msg(Me, .MSG_Error, "Update Articulo Orden")
                                    _MsgError = .MSG_Error
                                    Result = False

                                End If

                            End With

                        Else

                            Metodos.Save_Msg(Me, .MSG_Error, "Remove")
                            _MsgError = .MSG_Error
                            Result = False

                            Exit For

                        End If
                    End With

                Next
            Else
                Throw New Exception("No se encontraron artículos a eliminar.")
            End If

            Return Result

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Funcion para obtener los precios de los articulos.
    ''' </summary>
    ''' <param name="pEmp_Id">Codigo de la Empresa.</param>
    ''' <param name="pSuc_Id">Codigo de la Sucursal.</param>
    ''' <param name="pBodega_Id">Codigo de la Bodega.</param>
    ''' <param name="pCliente_Id">Codigo del Cliente.</param>
    ''' <param name="pCategoria_Id">Codigo de la Categoria.</param>
    ''' <param name="pTipo_Cliente_Id">Codigo del tipo de Cliente.</param>
    ''' <param name="pCliente_Precio">Indicador de Precio 1, 2, 3, 4, 5 ó 6.</param>
    ''' <returns>Funcion List(Of TConsultaPrecioArticulo).</returns>
    ''' <remarks></remarks>
    Public Function Precio_Articulo(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, _
                                   ByVal pBodega_Id As Integer, ByVal pCliente_Id As Integer, _
                                   ByVal pCategoria_Id As Integer, ByVal pTipo_Cliente_Id As Integer, _
                                   ByVal pCliente_Precio As Integer, ByVal pDescuento_Maximo_Venta As String) As List(Of AccesoTablas.TConsultaPrecioArticulo)

        ' Builds the list returned by Precio_Articulo: one entry per favorite of pCategoria_Id
        ' that is active for sale at the branch and held in the warehouse. Each entry's AxS_Precio
        ' ends up with discount and tax applied, and the list is sorted by Articulo_Orden,
        ' descending. No rows yield an empty list; any failure returns Nothing with no message
        ' saved.
        Dim Lista_Precio_Articulo As New List(Of AccesoTablas.TConsultaPrecioArticulo)

        Try
            Dim pDia As Integer = 0
            ' pDia runs from 1 for Monday to 7 for Sunday, as the day flags Descuento_Dia1 to
            ' Descuento_Dia7 do. Example: on a Wednesday pDia is 3.
            pDia = DatePart(DateInterval.Weekday, Now, FirstDayOfWeek.Monday, FirstWeekOfYear.Jan1)

            ' ********************************************************************
            '                    PRECIO NETO - DEFINITIVO
            ' ********************************************************************

            ' -----------------------
            ' LOS PRECIOS
            ' -----------------------
            Dim d_Precio As New TCase(New TValue(pCliente_Precio), _
                                       New TValue(""), _
                                       "AxS_Precio")
            ' Chooses which of the six price columns of Articulo_x_Sucursal to read from
            ' pCliente_Precio. For example, 3 selects AxS_Precio3. Values outside 1 to 6 fall to
            ' the empty default of the TCase.
            With d_Precio
                .AddWhen(New TValue(1), _
                         New TField("B", "AxS_Precio1"))
                .AddWhen(New TValue(2), _
                         New TField("B", "AxS_Precio2"))
                .AddWhen(New TValue(3), _
                         New TField("B", "AxS_Precio3"))
                .AddWhen(New TValue(4), _
                         New TField("B", "AxS_Precio4"))
                .AddWhen(New TValue(5), _
                         New TField("B", "AxS_Precio5"))
                .AddWhen(New TValue(6), _
                         New TField("B", "AxS_Precio6"))
            End With

            Dim d_Margen As New TCase(New TValue(pCliente_Precio), _
                                       New TValue(""), _
                                       "AxS_Margen")
            ' Chooses the margin column with the same price level as d_Precio, so price and margin
            ' always come from the same level. The margin is compared later with the client's
            ' Cliente_Utilidad.
            With d_Margen
                .AddWhen(New TValue(1), _
                         New TField("B", "AxS_Margen1"))
                .AddWhen(New TValue(2), _
                         New TField("B", "AxS_Margen2"))
                .AddWhen(New TValue(3), _
                         New TField("B", "AxS_Margen3"))
                .AddWhen(New TValue(4), _
                         New TField("B", "AxS_Margen4"))
                .AddWhen(New TValue(5), _
                         New TField("B", "AxS_Margen5"))
                .AddWhen(New TValue(6), _
                         New TField("B", "AxS_Margen6"))
            End With

            ' relaciondo articulo sucursal bodega
            Dim J_Articulo_Sucursal As New TJoin(TTipoJoin.Left, "Articulo_x_Sucursal", "B", True)
            ' Links each article to its branch data. The join is a Left join, but the WHERE
            ' conditions on B.Suc_Id and B.AxS_Activo_Venta leave out articles that have no branch
            ' row.
            With J_Articulo_Sucursal
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            End With

            ' Links the branch data to the warehouse rows of the same branch. The filter on
            ' C.Bodega_Id below keeps only articles present in pBodega_Id.
            Dim J_Articulo_Sucursal_bodega As New TJoin(TTipoJoin.Left, "Articulo_x_Bodega", "C", True)
            With J_Articulo_Sucursal_bodega
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))
            End With

            ' Links each article to its favorites row, which supplies Articulo_Orden. Filtering
            ' D.Categoria_Id below restricts the list to the favorites of the requested category.
            Dim Join_Articulos As New TJoin(TTipoJoin.Left, "PV_Favoritos_Articulos", "D", True)
            With Join_Articulos
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))
            End With

            Dim Query_Precio As New TQuery(_Transaccion.Conexion)

            With Query_Precio
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Articulo_Nombre"))
                .Selected(New TField("D", "Articulo_Orden"))
                .Selected(d_Precio)
                .Selected(d_Margen)

                ' These constant columns give every row the fields that the mapping below reads.
                ' They start at 0 or empty text and are filled in later from the tax, price-list
                ' and discount steps.
                .Selected(New TValue("0", "Impuesto_Porcentaje"))

                .Selected(New TValue("0", "Cliente_Lista_Precio_Id"))

                .Selected(New TValue("0", "Descuento_Id"))
                .Selected(New TValue("''", "Descuento_Nombre"))
                .Selected(New TValue("0", "Descuento_Porcentaje"))
                .Selected(New TValue("0", "Descuento_Tipo"))

                .Selected(New TField("A", "Depto_Id"))
                .Selected(New TField("A", "Categoria_Id"))
                .Selected(New TField("A", "SubCategoria_Id"))

                .From(New TFrom("Articulo", "A", True))
                .From(J_Articulo_Sucursal)
                .From(J_Articulo_Sucursal_bodega)
                .From(Join_Articulos)

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))

                .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
                .Where(New TField("B", "AxS_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))
                .Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pBodega_Id))
                ' The category filter is on the favorites table D, not on A.Categoria_Id, so an
                ' article is listed under the favorite category it was added to.
                .Where(New TField("D", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(pCategoria_Id))

                If (.Open) Then

                    ' Each row becomes a TConsultaPrecioArticulo with zero tax and discount. The
                    ' later steps change these objects in place, so updating an object found in a
                    ' query also updates the returned list.
                    If (.RowCount > 0) Then

                        ' agrego los articulos a la lista de precio
                        Lista_Precio_Articulo = _
                            (From r As DataRow In .Data.Rows
                               Select New AccesoTablas.TConsultaPrecioArticulo With {.Emp_Id = r("Emp_Id"), _
                                                                                     .Articulo_Id = r("Articulo_Id"), _
                                                                                     .Articulo_Nombre = r("Articulo_Nombre"), _
                                                                                     .Articulo_Orden = r("Articulo_Orden"), _
                                                                                     .AxS_Precio = r("AxS_Precio"), _
                                                                                     .AxS_Margen = r("AxS_Margen"), _
                                                                                     .Impuesto_Porcentaje = r("Impuesto_Porcentaje"), _
                                                                                     .Cliente_Lista_Precio_Id = r("Cliente_Lista_Precio_Id"), _
                                                                                     .Descuento_Id = r("Descuento_Id"), _
                                                                                     .Descuento_Nombre = r("Descuento_Nombre"), _
                                                                                     .Descuento_Porcentaje = r("Descuento_Porcentaje"), _
                                                                                     .Descuento_Tipo = r("Descuento_Tipo"), _
                                                                                     .Depto_Id = r("Depto_Id"), _
                                                                                     .Categoria_Id = r("Categoria_Id"), _
                                                                                     .SubCategoria_Id = r("SubCategoria_Id")}).ToList

                        ' ahora debo entregarle al datatable la lista de articulo en cuestion
                        _Articulos = String.Empty
                        ' Collects every listed article id, quoted, for the tax and price-list IN
                        ' filters. The list is not empty here, since this branch runs only when
                        ' rows were found.
                        Lista_Precio_Articulo.ForEach(AddressOf Obtiene_Articulos)

                        ' en esta query obtengo los impuestos, por el delete inicial tengo que reconstituirlo 
                        ' puesto que las tablas de articulos están todas anexadas en las descripciones.
                        Dim d_J_Impuesto_Sucursal As New TJoin(TTipoJoin.Left, "Impuesto_Sucursal", "B", True)
                        ' Tax rates come from Impuesto_Sucursal, joined by company and tax id. The
                        ' filters below keep the rates of this branch that apply to sales.
                        With d_J_Impuesto_Sucursal
                            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                            .Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("B", "Impuesto_Id"))
                        End With
                        ' Joins the client's tax exemptions, matched by pCliente_Id. The IsNull
                        ' test below keeps only taxes whose exemption column is null or 0.
                        Dim d_J_Impuesto_Clientes As New TJoin(TTipoJoin.Inner, "Impuesto_Exento_Cliente", "C", True)
                        With d_J_Impuesto_Clientes
                            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                            .Where(New TField("B", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("C", "Impuesto_Id"))
                            .Where(New TField("C", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(pCliente_Id))
                        End With
                        ' Joins the exemptions of the client type, matched by pTipo_Cliente_Id,
                        ' with the same IsNull test as the client exemptions.
                        Dim d_J_Impuesto_T_Cliente As New TJoin(TTipoJoin.Inner, "Impuesto_Exento_Tipo_Cliente", "D", True)
                        With d_J_Impuesto_T_Cliente
                            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                            .Where(New TField("B", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("D", "Impuesto_Id"))
                            .Where(New TField("D", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(pTipo_Cliente_Id))
                        End With
                        Dim d_Q_impuesto As New TQuery(_Transaccion.Conexion)
                        With d_Q_impuesto
                            .Selected(New TField("A", "Articulo_Id"))
                            ' Adds up the tax percentages that apply to each article into one rate
                            ' named Impuesto_Monto.
                            .Selected(New TSum(New TField("B", "Impuesto_Porcentaje"), "Impuesto_Monto"))

                            .From(New TFrom("Impuesto_Articulo", "A", True))
                            .From(d_J_Impuesto_Sucursal)
                            .From(d_J_Impuesto_Clientes)
                            .From(d_J_Impuesto_T_Cliente)

                            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
                            .Where(New TField("B", "Impuesto_Aplica_Venta"), OperadoresFiltros.Igual, New TValue(1))
                            ' IsNull turns a missing exemption into 0, so the condition holds when
                            ' no exemption row matched, or when the joined Impuesto_Id is itself
                            ' 0.
                            .Where(New TIsNull(New TField("C", "Impuesto_Id"), New TValue(0)), OperadoresFiltros.Igual, New TValue(0))
                            .Where(New TIsNull(New TField("D", "Impuesto_Id"), New TValue(0)), OperadoresFiltros.Igual, New TValue(0))

                            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Articulos))

                            If (.Open) Then
                                If (.RowCount > 0) Then
                                    ' cargo el monto por cada articulo
                                    Dim Lista_Impresto As List(Of TImpArt) = _
                                        (From r As DataRow In .Data.Rows
                                            Select New TImpArt With {.Articulo_Id = r("Articulo_Id"), _
                                                                     .Impuesto_Monto = r("Impuesto_Monto")}).ToList

                                    For Each Registro As AccesoTablas.TConsultaPrecioArticulo In Lista_Precio_Articulo
                                        ' The rates are added up again per article in memory. For
                                        ' example, an article with rows of 13 and 2 gets 15. An
                                        ' article without tax rows sums to 0, the same as its
                                        ' starting value.
                                        Dim pImporte As Double = (From p In Lista_Impresto Where p.Articulo_Id = Registro.Articulo_Id _
                                                                  Select p.Impuesto_Monto).Sum()

                                        If (Not IsNothing(pImporte)) Then
                                            Registro.Impuesto_Porcentaje = pImporte
                                        End If

                                    Next
                                End If
                            Else
                                Throw New Exception(.MSG_Error)
                            End If

                        End With


                        ' ahora debo ir por los precios de lista precio
                        Dim q_lista_precio As New TJoin(TTipoJoin.Left, "PV_Lista_Precios_Detalle", "B", True)
                        ' Joins the detail prices of each price list header by company and list
                        ' id.
                        With q_lista_precio
                            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                            .Where(New TField("A", "ListaP_Id"), OperadoresFiltros.Igual, New TField("B", "ListaP_Id"))

                        End With

                        ' Joins the clients assigned to each price list. The filter on
                        ' C.Cliente_Id below keeps only lists assigned to pCliente_Id.
                        Dim q_lista_cliente As New TJoin(TTipoJoin.Left, "PV_Lista_Precios_Clientes", "C", True)
                        With q_lista_cliente
                            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                            .Where(New TField("A", "ListaP_Id"), OperadoresFiltros.Igual, New TField("C", "ListaP_Id"))

                        End With

                        Dim pQuery As New TQuery(_Transaccion.Conexion)
                        With pQuery
                            .Selected(New TField("B", "Articulo_Id"))
                            .Selected(New TField("B", "Detalle_Precio"))
                            .Selected(New TField("B", "ListaP_Id"))

                            .From(New TFrom("PV_Lista_Precios_Encabezado", "A", True))
                            .From(q_lista_precio)
                            .From(q_lista_cliente)

                            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                            .Where(New TField("C", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(pCliente_Id))

                            ' Both sides are compared as yyyyMMdd text. Text in that form orders
                            ' the same way as the dates it encodes, so the two conditions select
                            ' lists whose validity range includes today, both ends inclusive.
                            .Where(New TDateTOString(New TField("A", "ListaP_Desde"), FormatoFechas.yyyyMMdd), _
                            OperadoresFiltros.MenorOIgual, New TValue(Format(Now, "yyyyMMdd")))


                            .Where(New TDateTOString(New TField("A", "ListaP_Hasta"), FormatoFechas.yyyyMMdd), _
                            OperadoresFiltros.MayorOIgual, New TValue(Format(Now, "yyyyMMdd")))


                            ' Only active lists apply, and the filter on _Articulos limits the
                            ' detail rows to the articles being priced.
                            .Where(New TField("A", "ListaP_Activa"), OperadoresFiltros.Igual, New TValue(1))
                            ' solo los precios del articulo involucrado
                            .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Articulos))

                            If (.Open) Then
                                If (.RowCount > 0) Then

                                    ' alimento los precios vs lista de precios
                                    Dim Lista_Precios As List(Of TListaPrecio) = _
                                        (From r As DataRow In .Data.Rows
                                         Select New TListaPrecio With {.Articulo_Id = r("Articulo_Id"), _
                                                                       .Detalle_Precio = r("Detalle_Precio"), _
                                                                       .ListaPrecio_Id = r("ListaP_Id")}).ToList

                                    For Each Registro As AccesoTablas.TConsultaPrecioArticulo In Lista_Precio_Articulo
                                        ' When several active lists price the same article,
                                        ' FirstOrDefault takes the first row returned, and no
                                        ' ORDER BY is set on this query. Articles without a list
                                        ' row keep their branch price and their
                                        ' Cliente_Lista_Precio_Id of 0.
                                        Dim Qk_Precio_Lista As TListaPrecio = (From p In Lista_Precios Where p.Articulo_Id = Registro.Articulo_Id Select p).FirstOrDefault
                                        If (Not IsNothing(Qk_Precio_Lista)) Then
                                            'puedo tener precio de lista de precios
                                            With Registro
                                                ' Setting Cliente_Lista_Precio_Id marks the article
                                                ' as list priced. The Obtiene_*_Sin_Lista_Precio
                                                ' helpers then leave it out, so article, category,
                                                ' department and supplier discounts skip it.
                                                .AxS_Precio = Qk_Precio_Lista.Detalle_Precio
                                                .Cliente_Lista_Precio_Id = Qk_Precio_Lista.ListaPrecio_Id
                                            End With
                                        End If
                                        ' else mantiene su precio
                                    Next
                                End If
                            Else
                                Throw New Exception(.MSG_Error)
                            End If
                        End With

                        ' ahora debo ir sobre los descuentos
                        Dim Descuento_Sucursal As New TJoin(TTipoJoin.Left, "Descuento_Venta_Sucursal", "B", True)
                        ' Joins each discount to its branch rows. The filter on B.Suc_Id below
                        ' leaves only discounts assigned to pSuc_Id.
                        With Descuento_Sucursal
                            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                            .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TField("B", "Descuento_Id"))
                        End With
                        Dim Lista_descuentos_sucursal As New List(Of TDescuentoActivo)
                        Dim Q_DesSuc As New TQuery(_Transaccion.Conexion)
                        With Q_DesSuc
                            .Selected(New TField("A", "Emp_Id"))
                            .Selected(New TField("A", "Descuento_Id"))
                            .Selected(New TField("A", "Descuento_Nombre"))
                            .Selected(New TField("A", "Descuento_Monto"))
                            .Selected(New TField("A", "Tipo_Id"))

                            .From(New TFrom("Descuento_Venta", "A", True))
                            .From(Descuento_Sucursal)

                            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                            ' Requires a positive Descuento_Id. The client discount built later
                            ' uses id 0, so it can never be matched against these branch
                            ' discounts.
                            .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Mayor, New TValue(0))
                            .Where(New TDateTOString(New TField("A", "Descuento_Fecha_Inicio"), FormatoFechas.yyyyMMdd), _
                            OperadoresFiltros.MenorOIgual, New TValue(Format(Now, "yyyyMMdd")))


                            .Where(New TDateTOString(New TField("A", "Descuento_Fecha_Final"), FormatoFechas.yyyyMMdd), _
                            OperadoresFiltros.MayorOIgual, New TValue(Format(Now, "yyyyMMdd")))

                            ' Besides the date range, the discount must be within its daily time
                            ' window, with both ends inclusive. The current time is formatted as
                            ' HH:mm:ss for the comparison.
                            .Where(New TDateTOString(New TField("A", "Descuento_Hora_Inicio"), FormatoFechas.HHmmss), _
                            OperadoresFiltros.MenorOIgual, New TValue(Format(Now, "HH:mm:ss")))


                            .Where(New TDateTOString(New TField("A", "Descuento_Hora_Final"), FormatoFechas.HHmmss), _
                            OperadoresFiltros.MayorOIgual, New TValue(Format(Now, "HH:mm:ss")))

                            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))

                            ' Each fragment embeds pDia as a literal number, so only the fragment
                            ' whose number equals pDia can be true. For example, when pDia is 3
                            ' the third fragment becomes (3 = 3 And Descuento_Dia3 = 1), and the
                            ' other six compare unequal numbers and are false.
                            .WhereOR(New TField("", "(" & pDia & " = 1 And Descuento_Dia1"), OperadoresFiltros.Igual, New TField("", "1)"))
                            .WhereOR(New TField("", "(" & pDia & " = 2 And Descuento_Dia2"), OperadoresFiltros.Igual, New TField("", "1)"))
                            .WhereOR(New TField("", "(" & pDia & " = 3 And Descuento_Dia3"), OperadoresFiltros.Igual, New TField("", "1)"))
                            .WhereOR(New TField("", "(" & pDia & " = 4 And Descuento_Dia4"), OperadoresFiltros.Igual, New TField("", "1)"))
                            .WhereOR(New TField("", "(" & pDia & " = 5 And Descuento_Dia5"), OperadoresFiltros.Igual, New TField("", "1)"))
                            .WhereOR(New TField("", "(" & pDia & " = 6 And Descuento_Dia6"), OperadoresFiltros.Igual, New TField("", "1)"))
                            .WhereOR(New TField("", "(" & pDia & " = 7 And Descuento_Dia7"), OperadoresFiltros.Igual, New TField("", "1)"))

                            If (.Open) Then
                                ' The active discounts are kept in memory with their name, amount
                                ' and type. The later queries return only article and discount
                                ' ids, and they are completed from this list.
                                If (.RowCount > 0) Then
                                    ' cargo los descuentos a una lista de descuentos
                                    Lista_descuentos_sucursal = _
                                        (From r As DataRow In .Data.Rows
                                            Select New TDescuentoActivo With {.Emp_Id = r("Emp_Id"), _
                                                                                 .Descuento_Id = r("Descuento_Id"), _
                                                                                 .Descuento_Nombre = r("Descuento_Nombre"), _
                                                                                 .Descuento_Monto = r("Descuento_Monto"), _
                                                                                 .Descuento_Tipo = r("Tipo_Id")
                                                                                 }).ToList

                                End If
                            Else
                                Throw New Exception(.MSG_Error)
                            End If
                        End With

                        ' ahora debo ir por cada uno de los descuentos si existe (Ponderación Individual Específico)
                        ' en cada articulo y su categoria y ver si tenemos descuentos monetarios que aplicar sobre el articulo 
                        ' en cuestion, Tengo que ponderar el descuento.
                        _Descuentos = String.Empty
                        Lista_descuentos_sucursal.ForEach(AddressOf Obtiene_Descuentos)
                        ' No active discount leaves the list empty, and "0" keeps the IN lists
                        ' that follow valid.
                        If (Lista_descuentos_sucursal.Count = 0) Then
                            _Descuentos = "0"
                        End If

                        ' Ahora debo ir por los descuentos específicos al articulo (Ponderación Individual Específico) 
                        Dim Lista_Descuento_Articulos As New List(Of TDescuentoArticulo)
                        _Articulos_Sin_Lista_Precio = String.Empty
                        ' Only articles still without a price list are eligible for
                        ' article-specific discounts. When every article is list priced, '' keeps
                        ' the IN list from being empty.
                        Lista_Precio_Articulo.ForEach(AddressOf Obtiene_Articulos_Sin_Lista_Precio)
                        If (String.IsNullOrEmpty(_Articulos_Sin_Lista_Precio)) Then
                            _Articulos_Sin_Lista_Precio = "''"
                        End If

                        Dim Q_DesArt As New TQuery(_Transaccion.Conexion)
                        ' Finds the article-specific discounts among the currently active ones.
                        ' The name, amount and type come back as placeholder constants and are
                        ' copied from Lista_descuentos_sucursal below.
                        With Q_DesArt
                            .Selected(New TField("A", "Emp_Id"))
                            .Selected(New TField("A", "Articulo_Id"))
                            .Selected(New TField("A", "Descuento_Id"))
                            .Selected(New TValue("''", "Descuento_Nombre"))
                            .Selected(New TValue("0", "Descuento_Monto"))
                            .Selected(New TValue("0", "Descuento_Tipo"))

                            .From(New TFrom("Descuento_Venta_Articulo", "A", True))

                            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                            .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.En, New TConjunto(_Descuentos))
                            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Articulos_Sin_Lista_Precio))

                            If (.Open) Then
                                If (.RowCount > 0) Then

                                    Lista_Descuento_Articulos = _
                                        (From r As DataRow In .Data.Rows
                                            Select New TDescuentoArticulo With {.Emp_Id = r("Emp_Id"), _
                                                                                .Articulo_Id = r("Articulo_Id"), _
                                                                                 .Descuento_Id = r("Descuento_Id"), _
                                                                                 .Descuento_Nombre = r("Descuento_Nombre"), _
                                                                                 .Descuento_Monto = r("Descuento_Monto"), _
                                                                                 .Descuento_Tipo = r("Descuento_Tipo")}).ToList


                                    ' ahora debo actualizar los descuentos definidos en los descuentos
                                    For Each Descuento_Art In Lista_Descuento_Articulos

                                        ' Each row is completed from the active discount with the
                                        ' same id. Because the query already filtered by
                                        ' _Descuentos, a match is expected, and a row without one
                                        ' keeps its zero amount.
                                        Dim Qk_Desc = (From p In Lista_descuentos_sucursal Where p.Descuento_Id = Descuento_Art.Descuento_Id Select p).FirstOrDefault
                                        If (Not IsNothing(Qk_Desc)) Then
                                            'Buscar el mejor descuento.
                                            With Descuento_Art
                                                .Descuento_Id = Qk_Desc.Descuento_Id
                                                .Descuento_Nombre = Qk_Desc.Descuento_Nombre
                                                .Descuento_Monto = Qk_Desc.Descuento_Monto
                                                .Descuento_Tipo = Qk_Desc.Descuento_Tipo
                                            End With
                                        End If
                                        ' en el caso de en que no lo hubiere resulta intactu
                                    Next

                                End If
                            Else
                                Throw New Exception(.MSG_Error)
                            End If
                        End With

                        ' En los descuentos monetarios por categorias
                        Dim Lista_descuentos_monetarios As New List(Of TDescuentoArticulo)
                        _Categorias = String.Empty
                        ' Collects the distinct categories of the articles without a price list,
                        ' for the category discount filter.
                        Lista_Precio_Articulo.ForEach(AddressOf Obtiene_Categorias_Sin_Lista_Precio)
                        If (String.IsNullOrEmpty(_Categorias)) Then
                            _Categorias = "0"
                        End If

                        Dim Q_DesCat As New TQuery(_Transaccion.Conexion)
                        ' Joins category discounts to Articulo through the category, giving one
                        ' row for each article of the company in a discounted category, including
                        ' articles that are not in the priced list. Extra articles make no
                        ' difference, since the final step looks discounts up by the listed
                        ' article ids.
                        With Q_DesCat
                            .Selected(New TField("A", "Emp_Id"))
                            .Selected(New TField("B", "Articulo_Id"))
                            .Selected(New TField("A", "Descuento_Id"))
                            .Selected(New TValue("''", "Descuento_Nombre"))
                            .Selected(New TValue("0", "Descuento_Monto"))
                            .Selected(New TValue("0", "Descuento_Tipo"))

                            .From(New TFrom("Descuento_Venta_Categoria", "A", True))
                            .From(New TFrom("Articulo", "B", True))

                            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                            .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("B", "Categoria_Id"))

                            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                            .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.En, New TConjunto(_Descuentos))
                            .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.En, New TConjunto(_Categorias))

                            If (.Open) Then
                                If (.RowCount > 0) Then

                                    Lista_descuentos_monetarios = _
                                        (From r As DataRow In .Data.Rows
                                            Select New TDescuentoArticulo With {.Emp_Id = r("Emp_Id"), _
                                                                               .Articulo_Id = r("Articulo_Id"), _
                                                                                .Descuento_Id = r("Descuento_Id"), _
                                                                                .Descuento_Nombre = r("Descuento_Nombre"), _
                                                                                .Descuento_Monto = r("Descuento_Monto"), _
                                                                                .Descuento_Tipo = r("Descuento_Tipo")
                                                                                 }).ToList

                                    ' ahora debo actualizar los descuentos definidos en los descuentos
                                    For Each Descuento_Art In Lista_descuentos_monetarios

                                        ' Completes each category row from the active discount
                                        ' with the same id, as was done for the article discounts.
                                        Dim Qk_Desc = (From p In Lista_descuentos_sucursal Where p.Descuento_Id = Descuento_Art.Descuento_Id Select p).FirstOrDefault
                                        If (Not IsNothing(Qk_Desc)) Then
                                            'Buscar el mejor descuento.
                                            With Descuento_Art
                                                .Descuento_Id = Qk_Desc.Descuento_Id
                                                .Descuento_Nombre = Qk_Desc.Descuento_Nombre
                                                .Descuento_Monto = Qk_Desc.Descuento_Monto
                                                .Descuento_Tipo = Qk_Desc.Descuento_Tipo
                                            End With
                                        End If
                                        ' en el caso de en que no lo hubiere resulta intactu
                                    Next

                                End If
                            Else
                                Throw New Exception(.MSG_Error)
                            End If
                        End With

                        ' en los descuentos por departamentos
                        Dim Lista_descuentos_departamentos As New List(Of TDescuentoArticulo)
                        _Departamentos = String.Empty
                        ' Collects the distinct departments of the articles without a price list,
                        ' for the department discount filter.
                        Lista_Precio_Articulo.ForEach(AddressOf Obtiene_Departamentos_Sin_Lista_Precio)
                        If (String.IsNullOrEmpty(_Departamentos)) Then
                            _Departamentos = "0"
                        End If

                        Dim Q_DesDep As New TQuery(_Transaccion.Conexion)
                        ' Joins department discounts to Articulo through Depto_Id, giving one row
                        ' for each article of the company in a discounted department, whether
                        ' listed or not.
                        With Q_DesDep
                            .Selected(New TField("A", "Emp_Id"))
                            .Selected(New TField("B", "Articulo_Id"))
                            .Selected(New TField("A", "Descuento_Id"))
                            .Selected(New TValue("''", "Descuento_Nombre"))
                            .Selected(New TValue("0", "Descuento_Monto"))
                            .Selected(New TValue("0", "Descuento_Tipo"))

                            .From(New TFrom("Descuento_Venta_Departamento", "A", True))
                            .From(New TFrom("Articulo", "B", True))

                            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                            .Where(New TField("A", "Depto_Id"), OperadoresFiltros.Igual, New TField("B", "Depto_Id"))

                            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                            .Where(New TField("A", "Descuento_Id"), OperadoresFiltros.En, New TConjunto(_Descuentos))
                            .Where(New TField("A", "Depto_Id"), OperadoresFiltros.En, New TConjunto(_Departamentos))

                            If (.Open) Then
                                If (.RowCount > 0) Then

                                    Lista_descuentos_departamentos = _
                                        (From r As DataRow In .Data.Rows
                                            Select New TDescuentoArticulo With {.Emp_Id = r("Emp_Id"), _
                                                                                .Articulo_Id = r("Articulo_Id"), _
                                                                                 .Descuento_Id = r("Descuento_Id"), _
                                                                                 .Descuento_Nombre = r("Descuento_Nombre"), _
                                                                                 .Descuento_Monto = r("Descuento_Monto"), _
                                                                                 .Descuento_Tipo = r("Descuento_Tipo")
                                                                                 }).ToList


                                    ' ahora debo actualizar los descuentos definidos en los descuentos
                                    For Each Descuento_Art In Lista_descuentos_departamentos

                                        ' Completes each department row from the active discount
                                        ' with the same id.
                                        Dim Qk_Desc = (From p In Lista_descuentos_sucursal Where p.Descuento_Id = Descuento_Art.Descuento_Id Select p).FirstOrDefault
                                        If (Not IsNothing(Qk_Desc)) Then
                                            'Buscar el mejor descuento.
                                            With Descuento_Art
                                                .Descuento_Id = Qk_Desc.Descuento_Id
                                                .Descuento_Nombre = Qk_Desc.Descuento_Nombre
                                                .Descuento_Monto = Qk_Desc.Descuento_Monto
                                                .Descuento_Tipo = Qk_Desc.Descuento_Tipo
                                            End With
                                        End If
                                        ' en el caso de en que no lo hubiere resulta intactu
                                    Next

                                End If
                            Else
                                Throw New Exception(.MSG_Error)
                            End If
                        End With

                        ' en los descuentos por proveedores
                        Dim Lista_descuentos_monetarios_proveedores As New List(Of TDescuentoArticulo)
                        _Articulos_Sin_Lista_Precio = String.Empty
                        ' Rebuilds the list of articles without a price list, in the same way as
                        ' before the article discount query, before the supplier discounts are
                        ' read.
                        Lista_Precio_Articulo.ForEach(AddressOf Obtiene_Articulos_Sin_Lista_Precio)
                        If (String.IsNullOrEmpty(_Articulos_Sin_Lista_Precio)) Then
                            _Articulos_Sin_Lista_Precio = "''"
                        End If

                        Dim Join_Desc_Proveedor As New TJoin(TTipoJoin.Left, "Descuento_Venta_Proveedor", "B", True)
                        With Join_Desc_Proveedor
                            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                            ' The IN filter on active discount ids is part of the join condition,
                            ' not the WHERE clause. Suppliers without an active discount still
                            ' return their articles, with a null Descuento_Id.
                            .Where(New TField("B", "Descuento_Id"), OperadoresFiltros.En, New TConjunto(_Descuentos))
                            .Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TField("B", "Prov_Id"))
                        End With

                        Dim Q_DesProv As New TQuery(_Transaccion.Conexion)
                        With Q_DesProv
                            .Selected(New TField("A", "Emp_Id"))
                            .Selected(New TField("A", "Articulo_Id"))
                            .Selected(New TField("B", "Descuento_Id"))
                            .Selected(New TValue("''", "Descuento_Nombre"))

                            .Selected(New TValue("0", "Descuento_Monto"))
                            .Selected(New TValue("0", "Descuento_Tipo"))

                            .From(New TFrom("Articulo_x_Proveedor", "A", True))
                            .From(Join_Desc_Proveedor)

                            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Articulos_Sin_Lista_Precio))

                            If (.Open) Then
                                ' The rows with a null Descuento_Id, left by the outer join, are
                                ' dropped before mapping, so only suppliers with an active
                                ' discount contribute.
                                If (.RowCount > 0) Then

                                    Lista_descuentos_monetarios_proveedores = _
                                        (From r As DataRow In .Data.Rows
                                            Where Not IsDBNull(r("Descuento_Id"))
                                            Select New TDescuentoArticulo With {.Emp_Id = r("Emp_Id"), _
                                                                               .Articulo_Id = r("Articulo_Id"), _
                                                                                .Descuento_Id = r("Descuento_Id"), _
                                                                                .Descuento_Nombre = r("Descuento_Nombre"), _
                                                                                .Descuento_Monto = r("Descuento_Monto"), _
                                                                                .Descuento_Tipo = r("Descuento_Tipo")
                                                                                 }).ToList

                                    ' ahora debo actualizar los descuentos definidos en los descuentos
                                    For Each Descuento_Art In Lista_descuentos_monetarios_proveedores

                                        ' Completes each supplier row from the active discount
                                        ' with the same id.
                                        Dim Qk_Desc = (From p In Lista_descuentos_sucursal Where p.Descuento_Id = Descuento_Art.Descuento_Id Select p).FirstOrDefault
                                        If (Not IsNothing(Qk_Desc)) Then
                                            'Buscar el mejor descuento.
                                            With Descuento_Art
                                                .Descuento_Id = Qk_Desc.Descuento_Id
                                                .Descuento_Nombre = Qk_Desc.Descuento_Nombre
                                                .Descuento_Monto = Qk_Desc.Descuento_Monto
                                                .Descuento_Tipo = Qk_Desc.Descuento_Tipo
                                            End With
                                        End If
                                        ' en el caso de en que no lo hubiere resulta intacto
                                    Next

                                End If
                            Else
                                Throw New Exception(.MSG_Error)
                            End If
                        End With

                        Dim Lista_descuentos_monetarios_clientes As New List(Of TDescuentoArticulo)
                        ' ASI QUE TENEMOS EL DESCUENTO ASOCIADO A UN CLIENTE
                        Dim Q_Descuento_Cliente As New TQuery(_Transaccion.Conexion)
                        ' Reads the client's own discount. It gets the fixed id 0, the name Desc.
                        ' Cliente and type 5, and Cliente_Utilidad is taken as the minimum margin
                        ' an article needs to receive it.
                        With Q_Descuento_Cliente
                            .Selected(New TField("A", "Emp_Id"))

                            .Selected(New TValue("0", "Descuento_Id"))
                            .Selected(New TValue("Desc. Cliente", "Descuento_Nombre"))

                            .Selected(New TField("A", "Cliente_Descuento", "Descuento_Monto"))
                            .Selected(New TValue("5", "Descuento_Tipo"))
                            .Selected(New TField("A", "Cliente_Utilidad"))


                            .From(New TFrom("Cliente", "A", True))
                            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                            .Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(pCliente_Id))
                            ' A client with no discount above 0 returns no row, so the client step
                            ' adds nothing.
                            .Where(New TField("A", "Cliente_Descuento"), OperadoresFiltros.Mayor, New TValue(0))

                            If (.Open) Then

                                If (.RowCount > 0) Then
                                    ' Gives the client discount only to articles whose margin
                                    ' reaches Cliente_Utilidad. For example, with a
                                    ' Cliente_Utilidad of 20, articles with margins of 25 and 15
                                    ' give one entry, for the first. Articles with a list price
                                    ' are included too, since this step has no list-price filter.
                                    Dim Lista_Descuento_Cliente As List(Of AccesoTablas.TConsultaPrecioArticulo) = _
                                        (From w In Lista_Precio_Articulo
                                           Where w.AxS_Margen >= Q_Descuento_Cliente.Data.Rows(0).Item("Cliente_Utilidad")
                                           Select w).ToList

                                    If Not IsNothing(Lista_Descuento_Cliente) Then
                                        Lista_descuentos_monetarios_clientes = (From p In Lista_Descuento_Cliente _
                                                                               Select New TDescuentoArticulo _
                                                                               With {.Emp_Id = p.Emp_Id, _
                                                                                     .Articulo_Id = p.Articulo_Id, _
                                                                                     .Descuento_Id = Q_Descuento_Cliente.Data.Rows(0).Item("Descuento_Id"), _
                                                                                     .Descuento_Nombre = Q_Descuento_Cliente.Data.Rows(0).Item("Descuento_Nombre"), _
                                                                                     .Descuento_Monto = Q_Descuento_Cliente.Data.Rows(0).Item("Descuento_Monto"), _
                                                                                     .Descuento_Tipo = Q_Descuento_Cliente.Data.Rows(0).Item("Descuento_Tipo")}).ToList()
                                    End If

                                End If
                            Else
                                Throw New Exception(.MSG_Error)
                            End If
                        End With

                        ' *******************************************************************************
                        ' ahora tengo que sumar todos los descuentos como si fueran un monto solo
                        ' *******************************************************************************

                        Dim Lista_Descuentos_tot As New List(Of TDescuentoArticulo)

                        ' Puts every discount source into one list, giving one entry per article
                        ' and discount, ready to be reduced per article.
                        Agregar_Lista_Descuento(Lista_Descuentos_tot, Lista_Descuento_Articulos)
                        Agregar_Lista_Descuento(Lista_Descuentos_tot, Lista_descuentos_monetarios)
                        Agregar_Lista_Descuento(Lista_Descuentos_tot, Lista_descuentos_departamentos)
                        Agregar_Lista_Descuento(Lista_Descuentos_tot, Lista_descuentos_monetarios_proveedores)
                        Agregar_Lista_Descuento(Lista_Descuentos_tot, Lista_descuentos_monetarios_clientes)

                        ' solo resta dejar el mejor descuento, siempre que esten parametrizados
                        Dim Lista_Mejor_Descuento As New List(Of TDescuentoArticulo)
                        ' pDescuento_Maximo_Venta is a String and is converted to Boolean for this
                        ' comparison, so it must hold text that converts. When it is True, all the
                        ' discounts of an article are added up. For example, an article with 5 and
                        ' 10 gets 15.
                        If (pDescuento_Maximo_Venta = True) Then
                            Lista_Mejor_Descuento = (From O In Lista_Descuentos_tot _
                                                     Group O By O.Emp_Id, _
                                                                O.Articulo_Id _
                                                     Into DescMonto = Sum(O.Descuento_Monto) _
                                                     Select New TDescuentoArticulo With {.Emp_Id = Emp_Id, _
                                                                                         .Articulo_Id = Articulo_Id, _
                                                                                         .Descuento_Id = 0, _
                                                                                         .Descuento_Nombre = "", _
                                                                                         .Descuento_Monto = DescMonto, _
                                                                                         .Descuento_Tipo = 0}).ToList

                        Else

                            ' Otherwise each article keeps only its largest discount. With 5 and
                            ' 10 the article gets 10.
                            Lista_Mejor_Descuento = (From O In Lista_Descuentos_tot _
                                                     Group O By O.Emp_Id, _
                                                                O.Articulo_Id _
                                                     Into DescMonto = Max(O.Descuento_Monto) _
                                                     Select New TDescuentoArticulo With {.Emp_Id = Emp_Id, _
                                                                                         .Articulo_Id = Articulo_Id, _
                                                                                         .Descuento_Id = 0, _
                                                                                         .Descuento_Nombre = "", _
                                                                                         .Descuento_Monto = DescMonto, _
                                                                                         .Descuento_Tipo = 0}).ToList


                        End If
                        ' ****************************************************************
                        ' *******************     PRECIO SIN IVA      ********************
                        ' *******************     PRECIO CON IVA      ********************
                        ' ****************************************************************


                        For Each Registro_Articulo As AccesoTablas.TConsultaPrecioArticulo In Lista_Precio_Articulo

                            ' buscamos los datos del descuento.
                            Dim Lis_descuentos_sucursal As TDescuentoArticulo = _
                                (From p In Lista_Mejor_Descuento _
                                     Where p.Emp_Id = Registro_Articulo.Emp_Id _
                                     And p.Articulo_Id = Registro_Articulo.Articulo_Id _
                                     Select p).FirstOrDefault

                            ' Descuento_Monto is applied as a percentage. An article with no entry
                            ' gets a discount of 0, and the price is then reduced by the discount
                            ' and raised by the tax, rounded to two decimals. For example, 100
                            ' with 10 percent off and 13 percent tax gives 100 × 0.9 × 1.13 =
                            ' 101.70. The loop runs once per article, so the price is changed only
                            ' once.
                            If (Not IsNothing(Lis_descuentos_sucursal)) Then
                                Registro_Articulo.Descuento_Porcentaje = Lis_descuentos_sucursal.Descuento_Monto
                            Else
                                Registro_Articulo.Descuento_Porcentaje = 0
                            End If

                            ' ahora debo sacar el impuesto que verdaderamente gana el local por cobrar

                            Registro_Articulo.AxS_Precio = Math.Round(Registro_Articulo.AxS_Precio * _
                            (1 - (Registro_Articulo.Descuento_Porcentaje / 100)) * (1 + (Registro_Articulo.Impuesto_Porcentaje / 100)), 2)


                        Next

                        ' debo ordenar la lista por el orden del articulo

                        Lista_Precio_Articulo = (From x In Lista_Precio_Articulo Order By x.Articulo_Orden Descending).ToList

                    End If
                Else
                    ' The base query failed, so the exception leads to the catch, which returns
                    ' Nothing.
                    Throw New Exception(.MSG_Error)
                End If

            End With

        Catch ex As Exception
            ' Every exception in the method, from any of its queries or conversions, becomes a
            ' Nothing result. No message is written to _MsgError or the log.
            Lista_Precio_Articulo = Nothing
        End Try

        Return Lista_Precio_Articulo

    End Function


    ''' <summary>
    ''' Funcion usada para consultar los articulos favoritos definidos.
    ''' </summary>
    ''' <param name="Param">Objeto tipo "AccesoTablas.ParamFilter", con los criterios a filtrar.</param>
    ''' <returns>Valor tipo Boolean, indicando si la consulta se realizo.</returns>
    ''' <remarks></remarks>
    Public Function HayDefinidos(ByVal Param As AccesoTablas.ParamFilter) As Boolean
        ' Lists the favorites of every category of Param.Empresa, joined to Articulo for names,
        ' keeping articles whose own category is above 0. Despite the name, it returns True
        ' whenever the query succeeds, even with no rows; callers use _Eof to learn whether any
        ' favorites exist.
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)

            With Query

                .Selected(New TField("A", "Articulo_Id", "Id"))
                .Selected(New TField("B", "Articulo_Nombre", "Nombre"))
                .Selected(New TField("A", "Articulo_Orden", "Orden"))

                .From(New TFrom("PV_Favoritos_Articulos", "A", True))
                .From(New TFrom("Articulo", "B", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

                ' The filter is on the article's own category in Articulo (B), not on the
                ' favorites table, so favorites of articles with category 0 or below are left out.
                .Where(New TField("B", "Categoria_Id"), OperadoresFiltros.Mayor, New TValue(0))

                .OrdenBy(New TField("A", "Articulo_Orden"), TipoOrden.Ascendente)

                If (.Open = True) Then
                    _Eof = If(.RowCount > 0, False, True)
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    ' Assigning to the function name sets the return value, and the function then
                    ' ends normally.
                    HayDefinidos = True
                Else
                    Metodos.Save_Msg(Me, .MSG_Error, "HayDefinidos")
                    _MsgError = .MSG_Error
                    HayDefinidos = False
                End If
            End With
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            HayDefinidos = False
        End Try
    End Function

    ''' <summary>
    ''' Funcion para agregar un detalle a una Lista de Descuento Artículo.
    ''' </summary>
    ''' <param name="pListaDescuentoOriginal">Lista de Descuento Original.</param>
    ''' <param name="pNuevaListaDescuento">Lista de Articulos a agregar.</param>
    ''' <remarks></remarks>
    Private Sub Agregar_Lista_Descuento(ByRef pListaDescuentoOriginal As List(Of TDescuentoArticulo), _
                                        ByVal pNuevaListaDescuento As List(Of TDescuentoArticulo))

        ' Appends the items of the new list to the combined list. Every list Precio_Articulo
        ' passes in starts as an empty list and is replaced only by a ToList result, so none of
        ' them is Nothing.
        For Each ary In pNuevaListaDescuento
            pListaDescuentoOriginal.Add(ary)
        Next

    End Sub

    ''' <summary>
    ''' ForEach callback that adds one article id to _Articulos, quoted and with each single quote
    ''' doubled, so the text can go inside an SQL IN list. For example, ids A1 and O'B produce
    ''' 'A1','O''B'.
    ''' </summary>
    Private Sub Obtiene_Articulos(ByVal pListaArticulos As AccesoTablas.TConsultaPrecioArticulo)
        ' lleno los articulos diferentes
        If Not (IsNothing(pListaArticulos)) Then
            If (String.IsNullOrEmpty(_Articulos) = True) Then
                _Articulos = "'" & Replace(pListaArticulos.Articulo_Id, "'", "''") & "'"
            Else
                _Articulos &= ",'" & Replace(pListaArticulos.Articulo_Id, "'", "''") & "'"
            End If

        Else
            ' A Nothing item replaces the whole list with '', dropping any ids already collected.
            _Articulos = "''"
        End If
    End Sub

    ''' <summary>
    ''' Like Obtiene_Articulos, but adds only articles with Cliente_Lista_Precio_Id of 0. While no
    ''' article has qualified the list stays empty, so the first qualifying article starts it
    ''' without a leading comma.
    ''' </summary>
    Private Sub Obtiene_Articulos_Sin_Lista_Precio(ByVal pListaArticulos As AccesoTablas.TConsultaPrecioArticulo)
        ' lleno los articulos sin lista de precio
        If Not (IsNothing(pListaArticulos)) Then
            If (String.IsNullOrEmpty(_Articulos_Sin_Lista_Precio) = True) Then
                If pListaArticulos.Cliente_Lista_Precio_Id = 0 Then
                    _Articulos_Sin_Lista_Precio = "'" & Replace(pListaArticulos.Articulo_Id, "'", "''") & "'"
                End If

            Else
                If pListaArticulos.Cliente_Lista_Precio_Id = 0 Then
                    _Articulos_Sin_Lista_Precio &= ",'" & Replace(pListaArticulos.Articulo_Id, "'", "''") & "'"
                End If

            End If

        Else
            _Articulos_Sin_Lista_Precio = "''"
        End If
    End Sub

    ''' <summary>
    ''' Adds an article's category to _Categorias when the article has no price list and its
    ''' category is not yet present. Categories are numbers and are not quoted.
    ''' </summary>
    Private Sub Obtiene_Categorias_Sin_Lista_Precio(ByVal pListaArticulos As AccesoTablas.TConsultaPrecioArticulo)
        ' lleno las categorias diferentes
        If Not (IsNothing(pListaArticulos)) Then
            If (String.IsNullOrEmpty(_Categorias) = True) Then
                If pListaArticulos.Cliente_Lista_Precio_Id = 0 Then
                    _Categorias = pListaArticulos.Categoria_Id
                End If
            Else
                If pListaArticulos.Cliente_Lista_Precio_Id = 0 Then
                    ' Wrapping both the list and the id in commas matches whole entries only. For
                    ' example, with "4,12" and category 2, ",4,12," does not contain ",2,", so the
                    ' result is "4,12,2", whereas a plain Contains("2") would have found the 2
                    ' inside 12.
                    If Not ("," & _Categorias & ",").Contains("," & pListaArticulos.Categoria_Id.ToString & ",") Then
                        _Categorias &= "," & pListaArticulos.Categoria_Id
                    End If
                End If
            End If
        Else
            _Categorias = "0"
        End If

    End Sub

    ''' <summary>
    ''' Adds an article's department to _Departamentos when the article has no price list and its
    ''' department is not yet present, using the same comma-wrapped test as the categories.
    ''' </summary>
    Private Sub Obtiene_Departamentos_Sin_Lista_Precio(ByVal pListaArticulos As AccesoTablas.TConsultaPrecioArticulo)
        ' lleno los departamentos diferentes
        If Not (IsNothing(pListaArticulos)) Then
            If (String.IsNullOrEmpty(_Departamentos) = True) Then
                If pListaArticulos.Cliente_Lista_Precio_Id = 0 Then
                    _Departamentos = pListaArticulos.Depto_Id
                End If
            Else
                If pListaArticulos.Cliente_Lista_Precio_Id = 0 Then
                    If Not ("," & _Departamentos & ",").Contains("," & pListaArticulos.Depto_Id.ToString & ",") Then
                        _Departamentos &= "," & pListaArticulos.Depto_Id
                    End If
                End If
            End If
        Else
            _Departamentos = "0"
        End If
    End Sub

    ''' <summary>
    ''' Adds an active discount id to _Descuentos without checking for duplicates. An id repeated in
    ''' the IN list does not change what the query matches.
    ''' </summary>
    Private Sub Obtiene_Descuentos(ByVal pListaDescuentos As TDescuentoActivo)
        ' lleno los descuentos diferentes
        If Not (IsNothing(pListaDescuentos)) Then
            If (String.IsNullOrEmpty(_Descuentos) = True) Then
                _Descuentos = pListaDescuentos.Descuento_Id
            Else
                _Descuentos &= "," & pListaDescuentos.Descuento_Id
            End If

        Else
            _Descuentos = "0"
        End If
    End Sub

    ''' <summary>
    ''' Funcion usada para cargar el registro seleccionado.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub Record_Load()
        ' Copies the first row of _Data.Tables(0) into _Cols. That row must exist and hold every
        ' column read here, which is the case when ListKey calls it after finding at least one
        ' row.
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Categoria_Id = .Item("Categoria_Id")
            _Cols.Articulo_Id = .Item("Articulo_Id")
            _Cols.Articulo_Orden = .Item("Articulo_Orden")
            _Cols.Articulo_Fec_Actualizacion = .Item("Articulo_Fec_Actualizacion")
            _Cols.Usuario_Id = .Item("Usuario_Id")
            _Cols.Consecutivo = .Item("Consecutivo")
        End With

    End Sub

    ''' <summary>
    ''' Loads the Consecutivo of each favorite of _Cols.Emp_Id and _Cols.Categoria_Id into _Data,
    ''' ordered by position. Elimina_Todos reads these values to log each row it deletes. A query
    ''' failure returns False with the message saved.
    ''' </summary>
    Public Function Lista() As Boolean
        Try

            Dim Query As New TQuery(_Transaccion.Conexion)
            With Query

                .Selected(New TField("A", "Consecutivo"))
                .From(New TFrom("PV_Favoritos_Articulos", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))

                .OrdenBy(New TField("A", "Articulo_Orden"), TipoOrden.Ascendente)

                If (.Open = True) Then

                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    Return True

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
    ''' Metodo que obtiene el proximo identity a manejar.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetNext_Identity() As Long
        ' Returns the next display position, not a table identity: the highest Articulo_Orden of
        ' _Cols.Emp_Id and _Cols.Categoria_Id plus one. Both ids must be set before the call. A
        ' failed query throws with the query's error.
        Dim pQuery As New TQuery(_Transaccion.Conexion)
        With pQuery
            .Selected(New TMax(New TField("A", "Articulo_Orden"), "Maximo"))
            .From(New TFrom("PV_Favoritos_Articulos", "A", True))

            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))

            If (.Open) Then
                ' MAX over a category with no rows returns one row holding NULL, so an empty
                ' category starts at position 1.
                If (IsDBNull(.Data.Rows(0).Item("Maximo"))) Then
                    ' no hay detalle
                    Return 1
                Else
                    ' Otherwise the next position follows the current maximum. For example, a
                    ' maximum of 7 gives 8.
                    Return .Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function


End Class
