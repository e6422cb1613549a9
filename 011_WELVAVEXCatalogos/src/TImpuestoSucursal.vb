' Stores, per company, which taxes apply at which branches in the Impuesto_Sucursal table, each
' with a percentage and sale and purchase flags. List builds a grid of every branch of a company
' joined to one tax, and Modify walks a table in _Data to insert, update or delete one association
' per row. The shared record _Cols carries the key (Emp_Id, Impuesto_Id, Suc_Id) that
' Existe_Impuesto_Sucursal, Remove, ListKey and ObtenerImpuestoArticuloVenta read, so callers must
' fill it before calling them. Failures are reported through a False, -1 or Nothing return, a
' Save_Msg entry and _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Public Class TImpuestoSucursal : Inherits TManagerTable
    ''' <summary>
    ''' Current record. Modify overwrites its key fields for each row it processes, and ListKey
    ''' replaces its contents through Record_Load.
    ''' </summary>
    Private _Cols As New TRegImpuestoSucursal
    ''' <summary>
    ''' Read by ModifyOneRow through CBool, so it must hold text CBool can convert, such as True,
    ''' False or a number. Other text raises an exception that ModifyOneRow catches and reports as
    ''' failure.
    ''' </summary>
    Private _Asociado As String = ""

    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col As TRegImpuestoSucursal
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegImpuestoSucursal)
            _Cols = value
        End Set
    End Property
    Public Property Asociado As String
        Get
            Return _Asociado
        End Get
        Set(ByVal value As String)
            _Asociado = value
        End Set
    End Property
    ''' <summary>
    ''' Writes nothing and reports failure. New associations are created by Modify and ModifyOneRow
    ''' when no row exists yet for the key.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Expects _Data.Tables(0) to have the columns Emp_Id, Impuesto_Id, Suc_Id, Asociado,
    ''' Porcentaje, Venta and Compra. Each row becomes an update, an insert or a delete. Processing
    ''' stops at the first failure, and rows already written before it are not undone by this
    ''' method.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            If Not IsNothing(_Data) Then
                Dim Drow As DataRow = Nothing
                ' One update and one insert builder are reused for every row. The Clear after each
                ' successful Execute resets them, so the next row does not inherit the previous
                ' row's SET, INTO or WHERE parts.
                Dim Upd As New TUpdate(_Transaccion.Conexion)
                Dim Ins As New TInsert(_Transaccion.Conexion)
                For Each Drow In _Data.Tables(0).Rows
                    ' The key goes into _Cols, not just a local, because Existe_Impuesto_Sucursal
                    ' and Remove read their key from _Cols.
                    _Cols.Emp_Id = Drow.Item("Emp_Id")
                    _Cols.Impuesto_Id = Drow.Item("Impuesto_Id")
                    _Cols.Suc_Id = Drow.Item("Suc_Id")
                    ' An Asociado of 1 or True keeps or creates the association, and 0 or False
                    ' deletes it. For example, a branch marked 1 with no stored row takes the
                    ' insert branch, while the same branch marked 0 goes to Remove.
                    If CBool(Drow.Item("Asociado")) = True Then
                        If (Existe_Impuesto_Sucursal()) = True Then
                            Upd.Table = "Impuesto_Sucursal"
                            Upd.SetValue("Impuesto_Porcentaje", New TValue(Drow.Item("Porcentaje")))
                            Upd.SetValue("Impuesto_Aplica_Venta", New TValue(Drow.Item("Venta")))
                            Upd.SetValue("Impuesto_Aplica_Compra", New TValue(Drow.Item("Compra")))
                            ' The update time is taken from the local clock at the moment each row
                            ' is written.
                            Upd.SetValue("Impuesto_Fec_Actualizacion", New TValue(Now))
                            ' The WHERE uses the full three-part key, so only this branch's row
                            ' for this tax changes.
                            Upd.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                            Upd.Where(New TField("Impuesto_Id"), , New TValue(_Cols.Impuesto_Id))
                            Upd.Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
                            If Upd.Execute = True Then
                                Upd.Clear()
                            Else
                                Save_Msg(Me, Upd.MSG_Error, "Modify")
                                _MsgError = Upd.MSG_Error
                                Return False
                            End If
                        Else
                            Ins.Table = "Impuesto_Sucursal"
                            Ins.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                            Ins.Into("Impuesto_Id", New TValue(_Cols.Impuesto_Id))
                            Ins.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                            Ins.Into("Impuesto_Porcentaje", New TValue(Drow.Item("Porcentaje")))
                            Ins.Into("Impuesto_Aplica_Venta", New TValue(Drow.Item("Venta")))
                            Ins.Into("Impuesto_Aplica_Compra", New TValue(Drow.Item("Compra")))
                            Ins.Into("Impuesto_Fec_Actualizacion", New TValue(Now))
                            If Ins.Execute = True Then
                                Ins.Clear()
                            Else
                                Save_Msg(Me, Ins.MSG_Error, "Modify")
                                _MsgError = Ins.MSG_Error
                                Return False
                            End If
                        End If
                    Else
                        ' Remove uses the key just copied into _Cols. An unassociated branch that
                        ' never had a row still counts as success, because Remove only logs when
                        ' it actually deleted something.
                        If Remove() = False Then
                            Return False
                        End If
                    End If
                Next
                Return True
            Else
                _MsgError = "No hay datos"
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Calls ListKey first so that _Cols.Consecutivo holds the stored row's value before the row
    ''' disappears. That value is written to the deletion log afterwards.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            ListKey()
            Dim Del As New TDelete(_Transaccion.Conexion)
            Del.Table = "Impuesto_Sucursal"
            Del.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            Del.Where(New TField("Impuesto_Id"), , New TValue(_Cols.Impuesto_Id))
            Del.Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
            If Del.Execute = True Then
                ' The log entry is written only when the delete actually removed a row. Deleting a
                ' missing key returns True with no log entry.
                If Del.RowAfected > 0 Then
                    Dim Bit As New TBitTablaBorrar(_Transaccion.Conexion)
                    Bit.Col.Tabla_Nombre = "Impuesto_Sucursal"
                    Bit.Col.Consecutivo = _Cols.Consecutivo
                    If Bit.Insert = False Then
                        ' Throwing here lands in this method's own Catch, so Remove returns False
                        ' even though the delete has already executed.
                        Throw New Exception(Bit.MSG_Error)
                    End If
                End If
                Return True
            Else
                Save_Msg(Me, Del.MSG_Error, "Remove")
                _MsgError = Del.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the single row matching the full key in _Cols. Record_Load then copies it into _Cols,
    ''' overwriting the key with the stored values.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Qe As New TQuery(_Transaccion.Conexion)
            Qe.Selected(New TField("A", "Emp_Id"))
            Qe.Selected(New TField("A", "Impuesto_Id"))
            Qe.Selected(New TField("A", "Suc_Id"))
            Qe.Selected(New TField("A", "Impuesto_Porcentaje"))
            Qe.Selected(New TField("A", "Impuesto_Aplica_Venta"))
            Qe.Selected(New TField("A", "Impuesto_Aplica_Compra"))
            Qe.Selected(New TField("A", "Impuesto_Fec_Actualizacion"))
            Qe.Selected(New TField("A", "Consecutivo"))
            Qe.From(New TFrom("Impuesto_Sucursal", "A", True))
            Qe.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            Qe.Where(New TField("A", "Impuesto_Id"), , New TValue(_Cols.Impuesto_Id))
            Qe.Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
            If (Qe.Open = True) Then
                If Qe.RowCount > 0 Then
                    ' _Eof tells base-class consumers whether the last read found a record. Here
                    ' it is set before the data is replaced.
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Qe.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' When no row is found, _Cols is reset through Initialize and False is
                    ' returned with "No hay datos".
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Qe.MSG_Error, "ListKey")
                _MsgError = Qe.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns one row per branch of Param.Empresa, whether or not tax Param.Id is attached to it.
    ''' The tax id is placed in the LEFT JOIN condition rather than the WHERE, so branches without
    ''' the tax keep a row with NULL B columns instead of being filtered out.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim J As New TJoin(TTipoJoin.Left, "Impuesto_Sucursal", "B", True)
            J.Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
            J.Where(New TField("B", "Suc_Id"), , New TField("A", "Suc_Id"))
            J.Where(New TField("B", "Impuesto_Id"), , New TValue(Param.Id))
            ' ISNULL(B.Impuesto_Id, 0) is 0 exactly when the branch has no row for this tax. The
            ' CASE built from it yields the Asociado column, and AddWhen maps the 0 case to 0.
            Dim IsNull As New TIsNull(New TField("B", "Impuesto_Id"), New TValue(0))
            Dim CASO As New TCase(IsNull, New TValue(1), "Asociado")
            CASO.AddWhen(New TValue(0), New TValue(0))
            ' Unassociated branches show defaults: Porcentaje falls back to Param.Valor, and Venta
            ' and Compra fall back to 1. For example, if Param.Valor is 16, a branch with a stored
            ' 12 shows 12 and a branch with no row shows 16.
            Dim ISNull_2 As New TIsNull(New TField("B", "Impuesto_Porcentaje"), New TValue(Param.Valor), "Porcentaje")
            Dim ISNull_3 As New TIsNull(New TField("B", "Impuesto_Aplica_Venta"), New TValue(1), "Venta")
            Dim ISNull_4 As New TIsNull(New TField("B", "Impuesto_Aplica_Compra"), New TValue(1), "Compra")
            Dim QSQL As New TQuery(_Transaccion.Conexion)
            QSQL.Selected(New TField("A", "Suc_Id", "Id"))
            QSQL.Selected(New TField("A", "Suc_Nombre", "Nombre"))
            QSQL.Selected(CASO)
            QSQL.Selected(ISNull_2)
            QSQL.Selected(ISNull_3)
            QSQL.Selected(ISNull_4)
            QSQL.From(New TFrom("Sucursal", "A", True))
            QSQL.From(J)
            QSQL.Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))
            If (QSQL.Open = True) Then
                ' An empty result still counts as success. Only _Eof signals that the company has
                ' no branches.
                _Eof = QSQL.RowCount <= 0
                Clear()
                _Data.Tables.Add(QSQL.Data)
                _MsgError = ""
                ' The grid does not describe a single record, so _Cols is reset rather than loaded
                ' from it.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, QSQL.MSG_Error, "List")
                _MsgError = QSQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Applies the same insert, update or delete decision as Modify, but to one record. The values
    ''' come from _Cols and the association flag from _Asociado, not from a row in _Data. _Data is
    ''' only checked for being set.
    ''' </summary>
    Public Function ModifyOneRow() As Boolean
        Try
            If Not IsNothing(_Data) Then
                Dim Upd As New TUpdate(_Transaccion.Conexion)
                Dim Ins As New TInsert(_Transaccion.Conexion)
                If CBool(_Asociado) = True Then
                    If (Existe_Impuesto_Sucursal()) = True Then
                        Upd.Table = "Impuesto_Sucursal"
                        Upd.SetValue("Impuesto_Porcentaje", New TValue(_Cols.Porcentaje))
                        Upd.SetValue("Impuesto_Aplica_Venta", New TValue(_Cols.Aplica_Venta))
                        Upd.SetValue("Impuesto_Aplica_Compra", New TValue(_Cols.Aplica_Compra))
                        Upd.SetValue("Impuesto_Fec_Actualizacion", New TValue(Now))
                        Upd.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                        Upd.Where(New TField("Impuesto_Id"), , New TValue(_Cols.Impuesto_Id))
                        Upd.Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
                        If Upd.Execute = True Then
                            Upd.Clear()
                        Else
                            Save_Msg(Me, Upd.MSG_Error, "Modify")
                            _MsgError = Upd.MSG_Error
                            Return False
                        End If
                    Else
                        Ins.Table = "Impuesto_Sucursal"
                        Ins.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                        Ins.Into("Impuesto_Id", New TValue(_Cols.Impuesto_Id))
                        Ins.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                        Ins.Into("Impuesto_Porcentaje", New TValue(_Cols.Porcentaje))
                        Ins.Into("Impuesto_Aplica_Venta", New TValue(_Cols.Aplica_Venta))
                        Ins.Into("Impuesto_Aplica_Compra", New TValue(_Cols.Aplica_Compra))
                        Ins.Into("Impuesto_Fec_Actualizacion", New TValue(Now))
                        If Ins.Execute = True Then
                            Ins.Clear()
                        Else
                            Save_Msg(Me, Ins.MSG_Error, "Modify")
                            _MsgError = Ins.MSG_Error
                            Return False
                        End If
                    End If
                Else
                    ' On delete, Remove calls ListKey, which reloads _Cols from the stored row
                    ' before deleting by that key.
                    If Remove() = False Then
                        Return False
                    End If
                End If
                Return True
            Else
                _MsgError = "No hay datos"
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies a tax's percentage and flags to every branch row of that tax in the company. The
    ''' WHERE has no Suc_Id, so per-branch overrides are replaced with the tax's own values.
    ''' </summary>
    Public Function ModificarSucursalesAsociadas(pTImpuesto As TRegImpuesto) As Boolean
        Try
            If Not IsNothing(pTImpuesto) Then
                Dim Upd As New TUpdate(_Transaccion.Conexion)
                Upd.Table = "Impuesto_Sucursal"
                Upd.SetValue("Impuesto_Porcentaje", New TValue(pTImpuesto.Porcentaje))
                Upd.SetValue("Impuesto_Aplica_Venta", New TValue(pTImpuesto.Aplica_Venta))
                Upd.SetValue("Impuesto_Aplica_Compra", New TValue(pTImpuesto.Aplica_Compra))
                Upd.SetValue("Impuesto_Fec_Actualizacion", New TValue(Now))
                Upd.Where(New TField("Emp_Id"), , New TValue(pTImpuesto.Emp_Id))
                Upd.Where(New TField("Impuesto_Id"), , New TValue(pTImpuesto.Impuesto_Id))
                If Upd.Execute = True Then
                    Upd.Clear()
                Else
                    Save_Msg(Me, Upd.MSG_Error, "Modify")
                    _MsgError = Upd.MSG_Error
                    Return False
                End If
                Return True
            Else
                _MsgError = "No hay datos"
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Answers whether a row exists for the key in _Cols. A failed query also returns False,
    ''' without setting _MsgError, so callers then take the insert branch.
    ''' </summary>
    Private Function Existe_Impuesto_Sucursal() As Boolean
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)
            Q.Selected(New TField("Suc_Id"))
            Q.From(New TFrom("Impuesto_Sucursal", True))
            Q.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            Q.Where(New TField("Impuesto_Id"), , New TValue(_Cols.Impuesto_Id))
            Q.Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
            If Q.Open = True Then
                If Q.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Save_Msg(Me, Q.MSG_Error, "Existe_Impuesto_Sucursal")
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sums the percentages of every tax assigned to the article that applies to sales at branch
    ''' _Cols.Suc_Id in company _Cols.Emp_Id, so both must be set beforehand. For example, taxes of
    ''' 16 and 3 give 19. ISNULL turns the NULL sum of an article with no such taxes into 0. That
    ''' keeps 0 distinct from the -1 returned on failure.
    ''' </summary>
    Public Function ObtenerImpuestoArticuloVenta(pArticuloId As String) As Double
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)
            Q.Selected(New TIsNull(New TSum(New TField("B", "Impuesto_Porcentaje"), ""), New TValue(0), "Impuesto_Porcentaje"))
            Q.From(New TFrom("Impuesto_Articulo", "A", True))
            Q.From(New TFrom("Impuesto_Sucursal", "B", True))
            Q.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            Q.Where(New TField("A", "Articulo_Id"), , New TValue(pArticuloId))
            ' The two tables are joined through these WHERE equalities, so only taxes both
            ' assigned to the article and configured for the branch are summed.
            Q.Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
            Q.Where(New TField("B", "Suc_Id"), , New TValue(_Cols.Suc_Id))
            Q.Where(New TField("B", "Impuesto_Id"), , New TField("A", "Impuesto_Id"))
            Q.Where(New TField("B", "Impuesto_Aplica_Venta"), , New TValue(1))
            If (Q.Open = True) Then
                ' The aggregate without GROUP BY always yields exactly one row, so reading Rows(0)
                ' is valid even when no taxes match.
                Return Q.Data.Rows(0).Item("Impuesto_Porcentaje")
            Else
                Save_Msg(Me, Q.MSG_Error, "ObtenerImpuestoArticuloVenta")
                _MsgError = Q.MSG_Error
                Return -1
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Lists the taxes that apply to sales at Param.Sucursal in Param.Empresa, each with the
    ''' branch's own percentage. The result is an empty list when none match and Nothing when the
    ''' query fails, so callers must check for Nothing.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegImpuestoSucursal)
        Try
            Dim _ListaImpuestos As New List(Of TRegImpuestoSucursal)
            Dim _Join As New TJoin(TTipoJoin.Left, "Impuesto", "B", True)
            _Join.Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
            _Join.Where(New TField("B", "Impuesto_Id"), , New TField("A", "Impuesto_Id"))

            Dim _Q As New TQuery(_Transaccion.Conexion)
            _Q.Selected(New TField("A", "Impuesto_Id"))
            _Q.Selected(New TField("A", "Impuesto_Porcentaje"))
            _Q.From(New TFrom("Impuesto_Sucursal", "A", True))
            _Q.From(_Join)
            _Q.Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))
            _Q.Where(New TField("A", "Suc_Id"), , New TValue(Param.Sucursal))
            _Q.Where(New TField("A", "Impuesto_Aplica_Venta"), , New TValue(1))
            If _Q.Open = True Then
                _ListaImpuestos = (From fila In _Q.Data.Rows
                               Select New TRegImpuestoSucursal With {.Impuesto_Id = fila("Impuesto_Id"), .Porcentaje = fila("Impuesto_Porcentaje")}).ToList
            Else
                ' A failed query is turned into an exception so that the single Catch below logs
                ' it and returns Nothing.
                Throw New Exception(_Q.MSG_Error)
            End If
            Return _ListaImpuestos
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads only the first row. The column names must match ListKey's select list, and changing
    ''' either one requires changing the other. The flags are stored as numbers or bits and
    ''' converted with CBool.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Impuesto_Id = .Item("Impuesto_Id")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Porcentaje = .Item("Impuesto_Porcentaje")
            _Cols.Aplica_Venta = CBool(.Item("Impuesto_Aplica_Venta"))
            _Cols.Aplica_Compra = CBool(.Item("Impuesto_Aplica_Compra"))
            _Cols.Fec_Actualizacion = .Item("Impuesto_Fec_Actualizacion")
            _Cols.Consecutivo = .Item("Consecutivo")
        End With
    End Sub
    ''' <summary>
    ''' Always returns 1, with no counter consulted. Rows here are addressed by the Emp_Id,
    ''' Impuesto_Id and Suc_Id key that callers write.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
End Class
