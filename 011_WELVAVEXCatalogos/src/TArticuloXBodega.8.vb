' Keeps the position name and id columns of Articulo_X_Bodega rows in line with the values held in
' _Cols, and checks whether an item is registered in a given warehouse. Two private routines each
' build one TUpdate on the connection held by _Transaccion. The first handles the A1 to A3
' position columns and the second the B1 to B3 columns. Both read company, branch, warehouse and
' position ids from _Cols, so those fields must be filled before either is called. Both report
' through a Boolean result plus _MsgError, while the public lookup runs a TQuery against the same
' table and rethrows errors after recording their message.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Linq.Expressions

Partial Public Class TArticuloXBodega
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Métodos Privados"


    ''' <summary>
    ''' Writes the A1 to A3 position names from _Cols to the matching rows. It returns True when the
    ''' update ran, or when no id pattern matched and nothing was sent. False means the update or
    ''' its setup failed, and the reason is left in _MsgError. The branch taken depends on whether
    ''' all three names are empty (clear mode) or at least one holds text (rename mode).
    ''' </summary>
    Private Function Actualiza_AXB_Nodo() As Boolean

        Try

            ' The update runs on the connection held by _Transaccion rather than opening one of
            ' its own.
            Dim LUpdate As New TUpdate(_Transaccion.Conexion)

            ' All three names empty means the position is being cleared, so the ids are reset to
            ' zero and the empty names are written back. For example, names '', '', '' with ids 4,
            ' 7, 0 take the second id pattern: rows whose A1 id is 4 and A2 id is 7 get zero in
            ' all three id columns and empty text in the names.
            If _Cols.AxB_Posicion_A1 = "" And _Cols.AxB_Posicion_A2 = "" And _Cols.AxB_Posicion_A3 = "" Then

                ' Para que la posición X, Y, Z, posicion1,3,3  que borra no falle

                Dim p As New ParamFilter
                ' ParamFilter only carries the three zero values written to the id columns below.
                p.PosicionX = 0
                p.PosicionY = 0
                p.PosicionZ = 0
                LUpdate.Table = "Articulo_X_Bodega"

                ' The id columns are set to zero while the filters below still use the ids
                ' currently held in _Cols. The row is therefore found by its present ids in the
                ' same statement that clears them.
                LUpdate.SetValue("AxB_Posicion_A1_id", New TValue(p.PosicionX))
                LUpdate.SetValue("AxB_Posicion_A2_id", New TValue(p.PosicionY))
                LUpdate.SetValue("AxB_Posicion_A3_id", New TValue(p.PosicionZ))

                LUpdate.SetValue("AxB_Posicion_A1", New TValue(_Cols.AxB_Posicion_A1))
                LUpdate.SetValue("AxB_Posicion_A2", New TValue(_Cols.AxB_Posicion_A2))
                LUpdate.SetValue("AxB_Posicion_A3", New TValue(_Cols.AxB_Posicion_A3))
                LUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                LUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                LUpdate.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                ' Rows are matched by company, branch and warehouse, then narrowed by the
                ' position ids. The three patterns are: all three ids above zero; A1 and A2
                ' above zero with A3 zero; or only A1 above zero. Any other mix, such as A1
                ' zero with A2 set, adds no position filter, so no row is written.
                If _Cols.AxB_Posicion_A1_id > 0 And _Cols.AxB_Posicion_A2_id > 0 And _Cols.AxB_Posicion_A3_id > 0 Then
                    LUpdate.Where(New TField("AxB_Posicion_A1_Id "), OperadoresFiltros.Igual, New TValue(_Cols.AxB_Posicion_A1_id))
                    LUpdate.Where(New TField("AxB_Posicion_A2_Id "), OperadoresFiltros.Igual, New TValue(_Cols.AxB_Posicion_A2_id))
                    LUpdate.Where(New TField("AxB_Posicion_A3_Id "), OperadoresFiltros.Igual, New TValue(_Cols.AxB_Posicion_A3_id))
                ElseIf _Cols.AxB_Posicion_A1_id > 0 And _Cols.AxB_Posicion_A2_id > 0 And _Cols.AxB_Posicion_A3_id = 0 Then
                    LUpdate.Where(New TField("AxB_Posicion_A1_Id "), OperadoresFiltros.Igual, New TValue(_Cols.AxB_Posicion_A1_id))
                    LUpdate.Where(New TField("AxB_Posicion_A2_Id "), OperadoresFiltros.Igual, New TValue(_Cols.AxB_Posicion_A2_id))

                ElseIf _Cols.AxB_Posicion_A1_id > 0 And _Cols.AxB_Posicion_A2_id = 0 And _Cols.AxB_Posicion_A3_id = 0 Then
                    LUpdate.Where(New TField("AxB_Posicion_A1_Id "), OperadoresFiltros.Igual, New TValue(_Cols.AxB_Posicion_A1_id))

                Else
                    ' Returning True here reports success even though nothing was written, so a
                    ' caller cannot tell a skipped update from a performed one.
                    Return True
                End If


            Else

                ' At least one name has text, so only the non-empty names are written and the id
                ' columns are left as stored. An empty name therefore never overwrites a stored
                ' one. For example, A1 'Pasillo 2' with A2 and A3 empty updates only the A1 name
                ' column.
                LUpdate.Table = "Articulo_X_Bodega"

                If _Cols.AxB_Posicion_A1 <> "" Then LUpdate.SetValue("AxB_Posicion_A1", New TValue(_Cols.AxB_Posicion_A1))
                If _Cols.AxB_Posicion_A2 <> "" Then LUpdate.SetValue("AxB_Posicion_A2", New TValue(_Cols.AxB_Posicion_A2))
                If _Cols.AxB_Posicion_A3 <> "" Then LUpdate.SetValue("AxB_Posicion_A3", New TValue(_Cols.AxB_Posicion_A3))
                LUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                LUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                LUpdate.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                ' Here the ids act purely as the key for finding rows, since this branch never
                ' changes them.
                If _Cols.AxB_Posicion_A1_id > 0 And _Cols.AxB_Posicion_A2_id > 0 And _Cols.AxB_Posicion_A3_id > 0 Then
                    LUpdate.Where(New TField("AxB_Posicion_A1_Id "), OperadoresFiltros.Igual, New TValue(_Cols.AxB_Posicion_A1_id))
                    LUpdate.Where(New TField("AxB_Posicion_A2_Id "), OperadoresFiltros.Igual, New TValue(_Cols.AxB_Posicion_A2_id))
                    LUpdate.Where(New TField("AxB_Posicion_A3_Id "), OperadoresFiltros.Igual, New TValue(_Cols.AxB_Posicion_A3_id))
                ElseIf _Cols.AxB_Posicion_A1_id > 0 And _Cols.AxB_Posicion_A2_id > 0 And _Cols.AxB_Posicion_A3_id = 0 Then
                    LUpdate.Where(New TField("AxB_Posicion_A1_Id "), OperadoresFiltros.Igual, New TValue(_Cols.AxB_Posicion_A1_id))
                    LUpdate.Where(New TField("AxB_Posicion_A2_Id "), OperadoresFiltros.Igual, New TValue(_Cols.AxB_Posicion_A2_id))

                ElseIf _Cols.AxB_Posicion_A1_id > 0 And _Cols.AxB_Posicion_A2_id = 0 And _Cols.AxB_Posicion_A3_id = 0 Then
                    LUpdate.Where(New TField("AxB_Posicion_A1_Id "), OperadoresFiltros.Igual, New TValue(_Cols.AxB_Posicion_A1_id))

                Else
                    ' Same outcome as the clear-mode fallback: True with no statement executed.
                    Return True
                End If

            End If

            ' A False from Execute becomes False plus the update's own error text. The Catch below
            ' covers errors that are thrown instead of reported.
            If LUpdate.Execute() Then
                Return True
            Else
                _MsgError = LUpdate.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Any exception, including one raised while building the update, ends here as a False
            ' result with its message in _MsgError, so callers must check the return value.
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same logic as Actualiza_AXB_Nodo, but for the B1 to B3 position columns, with the same clear
    ''' and rename modes and the same result rules. The two routines share no code, so a change to
    ''' the row matching in one does not reach the other.
    ''' </summary>
    Private Function Actualiza_AXB_Nodo_Overflow() As Boolean

        Try

            Dim LUpdate As New TUpdate(_Transaccion.Conexion)


            ' Clear mode for the B position: the B ids are reset to zero and the empty B names are
            ' written to rows found by the current B ids.
            If _Cols.AxB_Posicion_B1 = "" And _Cols.AxB_Posicion_B2 = "" And _Cols.AxB_Posicion_B3 = "" Then

                ' Para que la posición X, Y, Z, posicion1,3,3  que borra no falle

                Dim p As New ParamFilter
                p.PosicionX = 0
                p.PosicionY = 0
                p.PosicionZ = 0
                LUpdate.Table = "Articulo_X_Bodega"

                ' As in the A routine, these zero ids are written in the same statement whose
                ' filters still use the old B ids.
                LUpdate.SetValue("AxB_Posicion_B1_id", New TValue(p.PosicionX))
                LUpdate.SetValue("AxB_Posicion_B2_id", New TValue(p.PosicionY))
                LUpdate.SetValue("AxB_Posicion_B3_id", New TValue(p.PosicionZ))

                LUpdate.SetValue("AxB_Posicion_B1", New TValue(_Cols.AxB_Posicion_B1))
                LUpdate.SetValue("AxB_Posicion_B2", New TValue(_Cols.AxB_Posicion_B2))
                LUpdate.SetValue("AxB_Posicion_B3", New TValue(_Cols.AxB_Posicion_B3))
                LUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                LUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                LUpdate.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                ' Same three id patterns as the primary position. Other combinations write
                ' no row.
                If _Cols.AxB_Posicion_B1_id > 0 And _Cols.AxB_Posicion_B2_id > 0 And _Cols.AxB_Posicion_B3_id > 0 Then
                    LUpdate.Where(New TField("AxB_Posicion_B1_Id "), OperadoresFiltros.Igual, New TValue(_Cols.AxB_Posicion_B1_id))
                    LUpdate.Where(New TField("AxB_Posicion_B2_Id "), OperadoresFiltros.Igual, New TValue(_Cols.AxB_Posicion_B2_id))
                    LUpdate.Where(New TField("AxB_Posicion_B3_Id "), OperadoresFiltros.Igual, New TValue(_Cols.AxB_Posicion_B3_id))
                ElseIf _Cols.AxB_Posicion_B1_id > 0 And _Cols.AxB_Posicion_B2_id > 0 And _Cols.AxB_Posicion_B3_id = 0 Then
                    LUpdate.Where(New TField("AxB_Posicion_B1_Id "), OperadoresFiltros.Igual, New TValue(_Cols.AxB_Posicion_B1_id))
                    LUpdate.Where(New TField("AxB_Posicion_B2_Id "), OperadoresFiltros.Igual, New TValue(_Cols.AxB_Posicion_B2_id))

                ElseIf _Cols.AxB_Posicion_B1_id > 0 And _Cols.AxB_Posicion_B2_id = 0 And _Cols.AxB_Posicion_B3_id = 0 Then
                    LUpdate.Where(New TField("AxB_Posicion_B1_Id "), OperadoresFiltros.Igual, New TValue(_Cols.AxB_Posicion_B1_id))

                Else
                    Return True
                End If


            Else

                ' Rename mode: only the non-empty B names are written, and the B id columns keep
                ' their stored values.
                LUpdate.Table = "Articulo_X_Bodega"

                If _Cols.AxB_Posicion_B1 <> "" Then LUpdate.SetValue("AxB_Posicion_B1", New TValue(_Cols.AxB_Posicion_B1))
                If _Cols.AxB_Posicion_B2 <> "" Then LUpdate.SetValue("AxB_Posicion_B2", New TValue(_Cols.AxB_Posicion_B2))
                If _Cols.AxB_Posicion_B3 <> "" Then LUpdate.SetValue("AxB_Posicion_B3", New TValue(_Cols.AxB_Posicion_B3))
                LUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                LUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                LUpdate.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                If _Cols.AxB_Posicion_B1_id > 0 And _Cols.AxB_Posicion_B2_id > 0 And _Cols.AxB_Posicion_B3_id > 0 Then
                    LUpdate.Where(New TField("AxB_Posicion_B1_Id "), OperadoresFiltros.Igual, New TValue(_Cols.AxB_Posicion_B1_id))
                    LUpdate.Where(New TField("AxB_Posicion_B2_Id "), OperadoresFiltros.Igual, New TValue(_Cols.AxB_Posicion_B2_id))
                    LUpdate.Where(New TField("AxB_Posicion_B3_Id "), OperadoresFiltros.Igual, New TValue(_Cols.AxB_Posicion_B3_id))
                ElseIf _Cols.AxB_Posicion_B1_id > 0 And _Cols.AxB_Posicion_B2_id > 0 And _Cols.AxB_Posicion_B3_id = 0 Then
                    LUpdate.Where(New TField("AxB_Posicion_B1_Id "), OperadoresFiltros.Igual, New TValue(_Cols.AxB_Posicion_B1_id))
                    LUpdate.Where(New TField("AxB_Posicion_B2_Id "), OperadoresFiltros.Igual, New TValue(_Cols.AxB_Posicion_B2_id))

                ElseIf _Cols.AxB_Posicion_B1_id > 0 And _Cols.AxB_Posicion_B2_id = 0 And _Cols.AxB_Posicion_B3_id = 0 Then
                    LUpdate.Where(New TField("AxB_Posicion_B1_Id "), OperadoresFiltros.Igual, New TValue(_Cols.AxB_Posicion_B1_id))

                Else
                    ' No B id pattern matched, so True is returned without running the update.
                    Return True
                End If

            End If

            ' On failure the update's error text is copied to _MsgError so the caller can show why
            ' no row changed.
            If LUpdate.Execute() Then
                Return True
            Else
                _MsgError = LUpdate.MSG_Error
                Return False
            End If


        Catch ex As Exception
            ' Thrown errors are converted into a False result, unlike ExisteArticulo below, which
            ' rethrows.
            _MsgError = ex.Message
            Return False
        End Try

    End Function

#End Region

#Region "Metodos Públicos"

    ''' <summary>
    ''' Returns True when at least one Articulo_X_Bodega row matches the company, branch, warehouse
    ''' and item id. A query that fails to open also returns False and leaves _MsgError unchanged,
    ''' so False alone does not prove the item is absent.
    ''' </summary>
    Public Function ExisteArticulo(ByVal pEmp_Id As Integer, ByVal pSuc_id As Integer, ByVal pBodega_Id As Integer, ByVal pArticulo_Id As String) As Boolean

        Try

            Dim LQuery As New TQuery(_Transaccion.Conexion)

            ' Only Articulo_Id is selected, since the row count is all the result is used for.
            LQuery.Selected(New TField("A", "Articulo_Id"))
            ' Alias A qualifies every selected and filtered field below.
            LQuery.From(New TFrom("Articulo_X_Bodega", "A", True))

            LQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            LQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            LQuery.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pBodega_Id))
            ' The item id is passed as a string, unlike the three integer keys, and all four
            ' filters must match together.
            LQuery.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))

            If LQuery.Open() Then

                ' Any positive count gives True, so duplicate rows for the same key still report
                ' the item as present.
                If LQuery.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If

            Else
                Return False
            End If


        Catch ex As Exception
            ' Exceptions are passed on to the caller after setting _MsgError, so a thrown
            ' lookup failure is not reported as a missing item.
            _MsgError = ex.Message
            Throw
        End Try

    End Function

#End Region


End Class
