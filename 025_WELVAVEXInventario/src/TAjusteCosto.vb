' Keeps cost-adjustment documents: one header row in Inv_Ajuste_Costo_Encabezado with its article
' rows in Inv_Ajuste_Costo_Detalle, and applied adjustments read from the matching _Hist tables.
' Every statement takes its key and values from the shared _Cols record: set Emp_Id, Suc_Id and
' Ajuste_Id, then call ListKey or ListKey_Con_Precio to load a document (live tables first, then
' history). To write, fill _Cols and its Detalle DataSet before calling Insert, Modify, Remove or
' Aplicar. Modify, Remove and Aplicar first re-read the live header and refuse to go on if it is
' gone or its state is "AP". Failures are logged through Save_Msg, the text is kept in _MsgError,
' and the method returns False.
Imports WELVAVEX.AccesoDatos

Public Class TAjusteCosto
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Current document. Its Emp_Id, Suc_Id and Ajuste_Id feed every WHERE clause, its other fields
    ''' feed the INSERT and UPDATE values, and Record_Load and Initialize overwrite it.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegAjusteCosto
    ''' <summary>
    ''' Only hands the connection to the base class. The _Transaccion, _Data, _Eof and _MsgError
    ''' members used below are inherited from it.
    ''' </summary>
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' The setter swaps the whole record object. Anything the caller set on the old object is not
    ''' carried over, because every method reads the new one.
    ''' </summary>
    Property Col() As WELVAVEX.AccesoTablas.TRegAjusteCosto
        Get
            Return _Cols
        End Get
        Set(value As WELVAVEX.AccesoTablas.TRegAjusteCosto)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the header and then the details. The header needs a fresh Ajuste_Id, which is also
    ''' stored in _Cols so InsertarDetalle uses it. No transaction is opened here. If the header is
    ''' written but a detail row fails, the method returns False with the header already stored.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim queryinsert As New TInsert(_Transaccion.Conexion)
            queryinsert.Table = "Inv_Ajuste_Costo_Encabezado"
            queryinsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            queryinsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            ' Must run before the Ajuste_Id column is added and before InsertarDetalle. If the MAX
            ' query fails, GetNext_Identity throws, and the Catch below turns that into a False
            ' result.
            _Cols.Ajuste_Id = GetNext_Identity()
            queryinsert.Into("Ajuste_Id", New TValue(_Cols.Ajuste_Id))
            queryinsert.Into("Ajuste_Tipo", New TValue(_Cols.Tipo))
            queryinsert.Into("Ajuste_Comentario", New TValue(_Cols.Comentario))
            queryinsert.Into("Ajuste_Estado", New TValue(_Cols.Estado))
            queryinsert.Into("Ajuste_Usuario_Crea", New TValue(_Cols.Usuario_Crea))
            queryinsert.Into("Ajuste_Usuario_Aplica", New TValue(_Cols.Usuario_Aplica))
            queryinsert.Into("Ajuste_Costo_Actual", New TValue(_Cols.Costo_Actual))
            queryinsert.Into("Ajuste_Costo_Nuevo", New TValue(_Cols.Costo_Nuevo))
            queryinsert.Into("Ajuste_Costo_Diferencia", New TValue(_Cols.Costo_Diferencia))

            ' The header result alone does not decide the outcome: once the header is written, the
            ' return value is whatever InsertarDetalle gives.
            If queryinsert.Execute() Then
                Return InsertarDetalle()
            End If

            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, queryinsert.MSG_Error, "Insert")
            Me._MsgError = queryinsert.MSG_Error
            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Refuses to change a document that is missing from the live table or already applied, then
    ''' updates the header and replaces all of its details. The keys and both user columns are not
    ''' in the SET list, so they stay as first stored. A state other than "AP", such as "AN", does
    ''' not block the update.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            ' ListAjuste returns False both when the row is missing and when its query fails.
            ' Either way the caller sees the "eliminado por otro usuario" message.
            If ListAjuste() Then
                If ValidaEstado_Ajuste() = "AP" Then
                    Throw New Exception("El ajuste de Costo " & _Cols.Ajuste_Id & " fue aplicado por otro usuario.")
                End If
            Else
                Throw New Exception("El ajuste de Costo " & _Cols.Ajuste_Id & " fue eliminado por otro usuario.")
            End If


            Dim update As New TUpdate(_Transaccion.Conexion)
            update.Table = "Inv_Ajuste_Costo_Encabezado"
            update.SetValue("Ajuste_Tipo", New TValue(_Cols.Tipo))
            update.SetValue("Ajuste_Comentario", New TValue(_Cols.Comentario))
            update.SetValue("Ajuste_Estado", New TValue(_Cols.Estado))
            update.SetValue("Ajuste_Costo_Actual", New TValue(_Cols.Costo_Actual))
            update.SetValue("Ajuste_Costo_Nuevo", New TValue(_Cols.Costo_Nuevo))
            update.SetValue("Ajuste_Costo_Diferencia", New TValue(_Cols.Costo_Diferencia))
            update.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            update.Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
            ' All three key parts form the filter. An Ajuste_Id of 5 in another branch or company
            ' is never touched.
            update.Where(New TField("Ajuste_Id"), , New TValue(_Cols.Ajuste_Id))

            If update.Execute() Then
                ' The details are replaced by deleting and re-inserting them (see
                ' modificarDetalle). Renumbering follows the row order of _Cols.Detalle, not any
                ' stored Detalle_Id.
                Return modificarDetalle()
            End If

            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, update.MSG_Error, "Modify")
            Me._MsgError = update.MSG_Error
            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes a document that still exists and is not applied. Details go first, then the header,
    ''' inside one transaction, so both deletions persist or neither does.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Dim varId As Integer
        Dim intrans As Boolean = False
        Try
            varId = Me._Cols.Ajuste_Id

            If ListAjuste() Then
                If ValidaEstado_Ajuste() = "AP" Then
                    Throw New Exception("El ajuste de Costo " & _Cols.Ajuste_Id & " fue aplicado por otro usuario.")
                End If
            Else
                Throw New Exception("El ajuste de Costo " & _Cols.Ajuste_Id & " fue eliminado por otro usuario.")
            End If

            ' Opens the transaction only after the state checks. A refusal therefore needs no
            ' rollback, which is why intrans is still False on that path.
            Me._Transaccion.BeginTransaction()
            intrans = True

            ' A failed detail delete raises the same "eliminado" text as a missing header. The
            ' underlying database message has already been stored in _MsgError by EliminarDetalle,
            ' and the throw then replaces it.
            If Not EliminarDetalle() Then
                Throw New Exception("El Ajuste de Costo " & _Cols.Ajuste_Id & " fue eliminado por otro usuario.")
            End If

            If Not EliminarEncabezado() Then
                Throw New Exception("El Ajuste de Costo " & _Cols.Ajuste_Id & " fue eliminado por otro usuario.")
            End If

            Me._Transaccion.Commit()
            intrans = False
            Return True
        Catch ex As Exception
            ' Rolls back only when a transaction is actually open. The Commit path resets intrans,
            ' so an exception after Commit does not roll back twice.
            If intrans Then Me._Transaccion.RollBack()
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one document by key into _Data and _Cols, then its details into _Cols.Detalle. It
    ''' looks in the live header table first. If no row is found there, it falls back to the history
    ''' tables through consultarHistorico, which also decides the final result.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim query As New TQuery(_Transaccion.Conexion)
            query.Selected(New TField("A", "Consecutivo"))
            query.Selected(New TField("A", "Emp_Id"))
            query.Selected(New TField("A", "Suc_Id"))
            query.Selected(New TField("A", "Ajuste_Id"))
            query.Selected(New TField("A", "Ajuste_Tipo"))
            query.Selected(New TField("A", "Ajuste_Comentario"))
            query.Selected(New TField("A", "Ajuste_Estado"))
            query.Selected(New TField("A", "Ajuste_Usuario_Crea"))
            query.Selected(New TField("A", "Ajuste_Fecha_Crea"))
            query.Selected(New TField("A", "Ajuste_Usuario_Aplica"))
            query.Selected(New TField("A", "Ajuste_Fecha_Aplica"))
            query.Selected(New TField("A", "Ajuste_Costo_Actual"))
            query.Selected(New TField("A", "Ajuste_Costo_Nuevo"))
            query.Selected(New TField("A", "Ajuste_Costo_Diferencia"))
            query.From(New TFrom("Inv_Ajuste_Costo_Encabezado", "A", True))
            query.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            query.Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
            query.Where(New TField("A", "Ajuste_Id"), , New TValue(_Cols.Ajuste_Id))
            If query.Open Then
                If query.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(query.Data)
                    Record_Load()
                    ' "GU" is only used as "not AP", which makes obtenerDetalle read the live
                    ' detail table.
                    Return Me.obtenerDetalle("GU")
                Else
                    Return consultarHistorico()
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, query.MSG_Error, "ListKey")
                Me._MsgError = query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Existence check on the live header only. It leaves _Data and _Cols untouched, so callers can
    ''' still write the values the user edited.
    ''' </summary>
    Public Function ListAjuste() As Boolean
        Try
            Dim query As New TQuery(_Transaccion.Conexion)
            query.Selected(New TField("A", "Consecutivo"))
            query.Selected(New TField("A", "Emp_Id"))
            query.Selected(New TField("A", "Suc_Id"))
            query.Selected(New TField("A", "Ajuste_Id"))
            query.Selected(New TField("A", "Ajuste_Tipo"))
            query.Selected(New TField("A", "Ajuste_Comentario"))
            query.Selected(New TField("A", "Ajuste_Estado"))
            query.Selected(New TField("A", "Ajuste_Usuario_Crea"))
            query.Selected(New TField("A", "Ajuste_Fecha_Crea"))
            query.Selected(New TField("A", "Ajuste_Usuario_Aplica"))
            query.Selected(New TField("A", "Ajuste_Fecha_Aplica"))
            query.Selected(New TField("A", "Ajuste_Costo_Actual"))
            query.Selected(New TField("A", "Ajuste_Costo_Nuevo"))
            query.Selected(New TField("A", "Ajuste_Costo_Diferencia"))
            query.From(New TFrom("Inv_Ajuste_Costo_Encabezado", "A", True))
            query.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            query.Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
            query.Where(New TField("A", "Ajuste_Id"), , New TValue(_Cols.Ajuste_Id))
            If query.Open Then
                If query.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                ' A failed query also returns False, the same as a missing row. Callers cannot
                ' tell the two apart from the return value.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, query.MSG_Error, "ListKey")
                Me._MsgError = query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Param is not used. The filter is the full key from _Cols, so the result holds at most the
    ''' rows with that key, placed in _Data for browsing.
    ''' </summary>
    Public Overrides Function List(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim query As New TQuery(_Transaccion.Conexion)
            query.Selected(New TField("A", "Consecutivo"))
            query.Selected(New TField("A", "Emp_Id"))
            query.Selected(New TField("A", "Suc_Id"))
            query.Selected(New TField("A", "Ajuste_Id"))
            query.Selected(New TField("A", "Ajuste_Tipo"))
            query.Selected(New TField("A", "Ajuste_Comentario"))
            query.Selected(New TField("A", "Ajuste_Estado"))
            query.Selected(New TField("A", "Ajuste_Usuario_Crea"))
            query.Selected(New TField("A", "Ajuste_Fecha_Crea"))
            query.Selected(New TField("A", "Ajuste_Usuario_Aplica"))
            query.Selected(New TField("A", "Ajuste_Fecha_Aplica"))
            query.Selected(New TField("A", "Ajuste_Costo_Actual"))
            query.Selected(New TField("A", "Ajuste_Costo_Nuevo"))
            query.Selected(New TField("A", "Ajuste_Costo_Diferencia"))
            query.From(New TFrom("Inv_Ajuste_Costo_Encabezado", "A", True))
            query.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            query.Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
            query.Where(New TField("A", "Ajuste_Id"), , New TValue(_Cols.Ajuste_Id))

            If query.Open Then
                ' An empty result still returns True. Callers must check _Eof to find out whether
                ' anything matched.
                Me._Eof = (query.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(query.Data)
                Me._MsgError = ""
                ' Resets _Cols after the query. The keys used for the filter are gone afterward,
                ' so they must be set again before ListKey or any write.
                Me._Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, query.MSG_Error, "List")
                Me._MsgError = query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same lookup order as ListKey (live, then history), but the detail query also brings each
    ''' article's AxS_Precio1 from Articulo_x_Sucursal.
    ''' </summary>
    Public Function ListKey_Con_Precio() As Boolean
        Try
            Dim query As New TQuery(_Transaccion.Conexion)
            query.Selected(New TField("A", "Consecutivo"))
            query.Selected(New TField("A", "Emp_Id"))
            query.Selected(New TField("A", "Suc_Id"))
            query.Selected(New TField("A", "Ajuste_Id"))
            query.Selected(New TField("A", "Ajuste_Tipo"))
            query.Selected(New TField("A", "Ajuste_Comentario"))
            query.Selected(New TField("A", "Ajuste_Estado"))
            query.Selected(New TField("A", "Ajuste_Usuario_Crea"))
            query.Selected(New TField("A", "Ajuste_Fecha_Crea"))
            query.Selected(New TField("A", "Ajuste_Usuario_Aplica"))
            query.Selected(New TField("A", "Ajuste_Fecha_Aplica"))
            query.Selected(New TField("A", "Ajuste_Costo_Actual"))
            query.Selected(New TField("A", "Ajuste_Costo_Nuevo"))
            query.Selected(New TField("A", "Ajuste_Costo_Diferencia"))
            query.From(New TFrom("Inv_Ajuste_Costo_Encabezado", "A", True))
            query.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            query.Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
            query.Where(New TField("A", "Ajuste_Id"), , New TValue(_Cols.Ajuste_Id))
            If query.Open Then
                If query.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(query.Data)
                    Record_Load()
                    Return Obtener_Detalle_Con_Precio("GU")
                Else
                    Return Consultar_Historico_Con_Precio()
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, query.MSG_Error, "ListKey_Con_Precio")
                Me._MsgError = query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the headers of one company and branch whose Ajuste_Fecha_Crea falls between the two
    ''' dates, both ends inclusive. The table is chosen by _Cols.Estado.
    ''' </summary>
    Public Function List_X_Fecha(pFecha_Inicial As Date, pFecha_Final As Date) As Boolean
        Try
            Dim query As New TQuery(_Transaccion.Conexion)
            query.Selected(New TField("A", "Consecutivo"))
            query.Selected(New TField("A", "Emp_Id"))
            query.Selected(New TField("A", "Suc_Id"))
            ' Aliased to "Id". The Fecha_Crea column below becomes "Fecha". Code reading this
            ' result must use those names, not the column names used by ListKey.
            query.Selected(New TField("A", "Ajuste_Id", "Id"))
            query.Selected(New TField("A", "Ajuste_Tipo"))
            query.Selected(New TField("A", "Ajuste_Comentario"))
            query.Selected(New TField("A", "Ajuste_Estado"))
            query.Selected(New TField("A", "Ajuste_Usuario_Crea"))
            query.Selected(New TField("A", "Ajuste_Fecha_Crea", "Fecha"))
            query.Selected(New TField("A", "Ajuste_Usuario_Aplica"))
            query.Selected(New TField("A", "Ajuste_Fecha_Aplica"))
            query.Selected(New TField("A", "Ajuste_Costo_Actual"))
            query.Selected(New TField("A", "Ajuste_Costo_Nuevo"))
            query.Selected(New TField("A", "Ajuste_Costo_Diferencia"))

            ' "AP" and "AN" read the history table, and any other state, including an empty one,
            ' reads the live table. For example, Estado "AN" with dates from the 1st to the 31st
            ' lists history headers created in that range.
            If _Cols.Estado = "AP" Or _Cols.Estado = "AN" Then
                query.From(New TFrom("Inv_Ajuste_Costo_Encabezado_Hist", "A", True))
            Else
                query.From(New TFrom("Inv_Ajuste_Costo_Encabezado", "A", True))
            End If

            query.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            query.Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
            query.Where(New TField("A", "Ajuste_Fecha_Crea"), OperadoresFiltros.MayorOIgual, New TValue(pFecha_Inicial))
            ' Whether a document created on the final day is included depends on the time part
            ' stored in Ajuste_Fecha_Crea compared with the time part of pFecha_Final.
            query.Where(New TField("A", "Ajuste_Fecha_Crea"), OperadoresFiltros.MenorOIgual, New TValue(pFecha_Final))

            If query.Open Then
                Me._Eof = (query.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(query.Data)
                Me._MsgError = ""
                ' Clears _Cols, Estado included. A second call must set Estado again, or it reads
                ' the live table.
                Me._Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, query.MSG_Error, "List_X_Fecha")
                Me._MsgError = query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Applies an adjustment. It checks the live state, saves the current header and details
    ''' through Modify, then runs the Inv_Ajuste_Costo_Aplicar procedure with the company, branch,
    ''' adjustment id and applying user.
    ''' </summary>
    Public Function Aplicar() As Boolean
        Dim query_aplicar As TStoreProcedure
        Try
            If ListAjuste() Then
                If ValidaEstado_Ajuste() = "AP" Then
                    Throw New Exception("El ajuste de Costo " & _Cols.Ajuste_Id & " fue aplicado por otro usuario.")
                End If
            Else
                Throw New Exception("El ajuste de Costo " & _Cols.Ajuste_Id & " fue eliminado por otro usuario.")
            End If


            ' Modify repeats the same existence and "AP" checks before writing. If it fails, this
            ' method returns False and keeps the _MsgError that Modify set.
            If Modify() Then
                query_aplicar = New TStoreProcedure(_Transaccion.Conexion)
                query_aplicar.SpName = "Inv_Ajuste_Costo_Aplicar"
                ' The four parameters are added in this order: Emp_Id, Suc_Id, Ajuste_Id,
                ' Usuario_Aplica. Adding them in a different sequence would change which value
                ' goes to which procedure parameter.
                query_aplicar.Param(New TValue(_Cols.Emp_Id), TTipoParamSP.Input)
                query_aplicar.Param(New TValue(_Cols.Suc_Id), TTipoParamSP.Input)
                query_aplicar.Param(New TValue(_Cols.Ajuste_Id), TTipoParamSP.Input)
                query_aplicar.Param(New TValue(_Cols.Usuario_Aplica), TTipoParamSP.Input)


                ' By this point the header and details are already saved. A procedure failure does
                ' not undo them.
                If Not query_aplicar.Execute() Then
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, query_aplicar.MSG_Error, "Aplicar")
                    Me._MsgError = query_aplicar.MSG_Error
                    Return False
                End If

                Return True
            End If
            Return False

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Copies the first row of the first _Data table into _Cols. Every query that calls it selects
    ''' all fourteen header columns, so a new caller must select the same names. Initialize runs
    ''' first so no value from an earlier record survives.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()
        With Me._Data.Tables(0).Rows(0)
            Me._Cols.Consecutivo = .Item("Consecutivo")
            Me._Cols.Emp_Id = .Item("Emp_Id")
            Me._Cols.Suc_Id = .Item("Suc_Id")
            Me._Cols.Ajuste_Id = .Item("Ajuste_Id")
            Me._Cols.Tipo = .Item("Ajuste_Tipo")
            Me._Cols.Comentario = .Item("Ajuste_Comentario")
            Me._Cols.Estado = .Item("Ajuste_Estado")
            Me._Cols.Usuario_Crea = .Item("Ajuste_Usuario_Crea")
            Me._Cols.Fecha_Crea = .Item("Ajuste_Fecha_Crea")
            Me._Cols.Usuario_Aplica = .Item("Ajuste_Usuario_Aplica")
            Me._Cols.Fecha_Aplica = .Item("Ajuste_Fecha_Aplica")
            Me._Cols.Costo_Actual = .Item("Ajuste_Costo_Actual")
            Me._Cols.Costo_Nuevo = .Item("Ajuste_Costo_Nuevo")
            Me._Cols.Costo_Diferencia = .Item("Ajuste_Costo_Diferencia")

        End With
    End Sub

    ''' <summary>
    ''' The next id is one more than the highest Ajuste_Id for this company and branch, taken over
    ''' both the live and the history header tables, so an applied adjustment's number is not handed
    ''' out again. For example, a live max of 7 and a history max of 12 give 13. With no rows in
    ''' either table the result is 1. If only the
    ''' history query fails, that side stays at 1 and the live value wins.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim maximo_encabezado As Long = 1
        Dim maximo_historico As Long = 1

        Dim query As New TQuery(_Transaccion.Conexion)
        query.Selected(New TMax(New TField("A", "Ajuste_Id"), "Maximo"))
        query.From(New TFrom("Inv_Ajuste_Costo_Encabezado", "A", True))
        query.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
        query.Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))

        If query.Open Then
            If Not IsDBNull(query.Data.Rows(0).Item("Maximo")) Then
                maximo_encabezado = query.Data.Rows(0).Item("Maximo") + 1
            End If

            query.Clear()
            query.Selected(New TMax(New TField("A", "Ajuste_Id"), "Maximo"))
            query.From(New TFrom("Inv_Ajuste_Costo_Encabezado_Hist", "A", True))
            query.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            query.Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
            If query.Open Then
                If Not IsDBNull(query.Data.Rows(0).Item("Maximo")) Then
                    maximo_historico = query.Data.Rows(0).Item("Maximo") + 1
                End If
            End If

            If maximo_encabezado > maximo_historico Then
                Return maximo_encabezado
            Else
                Return maximo_historico
            End If
        Else
            ' Reached only when the live-table MAX query fails. The exception goes up to Insert's
            ' Catch, so no header is written.
            Throw New Exception(query.MSG_Error)
        End If

    End Function

    ''' <summary>
    ''' Deletes every detail row of the current key. Zero matching rows is still a success if
    ''' Execute reports one, which is what lets modificarDetalle rebuild details for a document that
    ''' had none.
    ''' </summary>
    Private Function EliminarDetalle() As Boolean
        Try
            Dim delete As New TDelete(_Transaccion.Conexion)

            delete.Table = "Inv_Ajuste_Costo_Detalle"
            delete.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            delete.Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
            delete.Where(New TField("Ajuste_Id"), , New TValue(_Cols.Ajuste_Id))

            If delete.Execute() Then
                Return True
            End If
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, delete.MSG_Error, "eliminarDetalle")
            Me._MsgError = delete.MSG_Error
            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the live header for the current key. Remove calls it only after the details are gone
    ''' and inside its transaction.
    ''' </summary>
    Private Function EliminarEncabezado() As Boolean
        Try

            Dim delete As New TDelete(_Transaccion.Conexion)
            delete.Table = "Inv_Ajuste_Costo_Encabezado"
            delete.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            delete.Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
            delete.Where(New TField("Ajuste_Id"), , New TValue(_Cols.Ajuste_Id))

            If delete.Execute() Then
                Return True
            End If
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, delete.MSG_Error, "Delete")
            Me._MsgError = delete.MSG_Error
            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one detail row per row of _Cols.Detalle.Tables(0), with Detalle_Id numbered 1, 2, 3…
    ''' in row order. With three rows the ids are 1, 2 and 3, whatever ids the rows carried before.
    ''' An empty table inserts nothing and returns True. A missing Tables(0) or a missing column
    ''' name throws and is caught below.
    ''' </summary>
    Private Function InsertarDetalle() As Boolean
        Try
            Dim queryinsert As New TInsert(_Transaccion.Conexion)
            Dim registro As DataRow
            Dim id As Integer = 1
            For Each registro In _Cols.Detalle.Tables(0).Rows
                ' Table and every Into are set again on each pass because the statement is cleared
                ' after each successful row. Without the Clear, column values from earlier rows
                ' would pile up on one statement.
                queryinsert.Table = "Inv_Ajuste_Costo_Detalle"
                queryinsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                queryinsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                queryinsert.Into("Ajuste_Id", New TValue(_Cols.Ajuste_Id))
                queryinsert.Into("Suc_Id_Detalle", New TValue(registro.Item("Suc_Id_Detalle")))
                queryinsert.Into("Detalle_Id", New TValue(id))
                ' The source column is read as "Articulo_id". DataRow lookup by name falls back to
                ' a case-insensitive match, so this still finds the "Articulo_Id" column that the
                ' detail queries return.
                queryinsert.Into("Articulo_Id", New TValue(registro.Item("Articulo_id")))
                queryinsert.Into("Articulo_Existencia", New TValue(registro.Item("Articulo_Existencia")))
                queryinsert.Into("Detalle_Costo_Actual", New TValue(registro.Item("Detalle_Costo_Actual")))
                queryinsert.Into("Detalle_Costo_Nuevo", New TValue(registro.Item("Detalle_Costo_Nuevo")))
                queryinsert.Into("Detalle_Diferencia_Costo", New TValue(registro.Item("Detalle_Diferencia_Costo")))
                queryinsert.Into("Detalle_Codigo_Hijo", New TValue(registro.Item("Detalle_Codigo_Hijo")))
                queryinsert.Into("Detalle_Codigo_Padre", New TValue(registro.Item("Detalle_Codigo_Padre")))
                queryinsert.Into("Detalle_Hijo_Hereda_Precio", New TValue(registro.Item("Detalle_Hijo_Hereda_Precio")))
                queryinsert.Into("Detalle_Considera_Existencia", New TValue(registro.Item("Detalle_Considera_Existencia")))
                queryinsert.Into("Detalle_Factor_Unitario", New TValue(registro.Item("Detalle_Factor_Unitario")))
                queryinsert.Into("Detalle_Modifica_Precio", New TValue(registro.Item("Detalle_Modifica_Precio")))
                If queryinsert.Execute Then
                    queryinsert.Clear()
                    ' The counter advances only after a successful insert. If the second row
                    ' fails, the first row stays written and the method returns False. Only
                    ' modificarDetalle's transaction would undo it.
                    id = id + 1
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, queryinsert.MSG_Error, "InsertarDetalle")
                    Me._MsgError = queryinsert.MSG_Error
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the detail grid with prices and replaces whatever _Cols.Detalle held. There is no Try
    ''' here, so exceptions reach the calling method's Catch.
    ''' </summary>
    Private Function Obtener_Detalle_Con_Precio(pEstado As String) As Boolean
        Dim cantidad As TExpOperation
        Dim query As New TQuery(_Transaccion.Conexion)
        'sucursal de detalle
        cantidad = New TExpOperation(New TField("A", "Articulo_Existencia"), WELVAVEX.AccesoDatos.OperacionExp.Mult, New TField("A", "Detalle_Diferencia_Costo"), "Detalle_Costo_Total")
        query.Selected(New TField("A", "Emp_id"))
        query.Selected(New TField("A", "Suc_id"))
        query.Selected(New TField("A", "Suc_id_detalle"))
        query.Selected(New TField("C", "Suc_Nombre"))
        query.Selected(New TField("A", "Ajuste_Id"))
        query.Selected(New TField("A", "Detalle_Id"))
        query.Selected(New TField("A", "Articulo_Id"))
        query.Selected(New TField("B", "Articulo_Codigo_Principal"))
        query.Selected(New TField("A", "Articulo_Existencia"))
        query.Selected(New TField("B", "Articulo_Nombre"))
        query.Selected(New TField("A", "Detalle_Costo_Actual"))
        query.Selected(New TField("A", "Detalle_Costo_Nuevo"))
        query.Selected(New TField("A", "Detalle_Diferencia_Costo"))
        query.Selected(New TField("A", "Detalle_Codigo_Hijo"))
        query.Selected(New TField("A", "Detalle_Codigo_Padre"))
        query.Selected(New TField("A", "Detalle_Hijo_Hereda_Precio"))
        query.Selected(New TField("A", "Detalle_Considera_Existencia"))
        query.Selected(New TField("A", "Detalle_Factor_Unitario"))
        query.Selected(New TField("A", "Detalle_Modifica_Precio"))
        query.Selected(New TField("D", "AxS_Precio1"))
        query.Selected(cantidad)
        query.From(New TFrom("Articulo_Info", "B", True))
        ' Any value other than "AP" reads the live detail table. Callers pass "GU" for live
        ' documents and "AP" for documents found in history.
        If pEstado <> "AP" Then
            query.From(New TFrom("INV_Ajuste_Costo_Detalle", "A", True))
        Else
            query.From(New TFrom("INV_Ajuste_Costo_Detalle_Hist", "A", True))
        End If
        'sucursal de detalle
        query.From(New TFrom("Sucursal", "C", True))
        query.From(New TFrom("Articulo_x_Sucursal", "D", True))
        ' These equality conditions tie the tables together. A detail row appears only if its
        ' article exists in Articulo_Info for the company, its detail branch exists in Sucursal,
        ' and a price row exists in Articulo_x_Sucursal.
        query.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
        query.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))
        query.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        query.Where(New TField("A", "Ajuste_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ajuste_Id))
        'sucursal de detalle
        query.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        query.Where(New TField("C", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id_Detalle"))
        query.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        ' The price is taken for the header's branch (A.Suc_Id), not for the detail row's
        ' Suc_Id_Detalle.
        query.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
        query.Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
        If query.Open Then
            If _Cols.Detalle Is Nothing Then
                _Cols.Detalle = New DataSet
            End If
            ' Clearing before adding leaves exactly one table. InsertarDetalle and the grids read
            ' that table as Tables(0).
            _Cols.Detalle.Tables.Clear()
            _Cols.Detalle.Tables.Add(query.Data)
            Return True
        Else
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, query.MSG_Error, "Obtener_Detalle_Con_Precio")
            Me._MsgError = query.MSG_Error
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same as Obtener_Detalle_Con_Precio, but without the Articulo_x_Sucursal join and the price
    ''' column. As a result, rows are not dropped for articles that lack a price row.
    ''' </summary>
    Private Function obtenerDetalle(pEstado As String) As Boolean
        Dim cantidad As TExpOperation
        Dim query As New TQuery(_Transaccion.Conexion)
        'sucursal de detalle
        cantidad = New TExpOperation(New TField("A", "Articulo_Existencia"), WELVAVEX.AccesoDatos.OperacionExp.Mult, New TField("A", "Detalle_Diferencia_Costo"), "Detalle_Costo_Total")
        query.Selected(New TField("A", "Emp_id"))
        query.Selected(New TField("A", "Suc_id"))
        query.Selected(New TField("A", "Suc_id_detalle"))
        query.Selected(New TField("C", "Suc_Nombre"))
        query.Selected(New TField("A", "Ajuste_Id"))
        query.Selected(New TField("A", "Detalle_Id"))
        query.Selected(New TField("A", "Articulo_Id"))
        query.Selected(New TField("B", "Articulo_Codigo_Principal"))
        query.Selected(New TField("A", "Articulo_Existencia"))
        query.Selected(New TField("B", "Articulo_Nombre"))
        query.Selected(New TField("A", "Detalle_Costo_Actual"))
        query.Selected(New TField("A", "Detalle_Costo_Nuevo"))
        query.Selected(New TField("A", "Detalle_Diferencia_Costo"))
        query.Selected(New TField("A", "Detalle_Codigo_Hijo"))
        query.Selected(New TField("A", "Detalle_Codigo_Padre"))
        query.Selected(New TField("A", "Detalle_Hijo_Hereda_Precio"))
        query.Selected(New TField("A", "Detalle_Considera_Existencia"))
        query.Selected(New TField("A", "Detalle_Factor_Unitario"))
        query.Selected(New TField("A", "Detalle_Modifica_Precio"))
        query.Selected(cantidad)
        query.From(New TFrom("Articulo_Info", "B", True))
        If pEstado <> "AP" Then
            query.From(New TFrom("INV_Ajuste_Costo_Detalle", "A", True))
        Else
            query.From(New TFrom("INV_Ajuste_Costo_Detalle_Hist", "A", True))
        End If
        'sucursal de detalle
        query.From(New TFrom("Sucursal", "C", True))
        query.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
        query.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))
        query.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        query.Where(New TField("A", "Ajuste_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Ajuste_Id))
        'sucursal de detalle
        query.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        ' Links each detail row to the branch named by its own Suc_Id_Detalle, which is where
        ' Suc_Nombre comes from.
        query.Where(New TField("C", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id_Detalle"))
        If query.Open Then
            If _Cols.Detalle Is Nothing Then
                _Cols.Detalle = New DataSet
            End If
            _Cols.Detalle.Tables.Clear()
            _Cols.Detalle.Tables.Add(query.Data)
            Return True
        Else
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, query.MSG_Error, "obtenerDetalle")
            Me._MsgError = query.MSG_Error
            Return False
        End If
    End Function

    ''' <summary>
    ''' History fallback for ListKey_Con_Precio. It looks up the same key in
    ''' Inv_Ajuste_Costo_Encabezado_Hist and, if found, loads the priced details from the history
    ''' detail table.
    ''' </summary>
    Private Function Consultar_Historico_Con_Precio() As Boolean
        Try
            Dim query As New TQuery(_Transaccion.Conexion)
            query.Selected(New TField("A", "Consecutivo"))
            query.Selected(New TField("A", "Emp_Id"))
            query.Selected(New TField("A", "Suc_Id"))
            query.Selected(New TField("A", "Ajuste_Id"))
            query.Selected(New TField("A", "Ajuste_Tipo"))
            query.Selected(New TField("A", "Ajuste_Comentario"))
            query.Selected(New TField("A", "Ajuste_Estado"))
            query.Selected(New TField("A", "Ajuste_Usuario_Crea"))
            query.Selected(New TField("A", "Ajuste_Fecha_Crea"))
            query.Selected(New TField("A", "Ajuste_Usuario_Aplica"))
            query.Selected(New TField("A", "Ajuste_Fecha_Aplica"))
            query.Selected(New TField("A", "Ajuste_Costo_Actual"))
            query.Selected(New TField("A", "Ajuste_Costo_Nuevo"))
            query.Selected(New TField("A", "Ajuste_Costo_Diferencia"))
            query.From(New TFrom("Inv_Ajuste_Costo_Encabezado_Hist", "A", True))
            query.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            query.Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
            query.Where(New TField("A", "Ajuste_Id"), , New TValue(_Cols.Ajuste_Id))
            If query.Open Then
                If query.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(query.Data)
                    Record_Load()
                    Return Obtener_Detalle_Con_Precio("AP")
                Else
                    ' The document is in neither table. _Cols is reset, so the keys the caller set
                    ' are lost and must be set again before a retry.
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, query.MSG_Error, "Consultar_Historico_Con_Precio")
                Me._MsgError = query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' History fallback for ListKey. A key found in Inv_Ajuste_Costo_Encabezado_Hist is loaded and
    ''' its details are read with "AP", which selects the history detail table.
    ''' </summary>
    Private Function consultarHistorico() As Boolean
        Try
            Dim query As New TQuery(_Transaccion.Conexion)

            query.Selected(New TField("A", "Consecutivo"))
            query.Selected(New TField("A", "Emp_Id"))
            query.Selected(New TField("A", "Suc_Id"))
            query.Selected(New TField("A", "Ajuste_Id"))
            query.Selected(New TField("A", "Ajuste_Tipo"))
            query.Selected(New TField("A", "Ajuste_Comentario"))
            query.Selected(New TField("A", "Ajuste_Estado"))
            query.Selected(New TField("A", "Ajuste_Usuario_Crea"))
            query.Selected(New TField("A", "Ajuste_Fecha_Crea"))
            query.Selected(New TField("A", "Ajuste_Usuario_Aplica"))
            query.Selected(New TField("A", "Ajuste_Fecha_Aplica"))
            query.Selected(New TField("A", "Ajuste_Costo_Actual"))
            query.Selected(New TField("A", "Ajuste_Costo_Nuevo"))
            query.Selected(New TField("A", "Ajuste_Costo_Diferencia"))
            query.From(New TFrom("Inv_Ajuste_Costo_Encabezado_Hist", "A", True))
            query.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            query.Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
            query.Where(New TField("A", "Ajuste_Id"), , New TValue(_Cols.Ajuste_Id))

            If query.Open Then
                If query.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(query.Data)
                    Record_Load()
                    Return obtenerDetalle("AP")
                Else
                    ' Missing in both tables: _Eof is True, _MsgError reads "No hay datos", and
                    ' _Cols is reset to its initial values.
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, query.MSG_Error, "Insert")
                Me._MsgError = query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces all details of the current key inside one transaction: delete every old row, then
    ''' insert the rows in _Cols.Detalle. If either step fails, the rollback restores the previous
    ''' detail rows.
    ''' </summary>
    Private Function modificarDetalle() As Boolean
        Dim intrans As Boolean = False
        Try
            Me._Transaccion.BeginTransaction()
            intrans = True

            ' AndAlso skips the insert when the delete fails. The order matters: inserting first
            ' would collide with or duplicate the existing Detalle_Id values.
            If Me.EliminarDetalle() AndAlso Me.InsertarDetalle() Then
                Me._Transaccion.Commit()
                intrans = False
                Return True
            End If
            ' A False result from either step reaches this point without an exception, so the
            ' rollback must be done here. The Catch only handles thrown errors.
            Me._Transaccion.RollBack()
            intrans = False
            Return False
        Catch ex As Exception
            If intrans Then Me._Transaccion.RollBack()
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the header state straight from the live table. It returns "" when the row is missing,
    ''' when the query fails or when an exception occurs. Callers only compare the result with "AP",
    ''' so in each of those cases the write goes ahead.
    ''' </summary>
    Private Function ValidaEstado_Ajuste() As String
        Try
            Dim query As New TQuery(_Transaccion.Conexion)
            query.Selected(New TField("A", "Ajuste_Estado"))
            query.From(New TFrom("Inv_Ajuste_Costo_Encabezado", "A", True))
            query.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            query.Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
            query.Where(New TField("Ajuste_Id"), , New TValue(_Cols.Ajuste_Id))


            If query.Open Then
                If query.RowCount > 0 Then
                    Return query.Data.Rows(0).Item("Ajuste_Estado")
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return ""
        End Try
    End Function
End Class
