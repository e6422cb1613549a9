' Builds the X cut report for one cash register closing and looks up a branch's open closings and
' the payment types recorded on a closing. Caja_Corte_X reads the company, branch, register and
' closing key from _Cols. It first creates one row per billing subdocument with zeroed totals,
' then widens those totals to Decimal and fills them from the closing's tickets, splitting them
' into sales, returns and overall amounts. CajasAbiertas writes the first open closing it finds
' into _Cols.Cierre_id, so calling it first supplies that part of the key. Every method reports
' failure by logging through Save_Msg, setting _MsgError and returning False or Nothing instead of
' throwing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports System.Drawing.Printing
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Facturacion.TOperacion
Imports WELVAVEX.Seguridad
Imports Microsoft.VisualBasic
Imports NReco.PdfGenerator
Imports Neodynamic.SDK.Barcode
Imports Neodynamic.SDK.PosPrint
Imports WELVAVEX.Mensajes
Partial Public Class TOperacionCaja
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Returns True with the report table placed in _Data, False with "No hay datos" when the
    ''' closing has no matching subdocuments, and False with the error text when either query fails
    ''' or the accumulation throws.
    ''' </summary>
    Public Function Caja_Corte_X() As Boolean
        Try

            'Seleccionamos los Tipo de documento de facturación
            Dim Subdocumento As New WELVAVEX.AccesoDatos.TJoin(TTipoJoin.Inner, "Subdocumento", "B", True)
            With Subdocumento
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_id"))
            End With
            ' The inner join on the consecutive type drops every subdocument whose numbering type
            ' does not have "CAJ" as its destination.
            Dim CajaTipoConsecutivo As New WELVAVEX.AccesoDatos.TJoin(TTipoJoin.Inner, "Subdocumento_Tipo_Consecutivo", "C", True)
            With CajaTipoConsecutivo
                .Where(New WELVAVEX.AccesoDatos.TField("C", "SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "SubDoc_Tipo_Consecutivo"))
                .Where(New WELVAVEX.AccesoDatos.TField("C", "SubDoc_Tipo_Destino"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue("CAJ"))
            End With
            Dim _subDoc As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            With _subDoc
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Caja_id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("B", "SubDoc_id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("B", "SubDoc_Nombre"))
                ' These literal zeros create the twelve accumulator columns in the result set;
                ' they come back as integers, which is why TotalesDecimales retypes them before
                ' any money is added.
                .Selected(New WELVAVEX.AccesoDatos.TCast(New WELVAVEX.AccesoDatos.TValue(0), TypeField.Int, "Total_Unidades_Venta"))
                .Selected(New WELVAVEX.AccesoDatos.TCast(New WELVAVEX.AccesoDatos.TValue(0), TypeField.Int, "Total_Exento_Venta"))
                .Selected(New WELVAVEX.AccesoDatos.TCast(New WELVAVEX.AccesoDatos.TValue(0), TypeField.Int, "Total_Gravado_Venta"))
                .Selected(New WELVAVEX.AccesoDatos.TCast(New WELVAVEX.AccesoDatos.TValue(0), TypeField.Int, "Total_Venta"))
                .Selected(New WELVAVEX.AccesoDatos.TCast(New WELVAVEX.AccesoDatos.TValue(0), TypeField.Int, "Total_Unidades_Dev"))
                .Selected(New WELVAVEX.AccesoDatos.TCast(New WELVAVEX.AccesoDatos.TValue(0), TypeField.Int, "Total_Exento_Dev"))
                .Selected(New WELVAVEX.AccesoDatos.TCast(New WELVAVEX.AccesoDatos.TValue(0), TypeField.Int, "Total_Gravado_Dev"))
                .Selected(New WELVAVEX.AccesoDatos.TCast(New WELVAVEX.AccesoDatos.TValue(0), TypeField.Int, "Total_Dev"))
                .Selected(New WELVAVEX.AccesoDatos.TCast(New WELVAVEX.AccesoDatos.TValue(0), TypeField.Int, "Total_Unidades"))
                .Selected(New WELVAVEX.AccesoDatos.TCast(New WELVAVEX.AccesoDatos.TValue(0), TypeField.Int, "Total_Exento"))
                .Selected(New WELVAVEX.AccesoDatos.TCast(New WELVAVEX.AccesoDatos.TValue(0), TypeField.Int, "Total_Gravado"))
                .Selected(New WELVAVEX.AccesoDatos.TCast(New WELVAVEX.AccesoDatos.TValue(0), TypeField.Int, "Total"))
                .From(New WELVAVEX.AccesoDatos.TFrom("Caja_Cierre", "A", True))
                .From(Subdocumento)
                .From(CajaTipoConsecutivo)
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Emp_id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Suc_id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Caja_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Caja_id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Cierre_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Cierre_id))
                ' Only subdocuments whose Doc_id is in the set {1} are reported.
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Doc_id"), OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto("1"))
                ' The joins can repeat a subdocument, and grouping by the closing key plus
                ' subdocument brings it back to one report row each; rows are ordered by
                ' SubDoc_id.
                .GroupBy("A", "Emp_id")
                .GroupBy("A", "Suc_id")
                .GroupBy("A", "Caja_id")
                .GroupBy("A", "Cierre_id")
                .GroupBy("B", "SubDoc_id")
                .GroupBy("B", "SubDoc_Nombre")
                .OrdenBy("B", "SubDoc_id", TipoOrden.Ascendente)
                If .Open Then
                    If .RowCount > 0 Then
                        ' Working on a Decimal copy keeps fractional amounts such as 10.50 intact
                        ' when they are added below; an integer column could not hold them.
                        Dim Reporte As DataTable = TotalesDecimales(_subDoc.Data)
                        ' The left join keeps tickets that have no service detail rows; for those,
                        ' detalle_impuesto is null, neither CASE test matches, and both service
                        ' sums come out 0.
                        Dim TicketDetalleServicio As New WELVAVEX.AccesoDatos.TJoin(TTipoJoin.Left, "Ticket_Detalle_Servicio", "B", True)
                        With TicketDetalleServicio
                            .Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_id"))
                            .Where(New WELVAVEX.AccesoDatos.TField("B", "TipoDoc_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "TipoDoc_id"))
                            .Where(New WELVAVEX.AccesoDatos.TField("B", "Suc_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Suc_id"))
                            .Where(New WELVAVEX.AccesoDatos.TField("B", "Caja_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Caja_id"))
                            .Where(New WELVAVEX.AccesoDatos.TField("B", "Factura_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Factura_id"))
                        End With
                        Dim query As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
                        With query
                            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"))
                            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_id"))
                            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Caja_id"))
                            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_id"))
                            .Selected(New WELVAVEX.AccesoDatos.TField("A", "TipoDoc_id"))
                            .Selected(New WELVAVEX.AccesoDatos.TField("A", "SubDoc_id"))
                            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Articulos"))
                            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Exento"))
                            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Gravado"))
                            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Impuesto"))
                            ' Sums detail totals with zero tax, only on tickets whose
                            ' Factura_Servicios is nonzero, negated unless TipoDoc_id is 1 or 4.
                            ' Example: lines of 10 (tax 0) and 25 (taxed) give 10 here and 25 in
                            ' the next column; on a ticket with TipoDoc_id 2 they give -10 and
                            ' -25.
                            .Selected(New WELVAVEX.AccesoDatos.TField("", _
                                                                "sum(case when Factura_Servicios <> 0 then case when detalle_impuesto = 0 then B.Detalle_Total * (case when b.TipoDoc_id in(1,4) then 1 else -1 end) else 0 end else 0 end)", _
                                                                "Factura_Servicio_Exento"))
                            .Selected(New WELVAVEX.AccesoDatos.TField("", _
                                                                "sum(case when Factura_Servicios <> 0 then case when detalle_impuesto > 0 then B.Detalle_Total * (case when b.TipoDoc_id in(1,4) then 1 else -1 end) else 0 end else 0 end)", _
                                                                "Factura_Servicio_Gravado"))
                            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Total"))
                            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Monto_Retencion"))
                            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Monto_Percepcion"))
                            .From(New WELVAVEX.AccesoDatos.TFrom("Ticket_Encabezado", "A", True))
                            .From(TicketDetalleServicio)
                            .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Emp_id))
                            .Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Suc_id))
                            .Where(New WELVAVEX.AccesoDatos.TField("A", "Caja_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Caja_id))
                            .Where(New WELVAVEX.AccesoDatos.TField("A", "Cierre_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Cierre_id))
                            ' Grouping by Factura_id together with every selected header column
                            ' collapses the detail fan-out back to one row per ticket, so header
                            ' amounts are not counted once per detail line when the outer query
                            ' sums them.
                            .GroupBy("A", "Emp_id")
                            .GroupBy("A", "Suc_id")
                            .GroupBy("A", "Caja_id")
                            .GroupBy("A", "Cierre_id")
                            .GroupBy("A", "TipoDoc_id")
                            .GroupBy("A", "SubDoc_id")
                            .GroupBy("A", "Factura_id")
                            .GroupBy("A", "Factura_Articulos")
                            .GroupBy("A", "Factura_Exento")
                            .GroupBy("A", "Factura_Gravado")
                            .GroupBy("A", "Factura_Impuesto")
                            .GroupBy("A", "Factura_Total")
                            .GroupBy("A", "Factura_Monto_Retencion")
                            .GroupBy("A", "Factura_Monto_Percepcion")
                        End With

                        ' The outer query reads the per-ticket rows as derived table A and sums
                        ' their amounts; the loop then matches the result to report rows by
                        ' SubDoc_id and splits them by TipoDoc_id.
                        With New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
                            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"))
                            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_id"))
                            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Caja_id"))
                            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_id"))
                            .Selected(New WELVAVEX.AccesoDatos.TField("A", "TipoDoc_id"))
                            .Selected(New WELVAVEX.AccesoDatos.TField("A", "SubDoc_id"))
                            .Selected(New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("A", "Factura_Articulos"), "Factura_Articulos"))
                            .Selected(New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("A", "Factura_Exento"), "Factura_Exento"))
                            ' The taxable amount is adjusted per ticket before summing: gravado
                            ' 100, retention 1 and perception 2 give 101.
                            .Selected(New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("A.Factura_Gravado - A.Factura_Monto_Retencion + Factura_Monto_Percepcion"), "Factura_Gravado"))
                            .Selected(New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("A", "Factura_Impuesto"), "Factura_Impuesto"))
                            .Selected(New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("A", "Factura_Servicio_Exento"), "Factura_Servicio_Exento"))
                            .Selected(New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("A", "Factura_Servicio_Gravado"), "Factura_Servicio_Gravado"))
                            .Selected(New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("A", "Factura_Total"), "Factura_Total"))
                            .From(New WELVAVEX.AccesoDatos.TFrom(query, "A"))
                            If .Open Then
                                If .RowCount > 0 Then
                                    ' Result rows whose SubDoc_id has no report row are never
                                    ' read, so their amounts do not appear anywhere in the report.
                                    For Each pRow As DataRow In Reporte.Rows
                                        ' The id is concatenated into a DataTable.Select filter,
                                        ' so it is compared as a number against the SubDoc_id
                                        ' column.
                                        For Each pRowM As DataRow In .Data.Select("SubDoc_id = " & pRow("SubDoc_id"))
                                            ' Electronic invoices and their contingency variant
                                            ' count as sales; the taxable total includes tax, e.g.
                                            ' gravado 101 + impuesto 13 + service gravado 25 adds
                                            ' 139 to Total_Gravado_Venta.
                                            If pRowM("TipoDoc_Id") = TTipoDoc.FacturaElectronica Or pRowM("TipoDoc_Id") = TTipoDoc.FacturaElectronica_Contingencia Then
                                                pRow("Total_Unidades_Venta") += pRowM("Factura_Articulos")
                                                pRow("Total_Exento_Venta") += pRowM("Factura_Exento") + pRowM("Factura_Servicio_Exento")
                                                pRow("Total_Gravado_Venta") += pRowM("Factura_Gravado") + pRowM("Factura_Impuesto") + pRowM("Factura_Servicio_Gravado")
                                                pRow("Total_Venta") += pRowM("Factura_Total")
                                            ElseIf pRowM("TipoDoc_Id") = TTipoDoc.NotaDevolucion Or pRowM("TipoDoc_Id") = TTipoDoc.NotaCreditoFiscal Then
                                                pRow("Total_Unidades_Dev") += pRowM("Factura_Articulos")
                                                pRow("Total_Exento_Dev") += pRowM("Factura_Exento") + pRowM("Factura_Servicio_Exento")
                                                pRow("Total_Gravado_Dev") += pRowM("Factura_Gravado") + pRowM("Factura_Impuesto") + pRowM("Factura_Servicio_Gravado")
                                                pRow("Total_Dev") += pRowM("Factura_Total")
                                            End If
                                            ' The overall totals take every matched row, including
                                            ' document types that fell into neither branch, so
                                            ' they are not always equal to the sales total plus
                                            ' the return total.
                                            pRow("Total_Unidades") += pRowM("Factura_Articulos")
                                            pRow("Total_Exento") += pRowM("Factura_Exento") + pRowM("Factura_Servicio_Exento")
                                            pRow("Total_Gravado") += pRowM("Factura_Gravado") + pRowM("Factura_Impuesto") + pRowM("Factura_Servicio_Gravado")
                                            pRow("Total") += pRowM("Factura_Total")
                                        Next
                                    Next
                                End If
                            Else
                                ' Throwing sends the query error to the Catch, which logs it and
                                ' returns False.
                                Throw New Exception(.MSG_Error)
                            End If
                        End With

                        ' Clear runs before the report is added, and the report ends up as a table
                        ' in _Data for the caller to read.
                        Me._Eof = False
                        Me.Clear()
                        Me._Data.Tables.Add(Reporte)
                        Return True
                    Else
                        ' With no subdocument rows, the ticket queries never run, and this is the
                        ' only path that also calls _Cols.Initialize.
                        Me._Eof = True
                        Me._MsgError = "No hay datos"
                        Me._Cols.Initialize()
                        Return False
                    End If
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            ' The log entry is tagged with the method name, unlike the other two methods' Catch
            ' blocks, which pass ex.Source.
            Save_Msg(Me, ex.Message, "Caja_Corte_X")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clone copies only the schema, so the column types can still be changed while the copy is
    ''' empty; DataColumn.DataType cannot be changed once a column holds data. Every column whose
    ''' name starts with "Total" is retyped; those are exactly the twelve accumulators, since no key
    ''' or name column starts that way. ImportRow then converts each integer 0 to a Decimal 0.
    ''' </summary>
    Private Shared Function TotalesDecimales(pTabla As DataTable) As DataTable
        Dim pCopia As DataTable = pTabla.Clone()
        For Each pCol As DataColumn In pCopia.Columns
            If pCol.ColumnName.StartsWith("Total") Then pCol.DataType = GetType(Decimal)
        Next
        For Each pFila As DataRow In pTabla.Rows
            pCopia.ImportRow(pFila)
        Next
        Return pCopia
    End Function

    ''' <summary>
    ''' Finds closings in state "OPEN" for the company and branch, across all registers. On success
    ''' it stores the Cierre_ID of the first returned row in _Cols; no order is requested, so when
    ''' several are open the choice depends on the database.
    ''' </summary>
    Public Function CajasAbiertas(pEmpID As Integer, pSucID As Integer) As Boolean
        Try
            'Seleccionamos las caja para el cierre de cajas
            With New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_ID"))
                .From(New WELVAVEX.AccesoDatos.TFrom("Caja_Cierre", "A", True))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pEmpID))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pSucID))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Estado"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue("OPEN"))
                If .Open Then
                    If .RowCount > 0 Then
                        Me._Eof = False
                        Me.Clear()
                        ' Cierre_id is written after Clear, so the value set here is what the
                        ' object holds afterwards.
                        Me._Cols.Cierre_id = CType(.Data.Rows(0)(0), Integer)
                        Return .Data.Rows.Count > 0
                    Else
                        Me._Eof = True
                        Me._MsgError = "No hay datos"
                        Return False
                    End If
                Else
                    ' A failed open is logged and reported here without throwing, so the Catch
                    ' below only handles exceptions raised while building or reading the query.
                    Save_Msg(Me, .MSG_Error, "CajasAbiertas")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the Tipo_Forma_Pago rows of one closing for one user in a new DataSet, not in _Data;
    ''' on empty results or failure it returns Nothing, so callers must test for Nothing and read
    ''' _MsgError. No DISTINCT or grouping is applied, so a payment type appears once per matching
    ''' detail row.
    ''' </summary>
    Public Function CajaTiposAbierta(pEmpID As Integer, pSucID As Integer, pUsuarioID As Integer, pCierreID As Integer) As DataSet
        Try
            'Seleccionamos las formas de pago del cierre de caja
            With New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Tipo_Forma_Pago"))
                .From(New WELVAVEX.AccesoDatos.TFrom("Caja_Cierre_Detalle", "A", True))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pEmpID))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pSucID))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Usuario_ID"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pUsuarioID))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Cierre_ID"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pCierreID))
                If .Open Then
                    If .RowCount > 0 Then
                        Me._Eof = False
                        Me.Clear()
                        Dim rsDatos As New DataSet
                        rsDatos.Tables.Add(.Data)
                        Return rsDatos
                    Else
                        ' Unlike Caja_Corte_X, the empty case here leaves _Cols untouched.
                        Me._Eof = True
                        Me._MsgError = "No hay datos"
                        Return Nothing
                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "CajaTiposAbierta")
                    Me._MsgError = .MSG_Error
                    Return Nothing
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

End Class
