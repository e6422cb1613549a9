' Manages each company's ordered list of favourite categories stored in PV_Favoritos_Categorias,
' on top of the TManagerTable base. _Cols holds the current record. Callers set Emp_Id and
' Categoria_Id (and Usuario for writes) before calling a method, and ListKey with Record_Load
' copies a stored row back into it. Categoria_Orden is kept as a running position per company:
' Insert appends at GetNext_Identity, Remove closes the gap it leaves, and four move methods swap
' or rotate positions. Public methods catch their errors, log them through Save_Msg, keep the text
' in _MsgError and return False or Nothing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Public Class TCategoriaFavoritos
    Inherits WELVAVEX.AccesoTablas.TManagerTable


    ''' <summary>
    ''' _Cols is both the key read by every query and the target written by Record_Load. List and a
    ''' ListKey call that finds no row call Initialize on it, so values set before those calls may
    ''' not survive them.
    ''' </summary>
    Private _Cols As New TRegCategoriaFavoritos
    ''' <summary>
    ''' The setter replaces the whole record object; later methods read and write the new instance,
    ''' not the one held before.
    ''' </summary>
    Public Property Col() As TRegCategoriaFavoritos
        Get
            Col = _Cols
        End Get
        Set(ByVal value As TRegCategoriaFavoritos)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' The connection goes to the base class; every command below is built on
    ''' _Transaccion.Conexion.
    ''' </summary>
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Appends the category at the end of its company's order. Categoria_Orden comes from
    ''' GetNext_Identity, so with existing positions 1..7 the new row gets 8. _Cols.Emp_Id must be
    ''' set first because GetNext_Identity filters by it. Returns False with _MsgError set when
    ''' either the order query or the insert fails.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Dim ins As WELVAVEX.AccesoDatos.TInsert

        Try

            ins = New TInsert(_Transaccion.Conexion)

            ' The computed position is written back into _Cols so the caller can read where the
            ' new row was placed.
            _Cols.Categoria_Orden = CInt(GetNext_Identity())

            With ins
                .Table = "PV_Favoritos_Categorias"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Categoria_Id", New TValue(_Cols.Categoria_Id))
                .Into("Categoria_Orden", New TValue(_Cols.Categoria_Orden))
                ' The update date always comes from the local clock, not from _Cols.
                .Into("Categoria_Fec_Actualizacion", New TValue(Now))
                .Into("Usuario_Id", New TValue(_Cols.Usuario))

                If .Execute Then
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Insert")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Rewrites the order, update date and user of the single row keyed by Emp_Id and Categoria_Id.
    ''' No other row is shifted, so the caller must keep positions distinct when setting
    ''' Categoria_Orden directly.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Dim upd As WELVAVEX.AccesoDatos.TUpdate

        Try

            upd = New TUpdate(_Transaccion.Conexion)

            With upd
                .Table = "PV_Favoritos_Categorias"
                .SetValue("Categoria_Orden", New TValue(_Cols.Categoria_Orden))
                .SetValue("Categoria_Fec_Actualizacion", New TValue(Now))
                .SetValue("Usuario_Id", New TValue(_Cols.Usuario))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))

                If .Execute Then
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Modify")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Deletes the current category and closes the gap it leaves. With positions 1..4 and the
    ''' deleted row at 2, the rows at 3 and 4 become 2 and 3. The stored position must be read
    ''' before the row is deleted, because the shift needs it. A TBitTablaBorrar entry then records
    ''' the deletion. Any failure returns False with _MsgError set.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Dim bit As TBitTablaBorrar
        Dim del As WELVAVEX.AccesoDatos.TDelete
        Dim paramFav As ParamFilter
        Dim fav As TArticuloFavoritos

        Try
            'No se puede elminar la categoría si tiene artículos relacionados
            fav = New TArticuloFavoritos(_Transaccion.Conexion)
            ' The article list is filtered by company and category. A category that still has
            ' favourite articles is refused by throwing, and the Catch below turns that into a
            ' False return carrying this message.
            paramFav = New ParamFilter
            With paramFav
                .Empresa = _Cols.Emp_Id
                .Categoria = _Cols.Categoria_Id
                .TipoFiltro = TParam.CATEGORIA
            End With

            ' If the article query itself fails, List returns False, the check is skipped and the
            ' delete goes ahead.
            If fav.List(paramFav) Then
                If fav.Data.Tables(0).Rows.Count > 0 Then
                    Throw New Exception("No se puede eliminar la Categoría debido a que tiene Artículos relacionados.")
                End If
            End If

            ' ListKey loads the stored row into _Cols, which supplies the Categoria_Orden used by
            ' the shift below; its Boolean result is not used.
            ListKey()

            del = New TDelete(_Transaccion.Conexion)

            With del
                .Table = "PV_Favoritos_Categorias"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                If .Execute Then
                    Dim update As New TUpdate(_Transaccion.Conexion)
                    With update
                        .Table = "PV_Favoritos_Categorias"
                        ' Every remaining row of the company above the deleted position moves down
                        ' by one, so the positions stay contiguous.
                        .SetValue("Categoria_Orden", New TExpOperation(New TField("Categoria_Orden"), OperacionExp.Resta, New TValue(1)))
                        .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                        ' This extra filter limits the shift to rows whose Categoria_Id is greater
                        ' than zero.
                        .Where(New TField("Categoria_Id"), OperadoresFiltros.Mayor, New TValue(0))
                        .Where(New TField("Categoria_Orden"), OperadoresFiltros.Mayor, New TValue(_Cols.Categoria_Orden))

                        If .Execute Then

                            ' The bit entry requires the table name, and Consecutivo carries the
                            ' category id. A failed insert is thrown and ends as a False return,
                            ' after the delete and shift have already run.
                            bit = New TBitTablaBorrar(_Transaccion.Conexion)

                            With bit
                                .Col.Tabla_Nombre = "PV_Favoritos_Categorias"  'Obligatorio
                                .Col.Consecutivo = _Cols.Categoria_Id 'No es obligatorio , solo se pone si se tiene un solo campo de llave primaria
                                If .Insert = False Then Throw New Exception(.MSG_Error)
                            End With
                            bit = Nothing

                            Return True
                        Else
                            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Update Categoria Orden")
                            _MsgError = .MSG_Error
                            Return False
                        End If
                    End With
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Remove")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the single row for _Cols.Emp_Id and _Cols.Categoria_Id. When the row is found, the
    ''' result is placed in _Data and copied into _Cols through Record_Load. With no row, it sets
    ''' _Eof, stores "No hay datos" and returns False. A query error also returns False.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim sel As WELVAVEX.AccesoDatos.TQuery

        Try
            sel = New TQuery(_Transaccion.Conexion)
            With sel
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Categoria_Id"))
                .Selected(New TField("A", "Categoria_Orden"))
                .Selected(New TField("A", "Categoria_Fec_Actualizacion"))
                .Selected(New TField("A", "Usuario_Id"))
                .From(New WELVAVEX.AccesoDatos.TFrom("PV_Favoritos_Categorias", "A", True))
                .Where(New TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New TField("Categoria_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Categoria_Id))
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        ' Clear runs before the result table is added, and Record_Load then reads
                        ' Tables(0) of _Data.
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
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "ListKey")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the company's favourite categories with their names, ordered by position, into _Data
    ''' with the columns Id, Nombre and Orden. TipoFiltro ID narrows the list to one category and
    ''' NOMBRE applies a Parecido match on the name; any other value lists them all. An empty result
    ''' still returns True, and _Eof tells the caller there were no rows.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Dim sel As WELVAVEX.AccesoDatos.TQuery

        Try
            sel = New TQuery(_Transaccion.Conexion)
            With sel
                .Selected(New TField("A", "Categoria_Id", "Id"))
                .Selected(New TField("B", "Categoria_Nombre", "Nombre"))
                .Selected(New TField("A", "Categoria_Orden", "Orden"))
                .From(New WELVAVEX.AccesoDatos.TFrom("PV_Favoritos_Categorias", "A", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Categoria_Articulo", "B", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                ' These two conditions join A and B on company and category id. A favourite with
                ' no matching Categoria_Articulo row therefore does not appear.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("B", "Categoria_Id"))
                If Param.TipoFiltro = TParam.ID Then
                    .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                ElseIf Param.TipoFiltro = TParam.NOMBRE Then
                    .Where(New TField("B", "Categoria_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If
                .OrdenBy(New TField("A", "Categoria_Orden"), TipoOrden.Ascendente)
                If .Open Then
                    _Eof = (.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    ' The result can hold many rows, so _Cols is initialised rather than loaded
                    ' from one of them.
                    _Cols.Initialize()
                    ' Assigning to the function name sets the return value that is returned at End
                    ' Function.
                    List = True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    List = False
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the list in memory instead of in _Data. It first reads the ids and positions of the
    ''' company's favourites in order, then fetches each name through a separate
    ''' TCategoriaArticulo.ListKey call, one query per category. Returns an empty list when the
    ''' company has none and Nothing when a query fails, so callers must handle both.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegCategoriaFavoritos)
        Dim sel As WELVAVEX.AccesoDatos.TQuery
        Dim List_Categorias As New List(Of TRegCategoriaFavoritos)
        Dim Categoria As TCategoriaArticulo

        Try
            sel = New TQuery(_Transaccion.Conexion)
            List_Categorias = New List(Of TRegCategoriaFavoritos)
            With sel
                .Selected(New TField("A", "Categoria_Id", "Id"))
                .Selected(New TField("A", "Categoria_Orden", "Orden"))
                .From(New WELVAVEX.AccesoDatos.TFrom("PV_Favoritos_Categorias", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .OrdenBy(New TField("A", "Categoria_Orden"), TipoOrden.Ascendente)
                If .Open Then
                    ' Only Categoria_Id and Categoria_Orden are set here; Emp_Id, Usuario and the
                    ' date are not filled in these records.
                    List_Categorias = (From A In sel.Data.Rows Select New TRegCategoriaFavoritos With {
                                                                                        .Categoria_Id = A("Id") _
                                                                                    , .Categoria_Orden = A("Orden")
                                                                                    }).ToList
                    If List_Categorias.Count > 0 Then
                        Categoria = New TCategoriaArticulo(_Transaccion.Conexion)
                        With Categoria
                            ' One TCategoriaArticulo instance is reused, with only Categoria_Id
                            ' changing per pass. A failed lookup leaves that record's
                            ' Categoria_Nombre unset without stopping the loop.
                            .Col.Emp_Id = Param.Empresa
                            For Each _cat As TRegCategoriaFavoritos In List_Categorias
                                .Col.Categoria_Id = _cat.Categoria_Id
                                If .ListKey Then
                                    _cat.Categoria_Nombre = .Col.Nombre
                                End If
                            Next
                        End With
                    End If
                Else
                    ' Throwing sends the query error through the Catch, so the method returns
                    ' Nothing rather than a partial list.
                    Throw New Exception(.MSG_Error)
                End If
            End With
            Return List_Categorias
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Moves the current category one position up by swapping it with its neighbour. Example: with
    ''' the category at 3, the row at 2 is first set to 3, then the category is set to 2. The
    ''' neighbour must move first because it is found by position; setting the category to 2 first
    ''' would make both rows match Categoria_Orden = 2. A missing category returns False.
    ''' </summary>
    Public Function Subir_Nivel() As Boolean
        Dim Categoria_Orden As Integer = 0
        Dim Categoria_OrdenAnterior As Integer = 1
        Try
            Dim selq As New TQuery(_Transaccion.Conexion)
            With selq
                .Selected(New TField("A", "Categoria_Orden"))
                .From(New WELVAVEX.AccesoDatos.TFrom("PV_Favoritos_Categorias", "A", True))
                .Where(New TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New TField("Categoria_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Categoria_Id))
                If .Open Then
                    If .RowCount > 0 Then
                        Categoria_Orden = CInt(.Data.Rows(0)("Categoria_Orden"))
                        Categoria_OrdenAnterior = Categoria_Orden - 1
                        ' Position 1 is the top, so a category already there returns True with
                        ' nothing changed.
                        If Categoria_OrdenAnterior < 1 Then Return True
                        Dim update As New TUpdate(_Transaccion.Conexion)
                        With update
                            .Table = "PV_Favoritos_Categorias"
                            .SetValue("Categoria_Orden", New TValue(Categoria_Orden))
                            .SetValue("Categoria_Fec_Actualizacion", New TValue(Now))
                            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            ' The neighbour is matched only by company and position, not by id.
                            .Where(New TField("Categoria_Orden"), OperadoresFiltros.Igual, New TValue(Categoria_OrdenAnterior))
                            If .Execute Then
                                Dim update2 As New TUpdate(_Transaccion.Conexion)
                                With update2
                                    .Table = "PV_Favoritos_Categorias"
                                    .SetValue("Categoria_Orden", New TValue(Categoria_OrdenAnterior))
                                    .SetValue("Categoria_Fec_Actualizacion", New TValue(Now))
                                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                                    .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                                    If .Execute Then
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
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves the current category to position 1 and pushes every row that was ahead of it back by
    ''' one. Example: with the category at 4, the rows at 1, 2 and 3 become 2, 3 and 4, then the
    ''' category is set to 1. Returns False when the category is not found.
    ''' </summary>
    Public Function Subir_Inicio() As Boolean
        Dim Categoria_Orden As Integer = 0
        ' This is the target position, fixed at 1, and it is also the lower bound of the shift.
        Dim Categoria_OrdenFinal As Integer = 1
        Try
            Dim selq As New TQuery(_Transaccion.Conexion)
            With selq
                .Selected(New TField("A", "Categoria_Orden"))
                .From(New WELVAVEX.AccesoDatos.TFrom("PV_Favoritos_Categorias", "A", True))
                .Where(New TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New TField("Categoria_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Categoria_Id))
                If .Open Then
                    If .RowCount > 0 Then
                        Categoria_Orden = CInt(.Data.Rows(0)("Categoria_Orden"))
                        Dim update As New TUpdate(_Transaccion.Conexion)
                        With update
                            .Table = "PV_Favoritos_Categorias"
                            .SetValue("Categoria_Orden", New TExpOperation(New TField("Categoria_Orden"), OperacionExp.Suma, New TValue(1)))
                            .SetValue("Categoria_Fec_Actualizacion", New TValue(Now))
                            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            ' Together with the next condition this selects positions from 1 up
                            ' to, but not including, the category's own. The category itself is
                            ' therefore not shifted before it is set to 1.
                            .Where(New TField("Categoria_Orden"), OperadoresFiltros.MayorOIgual, New TValue(Categoria_OrdenFinal))
                            .Where(New TField("Categoria_Orden"), OperadoresFiltros.Menor, New TValue(Categoria_Orden))
                            If .Execute Then
                                Dim update2 As New TUpdate(_Transaccion.Conexion)
                                With update2
                                    .Table = "PV_Favoritos_Categorias"
                                    .SetValue("Categoria_Orden", New TValue(Categoria_OrdenFinal))
                                    .SetValue("Categoria_Fec_Actualizacion", New TValue(Now))
                                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                                    .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                                    If .Execute Then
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
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves the current category to the last position. It reads its position and the company's
    ''' maximum, moves every row after it forward by one, and then puts the category at that
    ''' maximum. Example: positions 1..5 with the category at 2: rows 3, 4 and 5 become 2, 3 and 4,
    ''' and the category becomes 5. Both values are read before any update, so the maximum is the
    ''' old one.
    ''' </summary>
    Public Function Bajar_Final() As Boolean
        Dim Categoria_Orden As Integer = 0
        Dim Categoria_OrdenFin As Integer = 0
        Try
            Dim selq As New TQuery(_Transaccion.Conexion)
            With selq
                .Selected(New TField("A", "Categoria_Orden"))
                .From(New WELVAVEX.AccesoDatos.TFrom("PV_Favoritos_Categorias", "A", True))
                .Where(New TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New TField("Categoria_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Categoria_Id))
                If .Open Then
                    If .RowCount > 0 Then
                        Categoria_Orden = CInt(.Data.Rows(0)("Categoria_Orden"))

                        Dim selq2 As New TQuery(_Transaccion.Conexion)
                        With selq2
                            ' The MAX is aliased Categoria_Orden so it can be read under the same
                            ' column name below.
                            .Selected(New TMax(New TField("A", "Categoria_Orden"), "Categoria_Orden"))
                            .From(New WELVAVEX.AccesoDatos.TFrom("PV_Favoritos_Categorias", "A", True))
                            .Where(New TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                            If .Open Then
                                If .RowCount > 0 Then
                                    Categoria_OrdenFin = CInt(.Data.Rows(0)("Categoria_Orden"))
                                    Dim update As New TUpdate(_Transaccion.Conexion)
                                    With update
                                        .Table = "PV_Favoritos_Categorias"
                                        .SetValue("Categoria_Orden", New TExpOperation(New TField("Categoria_Orden"), OperacionExp.Resta, New TValue(1)))
                                        .SetValue("Categoria_Fec_Actualizacion", New TValue(Now))
                                        .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                                        ' Strictly greater excludes the category itself, so after
                                        ' this shift the old maximum position is free for it.
                                        .Where(New TField("Categoria_Orden"), OperadoresFiltros.Mayor, New TValue(Categoria_Orden))
                                        If .Execute Then
                                            Dim update2 As New TUpdate(_Transaccion.Conexion)
                                            With update2
                                                .Table = "PV_Favoritos_Categorias"
                                                .SetValue("Categoria_Orden", New TValue(Categoria_OrdenFin))
                                                .SetValue("Categoria_Fec_Actualizacion", New TValue(Now))
                                                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                                                .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                                                If .Execute Then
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
                    Else
                        Return False
                    End If
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves the current category one position down by swapping it with the row just after it. The
    ''' neighbour moves first, for the same reason as in Subir_Nivel. Example: with the category at
    ''' 3, the row at 4 becomes 3, then the category becomes 4. A missing category returns False.
    ''' </summary>
    Public Function Bajar_Nivel() As Boolean
        Dim Categoria_Orden As Integer = 0
        Dim Categoria_OrdenSiguente As Integer = 1
        Try
            Dim selq As New TQuery(_Transaccion.Conexion)
            With selq
                .Selected(New TField("A", "Categoria_Orden"))
                .From(New WELVAVEX.AccesoDatos.TFrom("PV_Favoritos_Categorias", "A", True))
                .Where(New TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New TField("Categoria_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Categoria_Id))
                If .Open Then
                    If .RowCount > 0 Then
                        Categoria_Orden = CInt(.Data.Rows(0)("Categoria_Orden"))
                        Categoria_OrdenSiguente = Categoria_Orden + 1
                        ' GetNext_Identity returns the maximum plus one, so reaching it means the
                        ' category is already last and True is returned with no change. Example:
                        ' maximum 5 and category at 5 gives 6 >= 6.
                        If Categoria_OrdenSiguente >= GetNext_Identity() Then Return True
                        Dim update As New TUpdate(_Transaccion.Conexion)
                        With update
                            .Table = "PV_Favoritos_Categorias"
                            .SetValue("Categoria_Orden", New TValue(Categoria_Orden))
                            .SetValue("Categoria_Fec_Actualizacion", New TValue(Now))
                            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            .Where(New TField("Categoria_Orden"), OperadoresFiltros.Igual, New TValue(Categoria_OrdenSiguente))
                            If .Execute Then
                                Dim update2 As New TUpdate(_Transaccion.Conexion)
                                With update2
                                    .Table = "PV_Favoritos_Categorias"
                                    .SetValue("Categoria_Orden", New TValue(Categoria_OrdenSiguente))
                                    .SetValue("Categoria_Fec_Actualizacion", New TValue(Now))
                                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                                    .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                                    If .Execute Then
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
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends each category in the list, in list order, at the end of its company's order, one
    ''' insert per item. Each record supplies its own Emp_Id, Categoria_Id and Usuario. The loop
    ''' stops at the first failed insert and returns False, and rows inserted before it remain. A
    ''' null or empty list is reported as an error.
    ''' </summary>
    Public Function Insert_Lista(ByVal pCategoriasFavoritos As List(Of TRegCategoriaFavoritos)) As Boolean
        Dim ins As WELVAVEX.AccesoDatos.TInsert
        Dim Resultado As Boolean = True

        Try
            If Not IsNothing(pCategoriasFavoritos) AndAlso pCategoriasFavoritos.Count > 0 Then
                ins = New TInsert(_Transaccion.Conexion)
                For Each _Cat As TRegCategoriaFavoritos In pCategoriasFavoritos
                    ' _Cols.Emp_Id is set before GetNext_Identity because that query filters by
                    ' it. The next position is read again for every item, so items of one company
                    ' get consecutive positions, for example 8, 9 and 10 after a maximum of 7.
                    _Cols.Emp_Id = _Cat.Emp_Id
                    _Cols.Categoria_Orden = CInt(GetNext_Identity())

                    ' One TInsert is reused for every item, and Clear is called before each item's
                    ' table and values are set.
                    ins.Clear()

                    With ins
                        .Table = "PV_Favoritos_Categorias"
                        .Into("Emp_Id", New TValue(_Cat.Emp_Id))
                        .Into("Categoria_Id", New TValue(_Cat.Categoria_Id))
                        .Into("Categoria_Orden", New TValue(_Cols.Categoria_Orden))
                        .Into("Categoria_Fec_Actualizacion", New TValue(Now))
                        .Into("Usuario_Id", New TValue(_Cat.Usuario))

                        If Not .Execute Then
                            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Insert")
                            _MsgError = .MSG_Error
                            Resultado = False
                            Exit For
                        End If
                    End With
                Next
            Else
                Throw New Exception("No se encontraron categorías a agregar.")
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Resultado = False
        End Try

        Return Resultado
    End Function

    ''' <summary>
    ''' Removes each listed category with the same steps as Remove: the article check, ListKey to
    ''' read the position, the delete, the shift of later positions and the TBitTablaBorrar entry. A
    ''' failed delete or shift does not stop the loop; Resultado becomes False and _MsgError keeps
    ''' the last message. A failed TBitTablaBorrar insert throws instead, which ends the loop.
    ''' </summary>
    Public Function Remove_Lista(ByVal pCategoriasFavoritos As List(Of TRegCategoriaFavoritos)) As Boolean
        Dim bit As TBitTablaBorrar
        Dim del As WELVAVEX.AccesoDatos.TDelete
        Dim paramFav As ParamFilter
        Dim fav As TArticuloFavoritos
        Dim Resultado As Boolean = True

        Try
            If Not IsNothing(pCategoriasFavoritos) AndAlso pCategoriasFavoritos.Count > 0 Then
                'No se puede eliminar la categoría si tiene artículos relacionados
                fav = New TArticuloFavoritos(_Transaccion.Conexion)
                paramFav = New ParamFilter
                ' paramFav and fav are reused for every item, and only Empresa, Categoria and
                ' TipoFiltro are reset each time.
                For Each _Cat As TRegCategoriaFavoritos In pCategoriasFavoritos
                    With paramFav
                        .Empresa = _Cat.Emp_Id
                        .Categoria = _Cat.Categoria_Id
                        .TipoFiltro = TParam.CATEGORIA
                    End With

                    If fav.List(paramFav) Then
                        If fav.Data.Tables(0).Rows.Count > 0 Then
                            _MsgError = "No se pueden eliminar las Categorías que tienen Artículos relacionados."
                            Resultado = False
                            ' A category with related articles is skipped rather than deleted, and
                            ' the rest of the list is still processed.
                            Continue For
                        End If
                    End If

                    _Cols.Emp_Id = _Cat.Emp_Id
                    _Cols.Categoria_Id = _Cat.Categoria_Id
                    ' The position is loaded for each item after earlier deletions may already
                    ' have shifted it, so the gap closed is the current one.
                    ListKey()

                    del = New TDelete(_Transaccion.Conexion)
                    With del
                        .Table = "PV_Favoritos_Categorias"
                        .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                        .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                        If .Execute Then
                            Dim update As New TUpdate(_Transaccion.Conexion)
                            With update
                                .Table = "PV_Favoritos_Categorias"
                                .SetValue("Categoria_Orden", New TExpOperation(New TField("Categoria_Orden"), OperacionExp.Resta, New TValue(1)))
                                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                                .Where(New TField("Categoria_Id"), OperadoresFiltros.Mayor, New TValue(0))
                                .Where(New TField("Categoria_Orden"), OperadoresFiltros.Mayor, New TValue(_Cols.Categoria_Orden))

                                If .Execute Then
                                    bit = New TBitTablaBorrar(_Transaccion.Conexion)
                                    With bit
                                        .Col.Tabla_Nombre = "PV_Favoritos_Categorias"  'Obligatorio
                                        .Col.Consecutivo = _Cols.Categoria_Id 'No es obligatorio , solo se pone si se tiene un solo campo de llave primaria
                                        If .Insert = False Then Throw New Exception(.MSG_Error)
                                    End With
                                    bit = Nothing
                                Else
                                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Update Categoria Orden")
                                    _MsgError = .MSG_Error
                                    Resultado = False
                                End If
                            End With
                        Else
                            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Remove")
                            _MsgError = .MSG_Error
                            Resultado = False
                        End If
                    End With
                Next
            Else
                Throw New Exception("No se encontraron categorías a eliminar.")
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Resultado = False
        End Try

        Return Resultado
    End Function

    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into _Cols. It needs at least one row, which ListKey
    ''' guarantees by calling it only when RowCount &gt; 0. CInt and CDate throw if any of these
    ''' columns holds DBNull.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim row As DataRow
        _Cols.Initialize()
        row = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = CInt(row("Emp_Id"))
        _Cols.Categoria_Id = CInt(row("Categoria_Id"))
        _Cols.Categoria_Orden = CInt(row("Categoria_Orden"))
        _Cols.Categoria_Fec_Actualizacion = CDate(row("Categoria_Fec_Actualizacion"))
        _Cols.Usuario = CInt(row("Usuario_Id"))
        row = Nothing
    End Sub

    ''' <summary>
    ''' Returns the company's highest Categoria_Orden plus one. A company with no rows (MAX is
    ''' DBNull) starts at 1; a failed query throws with its error. There is no Try here, so
    ''' exceptions reach the caller's handler. Example: a maximum of 7 gives 8.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim sellast As WELVAVEX.AccesoDatos.TQuery

        sellast = New TQuery(_Transaccion.Conexion)

        With sellast
            .Selected(New TMax(New TField("A", "Categoria_Orden"), "Maximo"))
            .From(New WELVAVEX.AccesoDatos.TFrom("PV_Favoritos_Categorias", "A", True))
            ' The maximum is taken per company, so each company's positions are numbered
            ' independently.
            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            If .Open Then
                If IsDBNull(.Data.Rows(0)("Maximo")) Then
                    Return 1
                Else
                    Return CLng(.Data.Rows(0)("Maximo") + 1)
                End If
            Else
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function

End Class
