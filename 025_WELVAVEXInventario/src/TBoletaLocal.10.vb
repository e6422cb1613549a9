' Fills a caller-supplied query that lists, for the boleta currently held in _Cols, the detail
' lines of each linked invoice for one of six kinds: FACT, NOTA, FALT, DEVO, BONI or NOTACOSTO.
' Every kind produces the same output column names, filling the columns a kind does not use with
' zero, so rows of different kinds share one layout. The difference table G comes from the history
' table or the live table depending on _Cols.Estado. The query is only built here, not run.
' Failures are reported by returning False with the message in _MsgError.
Option Strict Off

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TBoletaLocal
    Inherits TManagerTable

#Region " Anexos "

    ''' <summary>
    ''' pQuery is changed in place. pTipo_Id and pTipo are echoed into every row as constant
    ''' columns. Any pTipo outside the six kinds selects no Detalle_Cantidad column, takes the
    ''' general cost columns and adds no extra filter.
    ''' </summary>
    Private Function Generar_Query_Imprime_Facturas(ByRef pQuery As TQuery, ByVal pTipo_Id As Integer, ByVal pTipo As String) As Boolean
        Try
            ' Both expressions scale a per-unit difference by Boleta_Scaneo, for example
            ' Detalle_Dif_Costo 2.5 times Boleta_Scaneo 4 gives Dif_Costo 10. They are built for
            ' every call but selected only in the general cost branch.
            Dim OpG1 As New TExpOperation(New TField("G", "Detalle_Dif_Costo"), OperacionExp.Mult, New TField("G", "Boleta_Scaneo"), "Dif_Costo")
            Dim OpG2 As New TExpOperation(New TField("G", "Detalle_Dif_Bonif_Monto"), OperacionExp.Mult, New TField("G", "Boleta_Scaneo"), "Dif_Bonificacion")

            With pQuery
                .Selected(New TValue(pTipo_Id, "Tipo_Id"))
                .Selected(New TValue(pTipo, "Tipo"))

                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("B", "Suc_Nombre"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("C", "Bodega_Nombre"))
                .Selected(New TField("A", "Boleta_Id"))
                .Selected(New TField("F", "Factura_Numero"))
                ' The invoice key from A is exposed as Detalle_Num_Factura, which is also the
                ' column on F that is matched to A.Factura_Id in the joins below.
                .Selected(New TField("A", "Factura_Id", "Detalle_Num_Factura"))
                .Selected(New TField("A", "Prov_Id"))
                .Selected(New TField("D", "Prov_Nombre"))
                .Selected(New TField("A", "Factura_Fecha"))
                .Selected(New TField("A", "Factura_Fecha_Desc_Financiero"))
                .Selected(New TField("A", "Factura_Porc_Desc_Financiero"))
                .Selected(New TField("A", "Factura_Fecha_Vencimiento"))
                .Selected(New TField("A", "Factura_Scaneo"))
                .Selected(New TField("A", "Factura_Nota"))
                .Selected(New TField("A", "Factura_Faltante"))
                .Selected(New TField("A", "Factura_Devolucion"))
                .Selected(New TField("A", "Factura_Dif_Costo"))
                .Selected(New TField("E", "Articulo_Id"))
                .Selected(New TField("E", "Detalle_Art_Nombre"))

                ' Each kind reads its quantity from a different G column but aliases it as
                ' Detalle_Cantidad, so consumers read a single name regardless of kind.
                Select Case pTipo
                    Case "FACT"
                        .Selected(New TField("G", "Factura_Cantidad", "Detalle_Cantidad"))
                    Case "NOTA"
                        .Selected(New TField("G", "Detalle_Nota", "Detalle_Cantidad"))
                    Case "FALT"
                        .Selected(New TField("G", "Detalle_Faltante", "Detalle_Cantidad"))
                    Case "DEVO"
                        .Selected(New TField("G", "Detalle_Devolucion", "Detalle_Cantidad"))
                    Case "BONI"
                        .Selected(New TField("G", "Boleta_Bonificacion", "Detalle_Cantidad"))
                    Case "NOTACOSTO"
                        .Selected(New TField("G", "Boleta_Cantidad", "Detalle_Cantidad"))
                End Select

                ' A bonus line carries no cost, so cost, subtotal, total and differences are
                ' constant zeros kept only for the shared layout, and only the bonus tax comes
                ' from G.
                If pTipo = "BONI" Then

                    .Selected(New TValue(0, "Detalle_Costo_Bruto"))
                    .Selected(New TValue(0, "Detalle_Descuento"))
                    .Selected(New TValue(0, "Detalle_Costo_Neto"))
                    .Selected(New TField("G", "Boleta_Impuesto_Bonifica", "Detalle_Impuesto"))
                    .Selected(New TValue(0, "Detalle_Subtotal_Neto"))
                    .Selected(New TValue(0, "Detalle_Gasto"))
                    .Selected(New TValue(0, "Detalle_Total"))
                    .Selected(New TValue(0, "Dif_Costo"))
                    .Selected(New TValue(0, "Dif_Bonificacion"))

                Else

                    ' Credit notes on cost take their figures from the note-cost fields of E, with
                    ' the net computed as gross minus discount, for example 100 minus 15 gives
                    ' Detalle_Costo_Neto 85.
                    If pTipo = "NOTACOSTO" Then
                        .Selected(New TField("E", "Detalle_Nota_Costo_Bruto", "Detalle_Costo_Bruto"))
                        .Selected(New TField("E", "Detalle_Nota_Costo_Descuento", "Detalle_Descuento"))
                        .Selected(New TExpOperation(New TField("E", "Detalle_Nota_Costo_Bruto"), OperacionExp.Resta, New TField("E", "Detalle_Nota_Costo_Descuento"), "Detalle_Costo_Neto"))
                        .Selected(New TField("E", "Detalle_Nota_Costo_Impuesto", "Detalle_Impuesto"))
                        .Selected(New TValue(0, "Detalle_Subtotal_Neto"))
                        .Selected(New TValue(0, "Detalle_Gasto"))
                        .Selected(New TValue(0, "Detalle_Total"))
                        .Selected(New TValue(0, "Dif_Costo"))
                        .Selected(New TValue(0, "Dif_Bonificacion"))

                    Else

                        ' In the general branch gross cost and discount come from G while the
                        ' remaining amounts come from the invoice detail E, followed by the two
                        ' scaled differences.
                        .Selected(New TField("G", "Boleta_Costo_Bruto", "Detalle_Costo_Bruto"))
                        .Selected(New TField("G", "Boleta_Descuento", "Detalle_Descuento"))
                        .Selected(New TField("E", "Detalle_Costo_Neto"))
                        .Selected(New TField("E", "Detalle_Impuesto"))
                        .Selected(New TField("E", "Detalle_Subtotal_Neto"))
                        .Selected(New TField("E", "Detalle_Gasto"))
                        .Selected(New TField("E", "Detalle_Total"))
                        .Selected(OpG1)
                        .Selected(OpG2)

                    End If

                End If

                ' Tables are only listed with their aliases here, and every join between them is
                ' expressed as an equality in the Where conditions below.
                .From(New TFrom("Boleta_Local_Fact_Enc", "A", True))
                .From(New TFrom("Sucursal", "B", True))
                .From(New TFrom("Bodega", "C", True))
                .From(New TFrom("Proveedor", "D", True))
                .From(New TFrom("Boleta_Local_Fact_Det", "E", True))
                .From(New TFrom("Boleta_Local_Factura", "F", True))

                ' An Estado of AP reads the differences from the history table, and any other
                ' state reads the live table. Both are aliased G, so the rest of the query is
                ' identical.
                If _Cols.Estado = "AP" Then
                    .From(New TFrom("INV_Entrada_Diferencia_Hist", "G", True))
                Else
                    .From(New TFrom("INV_Entrada_Diferencia", "G", True))
                End If

                ' Only these four conditions bind the query to the current boleta, and every other
                ' condition either joins tables or filters by kind.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                .Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))

                ' Branch, warehouse and supplier names are looked up from A's keys.
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                .Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
                .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("D", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))

                ' Detail lines are tied to A by the full key including the invoice, so each header
                ' row only pairs with its own invoice's articles.
                .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                .Where(New TField("E", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
                .Where(New TField("E", "Boleta_Id"), OperadoresFiltros.Igual, New TField("A", "Boleta_Id"))
                .Where(New TField("E", "Factura_Id"), OperadoresFiltros.Igual, New TField("A", "Factura_Id"))

                ' F is matched through its Detalle_Num_Factura column rather than a Factura_Id
                ' column.
                .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                .Where(New TField("F", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
                .Where(New TField("F", "Boleta_Id"), OperadoresFiltros.Igual, New TField("A", "Boleta_Id"))
                .Where(New TField("F", "Detalle_Num_Factura"), OperadoresFiltros.Igual, New TField("A", "Factura_Id"))

                ' G is joined to F's company, branch and warehouse, which equal A's through the F
                ' conditions above.
                .Where(New TField("G", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
                .Where(New TField("G", "Suc_Id"), OperadoresFiltros.Igual, New TField("F", "Suc_Id"))
                .Where(New TField("G", "Bodega_Id"), OperadoresFiltros.Igual, New TField("F", "Bodega_Id"))

                ' G is further limited to the order in _Cols.Orden_Id and matched per boleta,
                ' article and invoice number, which ties each difference row to one detail line of
                ' E.
                .Where(New TField("G", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
                .Where(New TField("G", "Boleta_Id"), OperadoresFiltros.Igual, New TField("A.Boleta_Id"))
                .Where(New TField("G", "Articulo_Id"), OperadoresFiltros.Igual, New TField("E", "Articulo_Id"))
                .Where(New TField("G", "Factura_Numero"), OperadoresFiltros.Igual, New TField("A", "Factura_Id"))

                ' Every kind except FACT drops rows whose own quantity is zero. BONI also requires
                ' Boleta_Bonifica_CalcIV to be 1. NOTACOSTO drops lines whose note gross minus
                ' discount is zero, for example 50 minus 50.
                Select Case pTipo
                    Case "NOTA"
                        .Where(New TField("G", "Detalle_Nota"), OperadoresFiltros.Diferente, New TValue(0))
                    Case "FALT"
                        .Where(New TField("G", "Detalle_Faltante"), OperadoresFiltros.Diferente, New TValue(0))
                    Case "DEVO"
                        .Where(New TField("G", "Detalle_Devolucion"), OperadoresFiltros.Diferente, New TValue(0))
                    Case "BONI"
                        .Where(New TField("G", "Boleta_Bonificacion"), OperadoresFiltros.Diferente, New TValue(0))
                        .Where(New TField("G", "Boleta_Bonifica_CalcIV"), OperadoresFiltros.Igual, New TValue(1))
                    Case "NOTACOSTO"
                        .Where(New TExpOperation(New TField("E", "Detalle_Nota_Costo_Bruto"), OperacionExp.Resta, New TField("E", "Detalle_Nota_Costo_Descuento")), OperadoresFiltros.Diferente, New TValue(0))
                End Select

            End With

            ' True only means the query was assembled. Nothing has been executed yet.
            Return True

        Catch ex As Exception
            ' The caller must check the False result and read _MsgError, since pQuery may already
            ' hold part of the clauses.
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
