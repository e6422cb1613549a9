' Reads and writes rows of the Eco_Nivel2 table, where each row is keyed by company (Emp_id),
' parent level (Nivel1_id) and its own Nivel2_id, and carries a name. The record in _Cols is
' shared state: callers fill it before Insert, Modify, Remove or ListKey, and ListKey refills it
' from the database through Record_Load. The list methods do not touch _Cols; they return new
' TRegEcoNivel2 objects with only id and name filled. Every statement runs on
' _Transaccion.Conexion. Each public data method catches its own errors, logs them with Save_Msg,
' keeps the text in _MsgError and returns False or Nothing instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Catalogos

''' <summary>
''' Table manager for Eco_Nivel2 that builds its SQL through the TInsert, TUpdate, TDelete and
''' TQuery helpers and plugs into TManagerTable through the overridden Insert, Modify, Remove,
''' ListKey, Record_Load and GetNext_Identity.
''' </summary>
Public Class TEcoNivel2
    Inherits TManagerTable

    ''' <summary>
    ''' Holds the current record, which is both the input of the keyed operations and the output of
    ''' ListKey.
    ''' </summary>
    Private _Cols As TRegEcoNivel2 = New TRegEcoNivel2() 'Instaciamos

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' The setter replaces the whole record object, so later Insert, Modify, Remove or ListKey
    ''' calls work on the caller's instance.
    ''' </summary>
    Overloads Property Col As TRegEcoNivel2
        Get
            Return _Cols
        End Get
        Set(pValue As TRegEcoNivel2)
            _Cols = pValue
        End Set
    End Property

    ''' <summary>
    ''' Emp_Id and Nivel1_Id must be set in _Cols beforehand. Any Nivel2_Id the caller set is
    ''' overwritten, and the generated id stays in _Cols after the call.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim lInsert As New TInsert(_Transaccion.Conexion)
            ' The next id is computed from _Cols.Emp_Id, so it must come first. If that query
            ' fails it throws, which lands in the Catch below and returns False.
            _Cols.Nivel2_Id = GetNext_Identity()
            lInsert.Table = "Eco_Nivel2"
            lInsert.Into("Emp_id", New TValue(_Cols.Emp_Id))
            lInsert.Into("Nivel2_id", New TValue(_Cols.Nivel2_Id))
            lInsert.Into("Nivel1_id", New TValue(_Cols.Nivel1_Id))
            lInsert.Into("Nivel2_Nombre", New TValue(_Cols.Nombre))
            ' The update date is taken from the local clock at insert time, not from the caller.
            lInsert.Into("Nivel2_Fec_Actualizacion", New TValue(Now))
            If lInsert.Execute Then
                Return True
            Else
                Save_Msg(Me, lInsert.MSG_Error, "Insert")
                _MsgError = lInsert.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Only the name and the update date change. The three key columns from _Cols select the row,
    ''' so a record can't be moved to another parent this way.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim lUpdate As New TUpdate(_Transaccion.Conexion)

            lUpdate.Table = "Eco_Nivel2"

            lUpdate.SetValue("Nivel2_Nombre", New TValue(_Cols.Nombre))
            lUpdate.SetValue("Nivel2_Fec_Actualizacion", New TValue(Now))

            lUpdate.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            lUpdate.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_Id))
            lUpdate.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_Id))

            If lUpdate.Execute Then
                Return True
            Else
                Save_Msg(Me, lUpdate.MSG_Error, "Modify")
                _MsgError = lUpdate.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The delete is limited to the one row matching all three key parts held in _Cols.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim lDelete As New TDelete(_Transaccion.Conexion)

            lDelete.Table = "Eco_Nivel2"
            lDelete.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            lDelete.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_Id))
            lDelete.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_Id))

            If lDelete.Execute Then ' ejecutamos la sentencia
                Return True
            Else
                Save_Msg(Me, lDelete.MSG_Error, "Remove")
                _MsgError = lDelete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up the single row for the full key in _Cols and copies it back into _Cols. On success
    ''' _Eof is False and the columns come from the database. With no match, _Eof is True, _MsgError
    ''' reads "No hay datos", _Cols is reset and the result is False.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim lQuery As New TQuery(_Transaccion.Conexion)
            lQuery.Selected(New TField("A", "Emp_id"))
            lQuery.Selected(New TField("A", "Nivel2_id"))
            lQuery.Selected(New TField("A", "Nivel2_Nombre"))
            lQuery.Selected(New TField("A", "Nivel1_id"))
            lQuery.From(New TFrom("Eco_Nivel2", "A", True))
            lQuery.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            lQuery.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_Id))
            lQuery.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_Id))

            If lQuery.Open Then
                If lQuery.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the new result is added because Record_Load reads
                    ' Tables(0).Rows(0), so the fresh result has to be the first table.
                    Clear()

                    _Data.Tables.Add(lQuery.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, lQuery.MSG_Error, "ListKey")
                _MsgError = lQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Accepts the filter but runs no query and returns True without loading data.
    ''' </summary>
    Public Overrides Function List(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Always filters on Param.Empresa and Param.Nivel1, then adds at most one more condition
    ''' chosen by Param.TipoFiltro, with results ordered by name. Returns Nothing, not an empty
    ''' list, when nothing matches, when the query fails or on an exception, so callers must check
    ''' for Nothing.
    ''' </summary>
    Public Function ListFiltro(Param As ParamFilter) As System.Collections.Generic.List(Of TRegEcoNivel2)
        Try
            Dim LQuery As New TQuery(_Transaccion.Conexion)
            Dim LList As New System.Collections.Generic.List(Of TRegEcoNivel2)
            LQuery.Selected(New TField("A", "Nivel2_id", "Id"))
            LQuery.Selected(New TField("A", "Nivel2_Nombre", "Nombre"))
            LQuery.From(New TFrom("Eco_Nivel2", "A", True))
            LQuery.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            LQuery.Where(New TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New TValue(Param.Nivel1))
            ' Nombre makes a pattern match on the name. Codigo compares the id with Param.Nombre,
            ' so the text field carries the code: Nombre "5" with Codigo looks for Nivel2_id = 5.
            ' Any other filter type adds no condition and lists the whole parent.
            If Param.TipoFiltro = TParam.Nombre Then
                LQuery.Where(New TField("A", "Nivel2_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Codigo Then
                LQuery.Where(New TField("A", "Nivel2_id"), OperadoresFiltros.Igual, New TValue(Param.Nombre))
            End If

            LQuery.OrdenBy(New TField("A", "Nivel2_Nombre"), TipoOrden.Ascendente)
            If LQuery.Open Then
                If LQuery.RowCount > 0 Then
                    For Each dr As System.Data.DataRow In LQuery.Data.Rows
                        Dim Obj As New TRegEcoNivel2
                        ' Only the aliased Id and Nombre columns are selected, so Emp_Id and
                        ' Nivel1_Id of each result are not filled from the row.
                        Obj.Nivel2_Id = dr.Item("Id")
                        Obj.Nombre = dr.Item("Nombre")
                        LList.Add(Obj)
                    Next
                Else
                    LList = Nothing
                End If
            Else
                LList = Nothing
            End If

            Return LList
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists every level-2 entry of one parent with no name filter and no ORDER BY, so row order is
    ''' whatever the database returns. Like ListFiltro, it gives Nothing on zero rows, on failure or
    ''' on an exception.
    ''' </summary>
    Public Function Lista(pEmp_Id As Integer, pNivel1_Id As Integer) As System.Collections.Generic.List(Of TRegEcoNivel2)
        Try
            Dim LQuery As New TQuery(_Transaccion.Conexion)
            Dim LList As New System.Collections.Generic.List(Of TRegEcoNivel2)
            LQuery.Selected(New TField("A", "Nivel2_id", "Id"))
            LQuery.Selected(New TField("A", "Nivel2_Nombre", "Nombre"))
            LQuery.From(New TFrom("Eco_Nivel2", "A", True))
            LQuery.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            LQuery.Where(New TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New TValue(pNivel1_Id))

            If LQuery.Open Then
                If LQuery.RowCount > 0 Then
                    For Each dr As System.Data.DataRow In LQuery.Data.Rows
                        Dim Obj As New TRegEcoNivel2
                        Obj.Nivel2_Id = dr.Item("Id")
                        Obj.Nombre = dr.Item("Nombre")
                        LList.Add(Obj)
                    Next
                Else
                    LList = Nothing
                End If
            Else
                LList = Nothing
            End If

            Return LList
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Syncs the company's level-2 entries with the given list. First every active ("A") row of the
    ''' company is marked inactive ("I"). Then each list item is reactivated with its name, or
    ''' inserted if its key doesn't exist, so rows left out of the list stay inactive. An empty list
    ''' only deactivates. A Nothing list throws inside the loop and returns False. Ids come from the
    ''' list items, not from GetNext_Identity.
    ''' </summary>
    Public Function Nivel2_InsertaLDCOM(pEmp_Id As Integer, pListaNivel2 As List(Of TRegNivel2)) As Boolean
        Try
            Dim LUpdate As New TUpdate(_Transaccion.Conexion)
            LUpdate.Clear()
            LUpdate.SetValue("Nivel2_Estado", New TValue("I"))
            LUpdate.Table = "Eco_Nivel2"
            LUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            ' The deactivation covers all parents of the company, not only the parents that appear
            ' in the list.
            LUpdate.Where(New TField("Nivel2_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            If Not LUpdate.Execute() Then
                Save_Msg(Me, LUpdate.MSG_Error, "Nivel2_InsertaLDCOM")
                _MsgError = LUpdate.MSG_Error
                Return False
            End If

            For Each Nivel2 As TRegNivel2 In pListaNivel2
                ' Clear resets the shared TUpdate so conditions and values from the previous item
                ' don't pile up on this statement.
                LUpdate.Clear()
                LUpdate.Table = "Eco_Nivel2"
                LUpdate.SetValue("Nivel2_Nombre", New TValue(Nivel2.Nombre))
                LUpdate.SetValue("Nivel2_Estado", New TValue("A"))
                LUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                LUpdate.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(Nivel2.Nivel2_id))
                LUpdate.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(Nivel2.Nivel1_id))

                ' A successful update that touches no row means the key is new. RowAfected tells
                ' that apart from an existing row, which is updated in place.
                If LUpdate.Execute() Then

                    If LUpdate.RowAfected = 0 Then 'El registro no existe, se inserta

                        Dim Insert As New TInsert(_Transaccion.Conexion)
                        Insert.Table = "Eco_Nivel2"
                        Insert.Into("Emp_Id", New TValue(pEmp_Id))
                        Insert.Into("Nivel2_id", New TValue(Nivel2.Nivel2_id))
                        Insert.Into("Nivel1_id", New TValue(Nivel2.Nivel1_id))
                        Insert.Into("Nivel2_Nombre", New TValue(Nivel2.Nombre))
                        Insert.Into("Nivel2_Estado", New TValue("A"))

                        If Not Insert.Execute Then
                            Save_Msg(Me, Insert.MSG_Error, "Insert")
                            _MsgError = Insert.MSG_Error
                            ' The first failed statement ends the method with False. Later items
                            ' are not processed, and the statements already run for earlier items
                            ' are not undone here.
                            Return False
                        End If

                    End If

                Else
                    Save_Msg(Me, LUpdate.MSG_Error, "Modify")
                    _MsgError = LUpdate.MSG_Error
                    Return False
                End If
            Next

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the parent's level-2 entries that have at least one branch in Eco_Sucursal with
    ''' Suc_Activo = 1 and Suc_Eco_RecogerTienda = 1. DISTINCT makes an entry with several such
    ''' branches appear once, and results are ordered by name. Unlike the other lists, zero rows
    ''' give an empty list, and Nothing only comes from a failed query or an exception.
    ''' </summary>
    Public Function Lista_Por_UbicacionRecogerTienda(pEmp_Id As Integer, pNivel1_Id As Integer) As System.Collections.Generic.List(Of TRegEcoNivel2)
        Try
            Dim LListEcoNivel2 As New System.Collections.Generic.List(Of TRegEcoNivel2)
            Dim LJoin As New TJoin(TTipoJoin.Left, "Eco_Sucursal ", "B", True)
            With LJoin
                ' The join matches a branch to an entry on all three key parts, so a branch only
                ' counts under the exact company, parent and level-2 id.
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
                .Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("A", "Nivel1_id"))
                .Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("A", "Nivel2_id"))
            End With

            Dim LQuery As New TQuery(_Transaccion.Conexion)
            LQuery.Distinct = True
            LQuery.Selected(New TField("A", "Nivel2_id", "Id"))
            LQuery.Selected(New TField("A", "Nivel2_Nombre", "Nombre"))
            LQuery.From(New TFrom("Eco_Nivel2", "A", True))
            LQuery.From(LJoin)
            LQuery.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            LQuery.Where(New TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New TValue(pNivel1_Id))
            ' These conditions test columns of the joined table, so entries with no matching
            ' branch are dropped even though the join is LEFT.
            LQuery.Where(New TField("B", "Suc_Activo"), OperadoresFiltros.Igual, New TValue(1))
            LQuery.Where(New TField("B", "Suc_Eco_RecogerTienda"), OperadoresFiltros.Igual, New TValue(1))
            LQuery.OrdenBy(New TField("A", "Nivel2_Nombre"), TipoOrden.Ascendente)
            If LQuery.Open Then
                If LQuery.RowCount > 0 Then
                    For Each lRow As System.Data.DataRow In LQuery.Data.Rows
                        Dim lEntidad As New TRegEcoNivel2
                        lEntidad.Nivel2_Id = lRow.Item("Id")
                        lEntidad.Nombre = lRow.Item("Nombre")
                        LListEcoNivel2.Add(lEntidad)
                    Next
                End If
            Else
                LListEcoNivel2 = Nothing
            End If

            Return LListEcoNivel2
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Expects ListKey to have put at least one row in Tables(0) and reads only the first row. A
    ''' null name becomes an empty string, while the key columns are copied as they are.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_id")
            _Cols.Nivel2_Id = .Item("Nivel2_id")
            _Cols.Nivel1_Id = .Item("Nivel1_id")
            _Cols.Nombre = IIf(Not (IsDBNull(.Item("Nivel2_Nombre"))), .Item("Nivel2_Nombre"), "")

        End With
    End Sub

    ''' <summary>
    ''' The next id is the company's highest Nivel2_id plus one, counted across all parents. For
    ''' example, a maximum of 7 gives 8. With no rows MAX is null and 1 is returned; a failed
    ''' query throws with the query's error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim lQuery As New TQuery(_Transaccion.Conexion)
        ' MAX over Nivel2_id aliased as "Maximo", filtered only by company, always yields a single
        ' row, null when the company has no rows yet.
        lQuery.Selected(New TMax(New TField("A", "Nivel2_id"), "Maximo"))
        lQuery.From(New TFrom("Eco_Nivel2", "A", True))
        lQuery.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If lQuery.Open Then
            If IsDBNull(lQuery.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return lQuery.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(lQuery.MSG_Error)
        End If
    End Function

End Class
