' Manages rows of the SubCategoria2_Articulo table, whose key has four parts: company, category,
' subcategory and its own id. It does this through the TManagerTable base and the statement
' builders TInsert, TUpdate, TDelete and TQuery, all run on the base's transaction connection.
' Callers fill Col and then call Insert, Modify, Remove or ListKey. ListKey copies one matching
' row back into Col through Record_Load, List leaves a result table in _Data, and Lista and
' Lista_Todos return typed lists. Errors are not thrown to the caller: each method logs them with
' Save_Msg, stores the text in _MsgError and returns False or Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TSubCategoriaArtNivel2
    Inherits TManagerTable

    ''' <summary>
    ''' Current record. Its four key fields feed the WHERE clauses of Modify, Remove, ListKey and
    ''' GetNext_Identity, and Insert writes its new id back into it.
    ''' </summary>
    Private _Cols As New TRegSubCategoriaArtNivel2

    ''' <summary>
    ''' The connection goes to the base class, which supplies the _Transaccion that every statement
    ''' here runs on.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col() As TRegSubCategoriaArtNivel2
        Get
            Return Me._Cols
        End Get
        Set(value As TRegSubCategoriaArtNivel2)
            Me._Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Emp_Id, Categoria_Id and SubCategoria_Id must be set before calling, because the new id is
    ''' numbered within that parent by GetNext_Identity.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Sql As New TInsert(_Transaccion.Conexion)
            With Sql
                .Table = "SubCategoria2_Articulo"
                ' The id is assigned before the insert runs, so Col holds it afterwards. If the id
                ' query fails, GetNext_Identity throws, and the Catch below turns that into False.
                _Cols.SubCategoria2_Id = Me.GetNext_Identity
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Categoria_Id", New TValue(_Cols.Categoria_Id))
                .Into("SubCategoria_Id", New TValue(_Cols.SubCategoria_Id))
                .Into("SubCategoria2_Id", New TValue(_Cols.SubCategoria2_Id))
                .Into("SubCategoria2_Nombre", New TValue(_Cols.Nombre))
                .Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
                ' GETDATE() is passed as a field expression rather than a value, so the database
                ' server supplies the timestamp, not the client clock.
                .Into("SubCategoria2_Fec_Actualizacion", New TField("GETDATE()"))
                If .Execute Then
                    Return True
                Else
                    Call Save_Msg(Me, .MSG_Error, "Insert")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Only the name, user and timestamp are updated. The four key columns serve only as the
    ''' filter, so changing a key in Col points the update at a different row rather than re-keying
    ''' this one.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Sql As New TUpdate(_Transaccion.Conexion)
            With Sql
                .Table = "SubCategoria2_Articulo"
                .SetValue("SubCategoria2_Nombre", New TValue(_Cols.Nombre))
                .SetValue("SubCategoria2_Fec_Actualizacion", New TField("GETDATE()"))
                .SetValue("Usuario_Id", New TValue(_Cols.Usuario_Id))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                .Where(New TField("SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria_Id))
                .Where(New TField("SubCategoria2_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria2_Id))
                If .Execute Then
                    Return True
                Else
                    Call Save_Msg(Me, .MSG_Error, "Modify")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletion is refused while third-level subcategories exist under this exact four-part key.
    ''' The check runs before any DELETE is built.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim oSub2 = New TSubCategoriaArtNivel3(Me._Transaccion.Conexion)
            Dim LSub2 = oSub2.Lista(New ParamFilter With {.Categoria = _Cols.Categoria_Id, .Subcategoria = Me._Cols.SubCategoria_Id, .Empresa = Me._Cols.Emp_Id, .Subcategoria2 = _Cols.SubCategoria2_Id, .TipoFiltro = TParam.SubCategoria2})
            If LSub2.Count > 0 Then
                ' This rule-based refusal sets _MsgError but is not logged through Save_Msg,
                ' unlike database failures.
                _MsgError = "La subcategoría que desea eliminar está asociada a otras subcategorías."
                Return False
            End If
            Dim Sql As New TDelete(Me._Transaccion.Conexion)
            With Sql
                .Table = "SubCategoria2_Articulo"

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                .Where(New TField("SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria_Id))
                .Where(New TField("SubCategoria2_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria2_Id))

                If .Execute Then
                    Return True
                Else
                    Call Save_Msg(Me, .MSG_Error, "Remove")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the single row that matches the full key in Col. On success Col is refilled from the
    ''' database; when no row matches, _Eof is set, the message is "No hay datos" and Col is reset,
    ''' so its key values are lost.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Sql As New TQuery(Me._Transaccion.Conexion)
            With Sql
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Categoria_Id"))
                .Selected(New TField("A", "SubCategoria_Id"))
                .Selected(New TField("A", "SubCategoria2_Id"))
                .Selected(New TField("A", "SubCategoria2_Nombre"))
                .From(New TFrom("SubCategoria2_Articulo", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
                .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria_Id))
                .Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria2_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        Me._Eof = False
                        ' Record_Load reads Tables(0), so the data set is cleared before this
                        ' query's table is added.
                        Me.Clear()
                        Me._Data.Tables.Add(.Data)
                        Record_Load()

                        Return True
                    Else
                        Me._Eof = True
                        Me._MsgError = "No hay datos"
                        Me._Cols.Initialize()
                        Return False
                    End If
                Else
                    Call Save_Msg(Me, .MSG_Error, "ListKey")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The three parent keys in Param are always applied. TipoFiltro then adds an exact id match
    ''' for TParam.Id, a Parecido match on the name for TParam.Nombre, or nothing for any other
    ''' value. Rows come back sorted by name.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            With Sql
                .Selected(New TField("A", "SubCategoria2_Id", "Id"))
                .Selected(New TField("A", "SubCategoria2_Nombre", "Nombre"))
                .From(New TFrom("SubCategoria2_Articulo", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Categoria))
                .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Subcategoria))

                If Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                ElseIf Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("A", "SubCategoria2_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If

                .OrdenBy(New TField("A", "SubCategoria2_Nombre"), TipoOrden.Ascendente)

                If .Open Then
                    ' An empty result still counts as success: it returns True, with _Eof marking
                    ' that there are no rows.
                    Me._Eof = (.RowCount <= 0)
                    Me.Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    ' Col is reset so it never holds a record that does not belong to the table
                    ' now in _Data.
                    _Cols.Initialize()
                    Return True
                Else
                    Call Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the same query as List but returns records instead of filling _Data. Only
    ''' SubCategoria2_Id and Nombre are filled in; the other fields keep their defaults. An empty
    ''' result gives an empty list, while a failure gives Nothing, so callers must check for
    ''' Nothing.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegSubCategoriaArtNivel2)
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            With Sql
                .Selected(New TField("A", "SubCategoria2_Id", "Id"))
                .Selected(New TField("A", "SubCategoria2_Nombre", "Nombre"))
                .From(New TFrom("SubCategoria2_Articulo", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Categoria))
                .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Subcategoria))
                If Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                ElseIf Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("A", "SubCategoria2_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If
                .OrdenBy(New TField("A", "SubCategoria2_Nombre"), TipoOrden.Ascendente)

                If .Open Then
                    Return (From A In .Data.Rows Select New TRegSubCategoriaArtNivel2 With {.SubCategoria2_Id = CInt(A("Id")), .Nombre = CStr(A("Nombre"))}).ToList
                Else
                    ' Throwing here sends query failures through the same Catch, so they are
                    ' logged and return Nothing.
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Filters by company only, so it returns second-level subcategories from every category and
    ''' subcategory of that company, sorted by name. Categoria_Id and SubCategoria_Id are filled in
    ''' so callers can tell which parent each row belongs to; Emp_Id is not.
    ''' </summary>
    Public Function Lista_Todos(ByVal Param As ParamFilter) As List(Of TRegSubCategoriaArtNivel2)
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            With Sql
                .Selected(New TField("A", "SubCategoria2_Id", "Id"))
                .Selected(New TField("A", "Categoria_Id", "Categoria"))
                .Selected(New TField("A", "SubCategoria_Id", "SubCategoria"))
                .Selected(New TField("A", "SubCategoria2_Nombre", "Nombre"))
                .From(New TFrom("SubCategoria2_Articulo", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

                .OrdenBy(New TField("A", "SubCategoria2_Nombre"), TipoOrden.Ascendente)
                If .Open Then
                    Return (From A In .Data.Rows Select New TRegSubCategoriaArtNivel2 With {.SubCategoria2_Id = CInt(A("Id")), .Nombre = CStr(A("Nombre")), .Categoria_Id = CInt(A("Categoria")), .SubCategoria_Id = CInt(A("SubCategoria"))}).ToList
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Copies the first row of the first table into Col, so the caller must ensure at least one row
    ''' exists, as ListKey does by checking RowCount.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        Dim Row As DataRow = Me._Data.Tables(0).Rows(0)
        _Cols.Emp_Id = Row("Emp_Id")
        _Cols.Categoria_Id = Row("Categoria_Id")
        _Cols.SubCategoria_Id = Row("SubCategoria_Id")
        _Cols.SubCategoria2_Id = Row("SubCategoria2_Id")
        ' A NULL name becomes an empty string. IIf evaluates both branches, but both are plain
        ' reads here.
        _Cols.Nombre = IIf(Not IsDBNull(Row("SubCategoria2_Nombre")), Row("SubCategoria2_Nombre"), "")
        Row = Nothing
    End Sub
    ''' <summary>
    ''' Computes the next id as MAX(SubCategoria2_Id) plus one among rows sharing Col's company,
    ''' category and subcategory. Ids therefore restart in each parent; for example, siblings 1, 2
    ''' and 5 give 6, and a parent with no rows gives 1. This function has no Try, so errors reach
    ''' the caller.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Sql As New TQuery(_Transaccion.Conexion)
        With Sql
            .Selected(New TMax(New TField("A", "SubCategoria2_Id"), "Maximo"))
            .From(New TFrom("SubCategoria2_Articulo", "A", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Categoria_Id))
            .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.SubCategoria_Id))
            If .Open Then
                ' MAX over no rows returns a single row holding NULL rather than no rows, which is
                ' why Rows(0) is always present and NULL means "first id".
                If IsDBNull(Sql.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return Sql.Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function

End Class
