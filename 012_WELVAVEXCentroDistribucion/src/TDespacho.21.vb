' Private helpers that record a dispatch's invoice and read its detail lines, all running on the
' connection held in _Transaccion so that their reads and writes join one transaction.
' Actualiza_Cons_Factura moves _Caja.Col.Factura forward to the last number already in use and
' stores it on the Caja row. Inserta_Facturas_Generadas and Actualizar_Factura_Reparacion then
' write whatever number _Caja.Col.Factura holds when they run, so their result depends on that
' call coming first. ListarDetalle returns the order's detail lines, taking quantities from
' counted entries when the Conteos table has rows and from the ordered quantity otherwise.
' Failures are reported through _MsgError, the shared _Eof flag or the message log, and never
' through an exception.
Imports WELVAVEX.Catalogos
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas

Partial Public Class TDespacho
    Inherits TManagerTable

#Region "Funciones y Procedimientos"

    ''' <summary>
    ''' Adds one row that links the invoice in _Caja.Col to the order in _Cols and to the given
    ''' pre-invoice, with _Subdocumento's Doc_Id stored as Tipo_id. Returns False with _MsgError set
    ''' when the insert fails or throws.
    ''' </summary>
    Private Function Inserta_Facturas_Generadas(ByVal pPreFactura_id As Long) As Boolean
        Try

            Dim _Insert As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            _Insert.Clear()
            _Insert.Table = "Inv_Factura_Generadas_Despacho"
            _Insert.Into("Emp_id", New TValue(_Caja.Col.Emp_Id))
            _Insert.Into("Tipo_id", New TValue(_Subdocumento.Col.Doc_Id))
            _Insert.Into("Suc_id", New TValue(_Caja.Col.Suc_Id))
            _Insert.Into("Caja_id", New TValue(_Caja.Col.Caja_Id))
            _Insert.Into("Factura_id", New TValue(_Caja.Col.Factura))
            ' Now is the clock of the machine running this code, not the database server's.
            _Insert.Into("Factura_Fecha", New TValue(Now))
            ' The branch and order ids come from _Cols, while the company, branch and cash
            ' register come from _Caja, so the two may name different branches.
            _Insert.Into("Suc_id_Pedido", New TValue(_Cols.Suc_Id))
            _Insert.Into("Pedido_id", New TValue(_Cols.Pedido_Id))
            _Insert.Into("PreFactura_id", New TValue(pPreFactura_id))

            If _Insert.Execute = False Then
                _MsgError = _Insert.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stamps the current cash register and invoice number on the Taller_Reparacion rows that carry
    ''' this pre-invoice for the register's company and branch.
    ''' </summary>
    Private Function Actualizar_Factura_Reparacion(ByVal pPreFactura_id As Long) As Boolean
        Try
            Dim _Update As New TUpdate(_Transaccion.Conexion)

            _Update.Table = "Taller_Reparacion"
            _Update.SetValue("Caja_Id", New TValue(_Caja.Col.Caja_Id))
            _Update.SetValue("Factura_id", New TValue(_Caja.Col.Factura))
            _Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Caja.Col.Emp_Id))
            _Update.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Caja.Col.Suc_Id))
            _Update.Where(New TField("Prefactura_Id"), OperadoresFiltros.Igual, New TValue(pPreFactura_id))

            ' Success depends only on Execute, so a pre-invoice that matches no row is not
            ' reported here as an error.
            If _Update.Execute Then
                Return True
            Else
                _MsgError = _Update.MSG_Error
            End If
            Return False
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Advances the invoice number past any numbers already taken, then saves it as Caja_Factura on
    ''' the cash register's own row.
    ''' </summary>
    Private Function Actualiza_Cons_Factura() As Boolean
        Try

            ' This must run before the SetValue below, because it changes _Caja.Col.Factura in
            ' place and the update writes that field.
            Obtener_Siguiente_Factura()

            Dim _Update As New TUpdate(_Transaccion.Conexion)

            _Update.Table = "Caja"
            _Update.SetValue("Caja_Factura", New TValue(_Caja.Col.Factura))
            _Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Caja.Col.Emp_Id))
            _Update.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Caja.Col.Suc_Id))
            _Update.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Caja.Col.Caja_Id))

            If _Update.Execute = False Then
                _MsgError = _Update.MSG_Error
                Return False
            End If

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Steps _Caja.Col.Factura up one at a time while ExistsTicketFactura returns True for the next
    ''' number. For example, starting at 100 with 101 and 102 taken and 103 free, it stops at 102.
    ''' The caller ignores the function's return value and uses the changed field.
    ''' </summary>
    Private Function Obtener_Siguiente_Factura() As Integer

        Do While _Caja.ExistsTicketFactura(_Caja.Col.Factura + 1)
            _Caja.Col.Factura = _Caja.Col.Factura + 1
        Loop

    End Function

    ''' <summary>
    ''' Returns the order's detail as a table named Detalle, or Nothing when there are no rows, when
    ''' a query fails, or when LlenarConteosEntrada fails.
    ''' </summary>
    Private Function ListarDetalle() As DataTable
        Try
            ' Passing 1 here matches the Conteo_Tipo = 1 filter used below. On failure this
            ' returns Nothing without setting _MsgError itself.
            If Not LlenarConteosEntrada(1) Then
                Return Nothing
            End If
            Dim bConteos As Boolean
            Dim dRow As DataRow
            Dim lConteos As String = Nothing
            Dim lConteos_id As String = Nothing
            ' Joins every Conteo_Id into a comma list. Ids 5 and 7 give "5,7," and the TrimEnd
            ' below turns that into "5,7". Both branches of the inner If append the same way.
            If _Data.Tables.Contains("Conteos") Then
                If _Data.Tables("Conteos").Rows.Count >= 1 Then
                    bConteos = True
                    dRow = Nothing
                    For Each dRow In _Data.Tables("Conteos").Rows
                        If lConteos = Nothing Then
                            lConteos = lConteos & dRow("Conteo_Id").ToString & ","
                        Else
                            lConteos = lConteos & dRow("Conteo_Id").ToString & ","
                        End If

                    Next
                    lConteos_id = lConteos.TrimEnd(",")
                End If
            End If
            ' bConteos is True only when the Conteos table exists and has at least one row. In
            ' every other case the ordered quantity is used.
            If bConteos Then
                ' Subquery that sums the counted quantity per company, branch, article and
                ' document over the listed counts of type 1 for this order.
                Dim _Query_Conteo As New TQuery(_Transaccion.Conexion)

                _Query_Conteo.Selected(New TField("", "Emp_id"))
                _Query_Conteo.Selected(New TField("", "Suc_id"))
                _Query_Conteo.Selected(New TField("", "Articulo_Id"))
                _Query_Conteo.Selected(New TField("", "Conteo_Documento"))
                _Query_Conteo.Selected(New TSum(New TField("", "Detalle_Cantidad_Conteo"), "Detalle_Cantidad_Conteo"))
                _Query_Conteo.From(New TFrom("INV_Conteo_Entrada_Detalle"))
                _Query_Conteo.Where(New TField("", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                _Query_Conteo.Where(New TField("", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                _Query_Conteo.Where(New TField("", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(1))
                _Query_Conteo.Where(New TField("", "conteo_documento"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
                ' Lines in state BO are left out of the sum.
                _Query_Conteo.Where(New TField("", "Detalle_Estado"), OperadoresFiltros.Diferente, New TValue("BO"))
                ' The comma list built above goes in as the set for the IN filter on conteo_id.
                _Query_Conteo.Where(New TField("", "conteo_id"), OperadoresFiltros.En, New TConjunto(lConteos_id))
                _Query_Conteo.GroupBy("", "Emp_Id")
                _Query_Conteo.GroupBy("", "Suc_id")
                _Query_Conteo.GroupBy("", "Articulo_Id")
                _Query_Conteo.GroupBy("", "Conteo_Documento")

                ' The inner join matches on Articulo_Id alone, so only detail lines whose article
                ' appears in the counted sums are returned.
                Dim j1_1 As New TJoin(TTipoJoin.Inner, _Query_Conteo, "B")
                j1_1.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))
                ' A left join, so a detail line with no Articulo_Info row still appears, with null
                ' article columns.
                Dim j1_2 As New TJoin(TTipoJoin.Left, "Articulo_Info", "C", True)
                j1_2.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                j1_2.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_id"))


                Dim _Query As New TQuery(_Transaccion.Conexion)

                _Query.Selected(New TField("A", "Emp_Id"))
                _Query.Selected(New TField("A", "Cedi_Id"))
                _Query.Selected(New TField("A", "Suc_Id"))
                _Query.Selected(New TField("A", "Pedido_Id"))
                _Query.Selected(New TField("A", "SubPedido_Id"))
                _Query.Selected(New TField("A", "Detalle_Id"))
                _Query.Selected(New TField("A", "Articulo_Id"))
                _Query.Selected(New TField("C", "Articulo_Nombre"))
                _Query.Selected(New TField("A", "Factura_Id"))
                _Query.Selected(New TField("A", "Detalle_Fecha"))
                _Query.Selected(New TField("A", "Detalle_Bulto"))
                _Query.Selected(New TField("A", "Detalle_Cantidad_Pedida"))
                _Query.Selected(New TField("A", "Detalle_Cantidad_Auditada"))
                _Query.Selected(New TField("A", "Detalle_Costo_Bruto_Ped"))
                _Query.Selected(New TField("A", "Detalle_Descuento_Ped"))
                _Query.Selected(New TField("A", "Detalle_Impuesto_Ped"))
                _Query.Selected(New TField("A", "Detalle_Costo_Neto_Ped"))
                _Query.Selected(New TField("A", "Detalle_Precio_Ped"))
                _Query.Selected(New TField("A.Detalle_Costo_Bruto_Desp Detalle_Costo_Bruto"))
                _Query.Selected(New TField("A.Detalle_Descuento_Desp Detalle_Descuento"))
                _Query.Selected(New TField("A.Detalle_Impuesto_Desp Detalle_Impuesto"))
                _Query.Selected(New TField("A.Detalle_Costo_Neto_Desp Detalle_Costo_Neto"))
                _Query.Selected(New TField("A.Detalle_Precio_Desp"))
                _Query.Selected(New TField("A.Detalle_Estado"))
                _Query.Selected(New TField("C", "Articulo_Decimales"))
                ' Detalle_Cantidad is the counted sum, with 0 when that sum is null.
                _Query.Selected(New TField("", "ISNULL( B.Detalle_Cantidad_Conteo ,0) Detalle_Cantidad"))
                _Query.Selected(New TField("", " '' articulo_nombre"))
                _Query.Selected(New TField("C", "Articulo_Vence"))
                _Query.Selected(New TField("C", "Articulo_Dias_Vence"))
                _Query.Selected(New TField("C", "Articulo_Aplica_Lote"))
                _Query.Selected(New TField("C", "Articulo_Codigo_Principal"))

                _Query.From(New TFrom("inv_despacho_detalle", "A", True))
                _Query.From(j1_1)
                _Query.From(j1_2)

                _Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                _Query.Where(New TField("A", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
                _Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                ' This branch filters by order but not by SubPedido_Id, unlike the branch without
                ' counts.
                _Query.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))

                ' With rows, _Eof is cleared and the table is returned under the name Detalle.
                If _Query.Open Then
                    If _Query.RowCount > 0 Then
                        _Eof = False
                        _Query.Data.TableName = "Detalle"
                        Return _Query.Data
                    Else
                        ' With no rows, _Eof is set, _Cols is reset and execution falls through to
                        ' the final Return Nothing.
                        _Eof = True
                        _MsgError = "No hay detalle"
                        _Cols.Initialize()
                    End If
                Else
                    ' A failed Open is only logged, so _MsgError keeps its earlier value.
                    WELVAVEX.MENSAJES.Save_Msg(Me, _Query.MSG_Error, "ListarDetalle")
                End If

            Else

                ' Without counts, the detail comes straight from inv_despacho_detalle, with
                ' Articulo_Info joined through the WHERE clause.
                Dim _Query As New TQuery(_Transaccion.Conexion)

                _Query.Selected(New TField("A", "Emp_Id"))
                _Query.Selected(New TField("A", "Cedi_Id"))
                _Query.Selected(New TField("A", "Suc_Id"))
                _Query.Selected(New TField("A", "Pedido_Id"))
                _Query.Selected(New TField("A", "SubPedido_Id"))
                _Query.Selected(New TField("A", "Detalle_Id"))
                _Query.Selected(New TField("A", "Articulo_Id"))
                _Query.Selected(New TField("B", "Articulo_Nombre"))
                _Query.Selected(New TField("A", "Caja_Id"))
                _Query.Selected(New TField("A", "Factura_Id"))
                _Query.Selected(New TField("A", "Detalle_Fecha"))
                _Query.Selected(New TField("A", "Detalle_Bulto"))
                ' The ordered quantity appears twice, as Detalle_Cantidad and as
                ' Detalle_Cantidad_Pedida, so callers that read Detalle_Cantidad work in either
                ' branch.
                _Query.Selected(New TField("A", "Detalle_Cantidad_Pedida", "Detalle_Cantidad"))
                _Query.Selected(New TField("A", "Detalle_Cantidad_Pedida", "Detalle_Cantidad_Pedida"))
                _Query.Selected(New TField("A", "Detalle_Cantidad_Auditada"))
                _Query.Selected(New TField("A", "Detalle_Costo_Bruto_Ped"))
                _Query.Selected(New TField("A", "Detalle_Descuento_Ped"))
                _Query.Selected(New TField("A", "Detalle_Impuesto_Ped"))
                _Query.Selected(New TField("A", "Detalle_Costo_Neto_Ped"))
                _Query.Selected(New TField("A", "Detalle_Precio_Ped"))
                _Query.Selected(New TField("A", "Detalle_Costo_Bruto_Desp", "Detalle_Costo_Bruto"))
                _Query.Selected(New TField("A", "Detalle_Descuento_Desp", "Detalle_Descuento"))
                _Query.Selected(New TField("A", "Detalle_Impuesto_Desp", "Detalle_Impuesto"))
                _Query.Selected(New TField("A", "Detalle_Costo_Neto_Desp", "Detalle_Costo_Neto"))
                _Query.Selected(New TField("A", "Detalle_Precio_Desp"))
                _Query.Selected(New TField("A", "Detalle_Estado"))
                _Query.Selected(New TField("B", "Articulo_Decimales"))
                _Query.Selected(New TField("B", "Articulo_Vence"))
                _Query.Selected(New TField("B", "Articulo_Dias_Vence"))
                _Query.Selected(New TField("B", "Articulo_Aplica_Lote"))
                _Query.Selected(New TField("B", "Articulo_Codigo_Principal"))

                _Query.From(New TFrom("inv_despacho_detalle", "A", True))
                _Query.From(New TFrom("Articulo_Info", "B", True))

                _Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                ' Because this join is made in the WHERE clause, detail lines without a matching
                ' Articulo_Info row for the same company and article are dropped.
                _Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                _Query.Where(New TField("A", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
                _Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                _Query.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
                ' Narrows the result to one sub-order, which the counts branch does not do.
                _Query.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))
                _Query.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

                If _Query.Open Then
                    If _Query.RowCount > 0 Then
                        _Eof = False
                        _Query.Data.TableName = "Detalle"
                        Return _Query.Data
                    Else
                        _Eof = True
                        _MsgError = "No hay detalle"
                        _Cols.Initialize()
                    End If
                Else
                    WELVAVEX.MENSAJES.Save_Msg(Me, _Query.MSG_Error, "ListarDetalle")
                End If
            End If
            ' Reached after an empty result or a failed Open in either branch.
            Return Nothing
        Catch ex As Exception
            ' Exceptions are both logged and copied to _MsgError, and the function returns
            ' Nothing.
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function


#End Region

End Class
