' Reads and writes a company's article categories in the Eco_Categoria_Articulo table over the
' connection of the base manager's transaction. The record held in _Cols supplies the key and
' values for single-row insert, update, delete and key lookup, and ListKey fills that record back
' in through Record_Load. The list methods return records holding only an id and a name: one
' filters by name or code, one keeps categories that have sale-active articles at a branch, and
' one keeps categories whose articles fuzzily match a name. A bulk method marks a company's active
' categories inactive, then reactivates or inserts each category it is given. Except for
' GetNext_Identity, which throws, errors are caught, logged with Save_Msg and stored in _MsgError,
' and the method returns False or Nothing instead of raising.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Catalogos
''' <summary>
''' Table manager for Eco_Categoria_Articulo; the single-row operations and the lookup all work on
''' the current record in _Cols and are keyed by Emp_Id plus Categoria_Id.
''' </summary>
Public Class TEcoCategoriaArticulo
    Inherits TManagerTable

    ''' <summary>
    ''' Current record: Modify, Remove and ListKey take their key from it, Insert takes its values
    ''' from it, the list methods read Emp_Id or Suc_Id from it, and Record_Load overwrites it.
    ''' </summary>
    Private _Cols As TRegEcoCategoriaArticulo

    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        ' Starts with an empty record, so callers can set fields through Col right after
        ' construction without assigning a record first.
        _Cols = New TRegEcoCategoriaArticulo
    End Sub

    ''' <summary>
    ''' Exposes the current record itself; assigning a new record changes the key and values that
    ''' the next Insert, Modify, Remove or ListKey call uses.
    ''' </summary>
    Public Property Col() As TRegEcoCategoriaArticulo
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegEcoCategoriaArticulo)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Emp_Id must already be set in Col, because the new Categoria_Id is computed per company from
    ''' it; any Categoria_Id the caller set is overwritten.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            Dim SqlInsert As New TInsert(_Transaccion.Conexion)
            ' GetNext_Identity throws when its query fails; the Catch below turns that into a
            ' False return with _MsgError set. The new id is also written back into _Cols, so
            ' after a successful insert the caller can read it from Col.
            _Cols.Categoria_Id = GetNext_Identity()

            SqlInsert.Table = "Eco_Categoria_Articulo"
            SqlInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            SqlInsert.Into("Categoria_Id", New TValue(_Cols.Categoria_Id))
            SqlInsert.Into("Categoria_Nombre", New TValue(_Cols.Nombre))
            SqlInsert.Into("Categoria_Estado", New TValue(_Cols.Estado))
            SqlInsert.Into("Categoria_Etiqueta_Titulo", New TValue(_Cols.Etiqueta_Titulo))
            SqlInsert.Into("Categoria_Meta_Descripcion", New TValue(_Cols.Meta_Descripcion))
            SqlInsert.Into("Categoria_Imagen_Menu", New TValue(_Cols.Imagen_Menu))
            SqlInsert.Into("Categoria_Imagen_Header", New TValue(_Cols.Imagen_Header))
            ' The update date always comes from the application clock at the time of the call, not
            ' from the record.
            SqlInsert.Into("Categoria_Fec_Actualizacion", New TValue(Now))


            If SqlInsert.Execute Then
                Return True
            Else
                Call Save_Msg(Me, SqlInsert.MSG_Error, "Insert")
                _MsgError = SqlInsert.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every non-key column from _Cols for the row matching Emp_Id and Categoria_Id; the
    ''' two key columns themselves are never changed, and the update date is reset to Now.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim SqlModify As New TUpdate(_Transaccion.Conexion)

            SqlModify.Table = "Eco_Categoria_Articulo"
            SqlModify.SetValue("Categoria_Nombre", New TValue(_Cols.Nombre))
            SqlModify.SetValue("Categoria_Estado", New TValue(_Cols.Estado))
            SqlModify.SetValue("Categoria_Etiqueta_Titulo", New TValue(_Cols.Etiqueta_Titulo))
            SqlModify.SetValue("Categoria_Meta_Descripcion", New TValue(_Cols.Meta_Descripcion))
            SqlModify.SetValue("Categoria_Imagen_Menu", New TValue(_Cols.Imagen_Menu))
            SqlModify.SetValue("Categoria_Imagen_Header", New TValue(_Cols.Imagen_Header))
            SqlModify.SetValue("Categoria_Fec_Actualizacion", New TValue(Now))

            SqlModify.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SqlModify.Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))

            If SqlModify.Execute Then
                Return True
            Else
                Call Save_Msg(Me, SqlModify.MSG_Error, "Modify")
                _MsgError = SqlModify.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes only the row whose Emp_Id and Categoria_Id both match the values in _Cols.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim SqlRemove As New TDelete(_Transaccion.Conexion)

            SqlRemove.Table = "Eco_Categoria_Articulo"

            SqlRemove.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SqlRemove.Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))

            If SqlRemove.Execute Then
                Return True
            Else
                Call Save_Msg(Me, SqlRemove.MSG_Error, "Remove")
                _MsgError = SqlRemove.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one category by its full key into _Cols through _Data and Record_Load, so a True
    ''' result means Col now holds the stored values.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim query As New TQuery(_Transaccion.Conexion)

            query.Selected(New TField("A", "Emp_Id"))
            query.Selected(New TField("A", "Categoria_Id"))
            query.Selected(New TField("A", "Categoria_Nombre"))
            query.Selected(New TField("A", "Categoria_Estado"))
            query.Selected(New TField("A", "Categoria_Etiqueta_Titulo"))
            query.Selected(New TField("A", "Categoria_Meta_Descripcion"))
            query.Selected(New TField("A", "Categoria_Imagen_Menu"))
            query.Selected(New TField("A", "Categoria_Imagen_Header"))

            query.From(New TFrom("Eco_Categoria_Articulo", "A", True))

            query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            query.Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))

            ' Three outcomes: rows found sets _Eof False and loads them; no rows sets _Eof True
            ' and the message "No hay datos"; a failed Open logs the error and leaves _Eof as it
            ' was.
            If query.Open Then
                If query.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the result table is added, so Record_Load reads this
                    ' query's rows at Tables(0) and not a table left from an earlier call.
                    Call Clear()
                    _Data.Tables.Add(query.Data)
                    Call Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Call Save_Msg(Me, query.MSG_Error, "ListKey")
                _MsgError = query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try


            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns id and name pairs for the company in Param.Empresa, sorted by name; if TipoFiltro is
    ''' neither Nombre nor Codigo, only the company filter applies.
    ''' </summary>
    Public Function ListFiltro(Param As ParamFilter) As List(Of TRegEcoCategoriaArticulo)
        Try
            Dim lista As New List(Of TRegEcoCategoriaArticulo)
            Dim query As New TQuery(_Transaccion.Conexion)

            query.Selected(New TField("A", "Categoria_Id", "Id"))
            query.Selected(New TField("A", "Categoria_Nombre", "Nombre"))

            query.From(New TFrom("Eco_Categoria_Articulo", "A", True))

            query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.Nombre Then
                ' In name mode the text in Param.Nombre is matched with the Parecido operator
                ' through a TConjunto.
                query.Where(New TField("A", "Categoria_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))

            ElseIf Param.TipoFiltro = TParam.Codigo Then
                ' In code mode the category id is compared with Param.Nombre as well, so callers
                ' put the code into the Nombre field of the filter.
                query.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Nombre))

            End If

            query.OrdenBy(New TField("A", "Categoria_Nombre"))

            If query.Open Then
                If query.RowCount > 0 Then
                    ' CInt and CStr throw on a DBNull id or name; that lands in the Catch block,
                    ' which returns Nothing.
                    For Each row As DataRow In query.Data.Rows
                        Dim reg As New TRegEcoCategoriaArticulo
                        reg.Categoria_Id = CInt(row.Item("Id"))
                        reg.Nombre = CStr(row.Item("Nombre"))
                        lista.Add(reg)
                    Next
                Else
                    ' Both an empty result and a failed Open end in Nothing, and the failed Open
                    ' does not set _MsgError, so callers must not read an old _MsgError as the
                    ' cause.
                    lista = Nothing
                End If
            Else
                lista = Nothing
            End If
            Return lista
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    Public Function Lista() As List(Of TRegEcoCategoriaArticulo)
        Try
            Dim ListaCategoria As New List(Of TRegEcoCategoriaArticulo)
            Dim query As New TQuery(_Transaccion.Conexion)

            query.Selected(New TField("A", "Categoria_Id", "Id"))
            query.Selected(New TField("A", "Categoria_Nombre", "Nombre"))

            query.From(New TFrom("Eco_Categoria_Articulo", "A", True))

            ' Uses the company in _Cols.Emp_Id and keeps only categories whose state is "A".
            query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            query.Where(New TField("A", "Categoria_Estado"), OperadoresFiltros.Igual, New TValue("A"))

            If query.Open Then
                For Each row As DataRow In query.Data.Rows
                    Dim reg As New TRegEcoCategoriaArticulo
                    reg.Categoria_Id = CInt(row.Item("Id"))
                    reg.Nombre = CStr(row.Item("Nombre"))
                    ListaCategoria.Add(reg)
                Next
            Else
                ListaCategoria = Nothing
            End If
            Return lista
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists each active category that has at least one qualifying article; _Cols.Emp_Id and
    ''' _Cols.Suc_Id must be set before the call.
    ''' </summary>
    Public Function Lista_Ecommerce() As List(Of TRegEcoCategoriaArticulo)
        Try
            Dim lista As New List(Of TRegEcoCategoriaArticulo)
            ' joinCat attaches each article's row in Eco_Articulo_x_Sucursal for the branch
            ' _Cols.Suc_Id, and joinArt attaches the article's category row.
            Dim joinCat As New TJoin(TTipoJoin.Left, "Eco_Articulo_x_Sucursal", "AxS", True)
            Dim joinArt As New TJoin(TTipoJoin.Left, "Eco_Categoria_Articulo", "C", True)

            joinCat.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("AxS", "Emp_Id"))
            joinCat.Where(New TField("AxS", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            joinCat.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AxS", "Articulo_Id"))
            joinCat.Where(New TField("AxS", "AxS_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))

            joinArt.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            joinArt.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C", "Categoria_Id"))

            Dim query As New TQuery(_Transaccion.Conexion)

            query.Selected(New TField("A", "Categoria_Id", "Id"))
            query.Selected(New TField("C", "Categoria_Nombre", "Nombre"))

            query.From(New TFrom("Eco_Articulo", "A", True))
            query.From(joinCat)
            query.From(joinArt)

            query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            query.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Diferente, New TValue(""))
            ' These WHERE conditions on columns of the left-joined tables drop rows where a join
            ' found nothing, because NULL never equals "A" or 1; in effect only articles with both
            ' a category and an active branch row remain.
            query.Where(New TField("C", "Categoria_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            query.Where(New TField("AxS", "AxS_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))
            query.Where(New TField("A", "Articulo_Visibilidad"), OperadoresFiltros.Parecido, New TConjunto("'CB', 'BU'"))

            ' Grouping on the category id and name turns many articles into one row per category;
            ' for example, five matching articles in category 3 still yield a single entry for 3.
            query.GroupBy("A", "Categoria_Id")
            query.GroupBy("C", "Categoria_Nombre")

            query.OrdenBy("C", "Categoria_Nombre")

            If query.Open Then
                For Each row As DataRow In query.Data.Rows
                    Dim reg As New TRegEcoCategoriaArticulo
                    reg.Categoria_Id = CInt(row.Item("Id"))
                    reg.Nombre = CStr(row.Item("Nombre"))
                    lista.Add(reg)
                Next
            Else
                lista = Nothing
            End If
            Return lista
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds the active categories that have an active article sold at branch pSuc_Id whose name
    ''' scores high enough against pArticulo; _Cols.Emp_Id supplies the company.
    ''' </summary>
    Public Function Cosultar_Categoria_Nombre_Articulo(pArticulo As String, pSuc_Id As Integer) As List(Of TRegEcoCategoriaArticulo)
        Try
            Dim lista As New List(Of TRegEcoCategoriaArticulo)
            Dim join1 As New TJoin(TTipoJoin.Left, "Eco_Articulo", "B", True)
            Dim join2 As New TJoin(TTipoJoin.Left, "Eco_Articulo_x_Sucursal", "C", True)

            join1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            join1.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("B", "Categoria_Id"))
            join2.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            join2.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            join2.Where(New TField("C", "AxS_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))

            Dim query As New TQuery(_Transaccion.Conexion)

            query.Selected(New TField("A", "Categoria_Id"))
            query.Selected(New TField("A", "Categoria_Nombre"))

            query.From(New TFrom("Eco_Categoria_Articulo", "A", True))
            query.From(join1)
            query.From(join2)
            ' pArticulo is put into the SQL text itself, with each single quote doubled so that an
            ' apostrophe in the name does not end the literal; dbo.FuzzyMatchString produces the
            ' Score column for every joined article name.
            query.CrossApply(New TCrossApply("SELECT dbo.FuzzyMatchString('" & Replace(pArticulo, "'", "''") & "', B.Articulo_Nombre) AS Score", "CA"))

            query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            query.Where(New TField("A", "Categoria_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            query.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            ' The minimum score is 70% of the search text's length, rounded by Convert.ToInt32: a
            ' 10-character search needs 7, and a 4-character search gives 2.8, which becomes 3. A
            ' Nothing pArticulo throws here on Length, and the Catch returns Nothing.
            query.Where(New TField("CA", "Score"), OperadoresFiltros.MayorOIgual, New TValue(Convert.ToInt32(pArticulo.Length() * 0.7)))

            ' Like the filters on C.Suc_Id and on Score, this condition on the joined article
            ' table discards categories that have no matching article, so the left joins act as
            ' inner joins.
            query.Where(New TField("B", "Articulo_Estado"), OperadoresFiltros.Igual, New TValue("A"))

            query.GroupBy("A", "Categoria_Id")
            query.GroupBy("A", "Categoria_Nombre")

            If query.Open Then
                For Each row As DataRow In query.Data.Rows
                    Dim reg As New TRegEcoCategoriaArticulo
                    reg.Categoria_Id = CInt(row.Item("Categoria_Id"))
                    reg.Nombre = CStr(row.Item("Categoria_Nombre"))
                    lista.Add(reg)
                Next
            Else
                lista = Nothing
            End If
            Return lista
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Syncs the company's categories with pListaCategoria: every active category is first marked
    ''' "I", then each listed category is updated and set back to "A", or inserted if it does not
    ''' exist. Categories that are not in the list stay inactive; an empty list leaves all of them
    ''' inactive and returns True.
    ''' </summary>
    Public Function Categoria_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaCategoria As List(Of TRegCategoriaArticulo)) As Boolean
        Dim insert As TInsert
        Dim modif As TUpdate
        Try
            modif = New TUpdate(Me._Transaccion.Conexion)
            ' The same TUpdate object is reused for every statement, so it is cleared before each
            ' use to drop the earlier SET and WHERE parts.
            modif.Clear()
            modif.SetValue("Categoria_Estado", New TValue("I"))
            modif.Table = "Eco_Categoria_Articulo"
            modif.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            modif.Where(New TField("Categoria_Estado"), OperadoresFiltros.Igual, New TValue("A"))

            If Not modif.Execute Then
                Call Save_Msg(Me, modif.MSG_Error, "CategoriaArticulo_InsertaLDCOM")
                _MsgError = modif.MSG_Error
                Return False
            End If

            ' The loop variable Col is a local TRegCategoriaArticulo and not the Col property, so
            ' _Cols is never changed here.
            For Each Col As TRegCategoriaArticulo In pListaCategoria

                modif.Clear()
                modif.Table = "Eco_Categoria_Articulo"
                modif.SetValue("Categoria_Nombre", New TValue(Col.Nombre))
                modif.SetValue("Categoria_Etiqueta_Titulo", New TValue(Col.Etiqueta_Titulo))
                modif.SetValue("Categoria_Meta_Descripcion", New TValue(Col.Meta_Descripcion))
                modif.SetValue("Categoria_Imagen_Menu", New TValue(Col.Imagen_Path_Menu))
                modif.SetValue("Categoria_Imagen_Header", New TValue(Col.Imagen_Path_Encabezado))
                modif.SetValue("Categoria_Fec_Actualizacion", New TValue(Now))
                modif.SetValue("Categoria_Estado", New TValue("A"))

                modif.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                modif.Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(Col.Categoria_Id))

                If modif.Execute Then
                    ' Zero affected rows means no row matched this company and category id, so the
                    ' category is new and gets inserted with the id given in the list and not with
                    ' GetNext_Identity.
                    If modif.RowAfected = 0 Then

                        insert = New TInsert(Me._Transaccion.Conexion)
                        insert.Table = "Eco_Categoria_Articulo"
                        insert.Into("Emp_Id", New TValue(pEmp_Id))
                        insert.Into("Categoria_Id", New TValue(Col.Categoria_Id))
                        insert.Into("Categoria_Nombre", New TValue(Col.Nombre))
                        insert.Into("Categoria_Etiqueta_Titulo", New TValue(Col.Etiqueta_Titulo))
                        insert.Into("Categoria_Meta_Descripcion", New TValue(Col.Meta_Descripcion))
                        insert.Into("Categoria_Imagen_Menu", New TValue(Col.Imagen_Path_Menu))
                        insert.Into("Categoria_Imagen_Header", New TValue(Col.Imagen_Path_Encabezado))
                        insert.Into("Categoria_Fec_Actualizacion", New TValue(Now))
                        insert.Into("Categoria_Estado", New TValue("A"))

                        If Not insert.Execute Then
                            Call Save_Msg(Me, insert.MSG_Error, "Insert")
                            _MsgError = insert.MSG_Error
                            ' Returning early leaves the categories processed so far in their
                            ' changed state; the rest of the list is not visited.
                            Return False
                        End If
                    End If
                Else
                    Call Save_Msg(Me, modif.MSG_Error, "Modify")
                    _MsgError = modif.MSG_Error
                    Return False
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
    ''' Copies the first row of _Data.Tables(0) into _Cols, so it needs a prior ListKey that loaded
    ''' at least one row. Nullable text columns become empty strings, while Emp_Id, Categoria_Id and
    ''' Estado are assigned as they are.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Categoria_Id = .Item("Categoria_Id")
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Categoria_Nombre")), .Item("Categoria_Nombre"), "")
            _Cols.Estado = .Item("Categoria_Estado")
            _Cols.Etiqueta_Titulo = IIf(Not IsDBNull(.Item("Categoria_Etiqueta_Titulo")), .Item("Categoria_Etiqueta_Titulo"), "")
            _Cols.Meta_Descripcion = IIf(Not IsDBNull(.Item("Categoria_Meta_Descripcion")), .Item("Categoria_Meta_Descripcion"), "")
            _Cols.Imagen_Menu = IIf(Not IsDBNull(.Item("Categoria_Imagen_Menu")), .Item("Categoria_Imagen_Menu"), "")
            _Cols.Imagen_Header = IIf(Not IsDBNull(.Item("Categoria_Imagen_Header")), .Item("Categoria_Imagen_Header"), "")
        End With
    End Sub

    ''' <summary>
    ''' The next Id is the per-company maximum plus one. It is 1 when the company has no categories
    ''' yet (MAX returns NULL); a failed query throws with the query's error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim query As New TQuery(_Transaccion.Conexion)

        query.Selected(New TMax(New TField("A", "Categoria_Id"), "Maximo"))
        query.From(New TFrom("Eco_Categoria_Articulo", "A", True))
        query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If query.Open Then

            If IsDBNull(query.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                ' The result is the company's largest Categoria_Id plus one; for example, a
                ' maximum of 17 gives 18.
                Return query.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(query.MSG_Error)
        End If
    End Function


End Class
