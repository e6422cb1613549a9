' Reads and writes invoice, status and lot rows for a local boleta, using the open transaction
' connection held in _Transaccion. Batch methods take their input rows from tables already in the
' _Data DataSet, while the lot methods take theirs from the single record _ColsDetalleLote and
' ListBoleta takes its key from _Cols. Every method returns a Boolean instead of throwing; on an
' exception it passes the message to Save_Msg, stores it in _MsgError and returns False. Option
' Strict Off lets untyped DataRow values be compared with numbers and assigned to strings through
' late conversion.
Option Strict Off

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports Welvavex.Parametros

Partial Public Class TBoletaLocal
    Inherits TManagerTable

    ''' <summary>
    ''' Sets Factura_Fecha on Boleta_Local_Fact_Enc for each row of the FacturasFechas table,
    ''' matching on the five-column invoice key. If _Data has no FacturasFechas table, there is
    ''' nothing to update and the method returns True.
    ''' </summary>
    Public Function Modificar_Facturas() As Boolean
        Try
            Dim tUpd As New TUpdate(_Transaccion.Conexion)
            Dim dRow As DataRow

            If _Data.Tables.Contains("FacturasFechas") = False Then Return True

            ' A single TUpdate is reused for all rows. It is cleared after each successful
            ' execute, before the next row sets its table, value and filters.
            For Each dRow In _Data.Tables("FacturasFechas").Rows
                ' Only rows for which Existe_Factura returns True are updated; other rows are
                ' skipped without error.
                If Existe_Factura(dRow) Then
                    tUpd.Table = "Boleta_Local_Fact_Enc"
                    tUpd.SetValue("Factura_Fecha", New TValue(dRow("Fecha")))

                    tUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(dRow("Emp_Id")))
                    tUpd.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(dRow("Suc_Id")))
                    tUpd.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(dRow("Bodega_Id")))
                    tUpd.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(dRow("Boleta_Id")))
                    tUpd.Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(dRow("Factura_Id")))

                    If tUpd.Execute Then
                        tUpd.Clear()
                    Else
                        ' The first failed update stops the loop. Rows already updated earlier in
                        ' the loop are not reverted here.
                        Save_Msg(Me, tUpd.MSG_Error, "Modificar_Facturas")
                        _MsgError = tUpd.MSG_Error
                        Return False
                    End If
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
    ''' Finds invoices from provider pProv_id whose Factura_Id is in the set built from pFactura. An
    ''' invoice counts only if its boleta also has a row in Boleta_Local_Encabezado_Hist, joined on
    ''' the four boleta key columns.
    ''' </summary>
    Public Function Verifica_Facturas_Duplicadas_Proveedor(pProv_id As Integer, pFactura As String) As Boolean
        Try
            Dim tSel As New TQuery(_Transaccion.Conexion)

            tSel.Selected(New TField("A", "Emp_Id"))
            Call tSel.Selected(New TField("A", "Suc_Id"))
            Call tSel.Selected(New TField("A", "Bodega_Id"))
            Call tSel.Selected(New TField("A", "Boleta_Id"))
            Call tSel.Selected(New TField("A", "Factura_Id"))
            Call tSel.Selected(New TField("A", "Prov_Id"))

            tSel.From(New TFrom("Boleta_Local_Fact_Enc", "A", True))
            tSel.From(New TFrom("Boleta_Local_Encabezado_Hist", "B", True))

            tSel.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            tSel.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            tSel.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TField("B", "Bodega_Id"))
            tSel.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TField("B", "Boleta_Id"))
            tSel.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(pProv_id))
            tSel.Where(New TField("A", "Factura_Id"), OperadoresFiltros.En, New TConjuntoString(pFactura))

            ' The query result is added to _Data as table Duplicadas, and the method returns True
            ' even when it holds zero rows. The caller must check that table's row count to learn
            ' whether duplicates exist.
            If tSel.Open Then
                tSel.Data.TableName = "Duplicadas"

                ' DataSet.Tables.Add throws if _Data already has a table named Duplicadas. A
                ' second call on the same _Data therefore ends in the Catch block and returns
                ' False.
                _Data.Tables.Add(tSel.Data)
                Return True
            Else
                Save_Msg(Me, tSel.MSG_Error, "Duplicadas")
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies provider-side totals from the first table of _Data into the Prov_ columns of
    ''' Boleta_Local_Fact_Enc, keyed on the five invoice key columns. A Nothing _Data counts as
    ''' nothing to do and returns True. A _Data with no tables makes Tables(0) throw, so the method
    ''' returns False.
    ''' </summary>
    Public Function Actualizar_Valores_Factura_Proveedor() As Boolean
        Try

            Dim tUpdate As New TUpdate(_Transaccion.Conexion)

            If IsNothing(_Data) = False Then
                For Each DRow As DataRow In _Data.Tables(0).Rows
                    ' Only rows whose Tipo equals 1 are written, and other rows are skipped. Under
                    ' Option Strict Off the comparison converts the stored value late. For
                    ' example, a Tipo of "1" or 1.0 passes, but a DBNull value does not compare
                    ' cleanly.
                    If DRow("Tipo") = 1 Then
                        tUpdate.Table = "Boleta_Local_Fact_Enc"
                        tUpdate.SetValue("Prov_Fecha", New TValue(DRow("Factura_Fecha")))
                        tUpdate.SetValue("Prov_Subtotal_Gravado", New TValue(DRow("St_Grv")))
                        tUpdate.SetValue("Prov_Subtotal_Exento", New TValue(DRow("St_Ext")))
                        tUpdate.SetValue("Prov_Descuento_Gravado", New TValue(DRow("Dsc_Grv")))
                        tUpdate.SetValue("Prov_Descuento_Exento", New TValue(DRow("Dsc_Ext")))
                        tUpdate.SetValue("Prov_Impuesto", New TValue(DRow("Imp")))
                        tUpdate.SetValue("Prov_Total", New TValue(DRow("Total")))
                        tUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(DRow("Emp_Id")))
                        tUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(DRow("Suc_Id")))
                        tUpdate.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(DRow("Boleta_Id")))
                        tUpdate.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(DRow("Bodega_Id")))
                        tUpdate.Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(DRow("Factura_Id")))

                        If tUpdate.Execute() Then
                            tUpdate.Clear()
                        Else
                            ' A failed update is raised as an exception so the shared Catch block
                            ' logs it. Updates done for earlier rows stay executed.
                            Throw New Exception(tUpdate.MSG_Error)
                        End If
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the boleta status in pEstado, looking first in Boleta_Local_Encabezado and then in
    ''' Boleta_Local_Encabezado_Hist, both keyed by the four values in _Cols. The current table wins
    ''' whenever it has a row.
    ''' </summary>
    Public Function ListBoleta(ByRef pEstado As String) As Boolean
        Try

            Dim tSel As New TQuery(_Transaccion.Conexion)

            tSel.Selected(New TField("A", "Boleta_Estado"))

            tSel.From(New TFrom("Boleta_Local_Encabezado", "A", True))

            tSel.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            tSel.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            tSel.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            tSel.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))

            If tSel.Open Then
                If tSel.RowCount > 0 Then
                    pEstado = tSel.Data.Rows(0)("Boleta_Estado")
                    Return True
                Else
                    ' Clearing resets the query so the same TQuery can be rebuilt against the
                    ' history table with identical filters.
                    tSel.Clear()

                    tSel.Selected(New TField("A", "Boleta_Estado"))

                    tSel.From(New TFrom("Boleta_Local_Encabezado_Hist", "A", True))

                    tSel.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    tSel.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                    tSel.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                    tSel.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))

                    If tSel.Open Then
                        If tSel.RowCount > 0 Then
                            pEstado = tSel.Data.Rows(0)("Boleta_Estado")
                            Return True
                        End If
                    Else
                        Throw New Exception(tSel.MSG_Error)
                    End If
                End If
            Else
                Throw New Exception(tSel.MSG_Error)
            End If

            ' This point is reached only when the history query opened but found no row. The
            ' method then returns False and leaves pEstado as the caller passed it, the same
            ' result an error produces, apart from _MsgError.
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one Boleta_Local_Detalle_Lote row from _ColsDetalleLote. The field Numero_Lote goes
    ''' into column Lote_Numero, Cantidad into Lote_Cantidad and FechaVencimiento into
    ''' Lote_Fecha_Vencimiento.
    ''' </summary>
    Public Function Insertar_Detalle_Lote() As Boolean
        Try

            Dim tIns As New TInsert(_Transaccion.Conexion)

            tIns.Table = "Boleta_Local_Detalle_Lote"
            Call tIns.Into("Emp_Id", New TValue(_ColsDetalleLote.Emp_Id))
            Call tIns.Into("Suc_Id", New TValue(_ColsDetalleLote.Suc_Id))
            Call tIns.Into("Bodega_Id", New TValue(_ColsDetalleLote.Bodega_Id))
            Call tIns.Into("Boleta_Id", New TValue(_ColsDetalleLote.Boleta_Id))
            Call tIns.Into("Usuario_Id", New TValue(_ColsDetalleLote.Usuario_Id))
            Call tIns.Into("Articulo_Id", New TValue(_ColsDetalleLote.Articulo_Id))
            Call tIns.Into("Lote_Numero", New TValue(_ColsDetalleLote.Numero_Lote))
            Call tIns.Into("Lote_Cantidad", New TValue(_ColsDetalleLote.Cantidad))
            Call tIns.Into("Lote_Fecha_Vencimiento", New TValue(_ColsDetalleLote.FechaVencimiento))
            Call tIns.Into("Detalle_Existente", New TValue(_ColsDetalleLote.Detalle_Existente))
            ' The update timestamp is the local clock of the machine running this code, taken at
            ' insert time.
            Call tIns.Into("Fecha_Actualizacion", New TValue(Now))

            If tIns.Execute Then
                Return True
            Else
                Throw New Exception(tIns.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insertar_Detalle_Lote")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Changes only the quantity and expiry date of an existing lot row, located by the six-column
    ''' key that ends with Articulo_Id and Lote_Numero. Usuario_Id, Detalle_Existente and
    ''' Fecha_Actualizacion keep their stored values.
    ''' </summary>
    Public Function Modificar_Detalle_Lote() As Boolean
        Try

            Dim tIns As New TUpdate(_Transaccion.Conexion)

            tIns.Table = "Boleta_Local_Detalle_Lote"
            Call tIns.SetValue("Lote_Cantidad", New TValue(_ColsDetalleLote.Cantidad))
            Call tIns.SetValue("Lote_Fecha_Vencimiento", New TValue(_ColsDetalleLote.FechaVencimiento))

            Call tIns.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_ColsDetalleLote.Emp_Id))
            Call tIns.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_ColsDetalleLote.Suc_Id))
            Call tIns.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_ColsDetalleLote.Bodega_Id))
            Call tIns.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_ColsDetalleLote.Boleta_Id))
            Call tIns.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_ColsDetalleLote.Articulo_Id))
            Call tIns.Where(New TField("Lote_Numero"), OperadoresFiltros.Igual, New TValue(_ColsDetalleLote.Numero_Lote))

            If tIns.Execute Then
                Return True
            Else
                Throw New Exception(tIns.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Modificar_Detalle_Lote")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tells whether a lot row with the six-column key in _ColsDetalleLote already exists. This is
    ''' the same key that Modificar_Detalle_Lote and Eliminar_Detalle_Lote filter on. A query error
    ''' also yields False, so only a non-empty _MsgError tells an error apart from a missing row.
    ''' </summary>
    Public Function ListDetalle_Lote() As Boolean
        Try

            Dim tSel As New TQuery(_Transaccion.Conexion)

            tSel.Selected(New TField("A", "Emp_Id"))
            tSel.Selected(New TField("A", "Articulo_Id"))
            tSel.Selected(New TField("A", "Lote_Numero"))

            tSel.From(New TFrom("Boleta_Local_Detalle_Lote", "A", True))

            tSel.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_ColsDetalleLote.Emp_Id))
            tSel.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_ColsDetalleLote.Suc_Id))
            tSel.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_ColsDetalleLote.Bodega_Id))
            tSel.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_ColsDetalleLote.Boleta_Id))
            tSel.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_ColsDetalleLote.Articulo_Id))
            tSel.Where(New TField("Lote_Numero"), OperadoresFiltros.Igual, New TValue(_ColsDetalleLote.Numero_Lote))

            If tSel.Open Then
                ' The selected columns are never read; only whether at least one row matched
                ' decides the result.
                Return tSel.RowCount > 0
            Else
                Throw New Exception(tSel.MSG_Error)
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListDetalle_Lote")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the lot rows matching the six-column key in _ColsDetalleLote. Because every key
    ''' column is filtered, the delete reaches no other article or lot of the boleta.
    ''' </summary>
    Public Function Eliminar_Detalle_Lote() As Boolean
        Try

            Dim tDe As New TDelete(_Transaccion.Conexion)

            tDe.Table = "Boleta_Local_Detalle_Lote"
            Call tDe.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_ColsDetalleLote.Emp_Id))
            Call tDe.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_ColsDetalleLote.Suc_Id))
            Call tDe.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_ColsDetalleLote.Bodega_Id))
            Call tDe.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_ColsDetalleLote.Boleta_Id))
            Call tDe.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_ColsDetalleLote.Articulo_Id))
            Call tDe.Where(New TField("Lote_Numero"), OperadoresFiltros.Igual, New TValue(_ColsDetalleLote.Numero_Lote))

            If tDe.Execute() Then
                Return True
            Else
                Throw New Exception(tDe.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Eliminar_Detalle_Lote")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
