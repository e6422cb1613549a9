' Queries for the TFactura manager that read invoice-related rows for the key held in _Cols: a
' count of pending online transactions across tickets, invoices and receivables receipts, the
' detail lines of a ticket or invoice, and the returns linked to an invoice. Each query is built
' from TQuery, TJoin and TUnion objects on _Transaccion.Conexion. The count and list methods call
' Me.Clear() on success and then put their result table into _Data, so a caller sees only the rows
' of the latest call. Failures are logged through Save_Msg and reported as False, and most methods
' also copy the text into _MsgError. _Cols must be filled before any call.
Imports WELVAVEX.AccesoDatos
Imports System.Math
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros
Imports WELVAVEX.Inventario
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Facturacion.ImprFactura
Imports System.Xml.XPath
Imports WELVAVEX.SalidaPDF
Imports WELVAVEX.MENSAJES
Imports System.Windows.Forms
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.AccesoTablas.TExceptionTable


Partial Public Class TFactura
    Inherits TManagerTable


    ''' <summary>
    ''' Counts ticket, invoice and receipt records for the current company, branch, till, operation,
    ''' closure and day, and leaves the counts in _Data. False covers three cases: an empty union
    ''' result, a failed open and any exception. Unlike the other methods here, it does not set
    ''' _MsgError.
    ''' </summary>
    Public Function Obtiene_Transacciones_EnLinea_SinAnular() As Boolean
        Try

            ' The five key columns tie each ticket header to its detail rows. Because this is a
            ' left join with its filters in the join condition, a header with no matching detail
            ' is still counted; the filters only decide which detail rows are attached.
            Dim _Join_TE_TDE As New TJoin(TTipoJoin.Left, "Ticket_Detalle", "TDE", True)
            With _Join_TE_TDE
                .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TField("TDE", "Emp_Id"))
                .Where(New TField("TE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("TDE", "TipoDoc_Id"))
                .Where(New TField("TE", "Suc_Id"), OperadoresFiltros.Igual, New TField("TDE", "Suc_Id"))
                .Where(New TField("TE", "Caja_Id"), OperadoresFiltros.Igual, New TField("TDE", "Caja_Id"))
                .Where(New TField("TE", "Factura_Id"), OperadoresFiltros.Igual, New TField("TDE", "Factura_Id"))
                ' Only detail lines whose quantity differs from their remaining balance are
                ' attached to the header.
                .Where(New TField("TDE", "Detalle_Cantidad"), OperadoresFiltros.Diferente, New TField("TDE", "Detalle_Saldo"))

            End With

            Dim _Join_TE_TDSE As New TJoin(TTipoJoin.Left, "Ticket_Detalle_ServExterno", "TDSE", True)
            With _Join_TE_TDSE
                .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TField("TDSE", "Emp_Id"))
                .Where(New TField("TE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("TDSE", "TipoDoc_Id"))
                .Where(New TField("TE", "Suc_Id"), OperadoresFiltros.Igual, New TField("TDSE", "Suc_Id"))
                .Where(New TField("TE", "Caja_Id"), OperadoresFiltros.Igual, New TField("TDSE", "Caja_Id"))
                .Where(New TField("TE", "Factura_Id"), OperadoresFiltros.Igual, New TField("TDSE", "Factura_Id"))

                ' The service response filter compares against the string "51", not a number, so
                ' the column is matched as text.
                .Where(New TField("TDSE", "rCodigoRespuesta"), OperadoresFiltros.Igual, New TValue("51"))
            End With

            Dim _Query_S_Ticket As New TQuery(_Transaccion.Conexion)
            With _Query_S_Ticket
                ' Each branch aliases its count as "Facturas", so all three selects have the same
                ' column name and the union can stack them.
                .Selected(New TCount(New TField("TE", "Factura_Id"), "Facturas"))
                .From(New TFrom("Ticket_Encabezado", "TE", True))
                .From(_Join_TE_TDE)
                .From(_Join_TE_TDSE)
                .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("TE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("TE", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("TE", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                ' A zero Factura_Id is excluded, so header rows without an assigned number are
                ' never counted.
                .Where(New TField("TE", "Factura_Id"), OperadoresFiltros.Diferente, New TValue(0))
                .Where(New TField("TE", "Operacion_id"), OperadoresFiltros.Igual, New TValue(_Cols.Operacion_id))
                .Where(New TField("TE", "Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))
                ' Both bounds are strict. If Fecha holds midnight, rows after that midnight and
                ' before the next are counted, and a row stamped exactly at the starting midnight
                ' is left out. If Fecha carries a time of day, the window starts at that time and
                ' spans 24 hours.
                .Where(New TField("TE", "Factura_Fecha"), OperadoresFiltros.Mayor, New TValue(_Cols.Fecha))
                .Where(New TField("TE", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(_Cols.Fecha.AddDays(1)))
            End With

            ' Same shape as the ticket branch, applied to the invoice header, detail and
            ' external-service tables, with identical filters so the two counts are comparable.
            Dim _Join_FE_FDE As New TJoin(TTipoJoin.Left, "Factura_Detalle", "FDE", True)
            With _Join_FE_FDE
                .Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TField("FDE", "Emp_Id"))
                .Where(New TField("FE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("FDE", "TipoDoc_Id"))
                .Where(New TField("FE", "Suc_Id"), OperadoresFiltros.Igual, New TField("FDE", "Suc_Id"))
                .Where(New TField("FE", "Caja_Id"), OperadoresFiltros.Igual, New TField("FDE", "Caja_Id"))
                .Where(New TField("FE", "Factura_Id"), OperadoresFiltros.Igual, New TField("FDE", "Factura_Id"))
                .Where(New TField("FDE", "Detalle_Cantidad"), OperadoresFiltros.Diferente, New TField("FDE", "Detalle_Saldo"))

            End With

            Dim _Join_FE_FDSE As New TJoin(TTipoJoin.Left, "Factura_Detalle_ServExterno", "FDSE", True)
            With _Join_FE_FDSE
                .Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TField("FDSE", "Emp_Id"))
                .Where(New TField("FE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("FDSE", "TipoDoc_Id"))
                .Where(New TField("FE", "Suc_Id"), OperadoresFiltros.Igual, New TField("FDSE", "Suc_Id"))
                .Where(New TField("FE", "Caja_Id"), OperadoresFiltros.Igual, New TField("FDSE", "Caja_Id"))
                .Where(New TField("FE", "Factura_Id"), OperadoresFiltros.Igual, New TField("FDSE", "Factura_Id"))

                .Where(New TField("FDSE", "rCodigoRespuesta"), OperadoresFiltros.Igual, New TValue("51"))
            End With

            Dim _Query_S_Factura As New TQuery(_Transaccion.Conexion)
            With _Query_S_Factura
                .Selected(New TCount(New TField("FE", "Factura_Id"), "Facturas"))
                .From(New TFrom("Factura_Encabezado", "FE", True))
                .From(_Join_FE_FDE)
                .From(_Join_FE_FDSE)
                .Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("FE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("FE", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("FE", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("FE", "Factura_Id"), OperadoresFiltros.Diferente, New TValue(0))
                .Where(New TField("FE", "Operacion_id"), OperadoresFiltros.Igual, New TValue(_Cols.Operacion_id))
                .Where(New TField("FE", "Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))
                .Where(New TField("FE", "Factura_Fecha"), OperadoresFiltros.Mayor, New TValue(_Cols.Fecha))
                .Where(New TField("FE", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(_Cols.Fecha.AddDays(1)))
            End With

            ' Receipts join their service rows on Tipo_Id and Recibo_Id instead of TipoDoc_Id and
            ' Factura_Id, because CxC_Recibo is keyed differently from the invoice tables.
            Dim _Join_CR_CRSE As New TJoin(TTipoJoin.Left, "CxC_Recibo_ServExterno", "CRSE", True)
            With _Join_CR_CRSE
                .Where(New TField("CR", "Emp_Id"), OperadoresFiltros.Igual, New TField("CRSE", "Emp_Id"))

                .Where(New TField("CR", "Suc_Id"), OperadoresFiltros.Igual, New TField("CRSE", "Suc_Id"))
                .Where(New TField("CR", "Caja_Id"), OperadoresFiltros.Igual, New TField("CRSE", "Caja_Id"))
                .Where(New TField("CR", "Recibo_Id"), OperadoresFiltros.Igual, New TField("CRSE", "Recibo_Id"))
                .Where(New TField("CR", "Tipo_Id"), OperadoresFiltros.Igual, New TField("CRSE", "Tipo_Id"))

                .Where(New TField("CRSE", "rCodigoRespuesta"), OperadoresFiltros.Igual, New TValue("51"))
            End With

            Dim _Query_S_AbonoLSTF As New TQuery(_Transaccion.Conexion)
            With _Query_S_AbonoLSTF
                .Selected(New TCount(New TField("CR", "Recibo_Id"), "Facturas"))
                .From(New TFrom("CxC_Recibo", "CR", True))
                .From(_Join_CR_CRSE)
                .Where(New TField("CR", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("CR", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("CR", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("CR", "Recibo_Id"), OperadoresFiltros.Diferente, New TValue(0))
                ' Only receipts with Tipo_Id 3 and Recibo_Estado "AP" count. The same day window
                ' is applied, but to Recibo_Fecha.
                .Where(New TField("CR", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(3))
                .Where(New TField("CR", "Operacion_id"), OperadoresFiltros.Igual, New TValue(_Cols.Operacion_id))
                .Where(New TField("CR", "Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))
                .Where(New TField("CR", "Recibo_Fecha"), OperadoresFiltros.Mayor, New TValue(_Cols.Fecha))
                .Where(New TField("CR", "Recibo_Fecha"), OperadoresFiltros.Menor, New TValue(_Cols.Fecha.AddDays(1)))
                .Where(New TField("CR", "Recibo_Estado"), OperadoresFiltros.Igual, New TValue("AP"))
            End With

            Dim _Unon_FD As New TUnion(_Transaccion.Conexion)
            With _Unon_FD
                ' The union-all option is turned off, so the three count rows are combined under
                ' the plain union setting of TUnion rather than the all variant.
                .Aplicar_Union_All = False

                .AddSql(_Query_S_Ticket)
                .AddSql(_Query_S_Factura)
                .AddSql(_Query_S_AbonoLSTF)
                ' A failed open is turned into an exception so that it reaches the same Catch,
                ' logging and False result as any other error.
                If .Open Then

                    If .RowCount > 0 Then
                        ' The previous contents are cleared before the union table is added, so
                        ' _Data ends up holding a single table with one count row per branch.
                        Me.Clear()
                        _Data.Tables.Add(_Unon_FD.Data)
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Throw New Exception(_Unon_FD.MSG_Error)
                End If
            End With

        Catch ex As Exception
            ' The log entry is tagged with the method name instead of ex.Source, so errors here
            ' can be traced to this query.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Obtiene_Transacciones_EnLinea_SinAnular")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads detail lines for the current document, trying the ticket detail first and falling back
    ''' to the invoice detail. It returns True even when neither lookup finds rows. False comes only
    ''' from an exception, including one raised when _Cols.Detalle holds no tables, because
    ''' Tables(0) is read directly.
    ''' </summary>
    Public Function Consultar_FacturaDetalle() As Boolean
        Dim _Rst As Boolean = False
        Try

            ' The ticket table is tried first. The checks below read _Cols.Detalle to decide
            ' whether the invoice table must be queried instead.
            Consulta_Detalle("Ticket_Detalle")
            If IsNothing(_Cols.Detalle) Then
                Consulta_Detalle("Factura_Detalle")
            Else
                ' A Detalle that exists but has zero rows also triggers the fallback, so an empty
                ' ticket result and a missing one are treated the same.
                If _Cols.Detalle.Tables(0).Rows.Count = 0 Then
                    Consulta_Detalle("Factura_Detalle")
                End If
            End If

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
        ' _Rst is never set to True, so reaching this line after a caught exception always returns
        ' False.
        Return _Rst
    End Function

    ''' <summary>
    ''' Lists the queued ticket entries that are returns of the invoice in _Cols. A successful query
    ''' with no rows still returns True, with _Eof set to True.
    ''' </summary>
    Public Function List_FacturaTieneDevolucion() As Boolean
        Try
            Dim _Query_Detail As New TQuery(_Transaccion.Conexion)
            With _Query_Detail
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Factura_Tipo"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Caja_Id"))
                .Selected(New TField("A", "Factura_Id"))

                ' Listing two tables in the From clause with equality filters makes this an inner
                ' join: only returns that also appear in Ticket_Cola_Acumulados are returned.
                .From(New TFrom("Ticket_Cola_Acumulados", "A", True))
                .From(New TFrom("Factura_Devolucion", "B", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("B", "Suc_id"))
                .Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TField("B", "Caja_id"))
                ' The queue row's Factura_Tipo and Factura_Id are matched to the return's own
                ' document type and Devolucion_Id, not to the invoice's, so each queue row stands
                ' for the return document.
                .Where(New TField("A", "Factura_Tipo"), OperadoresFiltros.Igual, New TField("B", "TipoDoc_id"))
                .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Devolucion_Id"))

                ' The invoice being checked is identified through the return's Suc_Factura,
                ' TipoDoc_Factura, Caja_Factura and Factura_Id columns, taken from _Cols.
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("B", "Suc_Factura"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("B", "TipoDoc_Factura"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("B", "Caja_Factura"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("B", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            End With

            If _Query_Detail.Open Then
                ' _Eof must be computed before Me.Clear(), which may reset state. Callers test
                ' _Eof rather than the Boolean result to learn whether any return exists.
                _Eof = _Query_Detail.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(_Query_Detail.Data)
                _MsgError = ""
                Return True
            Else
                Save_Msg(Me, _Query_Detail.MSG_Error, "List_FacturaTieneDevolucion")
                _MsgError = _Query_Detail.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists every return or credit note recorded against the invoice keyed by _Cols.Emp_Id, Suc_Id,
    ''' TipoDoc_id, Caja_Id and Factura_Id, whether or not it is still in the ticket queue. As with
    ''' List_FacturaTieneDevolucion, an empty result is a success with _Eof True.
    ''' </summary>
    Public Function List_FacturaTieneDevolucionNotaReconocimiento() As Boolean
        Try
            Dim _Query_Detail As New TQuery(_Transaccion.Conexion)
            With _Query_Detail
                .Selected(New TField("B", "Emp_Id"))
                .Selected(New TField("B", "TipoDoc_id"))
                .Selected(New TField("B", "Suc_id"))
                .Selected(New TField("B", "Caja_id"))
                .Selected(New TField("B", "Devolucion_Id"))
                .Selected(New TField("B", "Devolucion_Fecha"))
                .Selected(New TField("B", "Devolucion_Total"))
                ' Factura_Devolucion is the only table read, so every return recorded against the
                ' invoice is listed, with its date and total, whether or not it is queued.
                .From(New TFrom("Factura_Devolucion", "B", True))
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("B", "Suc_Factura"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("B", "TipoDoc_Factura"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("B", "Caja_Factura"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("B", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            End With
            ' The success path mirrors List_FacturaTieneDevolucion: _Eof flags an empty result,
            ' _Data is replaced and _MsgError is reset to an empty string.
            If _Query_Detail.Open Then
                _Eof = _Query_Detail.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(_Query_Detail.Data)
                _MsgError = ""
                Return True
            Else
                Save_Msg(Me, _Query_Detail.MSG_Error, "List_FacturaTieneDevolucionNotaReconocimiento")
                _MsgError = _Query_Detail.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
