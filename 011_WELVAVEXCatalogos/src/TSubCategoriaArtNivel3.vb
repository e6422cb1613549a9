' Keeps the rows of table SubCategoria3_Articulo, whose key is company, category, subcategory,
' second subcategory and its own id. All SQL is built with the AccesoDatos query builders on the
' connection of the inherited transaction. The current record lives in _Cols: Insert, Modify,
' Remove, ListKey and GetNext_Identity read its key parts, and ListKey and Record_Load write into
' it. Insert computes the new id from the four parent key parts, so callers must set those first.
' Failures are logged through Save_Msg and left in _MsgError, and the methods return False or
' Nothing. Remove first asks TSubCategoriaArtNivel4 for child rows and refuses while any exist.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TSubCategoriaArtNivel3
    Inherits TManagerTable

    ''' <summary>
    ''' Shared current record: callers fill its key and name before writing or reading by key, and
    ''' ListKey refills it from the database.
    ''' </summary>
    Private _Cols As TRegSubCategoriaArtNivel3

    ''' <summary>
    ''' Starts as the empty record created in the constructor. Setting it replaces the instance, so
    ''' every later call reads the new object.
    ''' </summary>
    Public Property Col() As TRegSubCategoriaArtNivel3
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegSubCategoriaArtNivel3)
            _Cols = value
        End Set
    End Property

    Public Sub New(ByVal pConexion As AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
        ' Created here so every method can read key fields from _Cols without first checking for
        ' Nothing.
        _Cols = New TRegSubCategoriaArtNivel3
    End Sub

    Public Overrides Function Insert() As Boolean
        Try

            Dim Sql_Insert As New AccesoDatos.TInsert(_Transaccion.Conexion)

            With Sql_Insert
                .Table = "SubCategoria3_Articulo"

                ' The id is computed before the Into calls, so the new value is both inserted and
                ' left in _Cols for the caller. For example, with existing ids 1, 2 and 4 under
                ' the same parent, the new id is 5; with none, it is 1. _Cols keeps this id even
                ' when Execute fails. An exception from GetNext_Identity lands in the Catch below.
                _Cols.SubCategoria3_Id = GetNext_Identity()

                .Into("Emp_Id", New AccesoDatos.TValue(_Cols.Emp_Id))
                .Into("Categoria_Id", New AccesoDatos.TValue(_Cols.Categoria_Id))
                .Into("SubCategoria_Id", New AccesoDatos.TValue(_Cols.SubCategoria_Id))
                .Into("SubCategoria2_Id", New AccesoDatos.TValue(_Cols.SubCategoria2_Id))
                .Into("SubCategoria3_Id", New AccesoDatos.TValue(_Cols.SubCategoria3_Id))
                .Into("SubCategoria3_Nombre", New AccesoDatos.TValue(_Cols.Nombre))

                .Into("Usuario_Id", New AccesoDatos.TValue(_Cols.Usuario_Id))
                ' Wrapped in TField, like the column names, rather than TValue, so GETDATE() goes
                ' into the statement as an expression and the database clock stamps the row.
                .Into("SubCategoria3_Fec_Actualizacion", New AccesoDatos.TField("GETDATE()"))

                If .Execute Then
                    Return True
                Else
                    ' The builder's error text is logged with the method name and also kept in
                    ' _MsgError for the caller.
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
    ''' Changes only the name, the timestamp and the user. The five key columns from _Cols pick the
    ''' row in the Where clauses, so a key cannot be changed through this method.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim Sql_Modify As New AccesoDatos.TUpdate(_Transaccion.Conexion)

            With Sql_Modify
                .Table = "SubCategoria3_Articulo"

                .SetValue("SubCategoria3_Nombre", New AccesoDatos.TValue(_Cols.Nombre))
                .SetValue("SubCategoria3_Fec_Actualizacion", New AccesoDatos.TField("GETDATE()"))
                .SetValue("Usuario_Id", New AccesoDatos.TValue(_Cols.Usuario_Id))

                .Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New AccesoDatos.TField("Categoria_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Categoria_Id))
                .Where(New AccesoDatos.TField("SubCategoria_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.SubCategoria_Id))
                .Where(New AccesoDatos.TField("SubCategoria2_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.SubCategoria2_Id))
                .Where(New AccesoDatos.TField("SubCategoria3_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.SubCategoria3_Id))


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

    Public Overrides Function Remove() As Boolean
        Try
            '--------------Hasta que no se elimine la sub categoria3_articulo4 no se elimina la 3----------------------
            Dim sql_subcategoria4 As New TSubCategoriaArtNivel4(_Transaccion.Conexion)
            ' Looks up level-4 rows under this exact level-3 key, using all five key parts and the
            ' SubCategoria4 filter kind.
            Dim list_categorias4 As List(Of TRegSubCategoriaArtNivel4) = sql_subcategoria4.Lista(New ParamFilter With {.Categoria = _Cols.Categoria_Id, .Subcategoria = _Cols.SubCategoria_Id, .Empresa = _Cols.Emp_Id,
                                                                                .Subcategoria2 = _Cols.SubCategoria2_Id, .Subcategoria3 = _Cols.SubCategoria3_Id, .TipoFiltro = TParam.SubCategoria4})
            ' When child rows exist, the delete stops with a user-facing message. Save_Msg is not
            ' called on this path.
            If list_categorias4.Count > 0 Then
                _MsgError = "La subcategoría que desea eliminar está asociada a otras subcategorías."
                Return False
            End If

            Dim Sql_Delete As New AccesoDatos.TDelete(_Transaccion.Conexion)

            With Sql_Delete
                .Table = "SubCategoria3_Articulo"

                ' Uses the same five-column key as Modify, so at most the one matching row is
                ' deleted.
                .Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New AccesoDatos.TField("Categoria_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Categoria_Id))
                .Where(New AccesoDatos.TField("SubCategoria_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.SubCategoria_Id))
                .Where(New AccesoDatos.TField("SubCategoria2_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.SubCategoria2_Id))
                .Where(New AccesoDatos.TField("SubCategoria3_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.SubCategoria3_Id))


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
    ''' Reads one record by its full key taken from _Cols and, on success, copies it back into _Cols
    ''' through Record_Load.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim Sql_Select As New AccesoDatos.TQuery(_Transaccion.Conexion)

            With Sql_Select
                .Selected(New AccesoDatos.TField("A", "Emp_Id"))
                .Selected(New AccesoDatos.TField("A", "Categoria_Id"))
                .Selected(New AccesoDatos.TField("A", "SubCategoria_Id"))
                .Selected(New AccesoDatos.TField("A", "SubCategoria2_Id"))
                .Selected(New AccesoDatos.TField("A", "SubCategoria3_Id"))
                .Selected(New AccesoDatos.TField("A", "SubCategoria3_Nombre"))

                .From(New AccesoDatos.TFrom("SubCategoria3_Articulo", "A", True))

                .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New AccesoDatos.TField("A", "Categoria_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Categoria_Id))
                .Where(New AccesoDatos.TField("A", "SubCategoria_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.SubCategoria_Id))
                .Where(New AccesoDatos.TField("A", "SubCategoria2_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.SubCategoria2_Id))
                .Where(New AccesoDatos.TField("A", "SubCategoria3_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.SubCategoria3_Id))


                If .Open Then

                    ' Clear runs before the new table is added because Record_Load reads table 0,
                    ' row 0. Stale data left in _Data would be read instead.
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        ' An empty result resets _Cols, so no values from an earlier record
                        ' remain. Because of that, the key just searched for is not kept either.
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
    ''' Always filters by the four parent key parts. TipoFiltro Id adds an exact id match, and
    ''' Nombre adds a Parecido match on the name. Any other filter kind returns every child of that
    ''' parent. Rows are sorted by name.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try

            Dim Sql_Select As New AccesoDatos.TQuery(_Transaccion.Conexion)

            With Sql_Select

                ' Only Id and Nombre are selected, under these aliases, so the table loaded into
                ' _Data does not fit Record_Load.
                .Selected(New AccesoDatos.TField("A", "SubCategoria3_Id", "Id"))
                .Selected(New AccesoDatos.TField("A", "SubCategoria3_Nombre", "Nombre"))

                .From(New AccesoDatos.TFrom("SubCategoria3_Articulo", "A", True))

                .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Empresa))
                .Where(New AccesoDatos.TField("A", "Categoria_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Categoria))
                .Where(New AccesoDatos.TField("A", "SubCategoria_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Subcategoria))
                .Where(New AccesoDatos.TField("A", "SubCategoria2_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Subcategoria2))

                If Param.TipoFiltro = TParam.Id Then
                    .Where(New AccesoDatos.TField("A", "SubCategoria3_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Id))
                ElseIf Param.TipoFiltro = TParam.Nombre Then
                    .Where(New AccesoDatos.TField("A", "SubCategoria3_Nombre"), AccesoDatos.OperadoresFiltros.Parecido, New AccesoDatos.TConjunto(Param.Nombre))
                End If

                .OrdenBy(New AccesoDatos.TField("A", "SubCategoria3_Nombre"), AccesoDatos.TipoOrden.Ascendente)

                If .Open Then

                    ' Unlike ListKey, an empty result still returns True, and only _Eof tells the
                    ' caller there are no rows.
                    _Eof = (.RowCount <= 0)

                    Clear()
                    _Data.Tables.Add(.Data)

                    _MsgError = ""
                    ' _Cols is reset rather than loaded, because the result does not carry the
                    ' columns Record_Load reads.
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
    ''' Runs the same query as List but maps the rows into new records instead of filling _Data.
    ''' Only SubCategoria3_Id and Nombre are set on each record. On failure it returns Nothing, not
    ''' an empty list, so callers must check for Nothing.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegSubCategoriaArtNivel3)
        Try

            Dim Sql_Select As New AccesoDatos.TQuery(_Transaccion.Conexion)

            With Sql_Select

                .Selected(New AccesoDatos.TField("A", "SubCategoria3_Id", "Id"))
                .Selected(New AccesoDatos.TField("A", "SubCategoria3_Nombre", "Nombre"))

                .From(New AccesoDatos.TFrom("SubCategoria3_Articulo", "A", True))

                .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Empresa))
                .Where(New AccesoDatos.TField("A", "Categoria_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Categoria))
                .Where(New AccesoDatos.TField("A", "SubCategoria_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Subcategoria))
                .Where(New AccesoDatos.TField("A", "SubCategoria2_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Subcategoria2))

                If Param.TipoFiltro = TParam.Id Then
                    .Where(New AccesoDatos.TField("A", "SubCategoria3_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Id))
                ElseIf Param.TipoFiltro = TParam.Nombre Then
                    .Where(New AccesoDatos.TField("A", "SubCategoria3_Nombre"), AccesoDatos.OperadoresFiltros.Parecido, New AccesoDatos.TConjunto(Param.Nombre))
                End If

                .OrdenBy(New AccesoDatos.TField("A", "SubCategoria3_Nombre"), AccesoDatos.TipoOrden.Ascendente)

                If .Open Then
                    Return (From A In .Data.Rows Select New TRegSubCategoriaArtNivel3 With {
                                   .SubCategoria3_Id = A("Id"),
                                   .Nombre = A("Nombre")}).ToList
                Else
                    ' Throwing sends the builder failure into the Catch, so it is logged the same
                    ' way as an exception.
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
    ''' Filters by company only and ignores TipoFiltro and the other Param fields. It returns every
    ''' level-3 row of the company, sorted by name, with its parent ids. Emp_Id is not mapped onto
    ''' the records.
    ''' </summary>
    Public Function Lista_Todos(ByVal Param As ParamFilter) As List(Of TRegSubCategoriaArtNivel3)
        Try

            Dim Sql_Select As New AccesoDatos.TQuery(_Transaccion.Conexion)

            With Sql_Select

                .Selected(New AccesoDatos.TField("A", "SubCategoria3_Id", "Id"))
                .Selected(New AccesoDatos.TField("A", "Categoria_Id", "Categoria"))
                .Selected(New AccesoDatos.TField("A", "SubCategoria_Id", "SubCategoria"))
                .Selected(New AccesoDatos.TField("A", "SubCategoria2_Id", "SubCategoria2"))
                .Selected(New AccesoDatos.TField("A", "SubCategoria3_Nombre", "Nombre"))

                .From(New AccesoDatos.TFrom("SubCategoria3_Articulo", "A", True))

                .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Empresa))

                .OrdenBy(New AccesoDatos.TField("A", "SubCategoria3_Nombre"), AccesoDatos.TipoOrden.Ascendente)

                If .Open Then
                    Return (From A In .Data.Rows Select New TRegSubCategoriaArtNivel3 With {
                                   .SubCategoria3_Id = A("Id"),
                                   .Categoria_Id = A("Categoria"),
                                   .SubCategoria_Id = A("SubCategoria"),
                                   .SubCategoria2_Id = A("SubCategoria2"),
                                   .Nombre = A("Nombre")}).ToList
                Else
                    ' Sends the builder failure to the Catch, which logs it and returns Nothing.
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
    ''' Expects _Data to hold at least one table whose first row has all six columns that ListKey
    ''' selects. Without a row, Rows(0) throws.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Categoria_Id = .Item("Categoria_Id")
            _Cols.SubCategoria_Id = .Item("SubCategoria_Id")
            _Cols.SubCategoria2_Id = .Item("SubCategoria2_Id")
            _Cols.SubCategoria3_Id = .Item("SubCategoria3_Id")
            ' Only the name is checked for DBNull, and a null name becomes an empty string. The
            ' key columns are assigned as they come.
            _Cols.Nombre = IIf(Not IsDBNull(.Item("SubCategoria3_Nombre")), .Item("SubCategoria3_Nombre"), "")
        End With
    End Sub

    ''' <summary>
    ''' Takes the MAX of SubCategoria3_Id among rows that share the four parent key parts, so ids
    ''' are numbered separately within each parent. For example, if parent (1, 2, 3, 4) holds ids 1,
    ''' 2 and 7, it returns 8, while another parent may return 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Dim Query As New AccesoDatos.TQuery(_Transaccion.Conexion)

        With Query
            .Selected(New AccesoDatos.TMax(New AccesoDatos.TField("A", "SubCategoria3_Id"), "Maximo"))

            .From(New AccesoDatos.TFrom("SubCategoria3_Articulo", "A", True))

            .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            .Where(New AccesoDatos.TField("A", "Categoria_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Categoria_Id))
            .Where(New AccesoDatos.TField("A", "SubCategoria_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.SubCategoria_Id))
            .Where(New AccesoDatos.TField("A", "SubCategoria2_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.SubCategoria2_Id))
        End With

        If Query.Open Then
            ' MAX over no rows yields NULL, which means this parent has no children yet, so
            ' numbering starts at 1.
            If IsDBNull(Query.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                ' Item returns Object, so this addition depends on late binding and does not
                ' compile with Option Strict On.
                Return Query.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' A failed query raises its error instead of yielding an id.
            Throw New Exception(Query.MSG_Error)
        End If
    End Function
End Class
