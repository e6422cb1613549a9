' Loads the data for two printouts into this table manager: a delivery voucher for the current
' invoice and a home-service sheet for an order. Each public method builds TQuery objects from
' selected fields, aliased tables and Where equalities that join them, opens them on the
' transaction's connection and, on success, replaces the held data with the result table. The
' voucher method first calls EsUltimaEntregaVale for one flag covering the whole invoice, then
' unions a ticket-based and an invoice-based query over the same pending-delivery rows. Errors are
' logged through MENSAJES.Metodos.Save_Msg, copied to _MsgError and reported as a False return.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Filtros = WELVAVEX.AccesoDatos.OperadoresFiltros

Partial Public Class TFactura
    Inherits WELVAVEX.AccesoTablas.TManagerTable


#Region "IMPRESION DE VALES DE ENTREGA ------------------------------------------------------------------1--------------"
    ''' <summary>
    ''' Builds the voucher rows for the invoice whose keys are in _Cols (Emp_Id, Suc_Id, Caja_Id,
    ''' Factura_Id), so those keys must be set before the call. It returns True when the union
    ''' opened, even with zero rows, in which case _Eof is True.
    ''' </summary>
    Public Function ImprimirValeEntrega() As Boolean
        Try
            ' Both queries and the union share the transaction's connection, so they run inside
            ' the same transaction as the rest of this manager.
            Dim QInsert As TQuery = New TQuery(Me._Transaccion.Conexion)
            Dim QInsert2 As TQuery = New TQuery(Me._Transaccion.Conexion)
            Dim UQFFinal As TUnion = New TUnion(Me._Transaccion.Conexion)


            ' Evaluated before any query is built because its value is written as a constant
            ' column into both queries. If it throws, the Catch below turns that into a False
            ' return.
            Dim EsUltimaEntregaV As Boolean = EsUltimaEntregaVale()


            ' The first branch reads the line names and header totals from the ticket tables
            ' (Ticket_Detalle, Ticket_Encabezado).
            With QInsert
                .Selected(New TField("C", "Suc_Id"))
                .Selected(New TField("C", "Suc_Nombre"))
                .Selected(New TField("A", "Caja_Id"))
                .Selected(New TField("A", "Factura_Id"))
                .Selected(New TField("A", "Articulo_id"))
                .Selected(New TField("B", "Detalle_Articulo_Nombre", "Articulo_Nombre"))
                .Selected(New TField("D", "Factura_Total"))

                .Selected(New TField("D", "Cliente_Id"))
                .Selected(New TField("D", "factura_Cliente"))
                .Selected(New TField("D", "Factura_Fecha"))
                .Selected(New TField("A", "Detalle_cantidad"))
                .Selected(New TField("A", "Detalle_Entregado"))
                ' Raw expression that depends on the alias "A" staying on
                ' Factura_Detalle_Pendiente_Entrega. For example, with Detalle_cantidad 5 and
                ' Detalle_Entregado 2, Cantidad is 3.
                .Selected(New TField("", "A.Detalle_cantidad - A.Detalle_Entregado", "Cantidad"))

                ' The same flag is repeated on every row: it describes the whole invoice, not the
                ' single article on that row.
                .Selected(New TValue(EsUltimaEntregaV, "EsUltimaEntrega"))


                .From(New TFrom("Factura_Detalle_Pendiente_Entrega", "A", True))
                .From(New TFrom("Ticket_Detalle", "B", True))
                .From(New TFrom("Sucursal", "C", True))
                .From(New TFrom("Ticket_Encabezado", "D", True))

                ' These equalities act as the join between the pending row and its detail line:
                ' all six keys, including Articulo_Id, must match, so each pending article pairs
                ' with its own line.
                .Where(New TField("A", "Emp_Id"), Filtros.igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "TipoDoc_id"), Filtros.igual, New TField("B", "TipoDoc_id"))
                .Where(New TField("A", "Suc_Id"), Filtros.igual, New TField("B", "Suc_Id"))
                .Where(New TField("A", "Caja_Id"), Filtros.igual, New TField("B", "Caja_Id"))
                .Where(New TField("A", "Factura_Id"), Filtros.igual, New TField("B", "Factura_Id"))
                .Where(New TField("A", "Articulo_Id"), Filtros.igual, New TField("B", "Articulo_Id"))

                ' The branch is joined only on Emp_Id and Suc_Id, which is enough to pick up
                ' Suc_Nombre.
                .Where(New TField("A", "Emp_Id"), Filtros.igual, New TField("C", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), Filtros.igual, New TField("C", "Suc_Id"))

                ' The header is joined on the document keys without Articulo_Id, so every article
                ' row of an invoice carries the same Factura_Total, client and date.
                .Where(New TField("A", "Emp_Id"), Filtros.igual, New TField("D", "Emp_Id"))
                .Where(New TField("A", "TipoDoc_Id"), Filtros.igual, New TField("D", "TipoDoc_Id"))
                .Where(New TField("A", "Suc_Id"), Filtros.igual, New TField("D", "Suc_Id"))
                .Where(New TField("A", "Caja_Id"), Filtros.igual, New TField("D", "Caja_Id"))
                .Where(New TField("A", "Factura_Id"), Filtros.igual, New TField("D", "Factura_Id"))


                ' These filters restrict A to the invoice in _Cols. They must stay identical to
                ' the ones in QInsert2 and EsUltimaEntregaVale, or the flag and the two branches
                ' would describe different rows.
                .Where(New TField("A", "Emp_Id"), Filtros.igual, New TValue(Me._Cols.Emp_Id))
                .Where(New TField("A", "TipoDoc_Id"), Filtros.En, New TConjunto("1,4"))
                .Where(New TField("A", "Suc_Id"), Filtros.igual, New TValue(Me._Cols.Suc_Id))
                .Where(New TField("A", "Caja_Id"), Filtros.igual, New TValue(Me._Cols.Caja_Id))
                .Where(New TField("A", "Factura_Id"), Filtros.igual, New TValue(Me._Cols.Factura_Id))


            End With


            ' A mirror of QInsert that reads names and totals from the invoice tables
            ' (Factura_Detalle, Factura_Encabezado). Its selected columns must keep the same count
            ' and order as QInsert's (14 each), as the union requires.
            With QInsert2
                .Selected(New TField("C", "Suc_Id"))
                .Selected(New TField("C", "Suc_Nombre"))

                .Selected(New TField("A", "Caja_Id"))
                .Selected(New TField("A", "Factura_Id"))
                .Selected(New TField("A", "Articulo_id"))
                .Selected(New TField("B", "Detalle_Articulo_Nombre", "Articulo_Nombre"))
                .Selected(New TField("D", "Factura_Total"))

                .Selected(New TField("D", "Cliente_Id"))
                .Selected(New TField("D", "factura_Cliente"))
                .Selected(New TField("D", "Factura_Fecha"))
                .Selected(New TField("A", "Detalle_cantidad"))
                .Selected(New TField("A", "Detalle_Entregado"))
                .Selected(New TField("", "A.Detalle_cantidad - A.Detalle_Entregado", "Cantidad"))
                .Selected(New TValue(EsUltimaEntregaV, "EsUltimaEntrega"))


                .From(New TFrom("Factura_Detalle_Pendiente_Entrega", "A", True))
                .From(New TFrom("Factura_Detalle", "B", True))
                .From(New TFrom("Sucursal", "C", True))
                .From(New TFrom("Factura_Encabezado", "D", True))


                .Where(New TField("A", "Emp_Id"), Filtros.igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "TipoDoc_id"), Filtros.igual, New TField("B", "TipoDoc_id"))
                .Where(New TField("A", "Suc_Id"), Filtros.igual, New TField("B", "Suc_Id"))
                .Where(New TField("A", "Caja_Id"), Filtros.igual, New TField("B", "Caja_Id"))
                .Where(New TField("A", "Factura_Id"), Filtros.igual, New TField("B", "Factura_Id"))
                .Where(New TField("A", "Articulo_Id"), Filtros.igual, New TField("B", "Articulo_Id"))

                .Where(New TField("A", "Emp_Id"), Filtros.igual, New TField("C", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), Filtros.igual, New TField("C", "Suc_Id"))

                .Where(New TField("A", "Emp_Id"), Filtros.igual, New TField("D", "Emp_Id"))
                .Where(New TField("A", "TipoDoc_Id"), Filtros.igual, New TField("D", "TipoDoc_Id"))
                .Where(New TField("A", "Suc_Id"), Filtros.igual, New TField("D", "Suc_Id"))
                .Where(New TField("A", "Caja_Id"), Filtros.igual, New TField("D", "Caja_Id"))
                .Where(New TField("A", "Factura_Id"), Filtros.igual, New TField("D", "Factura_Id"))


                .Where(New TField("A", "Emp_Id"), Filtros.igual, New TValue(Me._Cols.Emp_Id))
                .Where(New TField("A", "TipoDoc_Id"), Filtros.En, New TConjunto("1,4"))
                .Where(New TField("A", "Suc_Id"), Filtros.igual, New TValue(Me._Cols.Suc_Id))
                .Where(New TField("A", "Caja_Id"), Filtros.igual, New TValue(Me._Cols.Caja_Id))
                .Where(New TField("A", "Factura_Id"), Filtros.igual, New TValue(Me._Cols.Factura_Id))

            End With


            ' The union returns pending rows from whichever document tables match, so one voucher
            ' can be printed for a ticket or for an invoice with the same layout.
            UQFFinal.AddSql(QInsert)
            UQFFinal.AddSql(QInsert2)


            If UQFFinal.Open Then
                ' _Eof is read from the union before Clear and before the table is added to _Data.
                Me._Eof = UQFFinal.RowCount <= 0
                ' Clear comes before Tables.Add, so the held data is the voucher table alone.
                Me.Clear()
                Me._Data.Tables.Add(UQFFinal.Data)
                Me._MsgError = ""
                ' _Cols is initialized only after the keys have been used by all three queries.
                Me._Cols.Initialize()
                Return True
            Else
                ' On a failed Open, the held data is left untouched and the union's error text is
                ' logged and kept in _MsgError.
                MENSAJES.Metodos.Save_Msg(Me, UQFFinal.MSG_Error, "ImprimirValeEntrega")
                Me._MsgError = UQFFinal.MSG_Error
                Return False
            End If


        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ImprimirValeEntrega")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when nothing of the invoice is still pending. It sums Detalle_Cantidad minus
    ''' Detalle_Entregado over every pending row of the invoice and compares that total with zero.
    ''' For example, lines of 5/5 and 3/3 give 0, so True; lines of 5/3 and 3/3 give 2, so False.
    ''' </summary>
    Private Function EsUltimaEntregaVale() As Boolean
        Try
            Dim _QInsert As TQuery = New TQuery(Me._Transaccion.Conexion)

            ' The difference is summed in SQL and returned under the name Diferencia, which the
            ' check below reads by that name.
            Dim TSumCantidades As TSum = New TSum(New TExpOperation(New TField("A", "Detalle_Cantidad"), OperacionExp.Resta, New TField("A", "Detalle_Entregado")), "Diferencia")

            With _QInsert
                .Selected(TSumCantidades)

                ' Only the pending-delivery table is read here, so the flag does not depend on
                ' whether the document sits in the ticket or the invoice tables.
                .From(New TFrom("Factura_Detalle_Pendiente_Entrega", "A", True))

                .Where(New TField("A", "Emp_Id"), Filtros.igual, New TValue(Me._Cols.Emp_Id))
                .Where(New TField("A", "TipoDoc_Id"), Filtros.En, New TConjunto("1,4"))
                .Where(New TField("A", "Suc_Id"), Filtros.igual, New TValue(Me._Cols.Suc_Id))
                .Where(New TField("A", "Caja_Id"), Filtros.igual, New TValue(Me._Cols.Caja_Id))
                .Where(New TField("A", "Factura_Id"), Filtros.igual, New TValue(Me._Cols.Factura_Id))
            End With

            If _QInsert.Open Then
                ' SUM over no matching rows gives a null, so the null check guards the numeric
                ' comparison that follows.
                If (_QInsert.Data.Rows.Count > 0) AndAlso Not IsDBNull(_QInsert.Data.Rows(0).Item("Diferencia")) Then
                    If (_QInsert.Data.Rows(0).Item("Diferencia") = 0) Then
                        Return True
                    Else
                        Return False
                    End If
                End If
                ' An empty result or a null sum returns False. A failed Open or a caught exception is passed
                ' up to ImprimirValeEntrega, which then returns False with the error kept.
                Return False
            End If
            ' Reached only when Open fails; the query's error text becomes the exception handled
            ' just below.
            Throw New Exception(_QInsert.MSG_Error)
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "EsUltimaEntregaVale")
            ' The exception is rethrown so that ImprimirValeEntrega stops and keeps this message.
            Me._MsgError = ex.Message
            Throw
        End Try
    End Function
