' Reads and writes company seasons in the Temporada table and their links to articles in
' Articulo_x_Temporada, on top of the inherited table manager. Col holds the current record:
' Insert, Modify, Remove and ListKey take the key (Emp_Id, Temporada_Id) from it, and ListKey
' fills it back through Record_Load. List and ObtenerListaTemporadasXArticulo leave their results
' in _Data, while Lista returns them as objects. Failures are not raised to the caller; each
' method stores the text in _MsgError, usually logs it with Save_Msg, and returns False or
' Nothing. Remove and SalvarTemporadasXArticulo group several deletes and inserts in one
' transaction so that they commit or roll back together.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TTemporada : Inherits TManagerTable
    ''' <summary>
    ''' The shared current record. The write methods and ListKey read their key from it, and
    ''' ListKey, List and the article listing reset or refill it.
    ''' </summary>
    Private _Cols As New TRegTemporada
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Setting Col swaps the whole record object, so a reference to the previous record no longer
    ''' reflects later loads.
    ''' </summary>
    Public Property Col As TRegTemporada
        Get
            Return _Cols
        End Get
        Set(value As TRegTemporada)
            _Cols = value
        End Set
    End Property
    Public Overrides Function Insert() As Boolean
        Try
            Dim lSql As New TInsert(_Transaccion.Conexion)
            lSql.Table = "Temporada"

            ' Any Temporada_Id the caller set is overwritten here. Emp_Id must already be set,
            ' because numbering counts only that company's rows. If this query fails, its
            ' exception ends in the Catch and Insert returns False.
            _Cols.Temporada_Id = GetNext_Identity()

            lSql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            lSql.Into("Temporada_Id", New TValue(_Cols.Temporada_Id))
            lSql.Into("Temporada_Descripcion", New TValue(_Cols.Descripcion))
            lSql.Into("Temporada_Inicia", New TValue(_Cols.Inicia))
            lSql.Into("Temporada_Finaliza", New TValue(_Cols.Finaliza))
            ' The update date always comes from the clock at write time, not from
            ' Col.Fec_Actualizacion.
            lSql.Into("Temporada_Fec_Actualizacion", New TValue(Now))

            If lSql.Execute() Then
                Insert = True
            Else
                Save_Msg(Me, lSql.MSG_Error, "Insert")
                _MsgError = lSql.MSG_Error
                Insert = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Insert = False
        End Try
    End Function

    ''' <summary>
    ''' Only the description and the two dates are written. Emp_Id and Temporada_Id serve only to
    ''' find the row, so the key itself cannot be changed through Modify.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim lSql As New TUpdate(_Transaccion.Conexion)
            lSql.Table = "Temporada"

            lSql.SetValue("Temporada_Descripcion", New TValue(_Cols.Descripcion))
            lSql.SetValue("Temporada_Inicia", New TValue(_Cols.Inicia))
            lSql.SetValue("Temporada_Finaliza", New TValue(_Cols.Finaliza))
            lSql.SetValue("Temporada_Fec_Actualizacion", New TValue(Now))

            lSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            lSql.Where(New TField("Temporada_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Temporada_Id))

            If lSql.Execute() Then
                Modify = True
            Else
                Save_Msg(Me, lSql.MSG_Error, "Update")
                _MsgError = lSql.MSG_Error
                Modify = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Modify = False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try

            Dim lxSql As TDelete
            ' The transaction opens before the first delete, so the link rows and the season are
            ' removed together or not at all.
            _Transaccion.BeginTransaction()

            ' Borra sus asociaciones
            lxSql = New TDelete(_Transaccion.Conexion)
            ' Links go first so that no Articulo_x_Temporada row is left pointing to a season that
            ' no longer exists.
            lxSql.Table = "Articulo_x_Temporada"

            lxSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            lxSql.Where(New TField("Temporada_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Temporada_Id))
            If Not lxSql.Execute() Then
                ' A failed delete is turned into an exception so that the single Catch below
                ' handles logging and rollback for both steps.
                Throw New Exception(lxSql.MSG_Error)
            End If

            ' Borra la temporada
            lxSql = New TDelete(_Transaccion.Conexion)
            lxSql.Table = "Temporada"

            lxSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            lxSql.Where(New TField("Temporada_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Temporada_Id))
            If Not lxSql.Execute() Then
                Throw New Exception(lxSql.MSG_Error)
            End If

            _Transaccion.Commit()
            Remove = True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            ' The rollback undoes the link delete when the season delete fails.
            _Transaccion.RollBack()
            Remove = False
        End Try
    End Function


    Public Overrides Function ListKey() As Boolean
        Try
            Dim lsql As New TQuery(_Transaccion.Conexion)

            lsql.Selected(New TField("A", "Emp_Id"))
            lsql.Selected(New TField("A", "Temporada_Id"))
            lsql.Selected(New TField("A", "Temporada_Descripcion"))
            lsql.Selected(New TField("A", "Temporada_Inicia"))
            lsql.Selected(New TField("A", "Temporada_Finaliza"))
            lsql.Selected(New TField("A", "Temporada_Fec_Actualizacion"))
            lsql.From(New TFrom("Temporada", "A", True))

            lsql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            lsql.Where(New TField("A", "Temporada_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Temporada_Id))

            If lsql.Open Then
                ' On a hit, Clear empties _Data before the result table is added, so Record_Load
                ' finds this row at Tables(0).Rows(0).
                If lsql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(lsql.Data)
                    Record_Load()
                    ListKey = True
                    Exit Function
                Else
                    ' A missing key is not logged. It returns False with _Eof set and Col cleared,
                    ' so stale values from an earlier load are not left in Col.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    ListKey = False
                    Exit Function
                End If
            Else
                ' When the query itself fails, _Eof and Col keep their previous values.
                Save_Msg(Me, lsql.MSG_Error, "ListKey")
                _MsgError = lsql.MSG_Error
                ListKey = False
                Exit Function
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim lsql As New TQuery(_Transaccion.Conexion)

            lsql.Selected(New TField("A", "Temporada_Id", "Id"))
            lsql.Selected(New TField("A", "Temporada_Descripcion", "Descripción"))
            lsql.From(New TFrom("Temporada", "A", True))

            lsql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            ' Id filters on an exact id, and Nombre does a Parecido match on the description. Any
            ' other TipoFiltro lists every season of Param.Empresa.
            If Param.TipoFiltro = TParam.Id Then
                lsql.Where(New TField("A", "Temporada_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                lsql.Where(New TField("A", "Temporada_Descripcion"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If lsql.Open Then
                ' An empty result still returns True. Callers tell "none found" from a failure
                ' through _Eof.
                _Eof = lsql.RowCount <= 0
                Clear()
                _Data.Tables.Add(lsql.Data)
                _MsgError = ""
                ' Col is cleared because the results live only in _Data and do not stand for a
                ' single record.
                _Cols.Initialize()
                List = True
            Else
                Save_Msg(Me, lsql.MSG_Error, "List")
                _MsgError = lsql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Runs the same query as List but builds a list of records with only Temporada_Id and
    ''' Descripcion filled. It returns an empty list when nothing matches and Nothing on failure.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegTemporada)
        Try
            Dim lsql As New TQuery(_Transaccion.Conexion)
            Dim lTemporadas As New List(Of TRegTemporada)

            lsql.Selected(New TField("A", "Temporada_Id", "Id"))
            lsql.Selected(New TField("A", "Temporada_Descripcion", "Descripción"))
            lsql.From(New TFrom("Temporada", "A", True))

            lsql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.Id Then
                lsql.Where(New TField("A", "Temporada_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                lsql.Where(New TField("A", "Temporada_Descripcion"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If lsql.Open Then
                ' The column aliases Id and Descripción set in Selected are the names read here.
                lTemporadas = (From DataRow In lsql.Data.Rows
                               Select New TRegTemporada With {
                                   .Temporada_Id = CInt(DataRow("Id")),
                                   .Descripcion = CStr(DataRow("Descripción"))
                               }).ToList()
            Else
                Throw New Exception(lsql.MSG_Error)
            End If
            Return lTemporadas
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    Public Function ObtenerListaTemporadasXArticulo(Param As ParamFilter) As Boolean
        Try

            ' A season with no link row for the article has a null B.Emp_Id, which ISNULL turns
            ' into 0. The When branch maps 0 to False, and the True given to the constructor
            ' covers linked seasons. The result is exposed as column Activo.
            Dim lsel As New TCase(New TIsNull(New TField("B", "Emp_Id"), New TValue(0)), New TValue(True), "Activo")
            lsel.AddWhen(New TValue(0), New TValue(False))

            ' The article condition sits in the left join rather than in the Where, so every
            ' season of the company is returned. For example, with seasons 1, 2 and 3 and the
            ' article linked only to 2, three rows come back, and only season 2 has Activo True.
            Dim lFromTemporadaXArticulo As New TJoin(TTipoJoin.Left, "Articulo_x_Temporada", "B", True)
            lFromTemporadaXArticulo.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            lFromTemporadaXArticulo.Where(New TField("B", "Temporada_Id"), OperadoresFiltros.Igual, New TField("A", "Temporada_Id"))
            lFromTemporadaXArticulo.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))

            Dim lsql As New TQuery(_Transaccion.Conexion)
            lsql.Selected(New TField("A", "Emp_Id", "Emp_Id"))
            lsql.Selected(New TField("A", "Temporada_Id", "Id"))
            lsql.Selected(New TField("A", "Temporada_Descripcion", "Descripción"))
            lsql.Selected(lsel)
            lsql.From(New TFrom("Temporada", "A", True))
            lsql.From(lFromTemporadaXArticulo)

            lsql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' Rows with Temporada_Id 0 are always excluded from this listing.
            lsql.Where(New TField("A", "Temporada_Id"), OperadoresFiltros.Diferente, New TValue(0))

            If Param.TipoFiltro = TParam.Id Then
                lsql.Where(New TField("A", "Temporada_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                lsql.Where(New TField("A", "Temporada_Descripcion"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            lsql.OrdenBy(New TField("A", "Temporada_Descripcion"), TipoOrden.Ascendente)

            If lsql.Open Then
                ' As in List, zero rows still return True, and _Eof reports the empty case.
                _Eof = lsql.RowCount <= 0
                Clear()
                _Data.Tables.Add(lsql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, lsql.MSG_Error, "ObtenerListaTemporadasXArticulo")
                _MsgError = lsql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Expects rows with Emp_Id, Articulo_Id, Temporada_Id and Activo, as the article listing
    ''' produces plus Articulo_Id. The first row supplies the article key, so the table needs at
    ''' least one row.
    ''' </summary>
    Public Function SalvarTemporadasXArticulo(pDt As DataTable) As Boolean
        Try
            Dim LxTobrar As New TArticuloXTemporada(_Transaccion.Conexion)
            Dim Art As New TArticulo(_Transaccion.Conexion)
            Art.Col.Emp_Id = pDt.Rows(0)("Emp_Id")
            Art.Col.Articulo_Id = pDt.Rows(0)("Articulo_Id")
            ' The article must exist before anything is touched. This check runs before the
            ' transaction opens, so nothing needs rolling back.
            If Not Art.ListKey Then
                _MsgError = Art.MSG_Error
                Return False
            End If
            _Transaccion.BeginTransaction()
            Dim ldel As New TDelete(_Transaccion.Conexion)

            ' All current links of the article are deleted and then rebuilt from the Activo rows.
            ' The table is therefore a full replacement, not a merge.
            ldel.Table = "Articulo_x_Temporada"
            ldel.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Art.Col.Emp_Id))
            ldel.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(Art.Col.Articulo_Id))

            If Not ldel.Execute Then
                Save_Msg(Me, ldel.MSG_Error, "SalvarTemporadasXArticulo")
                _MsgError = ldel.MSG_Error
                _Transaccion.Rollback()
                Return False
            End If

            ' When the article has a non-blank Codigo_Hijo, that code's links are cleared as well
            ' and later receive the same seasons.
            If Trim(Art.Col.Codigo_Hijo) <> "" Then
                ' Clear resets the table and conditions of the reused delete, so the child's
                ' condition does not pile onto the parent's.
                ldel.Clear()

                ldel.Table = "Articulo_x_Temporada"
                ldel.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Art.Col.Emp_Id))
                ldel.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(Art.Col.Codigo_Hijo))

                If Not ldel.Execute Then
                    Save_Msg(Me, ldel.MSG_Error, "SalvarTemporadasXArticulo")
                    _MsgError = ldel.MSG_Error
                    _Transaccion.Rollback()
                    Return False
                End If
            End If
            ' One record object is reused for every insert, and its three fields are overwritten
            ' before each call.
            LxTobrar.Col = New TRegArticuloXTemporada
            For Each Dr As DataRow In pDt.Rows
                ' Only rows marked Activo are inserted, so unchecked seasons simply stay deleted.
                ' For example, Activo True, False, True for seasons 1, 2 and 3 gives links 1 and
                ' 3. With a child code, four rows are inserted.
                If CBool(Dr("Activo")) Then
                    LxTobrar.Col.Emp_Id = Dr("Emp_Id")
                    LxTobrar.Col.Temporada_Id = Dr("Temporada_Id")
                    LxTobrar.Col.Articulo_Id = Art.Col.Articulo_Id
                    If Not LxTobrar.Insert Then
                        _MsgError = LxTobrar.MSG_Error
                        ' Any failed insert rolls back the earlier deletes as well, leaving the
                        ' article's previous links in place.
                        _Transaccion.Rollback()
                        Return False
                    End If
                    If Trim(Art.Col.Codigo_Hijo) <> "" Then
                        LxTobrar.Col.Emp_Id = Dr("Emp_Id")
                        LxTobrar.Col.Temporada_Id = Dr("Temporada_Id")
                        LxTobrar.Col.Articulo_Id = Art.Col.Codigo_Hijo
                        If Not LxTobrar.Insert Then
                            _MsgError = LxTobrar.MSG_Error
                            _Transaccion.Rollback()
                            Return False
                        End If
                    End If
                End If
            Next
            ' The commit is reached only after every delete and insert has succeeded.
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
    ''' Called by ListKey once the result table is in _Data. It maps the full column names of the
    ''' first row into Col after clearing it.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        Dim lrow As DataRow = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = lrow.Item("Emp_Id")
        _Cols.Temporada_Id = lrow.Item("Temporada_Id")
        _Cols.Descripcion = lrow.Item("Temporada_Descripcion")
        _Cols.Inicia = lrow.Item("Temporada_Inicia")
        _Cols.Finaliza = lrow.Item("Temporada_Finaliza")
        _Cols.Fec_Actualizacion = lrow.Item("Temporada_Fec_Actualizacion")
        lrow = Nothing
    End Sub

    ''' <summary>
    ''' Ids are numbered per company as the highest Temporada_Id for _Cols.Emp_Id plus one. For
    ''' example, existing ids 1, 2 and 5 give 6. A company with no seasons gets a null MAX and
    ''' starts at 1, and a query that cannot be opened raises its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        ' Filters on Col.Emp_Id, which is why Insert needs the company set before it asks for an
        ' id.
        Dim lsql As New TQuery(_Transaccion.Conexion)
        lsql.Selected(New TMax(New TField("A", "Temporada_Id"), "Maximo"))
        lsql.From(New TFrom("Temporada", "A", True))
        lsql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If lsql.Open Then
            If IsDBNull(lsql.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return lsql.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(lsql.MSG_Error)
        End If
    End Function
End Class
