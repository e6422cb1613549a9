' Reads and writes rows of the SubCategoria4_Articulo table, a fourth subcategory level keyed
' under a company, a category and three parent subcategory levels, by building statements with the
' TInsert, TUpdate, TDelete and TQuery builders on the transaction's connection. The Col record is
' the shared state: callers fill its key and name fields before Insert, Modify, Remove, ListKey or
' Lista_Id_Nombre_Niveles_Categorias, and Insert, ListKey and List write back into it. List leaves
' its result table in _Data, while Lista, Lista_Todos and Lista_Id_Nombre_Niveles_Categorias
' return typed lists instead. Each query method except GetNext_Identity and Record_Load catches
' its own errors, records the message through Save_Msg and _MsgError, and signals failure by
' returning False or Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos
Public Class TSubCategoriaArtNivel4
    Inherits TManagerTable

    ''' <summary>
    ''' Current record, used both as input (key and values for every write and for ListKey) and as
    ''' output (filled by ListKey, given a new id by Insert, reset by List).
    ''' </summary>
    Private _Cols As New TRegSubCategoriaArtNivel4
    ''' <summary>
    ''' The setter swaps the whole record object, so a reference a caller kept from an earlier Get
    ''' will not see values loaded afterwards.
    ''' </summary>
    Public Property Col As TRegSubCategoriaArtNivel4
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegSubCategoriaArtNivel4)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' The connection goes to the base constructor; every statement here is built on
    ''' _Transaccion.Conexion instead of on this argument.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Adds one row under the parent chain already set in Col and returns True if the builder
    ''' executes it.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Inst_Insert As New TInsert(_Transaccion.Conexion) With {.Table = "SubCategoria4_Articulo"}
            With Inst_Insert
                ' The new id is computed before the Into calls because the SubCategoria4_Id value
                ' is read a few lines below; it is also left in Col, so after a True result the
                ' caller can read the id just created. If the insert then fails, Col still holds
                ' that id.
                _Cols.SubCategoria4_Id = GetNext_Identity()
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Categoria_Id", New TValue(_Cols.Categoria_Id))
                .Into("SubCategoria_Id", New TValue(_Cols.SubCategoria_Id))
                .Into("SubCategoria2_Id", New TValue(_Cols.SubCategoria2_Id))
                .Into("SubCategoria3_Id", New TValue(_Cols.SubCategoria3_Id))
                .Into("SubCategoria4_Id", New TValue(_Cols.SubCategoria4_Id))
                .Into("SubCategoria4_Nombre", New TValue(_Cols.Nombre))
                .Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
                ' A TField with GETDATE() places the database server's clock into the statement,
                ' unlike the TValue parameters used for the other columns.
                .Into("SubCategoria4_Fec_Actualizacion", New TField("GETDATE()"))
                If .Execute Then
                    Return True
                Else
                    ' Failures are logged and kept in _MsgError so the caller can show why False
                    ' came back.
                    Save_Msg(Me, .MSG_Error, "Insert")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            ' A failure inside GetNext_Identity also ends up here, since it throws from inside
            ' this Try.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Updates only the name, the user and the timestamp; the six key columns serve purely as the
    ''' filter, so a row cannot be moved to another parent through this method.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Inst_Update As New TUpdate(_Transaccion.Conexion) With {.Table = "SubCategoria4_Articulo"}
            With Inst_Update
                .SetValue("SubCategoria4_Nombre", New TValue(_Cols.Nombre))
                .SetValue("SubCategoria4_Fec_Actualizacion", New TField("GETDATE()"))
                .SetValue("Usuario_Id", New TValue(_Cols.Usuario_Id))

                ' All six key parts are matched, because SubCategoria4_Id is numbered separately
                ' inside each company, category and subcategory chain and is not unique alone.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                .Where(New TField("SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria_Id))
                .Where(New TField("SubCategoria2_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria2_Id))
                .Where(New TField("SubCategoria3_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria3_Id))
                .Where(New TField("SubCategoria4_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria4_Id))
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
    ''' Deletes the single row matching the full six-part key taken from Col.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Inst_Delete As New TDelete(_Transaccion.Conexion) With {.Table = "SubCategoria4_Articulo"}
            With Inst_Delete
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                .Where(New TField("SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria_Id))
                .Where(New TField("SubCategoria2_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria2_Id))
                .Where(New TField("SubCategoria3_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria3_Id))
                .Where(New TField("SubCategoria4_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria4_Id))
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
    ''' Loads one row by its full key into Col and _Data; returns True only when the row exists.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim inst_query As New TQuery(_Transaccion.Conexion)
            With inst_query
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Categoria_Id"))
                .Selected(New TField("A", "SubCategoria_Id"))
                .Selected(New TField("A", "SubCategoria2_Id"))
                .Selected(New TField("A", "SubCategoria3_Id"))
                .Selected(New TField("A", "SubCategoria4_Id"))
                .Selected(New TField("A", "SubCategoria4_Nombre"))

                .From(New TFrom("SubCategoria4_Articulo", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria_Id))
                .Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria2_Id))
                .Where(New TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria3_Id))
                .Where(New TField("A", "SubCategoria4_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria4_Id))

                ' Two different failures come back as False here: a query error (logged through
                ' Save_Msg) and an empty result, which sets _Eof and the text "No hay datos"
                ' without logging.
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        ' Record_Load reads _Data.Tables(0), so Clear is called before the new
                        ' table is added.
                        Clear()

                        _Data.Tables.Add(.Data)

                        ' Safe to read row 0 here because RowCount was checked just above.
                        Record_Load()

                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        ' On no match the key values the caller set in Col are wiped too, so they
                        ' must be set again before retrying.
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
    ''' Lists Id and Nombre of the level-four entries under one parent chain from Param, leaving the
    ''' table in _Data for the caller instead of loading Col.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim inst_query As New TQuery(_Transaccion.Conexion)
            With inst_query
                .Selected(New TField("A", "SubCategoria4_Id", "Id"))
                .Selected(New TField("A", "SubCategoria4_Nombre", "Nombre"))

                .From(New TFrom("SubCategoria4_Articulo", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Categoria))
                .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Subcategoria))
                .Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TValue(Param.Subcategoria2))
                .Where(New TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TValue(Param.Subcategoria3))

                ' TipoFiltro narrows the list: TParam.Id adds an exact id match, TParam.Nombre
                ' adds a Parecido match on the name, and any other value returns every entry under
                ' the parent chain.
                If Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("A", "SubCategoria4_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                ElseIf Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("A", "SubCategoria4_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If

                .OrdenBy(New TField("A", "SubCategoria4_Nombre"), TipoOrden.Ascendente)

                If .Open Then
                    ' An empty result is not a failure here: with 0 rows _Eof becomes True but the
                    ' method still returns True, unlike ListKey, which returns False.
                    _Eof = (.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    ' Col is reset because the listed rows are not loaded into it; only ListKey
                    ' fills Col from _Data.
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
    ''' Same filters and ordering as List, but returns the rows as records instead of storing them
    ''' in _Data.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegSubCategoriaArtNivel4)
        Try
            Dim inst_query As New TQuery(_Transaccion.Conexion)
            With inst_query
                .Selected(New TField("A", "SubCategoria4_Id", "Id"))
                .Selected(New TField("A", "SubCategoria4_Nombre", "Nombre"))

                .From(New TFrom("SubCategoria4_Articulo", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Categoria))
                .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Subcategoria))
                .Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TValue(Param.Subcategoria2))
                .Where(New TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TValue(Param.Subcategoria3))

                If Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("A", "SubCategoria4_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                ElseIf Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("A", "SubCategoria4_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If

                .OrdenBy(New TField("A", "SubCategoria4_Nombre"), TipoOrden.Ascendente)

                If .Open Then
                    ' Rows are read late-bound by the aliases from the Selected calls; only
                    ' SubCategoria4_Id and Nombre are set, the other record fields keep the
                    ' defaults of a new TRegSubCategoriaArtNivel4.
                    Return (From A In .Data.Rows.Cast(Of Object)() Select New TRegSubCategoriaArtNivel4 With {.SubCategoria4_Id = A("Id"), .Nombre = A("Nombre")}).ToList
                Else
                    ' Thrown so that the Catch below logs it; the caller then gets Nothing, which
                    ' tells an error apart from an empty list with no rows.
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
    ''' Filters by company only, so the result spans every parent chain, and each record carries its
    ''' parent ids alongside its own id and name.
    ''' </summary>
    Public Function Lista_Todos(ByVal Param As ParamFilter) As List(Of TRegSubCategoriaArtNivel4)
        Try
            Dim inst_query As New TQuery(_Transaccion.Conexion)
            With inst_query
                .Selected(New TField("A", "SubCategoria4_Id", "Id"))
                .Selected(New TField("A", "SubCategoria4_Nombre", "Nombre"))
                .Selected(New TField("A", "Categoria_Id", "Categoria"))
                .Selected(New TField("A", "SubCategoria_Id", "SubCategoria"))
                .Selected(New TField("A", "SubCategoria2_Id", "SubCategoria2"))
                .Selected(New TField("A", "SubCategoria3_Id", "SubCategoria3"))

                .From(New TFrom("SubCategoria4_Articulo", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

                .OrdenBy(New TField("A", "SubCategoria4_Nombre"), TipoOrden.Ascendente)

                If .Open Then
                    ' Emp_Id is not selected, so it is not set on the returned records; the caller
                    ' already knows it from Param.Empresa.
                    Return (From A In .Data.Rows.Cast(Of Object)() Select New TRegSubCategoriaArtNivel4 With {.SubCategoria4_Id = A("Id"),
                                                                                                              .SubCategoria3_Id = A("SubCategoria3"),
                                                                                                              .Categoria_Id = A("Categoria"),
                                                                                                              .SubCategoria_Id = A("SubCategoria"),
                                                                                                              .SubCategoria2_Id = A("SubCategoria2"),
                                                                                                              .Nombre = A("Nombre")}).ToList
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
    ''' Returns every level-four entry of the company in Col.Emp_Id together with the ids and names
    ''' of all its ancestors, by chaining inner joins upward from SubCategoria4_Articulo (E) to
    ''' SubCategoria3_Articulo (D), SubCategoria2_Articulo (C), SubCategoria_Articulo (B) and
    ''' Categoria_Articulo (A).
    ''' </summary>
    Public Function Lista_Id_Nombre_Niveles_Categorias() As List(Of TRegSubCategoriaArtNivel4)
        Try
            Dim inst_query As New TQuery(_Transaccion.Conexion)
            ' Each join matches on the key prefix shared by the two levels it links, so an E row
            ' appears only when its full chain of parents exists; rows with a missing parent drop
            ' out of the result.
            Dim join5 As New TJoin(TTipoJoin.Inner, "SubCategoria3_Articulo", "D", True)
            With join5
                .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                .Where(New TField("E", "Categoria_Id"), OperadoresFiltros.Igual, New TField("D", "Categoria_Id"))
                .Where(New TField("E", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("D", "SubCategoria_Id"))
                .Where(New TField("E", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("D", "SubCategoria2_Id"))
                .Where(New TField("E", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("D", "SubCategoria3_Id"))
            End With
            Dim join4 As New TJoin(TTipoJoin.Inner, "SubCategoria2_Articulo", "C", True)
            With join4
                .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                .Where(New TField("C", "Categoria_Id"), OperadoresFiltros.Igual, New TField("D", "Categoria_Id"))
                .Where(New TField("C", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("D", "SubCategoria_Id"))
                .Where(New TField("C", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("D", "SubCategoria2_Id"))
            End With
            Dim join3 As New TJoin(TTipoJoin.Inner, "SubCategoria_Articulo", "B", True)
            With join3
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("B", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C", "Categoria_Id"))
                .Where(New TField("B", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("C", "SubCategoria_Id"))
            End With
            ' The category level only needs company and category to match, the two key parts it
            ' shares with B.
            Dim join2 As New TJoin(TTipoJoin.Inner, "Categoria_Articulo", "A", True)
            With join2
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Categoria_Id"), OperadoresFiltros.Igual, New TField("A", "Categoria_Id"))
            End With
            With inst_query
                .Selected(New TField("A", "Categoria_Id"))
                .Selected(New TField("A", "Categoria_Nombre"))
                .Selected(New TField("B", "SubCategoria_Id"))
                .Selected(New TField("B", "SubCategoria_Nombre"))
                .Selected(New TField("C", "SubCategoria2_Id"))
                .Selected(New TField("C", "SubCategoria2_Nombre"))
                .Selected(New TField("D", "SubCategoria3_Id"))
                .Selected(New TField("D", "SubCategoria3_Nombre"))
                ' The level-four id is read from the Consecutivo column and mapped to
                ' SubCategoria4_Id below, unlike the other methods, which read the
                ' SubCategoria4_Id column.
                .Selected(New TField("E", "Consecutivo"))
                .Selected(New TField("E", "SubCategoria4_Nombre"))
                .From(New TFrom("SubCategoria4_Articulo", "E", True))
                .From(join5)
                .From(join4)
                .From(join3)
                .From(join2)
                ' The company comes from Col rather than a parameter, so Col.Emp_Id must be set
                ' before calling.
                .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                ' Falls through to the Return Nothing below both when the query fails and when it
                ' returns no rows, so Nothing alone does not say which happened; _MsgError is set
                ' only on failure.
                If .Open Then
                    'Armar data
                    If .RowCount > 0 Then
                        Return (From A In .Data.Rows.Cast(Of Object)() Select New TRegSubCategoriaArtNivel4 With {.Categoria_Id = A("Categoria_Id"), .Categoria_Nombre = A("Categoria_Nombre"),
                                                                                                                  .SubCategoria_Id = A("SubCategoria_Id"), .SubCategoria_Nombre = A("SubCategoria_Nombre"),
                                                                                                                  .SubCategoria2_Id = A("SubCategoria2_Id"), .SubCategoria2_Nombre = A("SubCategoria2_Nombre"),
                                                                                                                  .SubCategoria3_Id = A("SubCategoria3_Id"), .SubCategoria3_Nombre = A("SubCategoria3_Nombre"),
                                                                                                                  .SubCategoria4_Id = A("Consecutivo"), .SubCategoria4_Nombre = A("SubCategoria4_Nombre")}).ToList
                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "Lista_Id_Nombre_Niveles_Categorias")
                    _MsgError = .MSG_Error
                End If
            End With
            Return Nothing
        Catch ex As Exception
            ' The method name is prefixed to the message before logging, unlike the Catch blocks
            ' of the other methods.
            Save_Msg(Me, "Lista_Id_Nombre_Niveles_Categorias-" & ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into Col; callers must ensure that table exists and
    ''' has a row, as ListKey does.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Categoria_Id = .Item("Categoria_Id")
            _Cols.SubCategoria_Id = .Item("SubCategoria_Id")
            _Cols.SubCategoria2_Id = .Item("SubCategoria2_Id")
            _Cols.SubCategoria3_Id = .Item("SubCategoria3_Id")
            _Cols.SubCategoria4_Id = .Item("SubCategoria4_Id")
            ' A null name is stored as an empty string, while the key columns are copied as they
            ' are.
            _Cols.Nombre = IIf(Not IsDBNull(.Item("SubCategoria4_Nombre")), .Item("SubCategoria4_Nombre"), "")
        End With
    End Sub

    ''' <summary>
    ''' Computes the next id as one more than the largest SubCategoria4_Id under the same company,
    ''' category and three subcategory levels, taken from Col. For example, if that parent chain
    ''' already holds ids 1, 2 and 7, MAX gives 7 and the new id is 8.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Inst_Query As New TQuery(_Transaccion.Conexion)
        With Inst_Query
            .Selected(New TMax(New TField("A", "SubCategoria4_Id"), "Maximo"))

            .From(New TFrom("SubCategoria4_Articulo", "A", True))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
            .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria_Id))
            .Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria2_Id))
            .Where(New TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria3_Id))

            If .Open Then
                ' With no rows under the parent chain MAX returns a single null row rather than no
                ' row, so numbering starts at 1.
                If IsDBNull(.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return .Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                ' A failed query is thrown, so Insert logs it in its Catch and returns False.
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function
End Class