#End Region

#Region "Imprimir Servicio Domicilio"
    ''' <summary>
    ''' Builds the home-service sheet for one order, taking its keys as parameters rather than from
    ''' _Cols. The result has one row per suborder detail line, with its branch, delivery location
    ''' and article.
    ''' </summary>
    Public Function ImprimirServicioDomicilio(ByVal pEmp_Id As Integer, ByVal pCC_Id As Integer, ByVal pOrden_Id As Int64) As Boolean
        Try
            Dim QInsert As TQuery = New TQuery(Me._Transaccion.Conexion)
            With QInsert
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("C", "Suc_id"))
                .Selected(New TField("F", "Suc_Nombre"))
                .Selected(New TField("C", "Detalle_Pedido"))
                .Selected(New TField("D", "Ubicacion_id"))
                .Selected(New TField("D", "Ubicacion_Nombre"))
                .Selected(New TField("D", "Ubicacion_Senas"))
                .Selected(New TField("E", "Articulo_id"))
                .Selected(New TField("E", "Articulo_Nombre"))

                ' Starts from the order header and goes through suborder headers to their detail
                ' lines, then looks up the location, article and branch names.
                .From(New TFrom("Exp_Orden_encabezado_Par", "A", True))
                .From(New TFrom("Exp_SubOrden_encabezado_Par", "B", True))
                .From(New TFrom("Exp_SubOrden_Detalle_Par", "C", True))
                .From(New TFrom("Exp_Ubicacion", "D", True))
                .From(New TFrom("Articulo", "E", True))
                .From(New TFrom("Sucursal", "F", True))

                ' Each order header is matched to its suborders on Emp_Id, CC_Id and Orden_Id.
                .Where(New TField("A", "Emp_Id"), Filtros.igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "CC_Id"), Filtros.igual, New TField("B", "CC_Id"))
                .Where(New TField("A", "Orden_Id"), Filtros.igual, New TField("B", "Orden_Id"))

                ' Detail lines are matched to their suborder, with Suc_Id added, so each line
                ' keeps the branch of its own suborder.
                .Where(New TField("B", "Emp_Id"), Filtros.igual, New TField("C", "Emp_Id"))
                .Where(New TField("B", "Suc_Id"), Filtros.igual, New TField("C", "Suc_Id"))
                .Where(New TField("B", "CC_Id"), Filtros.igual, New TField("C", "CC_Id"))
                .Where(New TField("B", "Orden_Id"), Filtros.igual, New TField("C", "Orden_Id"))

                ' The location comes from the order header, so every row of one order shows the
                ' same Ubicacion_Nombre and Ubicacion_Senas.
                .Where(New TField("A", "Emp_Id"), Filtros.igual, New TField("D", "Emp_Id"))
                .Where(New TField("A", "Ubicacion_Id"), Filtros.igual, New TField("D", "Ubicacion_Id"))

                ' Article and branch names come from each detail line's own Articulo_Id and
                ' Suc_Id.
                .Where(New TField("C", "Emp_Id"), Filtros.igual, New TField("E", "Emp_Id"))
                .Where(New TField("C", "Articulo_Id"), Filtros.igual, New TField("E", "Articulo_Id"))

                .Where(New TField("C", "Emp_id"), Filtros.igual, New TField("F", "Emp_id"))
                .Where(New TField("C", "Suc_Id"), Filtros.igual, New TField("F", "Suc_Id"))

                ' Only the header is filtered by the parameters; the other tables are limited
                ' through the joins above.
                .Where(New TField("A", "Emp_id"), Filtros.igual, New TValue(pEmp_Id))
                .Where(New TField("A", "CC_Id"), Filtros.igual, New TValue(pCC_Id))
                .Where(New TField("A", "Orden_id"), Filtros.igual, New TValue(pOrden_Id))
            End With

            ' Same success and failure handling as ImprimirValeEntrega: _Eof is set from the row
            ' count, the held data is replaced with this result, and on failure the error is
            ' logged and kept in _MsgError.
            If QInsert.Open Then
                Me._Eof = QInsert.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(QInsert.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, QInsert.MSG_Error, "ImprimirServicioDomicilio")
                Me._MsgError = QInsert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ImprimirServicioDomicilio")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

End Class
