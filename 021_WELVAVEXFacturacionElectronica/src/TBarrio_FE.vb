' Reads and writes rows of the Barrio table, where each row is identified by IdProvincia,
' IdCanton, IdDistrito and IdBarrio together, taken from the Col record. Callers fill Col and then
' call Insert, Modify or Remove, or call ListKey to load one row back into Col. List and Lista
' search the neighbourhoods of one district: List puts the result into the shared Data DataSet,
' and Lista builds a new list of records. Every public operation catches its own errors, logs them
' through Save_Msg, stores the text for MSG_Error and returns False or Nothing instead of
' throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Public Class TBarrio_FE
    ''' <summary>
    ''' Working record that supplies the key and description to Insert, Modify, Remove, ListKey and
    ''' GetNext_Identity. ListKey and List call Initialize on it, so its fields must be set again
    ''' before the next command.
    ''' </summary>
    Private _Cols As New TRegBarrio
    ''' <summary>
    ''' ListKey and List clear this DataSet's tables and add their own query result, so after either
    ''' one succeeds, Tables(0) holds that result.
    ''' </summary>
    Protected _Data As New DataSet
    Protected _Conexion As Acceso_Generico
    ''' <summary>
    ''' Set on every failure, but only List clears it on success, so after other successful calls it
    ''' can still hold an older message.
    ''' </summary>
    Protected _MsgError As String = ""

    Sub New(ByVal pConexion As Acceso_Generico)
        _Conexion = pConexion
    End Sub

    Public Property Data() As DataSet
        Get
            Return _Data
        End Get
        Set(ByVal value As DataSet)
            _Data = value
        End Set
    End Property

    Public ReadOnly Property MSG_Error() As String
        Get
            Return _MsgError
        End Get
    End Property

    Public Property Col() As AccesoTablas.TRegBarrio
        Get
            Return _Cols
        End Get
        Set(ByVal value As AccesoTablas.TRegBarrio)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Checks for a duplicate key before writing. A query error inside ExisteId and the duplicate
    ''' message both end in the Catch, which logs them and returns False. A failed Execute is logged
    ''' under the label Insert instead of the exception source.
    ''' </summary>
    Public Function Insert() As Boolean
        Try
            With New TInsert(_Conexion)
                .Table = "Barrio"
                If ExisteId() Then Throw New Exception("El identificador del barrio ya existe.")
                .Into("IdProvincia", New TValue(_Cols.IdProvincia))
                .Into("IdCanton", New TValue(_Cols.IdCanton))
                .Into("IdDistrito", New TValue(_Cols.IdDistrito))
                .Into("IdBarrio", New TValue(_Cols.IdBarrio))
                .Into("Descripcion", New TValue(_Cols.Descripcion))
                ' GETDATE() is passed as a TField, the type used for column names, rather than a
                ' TValue, so the timestamp comes from the database expression and not from a
                ' client value.
                .Into("Fec_Actualizacion", New TField("GETDATE()"))
                If .Execute() Then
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
    ''' Changes only Descripcion and the timestamp of the row that matches all four keys, so a key
    ''' cannot be altered here. A failed Execute is turned into an exception so that both failure
    ''' paths share one Catch.
    ''' </summary>
    Public Function Modify() As Boolean
        Try
            With New TUpdate(_Conexion)
                .Table = "Barrio"
                .SetValue("Descripcion", New TValue(_Cols.Descripcion))
                .SetValue("Fec_Actualizacion", New TField("GETDATE()"))
                .Where(New TField("IdProvincia"), OperadoresFiltros.Igual, New TValue(_Cols.IdProvincia))
                .Where(New TField("IdCanton"), OperadoresFiltros.Igual, New TValue(_Cols.IdCanton))
                .Where(New TField("IdDistrito"), OperadoresFiltros.Igual, New TValue(_Cols.IdDistrito))
                .Where(New TField("IdBarrio"), OperadoresFiltros.Igual, New TValue(_Cols.IdBarrio))
                If .Execute() Then
                    Return True
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row that matches all four keys, using the same throw-into-Catch handling as
    ''' Modify.
    ''' </summary>
    Public Function Remove() As Boolean
        Try
            With New TDelete(_Conexion)
                .Table = "Barrio"
                .Where(New TField("IdProvincia"), OperadoresFiltros.Igual, New TValue(_Cols.IdProvincia))
                .Where(New TField("IdCanton"), OperadoresFiltros.Igual, New TValue(_Cols.IdCanton))
                .Where(New TField("IdDistrito"), OperadoresFiltros.Igual, New TValue(_Cols.IdDistrito))
                .Where(New TField("IdBarrio"), OperadoresFiltros.Igual, New TValue(_Cols.IdBarrio))
                If .Execute() Then
                    Return True
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one row by its full key. On success the result replaces Data's tables and Record_Load
    ''' copies IdBarrio and Descripcion into Col. An empty result returns False with the message No
    ''' hay datos and resets Col without logging, while a query failure is logged.
    ''' </summary>
    Public Function ListKey() As Boolean
        Try
            With New TQuery(_Conexion)
                ' Aliased IdBarrio, not Id as in List, because Record_Load reads the column by
                ' that name.
                .Selected(New TField("A", "IdBarrio", "IdBarrio"))
                .Selected(New TField("A", "Descripcion", "Descripcion"))
                .From(New TFrom("Barrio", "A", True))
                .Where(New TField("IdProvincia"), OperadoresFiltros.Igual, New TValue(_Cols.IdProvincia))
                .Where(New TField("IdCanton"), OperadoresFiltros.Igual, New TValue(_Cols.IdCanton))
                .Where(New TField("IdDistrito"), OperadoresFiltros.Igual, New TValue(_Cols.IdDistrito))
                .Where(New TField("IdBarrio"), OperadoresFiltros.Igual, New TValue(_Cols.IdBarrio))
                If .Open Then
                    If .RowCount > 0 Then
                        _Data.Tables.Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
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
    ''' Returns True even when no rows match, unlike ListKey, and takes the parent keys from Param
    ''' instead of Col. TipoFiltro chooses the extra filter: Nombre applies the Parecido operator to
    ''' Descripcion, Codigo matches IdBarrio exactly, and any other value lists the whole district.
    ''' </summary>
    Public Function List(Param As ParamFilter) As Boolean
        Try
            With New TQuery(_Conexion)
                .Selected(New TField("A", "IdBarrio", "Id"))
                .Selected(New TField("A", "Descripcion", "Descripcion"))
                .From(New TFrom("Barrio", "A", True))
                .Where(New TField("IdProvincia"), OperadoresFiltros.Igual, New TValue(Param.IdProvincia))
                .Where(New TField("IdCanton"), OperadoresFiltros.Igual, New TValue(Param.IdCanton))
                .Where(New TField("IdDistrito"), OperadoresFiltros.Igual, New TValue(Param.IdDistrito))
                If Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("A", "Descripcion"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = TParam.Codigo Then
                    .Where(New TField("A", "IdBarrio"), OperadoresFiltros.Igual, New TValue(Param.IdBarrio))
                End If
                ' Orders by IdBarrio as stored, while Lista orders by its smallint conversion.
                .OrdenBy(New TField("A", "IdBarrio"))
                If .Open Then
                    _Data.Tables.Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    ' After a successful search, Col is reset and the error text cleared, so a
                    ' later Insert or Modify needs Col filled again.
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
    ''' Runs the same search as List but builds a new TRegBarrio for each row. It takes the parent
    ''' keys from Param.Nivel1, Nivel2 and Nivel3 and the code from Param.Id, instead of the fields
    ''' List uses. It leaves Data and Col untouched and returns Nothing on failure, so callers must
    ''' test for Nothing rather than for an empty list.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegBarrio)
        Try
            With New TQuery(_Conexion)
                .Selected(New TField("A", "IdProvincia"))
                .Selected(New TField("A", "IdCanton"))
                .Selected(New TField("A", "IdDistrito"))
                .Selected(New TField("A", "IdBarrio", "Id"))
                .Selected(New TField("A", "Descripcion", "Descripcion"))
                If Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("A", "Descripcion"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = TParam.Codigo Then
                    .Where(New TField("A", "IdBarrio"), OperadoresFiltros.Igual, New TValue(Param.Id))
                End If
                .Where(New TField("A", "IdProvincia"), OperadoresFiltros.Igual, New TValue(Param.Nivel1))
                .Where(New TField("A", "IdCanton"), OperadoresFiltros.Igual, New TValue(Param.Nivel2))
                .Where(New TField("A", "IdDistrito"), OperadoresFiltros.Igual, New TValue(Param.Nivel3))
                .From(New TFrom("Barrio", "A", True))
                ' Sorts by IdBarrio converted to smallint, so for example 2 comes before 10. A
                ' value that cannot convert makes SQL Server fail the query.
                .OrdenBy(New TField("convert(smallint, IdBarrio)"))
                If .Open Then
                    ' The Id alias is mapped back into IdBarrio, and the parent keys are copied
                    ' into every record.
                    Return (From A In .Data.Rows()
                                  Select New TRegBarrio With
                                 {
                                     .IdBarrio = A("Id"),
                                     .Descripcion = A("Descripcion"),
                                     .IdProvincia = A("IdProvincia"),
                                     .IdCanton = A("IdCanton"),
                                     .IdDistrito = A("IdDistrito")
                                 }).ToList()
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
    ''' Requires Tables(0) to hold at least one row with an IdBarrio column, which ListKey ensures
    ''' before calling it. Only IdBarrio and Descripcion are copied after Initialize, so the other
    ''' key fields keep whatever Initialize leaves in them.
    ''' </summary>
    Protected Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.IdBarrio = .Item("IdBarrio")
            _Cols.Descripcion = .Item("Descripcion")
        End With
    End Sub


    ''' <summary>
    ''' Proposes the next IdBarrio within the district given in Col: the highest existing code
    ''' converted to smallint, plus one, so codes 3, 7 and 12 give 13. A NULL maximum, meaning the
    ''' district has no rows, gives 1, and so does a failed query. There is no Try, so an exception
    ''' from the query reaches the caller.
    ''' </summary>
    Protected Function GetNext_Identity() As Long
        With New TQuery(_Conexion)
            .Selected(New TMax(New TField("CONVERT(SMALLINT, A.IdBarrio)"), "Maximo"))
            .Where(New TField("A", "IdProvincia"), OperadoresFiltros.Igual, New TValue(_Cols.IdProvincia))
            .Where(New TField("A", "IdCanton"), OperadoresFiltros.Igual, New TValue(_Cols.IdCanton))
            .Where(New TField("A", "IdDistrito"), OperadoresFiltros.Igual, New TValue(_Cols.IdDistrito))
            .From(New TFrom("Barrio", "A", True))
            If .Open Then
                If Not IsDBNull(.Data.Rows(0)("Maximo")) Then
                    Return CLng(.Data.Rows(0)("Maximo") + 1)
                Else
                    Return 1
                End If
            Else
                Return 1
            End If
        End With
    End Function


    ''' <summary>
    ''' Checks the full four-part key. A query failure is thrown to Insert, which logs it and
    ''' returns False.
    ''' </summary>
    Private Function ExisteId() As Boolean
        Try
            With New TQuery(_Conexion)
                .Selected(New TField("A", "IdBarrio", "Id"))
                .Where(New TField("A", "IdBarrio"), OperadoresFiltros.Igual, New TValue(_Cols.IdBarrio))
                .Where(New TField("A", "IdProvincia"), OperadoresFiltros.Igual, New TValue(_Cols.IdProvincia))
                .Where(New TField("A", "IdCanton"), OperadoresFiltros.Igual, New TValue(_Cols.IdCanton))
                .Where(New TField("A", "IdDistrito"), OperadoresFiltros.Igual, New TValue(_Cols.IdDistrito))
                .From(New TFrom("Barrio", "A", True))
                If .Open Then
                    Return (.RowCount > 0)
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            ' Stores the message before rethrowing with a bare Throw, which keeps the original
            ' stack trace.
            _MsgError = ex.Message
            Throw
        End Try
    End Function
End Class
