' Reads and writes rows of the Caja_Resolucion table through the query builders TQuery, TInsert,
' TUpdate and TDelete, all on the base class's _Transaccion.Conexion. Rows are keyed by Emp_Id,
' Suc_Id, Caja_Id and Detalle_Id. The shared _Cols record is both the input that every method
' filters or writes with and the output that Record_Load fills from the first row of _Data, so
' callers set the key fields on Col before a call and read Col afterwards. Rows move between the
' state codes "PE", "AC" and "IN": seeding writes "PE", SetNumeroResolucion moves "AC" rows to
' "IN" and one "PE" row to "AC", and Remove and SetNumeroResolucionVencida also write "IN". Only
' Remove and Actualiza_Estado open and close a transaction themselves, and most failures come back
' as a False, Nothing, 0 or -1 result with the text in _MsgError rather than as an exception.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

''' <summary>
''' Overrides Insert, Remove, Modify, ListKey, List, Record_Load and GetNext_Identity from
''' TManagerTable, and adds its own lookups and state changes on the same table.
''' </summary>
Public Class TCajaResolucion
    Inherits TManagerTable

    ''' <summary>
    ''' Single working record shared by every method: its key and data fields feed the WHERE filters
    ''' and inserted values, and Record_Load overwrites it with the row that was read. A call
    ''' therefore changes what the next call filters on, so reset the key fields between unrelated
    ''' calls.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegCajaResolucion

    ''' <summary>
    ''' The connection goes to the base constructor; every query below reaches the database through
    ''' the inherited _Transaccion.Conexion.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Hands out the same instance held in _Cols, so edits made through Col are edits to the record
    ''' the methods use. Assigning a new record replaces it for every later call.
    ''' </summary>
    Public Property Col() As WELVAVEX.AccesoTablas.TRegCajaResolucion
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegCajaResolucion)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Inserts one row built from _Cols and returns True, or returns False with _MsgError set. It
    ''' opens no transaction of its own, so the row belongs to whatever transaction state the
    ''' connection is already in.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim InsertResolucion As New TInsert(_Transaccion.Conexion)
            ' The new id is computed before the insert and written back into _Cols, so after a
            ' successful call Col.Detalle_Id holds the id just stored. GetNext_Identity throws
            ' when its query fails, and that lands in the Catch below. Example: a register whose
            ' highest Detalle_Id is 4 gets 5.
            _Cols.Detalle_Id = GetNext_Identity()
            InsertResolucion.Table = "Caja_Resolucion"
            InsertResolucion.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            InsertResolucion.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            InsertResolucion.Into("Caja_Id", New TValue(_Cols.Caja_Id))
            InsertResolucion.Into("SubDoc_Tipo_Consecutivo", New TValue(_Cols.SubDoc_Tipo_Consecutivo))
            InsertResolucion.Into("Detalle_Id", New TValue(_Cols.Detalle_Id))
            InsertResolucion.Into("Serie_Id", New TValue(_Cols.Serie_Id))
            InsertResolucion.Into("Resolucion_Id", New TValue(_Cols.Resolucion_Id))
            InsertResolucion.Into("Resolucion_Fecha", New TValue(_Cols.Resolucion_Fecha))
            ' TField passes GETDATE() through as an expression instead of a bound value, so the
            ' entry time comes from the database server clock and not from _Cols.
            InsertResolucion.Into("Resolucion_Fec_Ingreso", New TField("GETDATE()"))
            InsertResolucion.Into("Resolucion_Doc_Inicio", New TValue(_Cols.Resolucion_Doc_Inicio))
            InsertResolucion.Into("Resolucion_Doc_Final", New TValue(_Cols.Resolucion_Doc_Final))
            InsertResolucion.Into("Resolucion_Estado", New TValue(_Cols.Resolucion_Estado))
            InsertResolucion.Into("Resolucion_Fec_Vencimiento", New TValue(_Cols.Resolucion_Fec_Vencimiento))
            InsertResolucion.Into("Resolucion_Tipo_Comprobante_FE", New TValue(_Cols.Resolucion_Tipo_Comprobante_FE))
            InsertResolucion.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            InsertResolucion.Into("Resolucion_Establecimiento", New TValue(_Cols.Resolucion_Establecimiento))
            InsertResolucion.Into("Resolucion_Punto_Emision", New TValue(_Cols.Resolucion_Punto_Emision))
            InsertResolucion.Into("Fec_Ult_Actualizacion", New TField("GETDATE()"))
            ' A failed Execute is turned into an exception so that it takes the same logging and
            ' _MsgError path as any other error.
            If InsertResolucion.Execute() = False Then
                Throw New Exception(InsertResolucion.MSG_Error)
            Else
                Return True
            End If
        Catch ex As Exception
            ' Logged under the name "Insert"; the caller sees only False and reads the text from
            ' _MsgError.
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Marks the row found by Emp_Id, Suc_Id, Caja_Id and Detalle_Id as "IN" instead of deleting
    ''' it. The read and the update share one transaction, so the state check and the change are
    ''' committed together.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            ' Begun before the read so that the state tested below is the one the update acts on
            ' within this transaction. Every exit path from here must Commit or RollBack.
            _Transaccion.BeginTransaction()
            Dim List_Resolucion As New TQuery(_Transaccion.Conexion)
            '- Consultando para saber si la resolucion a eliminar esta ingresada y no se ha utilizado
            List_Resolucion.Selected(New TField("Resolucion_Estado"))
            List_Resolucion.From(New TFrom("Caja_Resolucion"))
            List_Resolucion.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            List_Resolucion.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            List_Resolucion.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            List_Resolucion.Where(New TField("Detalle_id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle_Id))
            ' Only the first returned row is examined. The key filters all four key columns, so at
            ' most one row is expected.
            If List_Resolucion.Open() = True Then
                If List_Resolucion.RowCount > 0 Then
                    ' The comparison is on the upper-cased value, so "pe" or "ac" stored in the
                    ' table also qualify. A row already in any other state, "IN" included, is left
                    ' untouched, and the method still commits and returns True.
                    If List_Resolucion.Data.Rows(0)("Resolucion_Estado").ToString.ToUpper = "PE" Or _
                        List_Resolucion.Data.Rows(0)("Resolucion_Estado").ToString.ToUpper = "AC" Then
                        'actualizando resolucion
                        Dim updateResolucion As New TUpdate(_Transaccion.Conexion)
                        updateResolucion.Table = "Caja_Resolucion"
                        With updateResolucion
                            ' Detalle_Id and Caja_Id are both in the filter below, so only the row
                            ' that was just read is changed, and Fec_Ult_Actualizacion takes the
                            ' server time.
                            .SetValue("Resolucion_Estado", New TValue("IN"))
                            .SetValue("Fec_Ult_Actualizacion", New TField("GETDATE()"))
                            .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            .Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                            .Where(New TField("Detalle_id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle_Id))
                            .Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                        End With
                        If updateResolucion.Execute = False Then
                            Throw New Exception(updateResolucion.MSG_Error)
                        End If
                    End If
                Else
                    ' Reached when the key matches no row. It throws with the query's own message
                    ' text, so the Catch rolls back and the caller gets False.
                    Throw New Exception(List_Resolucion.MSG_Error)
                End If
            End If
            ' Committed even when no update was needed because the state was neither "PE" nor
            ' "AC".
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' Undoes anything done since BeginTransaction before False is returned.
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Physically deletes rows, unlike Remove, which only changes the state. The filter stops at
    ''' the register (Emp_Id, Suc_Id, Caja_Id), so every resolution row of that register is removed,
    ''' whatever its Detalle_Id, document type or state. It opens no transaction.
    ''' </summary>
    Public Function Remove_Resolucion() As Boolean
        Try
            Dim Delete As New TDelete(_Transaccion.Conexion)
            Delete.Table = "Caja_Resolucion"
            With Delete
                ' Detalle_Id is deliberately not part of the filter; adding it would narrow the
                ' delete to a single row.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                If .Execute = True Then
                    Return True
                Else
                    ' An Execute failure is logged under "Remove" and returned as False without
                    ' going through an exception.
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
    ''' Rewrites every editable column of the row found by the four key filters. The key columns are
    ''' used only to locate the row. Resolucion_Fec_Ingreso keeps the original entry time.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim ModifyResolucion As New TUpdate(_Transaccion.Conexion)
            ModifyResolucion.Table = "Caja_Resolucion"
            With ModifyResolucion
                .SetValue("SubDoc_Tipo_Consecutivo", New TValue(_Cols.SubDoc_Tipo_Consecutivo))
                .SetValue("Serie_Id", New TValue(_Cols.Serie_Id))
                .SetValue("Resolucion_Id", New TValue(_Cols.Resolucion_Id))
                .SetValue("Resolucion_Fecha", New TValue(_Cols.Resolucion_Fecha))
                .SetValue("Resolucion_Doc_Inicio", New TValue(_Cols.Resolucion_Doc_Inicio))
                .SetValue("Resolucion_Doc_Final", New TValue(_Cols.Resolucion_Doc_Final))
                .SetValue("Resolucion_Estado", New TValue(_Cols.Resolucion_Estado))
                .SetValue("Resolucion_Fec_Vencimiento", New TValue(_Cols.Resolucion_Fec_Vencimiento))
                .SetValue("Resolucion_Tipo_Comprobante_FE", New TValue(_Cols.Resolucion_Tipo_Comprobante_FE))
                .SetValue("Usuario_Id", New TValue(_Cols.Usuario_Id))
                .SetValue("Resolucion_Establecimiento", New TValue(_Cols.Resolucion_Establecimiento))
                .SetValue("Resolucion_Punto_Emision", New TValue(_Cols.Resolucion_Punto_Emision))
                .SetValue("Fec_Ult_Actualizacion", New TField("GETDATE()"))

                ' Detalle_Id must already be known, from ListKey, a lookup or a previous Insert,
                ' because Modify never generates one. A key that matches no row leaves the table
                ' unchanged.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle_Id))
                If .Execute() = True Then
                    Return True
                Else
                    ' A failure is logged under "Modify", and its message is also kept in
                    ' _MsgError for the caller.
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
    ''' Loads the single row matching the full key into _Cols. When nothing matches, it still
    ''' returns True and leaves _Eof, _Data and _Cols as they were, so a True result alone does not
    ''' prove that the row exists.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim List As New TQuery(_Transaccion.Conexion)
            ' Resolucion_Estado is selected twice in this list. Record_Load reads columns by name,
            ' so only the columns it names matter to it.
            List.Selected(New TField("A", "Emp_Id"))
            List.Selected(New TField("A", "Suc_Id"))
            List.Selected(New TField("A", "Caja_Id"))
            List.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
            List.Selected(New TField("A", "Resolucion_Estado"))
            List.Selected(New TField("A", "Detalle_id"))
            List.Selected(New TField("A", "Serie_id"))
            List.Selected(New TField("A", "Resolucion_id"))
            List.Selected(New TField("A", "Resolucion_Fecha"))
            List.Selected(New TField("A", "Resolucion_Fec_Ingreso"))
            List.Selected(New TField("A", "Resolucion_Doc_Inicio"))
            List.Selected(New TField("A", "Resolucion_Doc_Final"))
            List.Selected(New TField("A", "Resolucion_Estado"))
            List.Selected(New TField("A", "Resolucion_Fec_Vencimiento"))
            List.Selected(New TField("A", "Resolucion_Tipo_Comprobante_FE"))
            List.Selected(New TField("A", "Usuario_id"))
            List.Selected(New TField("A", "Resolucion_Establecimiento"))
            List.Selected(New TField("A", "Resolucion_Punto_Emision"))

            List.From(New TFrom("Caja_Resolucion", "A"))
            With List
                ' These filters use unqualified column names, while the select list uses alias A;
                ' this works because the query reads from a single table.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle_Id))
            End With
            If List.Open = True Then
                If List.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the add so that the query result becomes Tables(0), which
                    ' is the only table Record_Load reads.
                    Clear()
                    _Data.Tables.Add(List.Data)
                    Record_Load()
                End If
            Else
                ' Only a failed Open reaches the Catch. An empty result is not treated as an error
                ' here.
                Throw New Exception(List.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True without running any query; Param is never read and _Data is not touched.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Returns one TRegCajaResolucion per row of the register (Emp_Id, Suc_Id, Caja_Id), in every
    ''' state and document type. Zero rows and errors both give Nothing rather than an empty list,
    ''' so callers must check for Nothing before iterating.
    ''' </summary>
    Public Function Lista() As List(Of TRegCajaResolucion)
        Try
            Dim ListaResolucion As New TQuery(_Transaccion.Conexion)

            ' Emp_Id, Suc_Id, Caja_Id and Usuario_Id are not selected, so the records built below
            ' leave those fields at their default values.
            ListaResolucion.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
            ListaResolucion.Selected(New TField("A", "Detalle_Id"))
            ListaResolucion.Selected(New TField("A", "Serie_Id"))
            ListaResolucion.Selected(New TField("A", "Resolucion_Id"))
            ListaResolucion.Selected(New TField("A", "Resolucion_Fecha"))
            ListaResolucion.Selected(New TField("A", "Resolucion_Fec_Ingreso"))
            ListaResolucion.Selected(New TField("A", "Resolucion_Doc_Inicio"))
            ListaResolucion.Selected(New TField("A", "Resolucion_Doc_Final"))
            ListaResolucion.Selected(New TField("A", "Resolucion_Estado"))
            ListaResolucion.Selected(New TField("A", "Resolucion_Fec_Vencimiento"))
            ListaResolucion.Selected(New TField("A", "Resolucion_Tipo_Comprobante_FE"))
            ListaResolucion.Selected(New TField("A", "Resolucion_Establecimiento"))
            ListaResolucion.Selected(New TField("A", "Resolucion_Punto_Emision"))
            ListaResolucion.From(New TFrom("Caja_Resolucion", "A"))
            With ListaResolucion
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            End With
            If ListaResolucion.Open = True Then
                If ListaResolucion.RowCount > 0 Then
                    ' Each DataRow becomes a new record with thirteen fields copied by column
                    ' name. The rows come back in whatever order the database returns them,
                    ' because no ordering is requested.
                    Dim consulta = From n In ListaResolucion.Data.Rows Select New TRegCajaResolucion With {.SubDoc_Tipo_Consecutivo = n("SubDoc_Tipo_Consecutivo"),
                                                                                                .Detalle_Id = n("Detalle_Id"),
                                                                                                .Serie_Id = n("Serie_Id"),
                                                                                                .Resolucion_Id = n("Resolucion_Id"),
                                                                                                .Resolucion_Fecha = n("Resolucion_Fecha"),
                                                                                                .Resolucion_Fec_Ingreso = n("Resolucion_Fec_Ingreso"),
                                                                                                .Resolucion_Doc_Inicio = n("Resolucion_Doc_Inicio"),
                                                                                                .Resolucion_Doc_Final = n("Resolucion_Doc_Final"),
                                                                                                .Resolucion_Estado = n("Resolucion_Estado"),
                                                                                                .Resolucion_Fec_Vencimiento = n("Resolucion_Fec_Vencimiento"),
                                                                                                .Resolucion_Tipo_Comprobante_FE = n("Resolucion_Tipo_Comprobante_FE"),
                                                                                                .Resolucion_Establecimiento = n("Resolucion_Establecimiento"),
                                                                                                .Resolucion_Punto_Emision = n("Resolucion_Punto_Emision")}
                    ' ToList runs the projection right away, so a failing conversion is raised
                    ' inside this Try.
                    Return consulta.ToList
                End If
            Else
                Throw New Exception(ListaResolucion.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
        ' Reached when Open succeeds but returns no rows.
        Return Nothing
    End Function
    ''' <summary>
    ''' Looks for rows of the same company, series and document type that belong to a different
    ''' register; Suc_Id is not filtered, so any branch counts. The first match is loaded into
    ''' _Cols. With no match, it returns False with "No hay datos" and an initialized _Cols, so
    ''' _Cols no longer holds the values that were searched for.
    ''' </summary>
    Public Function ListKey_Serie() As Boolean
        Dim res As Boolean = True
        Try
            Dim List As New TQuery(_Transaccion.Conexion)
            List.Selected(New TField("A", "Emp_Id"))
            List.Selected(New TField("A", "Suc_Id"))
            List.Selected(New TField("A", "Caja_Id"))
            List.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
            List.Selected(New TField("A", "Resolucion_Estado"))
            List.Selected(New TField("A", "Detalle_id"))
            List.Selected(New TField("A", "Serie_id"))
            List.Selected(New TField("A", "Resolucion_id"))
            List.Selected(New TField("A", "Resolucion_Fecha"))
            List.Selected(New TField("A", "Resolucion_Fec_Ingreso"))
            List.Selected(New TField("A", "Resolucion_Doc_Inicio"))
            List.Selected(New TField("A", "Resolucion_Doc_Final"))
            List.Selected(New TField("A", "Resolucion_Estado"))
            List.Selected(New TField("A", "Resolucion_Fec_Vencimiento"))
            List.Selected(New TField("A", "Resolucion_Tipo_Comprobante_FE"))
            List.Selected(New TField("A", "Usuario_id"))
            List.Selected(New TField("A", "Resolucion_Establecimiento"))
            List.Selected(New TField("A", "Resolucion_Punto_Emision"))

            List.From(New TFrom("Caja_Resolucion", "A"))
            With List
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Serie_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Serie_Id))
                .Where(New TField("A", "SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.SubDoc_Tipo_Consecutivo))
                ' Diferente excludes the caller's own register, so a series already used only by
                ' this register is not reported.
                .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Diferente, New TValue(_Cols.Caja_Id))
            End With
            If List.Open = True Then
                If List.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(List.Data)
                    Record_Load()
                Else
                    ' Not finding a row is reported as False, the same result as a query error;
                    ' _MsgError tells the two apart ("No hay datos" or the error text).
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    res = False
                End If
            Else
                Throw New Exception(List.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            res = False
        End Try
        Return res
    End Function
    ''' <summary>
    ''' Searches by Serie_Id alone, across every company, branch, register and state, and loads the
    ''' first match. A miss returns False and reinitializes _Cols, the same way ListKey_Serie does.
    ''' </summary>
    Public Function Existe_Serie() As Boolean
        Dim res As Boolean = True
        Try
            Dim List As New TQuery(_Transaccion.Conexion)
            List.Selected(New TField("A", "Emp_Id"))
            List.Selected(New TField("A", "Suc_Id"))
            List.Selected(New TField("A", "Caja_Id"))
            List.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
            List.Selected(New TField("A", "Resolucion_Estado"))
            List.Selected(New TField("A", "Detalle_id"))
            List.Selected(New TField("A", "Serie_id"))
            List.Selected(New TField("A", "Resolucion_id"))
            List.Selected(New TField("A", "Resolucion_Fecha"))
            List.Selected(New TField("A", "Resolucion_Fec_Ingreso"))
            List.Selected(New TField("A", "Resolucion_Doc_Inicio"))
            List.Selected(New TField("A", "Resolucion_Doc_Final"))
            List.Selected(New TField("A", "Resolucion_Estado"))
            List.Selected(New TField("A", "Resolucion_Fec_Vencimiento"))
            List.Selected(New TField("A", "Resolucion_Tipo_Comprobante_FE"))
            List.Selected(New TField("A", "Usuario_id"))
            List.Selected(New TField("A", "Resolucion_Establecimiento"))
            List.Selected(New TField("A", "Resolucion_Punto_Emision"))

            List.From(New TFrom("Caja_Resolucion", "A"))
            With List
                ' This is the only filter, so Emp_Id and the other fields of _Cols play no part in
                ' the match.
                .Where(New TField("A", "Serie_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Serie_Id))
            End With
            If List.Open = True Then
                If List.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(List.Data)
                    Record_Load()
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    res = False
                End If
            Else
                Throw New Exception(List.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            res = False
        End Try
        Return res
    End Function
    ''' <summary>
    ''' Finds a row of the company carrying the same Resolucion_Id and puts its Detalle_Id into
    ''' _Cols, leaving the other fields unchanged. It returns True even when nothing matches; in
    ''' that case Detalle_Id becomes 0 and _Eof becomes True, so callers test Detalle_Id or Eof
    ''' rather than the result.
    ''' </summary>
    Public Function GetResolucion_Empresa() As Boolean
        Dim res As Boolean = True
        Try
            Dim List As New TQuery(_Transaccion.Conexion)
            List.Selected(New TField("A", "Detalle_Id"))
            List.From(New TFrom("Caja_Resolucion", "A"))
            With List
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Resolucion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Resolucion_Id))
            End With
            If List.Open = True Then
                If List.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(List.Data)
                    With _Data.Tables(0).Rows(0)
                        ' With several matches, the first row in the order the database returns is
                        ' used, since no ordering is requested.
                        _Cols.Detalle_Id = .Item("Detalle_Id")
                    End With
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' 0 stands for "not found", which relies on generated ids starting at 1 (see
                    ' GetNext_Identity).
                    _Cols.Detalle_Id = 0
                End If
            Else
                Throw New Exception(List.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            res = False
        End Try
        Return res
    End Function
    ''' <summary>
    ''' Same pattern as GetResolucion_Empresa, but it matches company, branch, series and electronic
    ''' voucher type. The Detalle_Id of the first match, or 0 when there is none, goes into _Cols
    ''' while the method returns True.
    ''' </summary>
    Public Function GetTipoComprobate_Empresa() As Boolean
        Dim res As Boolean = True
        Try
            Dim List As New TQuery(_Transaccion.Conexion)
            List.Selected(New TField("A", "Detalle_Id"))
            List.From(New TFrom("Caja_Resolucion", "A"))
            With List
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Serie_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Serie_Id))
                .Where(New TField("A", "Resolucion_Tipo_Comprobante_FE"), OperadoresFiltros.Igual, New TValue(_Cols.Resolucion_Tipo_Comprobante_FE))
            End With
            If List.Open = True Then
                If List.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(List.Data)
                    With _Data.Tables(0).Rows(0)
                        _Cols.Detalle_Id = .Item("Detalle_Id")
                    End With
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Detalle_Id = 0
                End If
            Else
                Throw New Exception(List.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            res = False
        End Try
        Return res
    End Function
    ''' <summary>
    ''' Returns the next document number for a series: the highest Resolucion_Doc_Final among the
    ''' company's rows for that series that are not in state "IN", plus 1. Example: ranges ending at
    ''' 100 and 250 give 251. No matching rows gives 1, and an error gives 0.
    ''' </summary>
    Public Function GetDocumentoFinal_Serie() As Integer
        Dim res As Integer = 0
        Try
            Dim List As New TQuery(_Transaccion.Conexion)
            List.Selected(New TField("MAX(Resolucion_Doc_Final)"))
            List.From(New TFrom("Caja_Resolucion", "A"))
            With List
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Serie_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Serie_Id))
                ' Rows in state "IN" are ignored, so their ranges do not push the next number up.
                .Where(New TField("A", "Resolucion_Estado"), OperadoresFiltros.Diferente, New TValue("IN"))
            End With
            If List.Open = True Then
                ' MAX without GROUP BY always yields one row, even when nothing matches, so an
                ' empty match shows up as DBNull below rather than as zero rows.
                If List.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(List.Data)
                    With _Data.Tables(0).Rows(0)
                        ' res is still 0 here, so += 1 gives 1 as the first document number.
                        If IsDBNull(.Item(0)) = True Then
                            res += 1
                        Else
                            res = .Item(0) + 1
                        End If
                    End With
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                End If
            Else
                Throw New Exception(List.MSG_Error)
            End If
        Catch ex As Exception
            ' The error is logged and res stays 0, so 0 is the value that signals failure.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
        Return res
    End Function
    ''' <summary>
    ''' Loads the first row of the same company and branch that has the same electronic voucher type
    ''' under a different series. A miss returns False with "No hay datos" and an initialized _Cols.
    ''' </summary>
    Public Function ListKey_TipoComprobante() As Boolean
        Dim res As Boolean = True
        Try
            Dim List As New TQuery(_Transaccion.Conexion)
            List.Selected(New TField("A", "Emp_Id"))
            List.Selected(New TField("A", "Suc_Id"))
            List.Selected(New TField("A", "Caja_Id"))
            List.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
            List.Selected(New TField("A", "Resolucion_Estado"))
            List.Selected(New TField("A", "Detalle_id"))
            List.Selected(New TField("A", "Serie_id"))
            List.Selected(New TField("A", "Resolucion_id"))
            List.Selected(New TField("A", "Resolucion_Fecha"))
            List.Selected(New TField("A", "Resolucion_Fec_Ingreso"))
            List.Selected(New TField("A", "Resolucion_Doc_Inicio"))
            List.Selected(New TField("A", "Resolucion_Doc_Final"))
            List.Selected(New TField("A", "Resolucion_Estado"))
            List.Selected(New TField("A", "Resolucion_Fec_Vencimiento"))
            List.Selected(New TField("A", "Resolucion_Tipo_Comprobante_FE"))
            List.Selected(New TField("A", "Usuario_id"))
            List.Selected(New TField("A", "Resolucion_Establecimiento"))
            List.Selected(New TField("A", "Resolucion_Punto_Emision"))

            List.From(New TFrom("Caja_Resolucion", "A"))
            With List
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                ' Diferente on Serie_Id excludes the caller's own series, so the result only shows
                ' the voucher type being used by another series.
                .Where(New TField("A", "Serie_Id"), OperadoresFiltros.Diferente, New TValue(_Cols.Serie_Id))
                .Where(New TField("A", "Resolucion_Tipo_Comprobante_FE"), OperadoresFiltros.Igual, New TValue(_Cols.Resolucion_Tipo_Comprobante_FE))
            End With
            If List.Open = True Then
                If List.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(List.Data)
                    Record_Load()
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    res = False
                End If
            Else
                Throw New Exception(List.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            res = False
        End Try
        Return res
    End Function
    ''' <summary>
    ''' Boolean form of the ListKey_Serie filter that loads nothing and leaves _Cols untouched. True
    ''' means another register of the company already uses this series and document type. res starts
    ''' at False, so a query error also yields False.
    ''' </summary>
    Public Function ExisteSerie() As Boolean
        Dim res As Boolean = False
        Try
            Dim Consulta As New TQuery(_Transaccion.Conexion)
            With Consulta
                .Selected(New TField("A", "Serie_Id"))
                .From(New TFrom("Caja_Resolucion", "A"))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Serie_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Serie_Id))
                .Where(New TField("A", "SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.SubDoc_Tipo_Consecutivo))
                .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Diferente, New TValue(_Cols.Caja_Id))
                If .Open = True Then
                    ' The Return inside With leaves the method directly; res is only returned on
                    ' the error path.
                    Return (.RowCount > 0)
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
        Return res
    End Function
    ''' <summary>
    ''' Boolean form of the ListKey_TipoComprobante filter: True when another series of the same
    ''' company and branch has this voucher type. A failed query is logged and returns False, the
    ''' same as "not used".
    ''' </summary>
    Public Function ExisteTipoComprobante() As Boolean
        Dim res As Boolean = True
        Try
            Dim List As New TQuery(_Transaccion.Conexion)
            List.Selected(New TField("A", "Resolucion_Tipo_Comprobante_FE"))
            List.From(New TFrom("Caja_Resolucion", "A"))
            With List
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Serie_Id"), OperadoresFiltros.Diferente, New TValue(_Cols.Serie_Id))
                .Where(New TField("A", "Resolucion_Tipo_Comprobante_FE"), OperadoresFiltros.Igual, New TValue(_Cols.Resolucion_Tipo_Comprobante_FE))
            End With
            If List.Open = True Then
                Return (List.RowCount > 0)
            Else
                Throw New Exception(List.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            res = False
        End Try
        Return res
    End Function
    ''' <summary>
    ''' Writes _Cols.Resolucion_Estado to the row matched by register, document type and Detalle_Id,
    ''' inside its own transaction, and only when the stored state differs. A row that is not found
    ''' commits with no change and returns True.
    ''' </summary>
    Public Function Actualiza_Estado() As Boolean
        Try
            _Transaccion.BeginTransaction()
            Dim List As New TQuery(_Transaccion.Conexion)
            List.Selected(New TField("Resolucion_Estado"))
            List.From(New TFrom("Caja_Resolucion"))
            List.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            List.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            List.Where(New TField("Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            List.Where(New TField("SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.SubDoc_Tipo_Consecutivo))
            List.Where(New TField("Detalle_id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle_Id))
            If List.Open = True Then
                If List.RowCount > 0 Then
                    ' The stored value is upper-cased but the wanted value is compared as given.
                    ' Stored "ac" with wanted "AC" skips the update, while wanted "ac" still
                    ' writes.
                    If List.Data.Rows(0)("Resolucion_Estado").ToString.ToUpper <> _Cols.Resolucion_Estado Then
                        'actualizando resolucion
                        Dim updateResolucion As New TUpdate(_Transaccion.Conexion)
                        updateResolucion.Table = "Caja_Resolucion"
                        ' Only the state column is set; Fec_Ult_Actualizacion is not touched by
                        ' this update.
                        updateResolucion.SetValue("Resolucion_Estado", New TValue(_Cols.Resolucion_Estado))
                        With updateResolucion
                            .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            .Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                            .Where(New TField("Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                            .Where(New TField("SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.SubDoc_Tipo_Consecutivo))
                            .Where(New TField("Detalle_id"), OperadoresFiltros.Igual, New TValue(_Cols.Detalle_Id))
                            If .Execute() = False Then
                                Throw New Exception(.MSG_Error)
                            End If
                        End With
                    End If
                End If
            Else
                ' A failed read returns False here before Commit is reached, without going through
                ' the Catch.
                _MsgError = List.MSG_Error
                Return False
            End If
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' Rolled back before logging, so the state change is undone whenever the update
            ' throws.
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, "Actualiza_Estado")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the row in state "AC" for the register and document type. Returns True with _Cols
    ''' filled when one exists and False otherwise. With several "AC" rows, Record_Load takes the
    ''' first one returned.
    ''' </summary>
    Public Function ObtenerCajaResolucion_Activa() As Boolean
        Try
            Dim Consulta As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Suc_Id"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Caja_Id"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "SubDoc_Tipo_Consecutivo"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Resolucion_Estado"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Detalle_id"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Serie_id"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Resolucion_id"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Resolucion_Fecha"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Resolucion_Fec_Ingreso"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Resolucion_Doc_Inicio"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Resolucion_Doc_Final"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Resolucion_Estado"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Resolucion_Fec_Vencimiento"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Resolucion_Tipo_Comprobante_FE"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Usuario_id"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Resolucion_Establecimiento"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Resolucion_Punto_Emision"))

            Consulta.From(New WELVAVEX.AccesoDatos.TFrom("Caja_Resolucion", "B"))

            Consulta.Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Consulta.Where(New WELVAVEX.AccesoDatos.TField("B", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            Consulta.Where(New WELVAVEX.AccesoDatos.TField("B", "Caja_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Caja_Id))
            Consulta.Where(New WELVAVEX.AccesoDatos.TField("B", "SubDoc_Tipo_Consecutivo"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.SubDoc_Tipo_Consecutivo))
            Consulta.Where(New WELVAVEX.AccesoDatos.TField("B", "Resolucion_Estado"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue("AC"))

            If Consulta.Open = True Then
                ' _Eof, _Data, _MsgError and _Cols are all reset before the row count is checked,
                ' so a miss leaves an empty table, Eof True and an initialized record.
                _Eof = IIf(Consulta.RowCount > 0, False, True)
                Clear()
                _Data.Tables.Add(Consulta.Data)
                _MsgError = ""
                _Cols.Initialize()
                If Consulta.RowCount > 0 Then
                    ' Record_Load starts by initializing _Cols again, so the Initialize call just
                    ' above only matters on the empty path.
                    Record_Load()
                    Return True
                Else
                    Return False
                End If
            Else
                ' A failed Open is logged under this method's name without throwing, and returns
                ' False.
                Save_Msg(Me, Consulta.MSG_Error, "ObtenerCajaResolucion_Activa")
                _MsgError = Consulta.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Finds the "PE" rows of the register and document type whose due date, compared through the
    ''' ddMMYYYY text form of both dates, is not before today. They are ordered by Detalle_id
    ''' ascending, so the row loaded is the lowest pending id. With pCarga False it only reports
    ''' whether such a row exists: _Data holds the rows but _Cols stays initialized.
    ''' </summary>
    Public Function ObtenerCajaResolucion_Pendiente(ByVal pCarga As Boolean) As Boolean
        Try
            Dim Consulta As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Suc_Id"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Caja_Id"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "SubDoc_Tipo_Consecutivo"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Resolucion_Estado"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Detalle_id"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Serie_id"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Resolucion_id"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Resolucion_Fecha"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Resolucion_Fec_Ingreso"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Resolucion_Doc_Inicio"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Resolucion_Doc_Final"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Resolucion_Estado"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Resolucion_Fec_Vencimiento"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Resolucion_Tipo_Comprobante_FE"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Usuario_id"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Resolucion_Establecimiento"))
            Consulta.Selected(New WELVAVEX.AccesoDatos.TField("B", "Resolucion_Punto_Emision"))

            Consulta.From(New WELVAVEX.AccesoDatos.TFrom("Caja_Resolucion", "B"))

            Consulta.Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Consulta.Where(New WELVAVEX.AccesoDatos.TField("B", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            Consulta.Where(New WELVAVEX.AccesoDatos.TField("B", "Caja_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Caja_Id))
            Consulta.Where(New WELVAVEX.AccesoDatos.TField("B", "SubDoc_Tipo_Consecutivo"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.SubDoc_Tipo_Consecutivo))
            Consulta.Where(New WELVAVEX.AccesoDatos.TField("B", "Resolucion_Estado"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue("PE"))

            'Se verifica sino se estan pasando de la fecha maxima
            'Se cambian las fechas a string, para poder realizar consultas.
            Consulta.Where(New WELVAVEX.AccesoDatos.TDateTOString(New WELVAVEX.AccesoDatos.TField("B", "Resolucion_Fec_Vencimiento"), WELVAVEX.AccesoDatos.FormatoFechas.ddMMYYYY, ""), WELVAVEX.AccesoDatos.OperadoresFiltros.MayorOIgual, _
                         New WELVAVEX.AccesoDatos.TDateTOString(New WELVAVEX.AccesoDatos.TField("", "Getdate()"), WELVAVEX.AccesoDatos.FormatoFechas.ddMMYYYY, ""))

            'Se agrega un order by por si llegan a haber mas de un registro que sigan las serie
            Consulta.OrdenBy("B", "Detalle_id", WELVAVEX.AccesoDatos.TipoOrden.Ascendente)

            If Consulta.Open = True Then
                ' Same reset sequence as ObtenerCajaResolucion_Activa: Eof, _Data, _MsgError and
                ' _Cols are updated before the result is known.
                _Eof = IIf(Consulta.RowCount > 0, False, True)
                Clear()
                _Data.Tables.Add(Consulta.Data)
                _MsgError = ""
                _Cols.Initialize()
                If Consulta.RowCount > 0 Then
                    ' Loading is optional, but True is returned whenever at least one row matched,
                    ' whether or not it was loaded.
                    If pCarga = True Then Record_Load()
                    Return True
                Else
                    Return False
                End If
            Else
                Save_Msg(Me, Consulta.MSG_Error, "ObtenerCajaResolucion_Pendiente")
                _MsgError = Consulta.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Switches the register's current resolution for one document type. Every "AC" row is demoted
    ''' to "IN" first, then the "PE" row with pDetalle_id is promoted to "AC". It opens no
    ''' transaction, so if the second update fails, the first one is not undone here.
    ''' </summary>
    Public Function SetNumeroResolucion(ByVal pDetalle_id As Long) As Boolean
        Dim rs As Boolean
        rs = True
        Try
            Dim updateResolucion As New TUpdate(_Transaccion.Conexion)
            updateResolucion.Table = "Caja_Resolucion"
            updateResolucion.SetValue("Resolucion_Estado", New TValue("IN"))
            ' Now is the client machine clock, unlike the GETDATE() server time that Insert and
            ' Remove write.
            updateResolucion.SetValue("Fec_Ult_Actualizacion", New TValue(Now))
            With updateResolucion
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.SubDoc_Tipo_Consecutivo))
                ' Filtering on the current state "AC" limits the demotion to the active rows, so
                ' pending and already inactive rows keep their states.
                .Where(New TField("Resolucion_Estado"), OperadoresFiltros.Igual, New TValue("AC"))
                If .Execute = False Then
                    Throw New Exception(.MSG_Error)
                End If
            End With
            ' The builder is reused; Clear runs and Table is set again before the second statement
            ' gets its own values and filters.
            updateResolucion.Clear()
            updateResolucion.Table = "Caja_Resolucion"
            updateResolucion.SetValue("Resolucion_Estado", New TValue("AC"))
            updateResolucion.SetValue("Fec_Ult_Actualizacion", New TValue(Now))
            With updateResolucion
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.SubDoc_Tipo_Consecutivo))
                .Where(New TField("Detalle_id"), OperadoresFiltros.Igual, New TValue(pDetalle_id))
                ' The "PE" condition means a row in any other state is not promoted. If
                ' pDetalle_id names no pending row, the register ends with no "AC" row for this
                ' type.
                .Where(New TField("Resolucion_Estado"), OperadoresFiltros.Igual, New TValue("PE"))
                If .Execute = False Then
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            rs = False
        End Try
        Return rs
    End Function

    ''' <summary>
    ''' Sets to "IN" every row of the register and document type whose state is neither "AC" nor
    ''' "IN" and whose due date, compared through the ddMMYYYY text form, is below today's.
    ''' pDetalle_id is not used in the filter.
    ''' </summary>
    Public Function SetNumeroResolucionVencida(ByVal pDetalle_id As Long) As Boolean
        Dim rs As Boolean
        rs = True
        Dim Estados As String = ""

        ' The quotes are part of the string because TConjunto receives the list as text, giving
        ' the NOT IN set of the two state codes.
        Estados = "'AC','IN'"

        Try
            Dim updateResolucion As New TUpdate(_Transaccion.Conexion)
            updateResolucion.Table = "Caja_Resolucion"
            updateResolucion.SetValue("Resolucion_Estado", New TValue("IN"))
            updateResolucion.SetValue("Fec_Ult_Actualizacion", New TValue(Now))
            With updateResolucion
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.SubDoc_Tipo_Consecutivo))
                .Where(New TField("Resolucion_Estado"), OperadoresFiltros.No_En, New TConjunto(Estados))
                ' Both sides are turned into text in the same FormatoFechas.ddMMYYYY format before
                ' the Menor comparison is applied.
                .Where(New TDateTOString(New TField("Resolucion_Fec_Vencimiento"), FormatoFechas.ddMMYYYY, ""),
                        OperadoresFiltros.Menor,
                        New TDateTOString(New TField("", "Getdate()"), FormatoFechas.ddMMYYYY, ""))

                If .Execute = False Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            rs = False
        End Try
        Return rs
    End Function

    ''' <summary>
    ''' Same MAX(Detalle_Id) + 1 query as GetNext_Identity, but it never throws: a failed Open
    ''' returns 1 and an exception returns -1. Example: the highest id 7 gives 8, and an empty
    ''' register gives 1.
    ''' </summary>
    Public Function ConsultarMaxDetalleIdResolucion() As Long
        Try
            Dim consulta As New TQuery(_Transaccion.Conexion)
            With consulta
                .Selected(New TMax(New TField("A", "Detalle_Id"), "Maximo"))
                .From(New TFrom("Caja_Resolucion", "A"))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                If .Open Then
                    ' MAX returns one row even for an empty register, so an empty register shows
                    ' up here as DBNull rather than as a missing row.
                    If IsDBNull(consulta.Data.Rows(0)("Maximo")) Then
                        Return 1
                    Else
                        Return consulta.Data.Rows(0)("Maximo") + 1
                    End If
                Else
                    Return 1
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' -1 cannot be a generated id, which starts at 1, so callers can tell failure from a
            ' real value.
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Counts rows for the same register, document type, series and Resolucion_Id whose range
    ''' contains the new start or the new end, or lies inside the new range. 0 means no overlap,
    ''' more than 0 means at least one, and -1 means the query failed. Example: an existing
    ''' range of 1 to 100 and a new range of 50 to 150 give 1, because 50 lies inside 1 to 100.
    ''' </summary>
    Public Function ValidarRangoDocumentosResolucion() As Integer
        Try
            ' Builds the tail of the Resolucion_Id comparison: the quoted id followed by " and
            ' (...)" with the three overlap tests, with the new start and end numbers written
            ' directly into the text. Replace doubles every single quote, so an id such as O'1
            ' stays one SQL literal.
            Dim Condicion As String = "'" & Replace(_Cols.Resolucion_Id, "'", "''") & "' and " & _
                                "(  ( " & _Cols.Resolucion_Doc_Inicio & " >= A.Resolucion_Doc_Inicio and " & _Cols.Resolucion_Doc_Inicio & "  <= Resolucion_Doc_Final ) or " & _
                                    "(  " & _Cols.Resolucion_Doc_Final & " >= Resolucion_Doc_Inicio and " & _Cols.Resolucion_Doc_Final & " <= Resolucion_Doc_Final  ) or " & _
                                    "(  " & _Cols.Resolucion_Doc_Inicio & " <= Resolucion_Doc_Inicio and " & _Cols.Resolucion_Doc_Final & " >= Resolucion_Doc_Final  ) )"
            Dim Consulta As New TQuery(_Transaccion.Conexion)
            With Consulta
                ' COUNT of matching rows under the alias "Maximo"; the alias name does not change
                ' the value, which is still a count.
                .Selected(New TCount(New TField("A", "Resolucion_Id"), "Maximo"))
                .From(New TFrom("Caja_Resolucion", "A"))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("A", "SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.SubDoc_Tipo_Consecutivo))
                .Where(New TField("A", "Serie_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Serie_Id))
                ' The right-hand side is a TField holding the raw text, so the condition is
                ' emitted as written and not bound as a value.
                .Where(New TField("A", "Resolucion_Id"), OperadoresFiltros.Igual, New TField(Condicion))
                If .Open Then
                    ' COUNT always returns one row, so Rows(0) exists whenever Open succeeds.
                    Return Consulta.Data.Rows(0)("Maximo")
                Else
                    Return -1
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Seeds one "PE" row for each entry that TSubDocumentoTipoConsecutivo.Lista returns, using
    ''' placeholder values: series "0", Resolucion_Id "1", document range 1 to 1, a due date 90 days
    ''' out and user 3. Emp_Id, Suc_Id and Caja_Id must be set on Col first. If Lista gives Nothing,
    ''' no row is inserted and True is returned.
    ''' </summary>
    Public Function Insertar_Masivo_Tipo_Consecutivo() As Boolean
        Try
            Dim T_SubDocumentoTipoConsecutivo As New TSubDocumentoTipoConsecutivo(_Transaccion.Conexion)
            ' The lookup runs on the same connection, so it shares whatever transaction state this
            ' object's connection is in.
            Dim L_SubDocumentoTipoConsecutivo As List(Of WELVAVEX.AccesoTablas.TRegSubDocumentoTipoConsecutivo) = T_SubDocumentoTipoConsecutivo.Lista
            If IsNothing(L_SubDocumentoTipoConsecutivo) = False Then
                _Cols.Serie_Id = "0"
                _Cols.Resolucion_Id = "1"
                _Cols.Resolucion_Fecha = Now.ToShortDateString
                _Cols.Resolucion_Doc_Inicio = 1
                _Cols.Resolucion_Doc_Final = 1
                _Cols.Resolucion_Estado = "PE"
                _Cols.Resolucion_Fec_Vencimiento = Now.AddDays(90).ToShortDateString
                _Cols.Resolucion_Tipo_Comprobante_FE = "0"
                _Cols.Usuario_Id = 3
                ' Establecimiento and Punto_Emision copy the branch and register ids already
                ' present in _Cols.
                _Cols.Resolucion_Establecimiento = _Cols.Suc_Id
                _Cols.Resolucion_Punto_Emision = _Cols.Caja_Id
                ' Only SubDoc_Tipo_Consecutivo changes between iterations. Each Insert asks
                ' GetNext_Identity again, so the ids keep climbing: with a highest id of 4 and
                ' three document types, the new rows get 5, 6 and 7.
                For Each T_Registro In L_SubDocumentoTipoConsecutivo
                    _Cols.SubDoc_Tipo_Consecutivo = T_Registro.Tipo_Consecutivo
                    ' The first failing Insert stops the loop. Rows inserted before it are not
                    ' removed here, because this method opens no transaction.
                    If Insert() = False Then
                        Throw New Exception(_MsgError)
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            ' Returns False without logging; the message left in _MsgError by Insert is still
            ' available.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into _Cols. Callers must Clear and add the result
    ''' table first, otherwise a stale table would be read. Emp_Id, Suc_Id and Usuario_Id are not
    ''' read back, so they hold whatever Initialize leaves in them.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        ' Only row 0 is used. With several rows, callers control which one is loaded through their
        ' filters or ordering, as in ObtenerCajaResolucion_Pendiente.
        With _Data.Tables(0).Rows(0)
            _Cols.SubDoc_Tipo_Consecutivo = .Item("SubDoc_Tipo_Consecutivo")
            _Cols.Detalle_Id = .Item("Detalle_Id")
            _Cols.Serie_Id = .Item("Serie_Id")
            _Cols.Caja_Id = .Item("Caja_Id")
            _Cols.Resolucion_Id = .Item("Resolucion_Id")
            _Cols.Resolucion_Fecha = .Item("Resolucion_Fecha")
            _Cols.Resolucion_Fec_Ingreso = .Item("Resolucion_Fec_Ingreso")
            ' A DBNull in any of these columns would be assigned straight into a field, because
            ' none of the reads is guarded against NULL.
            _Cols.Resolucion_Fec_Vencimiento = .Item("Resolucion_Fec_Vencimiento")
            _Cols.Resolucion_Doc_Inicio = .Item("Resolucion_Doc_Inicio")
            _Cols.Resolucion_Doc_Final = .Item("Resolucion_Doc_Final")
            _Cols.Resolucion_Estado = .Item("Resolucion_Estado")
            _Cols.Resolucion_Tipo_Comprobante_FE = .Item("Resolucion_Tipo_Comprobante_FE")
            _Cols.Resolucion_Establecimiento = .Item("Resolucion_Establecimiento")
            _Cols.Resolucion_Punto_Emision = .Item("Resolucion_Punto_Emision")
        End With
    End Sub
    ''' <summary>
    ''' Next Detalle_Id is MAX + 1 over the whole register (Emp_Id, Suc_Id, Caja_Id), not per
    ''' document type, so ids stay unique within a register across types. For example, existing 1, 2
    ''' and 5 give 6. No rows gives NULL, which becomes 1. A failed Open throws its error. There is no
    ''' Try here, so an exception reaches the caller's Catch, as in Insert.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim List As New TQuery(_Transaccion.Conexion)
        List.Selected(New TMax(New TField("A", "Detalle_Id"), "Maximo"))
        List.From(New TFrom("Caja_Resolucion", "A"))
        With List
            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            .Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            If .Open = True Then
                If IsDBNull(List.Data.Rows(0)("Maximo")) = True Then
                    Return 1
                Else
                    Return List.Data.Rows(0)("Maximo") + 1
                End If
            Else
                Throw New Exception(List.MSG_Error)
            End If
        End With
    End Function
End Class
