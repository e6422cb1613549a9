' Loads the deliverable lines of one invoice or ticket, identified by the company, branch,
' register and invoice number held in _Cols, so they can be issued on a voucher or for home
' delivery. Consultar_Factura_Para_ValeDomicilio first looks for the invoice header. Only when no
' invoice header matches does it repeat the same steps against the ticket tables. One TQuery is
' reused for every query and one inner join to the pending-delivery detail serves both paths. On
' success the rows are added to _Data as a table named Detalle; on any failure the message goes to
' _MsgError and the method returns False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Parametros
Imports WELVAVEX.MENSAJES
Imports System.Drawing.Printing
Imports System.Data.OleDb
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Pagos
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.FormatoDoc
Imports WELVAVEX.Operaciones
Imports WELVAVEX.ASIENTOSLDCOM
Imports WELVAVEX.InterfazConta

Partial Public Class TFactura
    Inherits TManagerTable

    ''' <summary>
    ''' Returns True once Detalle has been added, otherwise False with _MsgError set. Every failure
    ''' path throws inside the Try, so the catch is the single place where errors are handled. All
    ''' four queries accept only document types 1 and 4.
    ''' </summary>
    Public Function Consultar_Factura_Para_ValeDomicilio() As Boolean
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)
            ' This inner join matches the pending-delivery rows on all six key columns, including
            ' the article, so only detail lines that have a pending-delivery row come back. Its
            ' conditions refer to alias A. Both detail queries give their detail table that alias,
            ' so the same join works on the invoice and ticket paths.
            Dim J As New TJoin(TTipoJoin.INNER, "Factura_Detalle_Pendiente_Entrega", "C", True)
            J.Where(New TField("C", "Emp_Id"), OperadoresFiltros.igual, New TField("A", "Emp_Id"))
            J.Where(New TField("C", "TipoDoc_id"), OperadoresFiltros.igual, New TField("A", "TipoDoc_id"))
            J.Where(New TField("C", "Suc_Id"), OperadoresFiltros.igual, New TField("A", "Suc_Id"))
            J.Where(New TField("C", "Caja_Id"), OperadoresFiltros.igual, New TField("A", "Caja_Id"))
            J.Where(New TField("C", "Factura_Id"), OperadoresFiltros.igual, New TField("A", "Factura_Id"))
            J.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.igual, New TField("A", "Articulo_Id"))

            With Q
                ' This first query only tests whether the invoice header exists; the selected
                ' column is never read.
                .Selected(New TField("A", "Emp_Id"))
                .From(New TFrom("Factura_Encabezado", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.En, New TConjunto("1,4"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Caja_Id"), OperadoresFiltros.igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("A", "Factura_Id"), OperadoresFiltros.igual, New TValue(_Cols.Factura_Id))
            End With
            If Q.Open Then
                ' A matching invoice header chooses the invoice path. Zero rows is not an error
                ' here; it sends the lookup to the ticket tables below.
                If Q.RowCount > 0 Then
                    ' Clear is called before the detail query is built because the same builder
                    ' that ran the header check is reused.
                    Q.Clear()
                    With Q
                        .Selected(New TField("A", "Articulo_id"))
                        .Selected(New TField("A", "Detalle_Articulo_Nombre", "Articulo_Nombre"))
                        .Selected(New TField("E", "Factura_Total"))
                        .Selected(New TField("E", "factura_Cliente"))
                        .Selected(New TField("E", "TipoDoc_Id"))
                        .Selected(New TField("E", "SubDoc_Id"))
                        .Selected(New TField("E", "Factura_Fecha"))
                        .Selected(New TField("E", "Cliente_Id"))
                        .Selected(New TField("E", "Factura_Cambio_Efectivo"))
                        .Selected(New TField("E", "Factura_Redondeo"))
                        ' Quantity still available is the ordered quantity minus the saldo and
                        ' what the pending row already holds for counter and home delivery, with a
                        ' missing pending value counted as 0. Example: 10 ordered, saldo 2,
                        ' pending 3 and 1 gives 10 - (2 + 3 + 1) = 4.
                        .Selected(New TField("", "A.Detalle_Cantidad - ( A.Detalle_Saldo + IsNull(C.Detalle_Cantidad,0) + IsNull(C.Detalle_Domicilio,0))", "Cantidad"))
                        .Selected(New TField("A", "Detalle_Precio_Unitario"))
                        .Selected(New TField("F", "Articulo_Decimales"))
                        ' Invoice lines take the article decimals from Articulo_Info, while the
                        ' ticket path reads them from Articulo.
                        .From(New TFrom("Articulo_Info", "F", True))
                        .From(New TFrom("Factura_Encabezado", "E", True))
                        .From(New TFrom("Factura_Detalle", "A", True))
                        .From(J)
                        ' Headers and lines are tied on the five document key columns, so each
                        ' line carries its own header totals and customer.
                        .Where(New TField("E", "Emp_Id"), OperadoresFiltros.igual, New TField("A", "Emp_Id"))
                        .Where(New TField("E", "TipoDoc_id"), OperadoresFiltros.igual, New TField("A", "TipoDoc_id"))
                        .Where(New TField("E", "Suc_Id"), OperadoresFiltros.igual, New TField("A", "Suc_Id"))
                        .Where(New TField("E", "Caja_Id"), OperadoresFiltros.igual, New TField("A", "Caja_Id"))
                        .Where(New TField("E", "Factura_Id"), OperadoresFiltros.igual, New TField("A", "Factura_Id"))
                        .Where(New TField("F", "Emp_Id"), OperadoresFiltros.igual, New TField("A", "Emp_Id"))
                        .Where(New TField("F", "Articulo_Id"), OperadoresFiltros.igual, New TField("A", "Articulo_Id"))
                        ' Articles flagged as external services are left out. An invoice made only
                        ' of such articles therefore yields no rows and ends in the error below.
                        .Where(New TField("F", "Articulo_Servicio_Externo"), OperadoresFiltros.igual, New TValue(0))
                        .Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
                        .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.En, New TConjunto("1,4"))
                        .Where(New TField("A", "Suc_Id"), OperadoresFiltros.igual, New TValue(_Cols.Suc_Id))
                        .Where(New TField("A", "Caja_Id"), OperadoresFiltros.igual, New TValue(_Cols.Caja_Id))
                        .Where(New TField("A", "Factura_Id"), OperadoresFiltros.igual, New TValue(_Cols.Factura_Id))
                    End With
                    If Q.Open Then
                        If Q.RowCount > 0 Then
                            ' Callers look up the result inside _Data by the name Detalle, so this
                            ' name must stay the same on both paths.
                            Q.Data.TableName = "Detalle"
                            _Data.Tables.Add(Q.Data)
                        Else
                            ' The header exists but no line qualified, and this is reported as a
                            ' failure rather than returned as an empty table.
                            Throw New Exception("La factura no se puede cargar por no poseer artículos permitidos para vale o domicilio")
                        End If
                    Else
                        ' MSG_Error carries the query's own failure text into the catch block.
                        Throw New Exception(Q.MSG_Error)
                    End If
                Else
                    ' No invoice header matched, so the same existence check is run against the
                    ' ticket headers.
                    Q.Clear()
                    With Q
                        .Selected(New TField("A", "Emp_Id"))
                        .From(New TFrom("Ticket_Encabezado", "A", True))
                        .Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
                        .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.En, New TConjunto("1,4"))
                        .Where(New TField("A", "Suc_Id"), OperadoresFiltros.igual, New TValue(_Cols.Suc_Id))
                        .Where(New TField("A", "Caja_Id"), OperadoresFiltros.igual, New TValue(_Cols.Caja_Id))
                        .Where(New TField("A", "Factura_Id"), OperadoresFiltros.igual, New TValue(_Cols.Factura_Id))
                    End With
                    If Q.Open Then
                        If Q.RowCount > 0 Then
                            ' The ticket detail uses the same columns, aliases and Cantidad
                            ' formula as the invoice path, so whoever reads Detalle sees one shape
                            ' whichever source was used.
                            Q.Clear()
                            With Q
                                .Selected(New TField("A", "Articulo_id"))
                                .Selected(New TField("A", "Detalle_Articulo_Nombre", "Articulo_Nombre"))
                                .Selected(New TField("E", "Factura_Total"))
                                .Selected(New TField("E", "factura_Cliente"))
                                .Selected(New TField("E", "TipoDoc_Id"))
                                .Selected(New TField("E", "SubDoc_Id"))
                                .Selected(New TField("E", "Factura_Fecha"))
                                .Selected(New TField("E", "Cliente_Id"))
                                .Selected(New TField("E", "Factura_Cambio_Efectivo"))
                                .Selected(New TField("E", "Factura_Redondeo"))
                                .Selected(New TField("", "A.Detalle_Cantidad - ( A.Detalle_Saldo + IsNull(C.Detalle_Cantidad,0) + IsNull(C.Detalle_Domicilio,0))", "Cantidad"))
                                .Selected(New TField("A", "Detalle_Precio_Unitario"))
                                .Selected(New TField("F", "Articulo_Decimales"))
                                .From(New TFrom("Articulo", "F", True))
                                .From(New TFrom("Ticket_Encabezado", "E", True))
                                .From(New TFrom("Ticket_Detalle", "A", True))
                                ' The shared join still binds to alias A, which in this query is
                                ' Ticket_Detalle.
                                .From(J)
                                .Where(New TField("E", "Emp_Id"), OperadoresFiltros.igual, New TField("A", "Emp_Id"))
                                .Where(New TField("E", "TipoDoc_id"), OperadoresFiltros.igual, New TField("A", "TipoDoc_id"))
                                .Where(New TField("E", "Suc_Id"), OperadoresFiltros.igual, New TField("A", "Suc_Id"))
                                .Where(New TField("E", "Caja_Id"), OperadoresFiltros.igual, New TField("A", "Caja_Id"))
                                .Where(New TField("E", "Factura_Id"), OperadoresFiltros.igual, New TField("A", "Factura_Id"))
                                .Where(New TField("F", "Emp_Id"), OperadoresFiltros.igual, New TField("A", "Emp_Id"))
                                .Where(New TField("F", "Articulo_Id"), OperadoresFiltros.igual, New TField("A", "Articulo_Id"))
                                ' The external-service filter is applied here too, so tickets
                                ' follow the same article rule as invoices.
                                .Where(New TField("F", "Articulo_Servicio_Externo"), OperadoresFiltros.igual, New TValue(0))
                                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
                                .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.En, New TConjunto("1,4"))
                                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.igual, New TValue(_Cols.Suc_Id))
                                .Where(New TField("A", "Caja_Id"), OperadoresFiltros.igual, New TValue(_Cols.Caja_Id))
                                .Where(New TField("A", "Factura_Id"), OperadoresFiltros.igual, New TValue(_Cols.Factura_Id))
                            End With
                            If Q.Open Then
                                If Q.RowCount > 0 Then
                                    Q.Data.TableName = "Detalle"
                                    _Data.Tables.Add(Q.Data)
                                Else
                                    ' The ticket header exists but none of its lines qualified.
                                    Throw New Exception("La factura no se puede cargar por no poseer artículos permitidos para vale o domicilio")
                                End If
                            Else
                                Throw New Exception(Q.MSG_Error)
                            End If
                        Else
                            ' Neither an invoice header nor a ticket header matched the key in
                            ' _Cols.
                            Throw New Exception("No hay Facturas")
                        End If
                    Else
                        Throw New Exception(Q.MSG_Error)
                    End If
                End If
            Else
                Throw New Exception(Q.MSG_Error)
            End If
            ' This line is reached only after a Detalle table has been added to _Data.
            Return True
        Catch ex As Exception
            ' The error is logged under the method name and kept in _MsgError, because the Boolean
            ' result carries no detail for the caller.
            Save_Msg(Me, ex.Message, "Consultar_Factura_Para_ValeDomicilio")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
