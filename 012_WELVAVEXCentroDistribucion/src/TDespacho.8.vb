' Builds and runs queries against the dispatch header table for a partial class that shares
' `_Cols`, `_Data`, `_MsgError` and `_Transaccion` with its other parts. `ObtenerDespachoXFechas`
' picks one or both date-range queries from `_Cols.Estado` and appends the result table to
' `_Data`. `Impresor_Automatico` first runs the automatic picking-list step. It then unions two
' sets of unprinted subpedidos, runs a stored procedure for each row, and collects the results
' with their queue data into `_SubPedidosXImprimir`. Failures are logged through
' `Metodos.Save_Msg`, copied into `_MsgError`, and reported by returning False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Facturacion
Imports WELVAVEX.MENSAJES

Partial Public Class TDespacho
    Inherits TManagerTable

#Region " Miembros "

#End Region

#Region " Metodos "

    ''' <summary>
    ''' Returns dispatches for the caller's `Emp_Id`, `Suc_Id` and `CEDI_Id` in `_Cols`, filtered by
    ''' the state code in `_Cols.Estado`. "TO" requests both states together. If `Estado` matches
    ''' none of the three cases, no branch returns, so the function ends with the default False and
    ''' leaves `_MsgError` untouched.
    ''' </summary>
    Public Function ObtenerDespachoXFechas(pFecha_Inicial As DateTime, pFecha_Final As DateTime) As Boolean
        Try
            Dim _Qy_As As New TQuery(_Transaccion.Conexion)
            Dim _Qy_Pro As New TQuery(_Transaccion.Conexion)

            ' The audited query is built for the audited state and for "TO". `_Qy_Pro` below is
            ' built for "PR" and "TO", so under "TO" both queries exist for the union.
            If _Cols.Estado = _Desp_Estado_Auditado Or _Cols.Estado = "TO" Then
                _Qy_As.Selected(New TField("A", "Emp_Id"))
                _Qy_As.Selected(New TField("A", "Suc_id"))
                _Qy_As.Selected(New TField("A", "Pedido_id"))
                _Qy_As.Selected(New TField("A", "Subpedido_id"))
                _Qy_As.Selected(New TField("A", "Desp_Estado"))
                ' The audit date is aliased "Fecha", as is the preparation date in the other
                ' query. Both selects then expose the same six columns in the same order, which
                ' lets `TUnion` stack them. Callers see a single date column whichever state a row
                ' came from.
                _Qy_As.Selected(New TField("A", "Desp_Fecha_Auditoria", "Fecha"))

                _Qy_As.From(New TFrom("Inv_Despacho_Encabezado", "A", True))

                ' Both bounds are inclusive. The audited half filters on the audit date, while the
                ' "PR" half filters on the preparation date.
                _Qy_As.Where(New TField("A", "Desp_Fecha_Auditoria"), OperadoresFiltros.MayorOIgual, New TValue(pFecha_Inicial))
                _Qy_As.Where(New TField("A", "Desp_Fecha_Auditoria"), OperadoresFiltros.MenorOIgual, New TValue(pFecha_Final))
                _Qy_As.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                _Qy_As.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                _Qy_As.Where(New TField("A", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
                ' Even under "TO", this half returns only rows already in the audited state, so
                ' the two halves cannot overlap.
                _Qy_As.Where(New TField("A", "Desp_Estado"), OperadoresFiltros.Igual, New TValue(_Desp_Estado_Auditado))

            End If

            If _Cols.Estado = "PR" Or _Cols.Estado = "TO" Then
                _Qy_Pro.Selected(New TField("A", "Emp_Id"))
                _Qy_Pro.Selected(New TField("A", "Suc_id"))
                _Qy_Pro.Selected(New TField("A", "Pedido_id"))
                _Qy_Pro.Selected(New TField("A", "Subpedido_id"))
                _Qy_Pro.Selected(New TField("A", "Desp_Estado"))
                _Qy_Pro.Selected(New TField("A", "Desp_Fecha_Prepara", "Fecha"))

                _Qy_Pro.From(New TFrom("Inv_Despacho_Encabezado", "A", True))

                _Qy_Pro.Where(New TField("A", "Desp_Fecha_Prepara"), OperadoresFiltros.MayorOIgual, New TValue(pFecha_Inicial))
                _Qy_Pro.Where(New TField("A", "Desp_Fecha_Prepara"), OperadoresFiltros.MenorOIgual, New TValue(pFecha_Final))
                _Qy_Pro.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                _Qy_Pro.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                _Qy_Pro.Where(New TField("A", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
                _Qy_Pro.Where(New TField("A", "Desp_Estado"), OperadoresFiltros.Igual, New TValue("PR"))

            End If
            Select Case _Cols.Estado

                ' For "TO" the preparation rows are added to the union before the audited rows.
                Case "TO"
                    Dim _Uni As New TUnion(_Transaccion.Conexion)
                    _Uni.AddSql(_Qy_Pro)
                    _Uni.AddSql(_Qy_As)

                    If _Uni.Open Then
                        ' The result is added to `_Data` as another table rather than replacing
                        ' anything, so repeated calls accumulate tables.
                        _Data.Tables.Add(_Uni.Data)
                        Return True
                    Else
                        ' Unlike the single-state branches, a union failure is thrown. The `Catch`
                        ' below then logs it with the exception source instead of the method name,
                        ' and returns False.
                        Throw New Exception(_Uni.MSG_Error)
                    End If

                Case _Desp_Estado_Auditado
                    If _Qy_As.Open Then
                        _Data.Tables.Add(_Qy_As.Data)
                        Return True
                    Else
                        Metodos.Save_Msg(Me, _Qy_As.MSG_Error, "ObtenerDespachoXFechas")
                        _MsgError = _Qy_As.MSG_Error
                        Return False
                    End If
                Case "PR"
                    If _Qy_Pro.Open Then
                        _Data.Tables.Add(_Qy_Pro.Data)
                        Return True
                    Else
                        Metodos.Save_Msg(Me, _Qy_Pro.MSG_Error, "ObtenerDespachoXFechas")
                        _MsgError = _Qy_Pro.MSG_Error
                        Return False
                    End If
            End Select


        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Prepares automatic printing for one company and distribution center. It returns False if the
    ''' picking-list step or the union fails. Per-row stored-procedure failures are logged but do
    ''' not stop the loop or change the result.
    ''' </summary>
    Public Function Impresor_Automatico(pEmp_id As Integer, pCedi_id As Integer, pImpresor_id As Integer, pCola_Origen As Integer) As Boolean
        Try
            ' The list is recreated on every call, so it holds only this run's subpedidos. It
            ' stays empty if the picking-list step fails.
            _SubPedidosXImprimir = New List(Of TRegDespacho)()
            _Cols.Emp_Id = pEmp_id
            _Cols.CEDI_Id = pCedi_id
            ' The picking-list step runs before anything is queried. `_Cols` is filled just above
            ' so the values are in place before it runs.
            If Not GenerarPickingListAuto(pImpresor_id, pCola_Origen) Then
                Metodos.Save_Msg(Me, "Impresor auto de subpedidos", _MsgError)
                Return False
            End If

            Dim _Regcola As TRegCola_Picking_Impresor
            Dim _Qy_SubPendientes As New TQuery(_Transaccion.Conexion)
            Dim _Qy_SubAImprimir As TQuery
            Dim _Union As New TUnion(_Transaccion.Conexion)

            ' First set: type 3 dispatches that are unprinted, flagged for direct invoicing,
            ' already invoiced, and whose comment differs from "Picking list".
            _Qy_SubPendientes.Selected(New TField("Emp_id"))
            _Qy_SubPendientes.Selected(New TField("CEDI_Id"))
            _Qy_SubPendientes.Selected(New TField("Suc_Id"))
            _Qy_SubPendientes.Selected(New TField("Pedido_Id"))
            _Qy_SubPendientes.Selected(New TField("SubPedido_Id"))

            _Qy_SubPendientes.From(New TFrom("Inv_Despacho_Encabezado", True))

            _Qy_SubPendientes.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            _Qy_SubPendientes.Where(New TField("CEDI_id"), OperadoresFiltros.Igual, New TValue(pCedi_id))
            _Qy_SubPendientes.Where(New TField("Desp_Tipo"), OperadoresFiltros.Igual, New TValue(3))

            _Qy_SubPendientes.Where(New TField("Desp_Impreso"), OperadoresFiltros.Igual, New TValue(False))
            _Qy_SubPendientes.Where(New TField("Desp_Factura_Directo"), OperadoresFiltros.Igual, New TValue(True))
            _Qy_SubPendientes.Where(New TField("Desp_Facturado"), OperadoresFiltros.Igual, New TValue(True))
            _Qy_SubPendientes.Where(New TField("Desp_Comentario"), OperadoresFiltros.Diferente, New TValue("Picking list"))


            Dim _Qy_SubAImprimirAuto As New TQuery(_Transaccion.Conexion)

            ' Second set: every unprinted dispatch of any type other than 3. Together with the
            ' first set, type 3 rows appear only when they satisfy the invoicing conditions.
            _Qy_SubAImprimirAuto.Selected(New TField("Emp_id"))
            _Qy_SubAImprimirAuto.Selected(New TField("CEDI_Id"))
            _Qy_SubAImprimirAuto.Selected(New TField("Suc_Id"))
            _Qy_SubAImprimirAuto.Selected(New TField("Pedido_Id"))
            _Qy_SubAImprimirAuto.Selected(New TField("SubPedido_Id"))

            _Qy_SubAImprimirAuto.From(New TFrom("Inv_Despacho_Encabezado", True))

            _Qy_SubAImprimirAuto.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            _Qy_SubAImprimirAuto.Where(New TField("CEDI_id"), OperadoresFiltros.Igual, New TValue(pCedi_id))
            _Qy_SubAImprimirAuto.Where(New TField("Desp_Tipo"), OperadoresFiltros.Diferente, New TValue(3))
            _Qy_SubAImprimirAuto.Where(New TField("Desp_Impreso"), OperadoresFiltros.Igual, New TValue(False))


            _Qy_SubAImprimirAuto.OrdenBy(New TField("Suc_Id"), TipoOrden.Ascendente)
            _Qy_SubAImprimirAuto.OrdenBy(New TField("Pedido_Id"), TipoOrden.Ascendente)
            _Qy_SubAImprimirAuto.OrdenBy(New TField("SubPedido_Id"), TipoOrden.Ascendente)

            _Union.AddSql(_Qy_SubPendientes)
            _Union.AddSql(_Qy_SubAImprimirAuto)

            ' An empty union is not an error. The method returns True with an empty list.
            If _Union.Open Then
                If _Union.RowCount > 0 Then
                    Dim _SupPedidoActual As DataRow
                    ' One stored-procedure object is reused for every row. `Clear` resets it each
                    ' time so parameters from the previous subpedido do not pile up, and
                    ' `ResultData` is set again after each `Clear`.
                    Dim _Qy_Det As New TStoreProcedure(_Transaccion.Conexion)

                    For Each _SupPedidoActual In _Union.Data.Rows
                        _Qy_Det.Clear()
                        _Qy_Det.ResultData = True

                        ' Parameters are positional: company, center, branch, order, suborder,
                        ' then printer.
                        _Qy_Det.SpName = "INV_Despacho_IMP_CEDI"
                        _Qy_Det.Param(New TValue(_SupPedidoActual("Emp_id")), TTipoParamSP.Input)
                        _Qy_Det.Param(New TValue(_SupPedidoActual("Cedi_id")), TTipoParamSP.Input)
                        _Qy_Det.Param(New TValue(_SupPedidoActual("Suc_Id")), TTipoParamSP.Input)
                        _Qy_Det.Param(New TValue(_SupPedidoActual("Pedido_Id")), TTipoParamSP.Input)
                        _Qy_Det.Param(New TValue(_SupPedidoActual("Subpedido_Id")), TTipoParamSP.Input)
                        _Qy_Det.Param(New TValue(pImpresor_id), TTipoParamSP.Input)

                        ' A failed execution records its message in `_MsgError` and skips this
                        ' row, but the loop continues. `_MsgError` can therefore hold a message
                        ' even when the method returns True.
                        If Not _Qy_Det.Execute Then
                            Metodos.Save_Msg(Me, "Impresor auto de subpedidos", _Qy_Det.MSG_Error)
                            _MsgError = _Qy_Det.MSG_Error
                        Else
                            _Qy_Det.Data.TableName = "Despacho"
                            ' Only subpedidos for which the procedure reports affected rows get an
                            ' entry in `_SubPedidosXImprimir`.
                            If _Qy_Det.RowAfected > 0 Then
                                Dim _Ds As New DataSet()
                                _Regcola = New TRegCola_Picking_Impresor
                                _Qy_SubAImprimir = New TQuery(_Transaccion.Conexion)

                                _Qy_SubAImprimir.Selected(New TField("A", "Emp_id"))
                                _Qy_SubAImprimir.Selected(New TField("A", "CEDI_Id"))
                                _Qy_SubAImprimir.Selected(New TField("A", "Suc_Id"))
                                _Qy_SubAImprimir.Selected(New TField("A", "Pedido_Id"))
                                _Qy_SubAImprimir.Selected(New TField("A", "Pedido_Tipo"))
                                _Qy_SubAImprimir.Selected(New TField("A", "PreFactura_id"))
                                _Qy_SubAImprimir.Selected(New TField("A", "Cliente_id"))
                                _Qy_SubAImprimir.Selected(New TField("A", "Cola_TipoDoc"))

                                ' Joins the two queue tables on company, center, branch, order,
                                ' pre-invoice and document type. It filters by the current row's
                                ' first four keys, so the subpedido number plays no part and only
                                ' the first matching row is used.
                                _Qy_SubAImprimir.From(New TFrom("INV_Cola_Despacho_Fact", "A", True))
                                _Qy_SubAImprimir.From(New TFrom("INV_Cola_Picking", "B", True))

                                _Qy_SubAImprimir.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_SupPedidoActual("Emp_id")))
                                _Qy_SubAImprimir.Where(New TField("A", "CEDI_id"), OperadoresFiltros.Igual, New TValue(_SupPedidoActual("Cedi_id")))
                                _Qy_SubAImprimir.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_SupPedidoActual("Suc_Id")))
                                _Qy_SubAImprimir.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_SupPedidoActual("Pedido_Id")))
                                _Qy_SubAImprimir.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
                                _Qy_SubAImprimir.Where(New TField("A", "CEDI_id"), OperadoresFiltros.Igual, New TField("B", "CEDI_id"))
                                _Qy_SubAImprimir.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
                                _Qy_SubAImprimir.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TField("B", "Pedido_Id"))
                                _Qy_SubAImprimir.Where(New TField("A", "PreFactura_id"), OperadoresFiltros.Igual, New TField("B", "PreFactura_id"))
                                _Qy_SubAImprimir.Where(New TField("A", "Cola_TipoDoc"), OperadoresFiltros.Igual, New TField("B", "Cola_TipoDoc"))
                                Dim RegSub As TRegDespacho
                                If _Qy_SubAImprimir.Open Then
                                    If _Qy_SubAImprimir.RowCount > 0 Then
                                        ' `_Eof` is derived from the same count, so it is False
                                        ' inside this branch.
                                        _Eof = _Qy_SubAImprimir.RowCount <= 0
                                        Clear()

                                        Dim dr As DataRow = _Qy_SubAImprimir.Data.Rows(0)
                                        _Regcola.Emp_id = CInt(dr("Emp_id"))
                                        _Regcola.Suc_id = CInt(dr("Suc_Id"))
                                        _Regcola.Cedi_id = CInt(dr("CEDI_Id"))
                                        ' The cash register id is always set to 0 for automatic
                                        ' printing.
                                        _Regcola.Caja_id = 0
                                        _Regcola.Pedido_id = CLng(dr("Pedido_id"))
                                        _Regcola.Tipo = CInt(dr("Pedido_Tipo"))
                                        _Regcola.PreFactura_id = CLng(dr("PreFactura_id"))
                                        _Regcola.Cliente_id = CLng(dr("Cliente_id"))
                                        _Regcola.TipoDoc = CInt(dr("Cola_TipoDoc"))
                                    Else
                                        ' No matching queue row leaves the record without
                                        ' printer-queue data.
                                        _Regcola = Nothing
                                    End If
                                Else
                                    ' A failed lookup is treated like an empty one: no error is
                                    ' logged and the subpedido is still added.
                                    _Regcola = Nothing
                                End If
                                RegSub = New TRegDespacho()
                                RegSub.Emp_Id = CInt(_SupPedidoActual("Emp_id"))
                                RegSub.CEDI_Id = CInt(_SupPedidoActual("Cedi_id"))
                                RegSub.Suc_Id = CInt(_SupPedidoActual("Suc_Id"))
                                RegSub.Pedido_Id = CLng(_SupPedidoActual("Pedido_Id"))
                                RegSub.SubPedido_Id = CLng(_SupPedidoActual("Subpedido_Id"))
                                RegSub.Detalle = New DataSet()
                                ' A copy is stored because `_Qy_Det` is cleared and refilled on
                                ' the next iteration. Each entry needs its own detail table.
                                RegSub.Detalle.Tables.Add(_Qy_Det.Data.Copy())
                                RegSub.Datos_Picking_Impresor = New TRegCola_Picking_Impresor()
                                ' This assignment replaces the instance created on the line above.
                                ' When the queue lookup found nothing or failed,
                                ' `Datos_Picking_Impresor` is Nothing, and consumers must check
                                ' for that.
                                RegSub.Datos_Picking_Impresor = _Regcola

                                _SubPedidosXImprimir.Add(RegSub)

                            End If
                        End If
                    Next
                End If

            Else
                ' Only a union failure aborts the run after the picking-list step. Any entries
                ' gathered so far are not relevant here, since the loop has not started.
                _MsgError = _Union.MSG_Error
                Metodos.Save_Msg(Me, "Impresor auto de subpedidos", _Union.MSG_Error)
                Return False
            End If
            ' Reached after all rows are processed, whether or not some stored-procedure calls
            ' failed.
            Return True
        Catch ex As Exception
            ' Exceptions from any step, including data conversions of queue fields, end the run.
            ' `_SubPedidosXImprimir` is left with whatever entries were added before the failure.
            _MsgError = ex.Message
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try

    End Function

#End Region


End Class
