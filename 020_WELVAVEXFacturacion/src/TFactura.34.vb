' Loads extra invoice data into the _Cols.Detalle table collection so an invoice can be reprinted:
' per-tax totals, express-order links and insurer and policy data. Each loader builds a TQuery on
' _Transaccion.Conexion, filtered by the invoice key held in _Cols (Emp_Id, TipoDoc_id, Suc_Id,
' Caja_Id, Factura_Id). It adds the result as a named table only when the query opens and returns
' rows. Each loader returns False and stores the exception text in _MsgError on failure. An empty
' result still returns True, so callers must check Detalle for the table before using it.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Ventas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Cajas
Imports WELVAVEX.Bancos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.ComboDia
Imports WELVAVEX.Impresoras
Imports WELVAVEX.Ld_Parametros
Imports WELVAVEX.Inventario
Imports WELVAVEX.Logica.FE


Imports QRCoder


Partial Public Class TFactura
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Builds one row per company tax, holding the invoice's total for that tax across product
    ''' lines (pTabla) and service lines (pTablaServicio), and adds it to Detalle as table
    ''' "Impuesto".
    ''' </summary>
    Private Function Carga_Impuesto_Reimpresion(ByVal pTabla As String, ByVal pTablaServicio As String) As Boolean
        Dim lResult As Boolean = True
        Try
            ' The inner join keeps only taxes configured in Impuesto_Sucursal for this branch with
            ' Impuesto_Aplica_Venta = 1, so taxes not enabled for sales at the branch never
            ' appear, even if invoice lines carry them.
            Dim lJoin As New TJoin(TTipoJoin.Inner, "Impuesto_Sucursal", "ISu", True)
            With lJoin
                .Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TField("ISu", "Emp_Id"))
                .Where(New TField("I", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("ISu", "Impuesto_Id"))
                .Where(New TField("ISu", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("ISu", "Impuesto_Aplica_Venta"), OperadoresFiltros.Igual, New TValue(1))
            End With

            'Impuesto de detalle
            Dim lQ1 As New TQuery(_Transaccion.Conexion)
            With lQ1
                .Selected(New TField("FDI", "Emp_Id"))
                .Selected(New TField("FDI", "Impuesto_Id"))
                ' Product-line tax is recomputed from price, percentage and quantity rather than
                ' read from a stored amount: price 100, 13 percent, quantity 2 gives (100 * 0.13)
                ' * 2 = 26 for that line, and lines are summed per tax.
                .Selected(New TSum(New TField("(FDI.Impuesto_Precio * (FDI.Impuesto_Porc / 100)) * FDI.Impuesto_Cant"), "Impuesto_Monto"))
                .From(New TFrom(pTabla, "FDI", True))
                .Where(New TField("FDI", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("FDI", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("FDI", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("FDI", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("FDI", "Factura_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
                .GroupBy("FDI", "Emp_Id")
                .GroupBy("FDI", "Impuesto_Id")
            End With

            ' Service lines are summed from their stored Impuesto_Monto, unlike product lines,
            ' which are recomputed.
            Dim lQ2 As New TQuery(_Transaccion.Conexion)
            With lQ2
                .Selected(New TField("FDSI", "Emp_Id"))
                .Selected(New TField("FDSI", "Impuesto_Id"))
                .Selected(New TSum(New TField("FDSI", "Impuesto_Monto"), "Impuesto_Monto"))
                .From(New TFrom(pTablaServicio, "FDSI", True))
                .Where(New TField("FDSI", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("FDSI", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("FDSI", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("FDSI", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("FDSI", "Factura_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
                .GroupBy("FDSI", "Emp_Id")
                .GroupBy("FDSI", "Impuesto_Id")
            End With

            ' Both per-tax subtotals are combined so the outer query can add them together.
            Dim lU As New TUnion(_Transaccion.Conexion)
            With lU
                .AddSql(lQ1)
                .AddSql(lQ2)
            End With

            ' Re-grouping the combined rows by company and tax gives one total per tax: 26 from
            ' products plus 10 from services on the same Impuesto_Id yields a single row of 36.
            Dim lQ3 As New TQuery(_Transaccion.Conexion)
            With lQ3
                .Selected(New TField("Imp", "Emp_Id"))
                .Selected(New TField("Imp", "Impuesto_Id"))
                .Selected(New TSum(New TField("Imp", "Impuesto_Monto"), "Impuesto_Monto"))
                ' Impuesto_Nulo is a constant "0" on every row that has amounts; taxes with no
                ' amounts get no value here through the left join below.
                .Selected(New TValue("0", "Impuesto_Nulo"))
                .From(New TFrom(lU, "Imp"))
                .GroupBy("Imp", "Emp_Id")
                .GroupBy("Imp", "Impuesto_Id")
            End With

            ' The left join keeps every enabled tax even when the invoice has no lines for it, so
            ' the table lists all branch taxes, not just those used.
            Dim lJoin2 As New TJoin(TTipoJoin.Left, lQ3, "FDI")
            With lJoin2
                .Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TField("FDI", "Emp_Id"))
                .Where(New TField("I", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("FDI", "Impuesto_Id"))
            End With

            Dim lQ As New TQuery(_Transaccion.Conexion)
            With lQ
                .Selected(New TField("I", "Impuesto_Id"))
                .Selected(New TField("I", "Impuesto_Nombre"))
                .Selected(New TField("ISu", "Impuesto_Porcentaje"))
                ' Taxes with no matching amounts are reported as 0 instead of null, so the
                ' printout can total the column directly.
                .Selected(New TIsNull(New TField("FDI", "Impuesto_Monto"), New TValue(0), "Impuesto_Monto"))
                .Selected(New TField("FDI", "Impuesto_Nulo"))
                .From(New TFrom("Impuesto", "I", True))
                .From(lJoin)
                .From(lJoin2)
                .Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .OrdenBy(New TField("I", "Impuesto_Id"), TipoOrden.Ascendente)
                ' A failed Open or zero rows adds no table and still returns True.
                If .Open Then
                    If .RowCount > 0 Then
                        .Data.TableName = "Impuesto"
                        _Cols.Detalle.Tables.Add(lQ.Data)
                    End If
                End If
            End With
        Catch ex As Exception
            ' Any exception from the query builder or the table add is reported only through the
            ' False result and _MsgError.
            lResult = False
            _MsgError = ex.Message
        End Try
        Return lResult
    End Function

    ''' <summary>
    ''' Reads the express-invoice link (CC_Id, Orden_Id, Cierre_Id) for the current invoice from
    ''' Exp_Factura_Express into Detalle as table "FacturaExpress".
    ''' </summary>
    Private Function Carga_Factura_Express() As Boolean
        Dim lResult As Boolean = True
        Try
            Dim lQ As New TQuery(_Transaccion.Conexion)
            With lQ
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "TipoDoc_id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Caja_Id"))
                .Selected(New TField("A", "Factura_Id"))
                .Selected(New TField("A", "CC_Id"))
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("A", "Cierre_Id"))
                .From(New TFrom("Exp_Factura_Express", "A", True))
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("A", "Factura_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
                ' Cierre_Id is part of the filter here, unlike the other loaders, so only the link
                ' recorded under the current closing is found.
                .Where(New TField("A", "Cierre_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))
                ' Rows whose CC_Id or Orden_Id is 0 are excluded, so the table only appears when
                ' both ids are set.
                .Where(New TField("A", "CC_Id"), OperadoresFiltros.Diferente, New TValue(0))
                .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Diferente, New TValue(0))
                If .Open Then
                    If .RowCount > 0 Then
                        ' Calling a loader twice on the same Detalle would add a second table with
                        ' the same name; Tables.Add would then throw, and the Catch turns that
                        ' into a False result.
                        .Data.TableName = "FacturaExpress"
                        _Cols.Detalle.Tables.Add(lQ.Data)
                    End If
                End If
            End With
        Catch ex As Exception
            lResult = False
            _MsgError = ex.Message
        End Try
        Return lResult
    End Function

    ''' <summary>
    ''' Loads insurer, policy, affiliate and copay data for the invoice from the table named by
    ''' pTabla into Detalle as table "Aseguradora". It also copies that row's payment-form amounts
    ''' into _Cols.
    ''' </summary>
    Private Function Carga_Aseguradora_Reimpresion(ByVal pTabla As String) As Boolean
        Dim lResult As Boolean = True
        Try
            Dim lQ As New TQuery(_Transaccion.Conexion)
            With lQ
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "TipoDoc_id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Caja_Id"))
                .Selected(New TField("A", "Factura_Id"))
                .Selected(New TField("A", "Aseguradora_Id"))
                .Selected(New TField("A", "Aseguradora_Nombre"))
                .Selected(New TField("A", "Aseguradora_Imprime_Ticket"))
                .Selected(New TField("A", "Aseguradora_Poliza_Id"))
                .Selected(New TField("A", "Poliza_Nombre"))
                .Selected(New TField("A", "Poliza_Numero"))
                .Selected(New TField("A", "Poliza_Porc_Copago"))
                .Selected(New TField("A", "Aseguradora_Poliza_Afiliado_Id"))
                .Selected(New TField("A", "Afiliado_Nombre"))
                .Selected(New TField("A", "Afiliado_Numero_Certificado"))
                .Selected(New TField("A", "Parentesco_Id"))
                .Selected(New TField("A", "Parentesco_Nombre"))
                .Selected(New TField("A", "Poliza_Monto_Copago"))
                .Selected(New TField("A", "Poliza_Monto_Cliente"))
                .Selected(New TField("A", "FP_Efectivo"))
                .Selected(New TField("A", "FP_Tarjeta"))
                .Selected(New TField("A", "FP_Cheque"))
                .Selected(New TField("A", "FP_Monedero"))
                .Selected(New TField("A", "FP_NotaCredito"))
                .Selected(New TField("A", "FP_Cupon"))
                .Selected(New TField("A", "Aseguradora_Monto_Descuento"))
                .Selected(New TField("A", "Deducible"))
                .Selected(New TField("A", "Copago_Cliente"))
                .Selected(New TField("A", "Monto_Cliente"))
                .Selected(New TField("A", "Numero_Reclamo_Interfaz"))
                .Selected(New TField("A", "Codigo_Solicitud"))
                .Selected(New TField("A", "Aseguradora_Imprime_Copago"))
                .Selected(New TField("A", "Poliza_Tipo_Copago"))
                .From(New TFrom(pTabla, "A", True))
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("A", "Factura_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
                ' The table is added to Detalle before the amounts are converted. If a conversion
                ' throws, the table stays in Detalle while the function returns False.
                If .Open Then
                    If .RowCount > 0 Then
                        .Data.TableName = "Aseguradora"
                        _Cols.Detalle.Tables.Add(lQ.Data)
                        ' Only the first row feeds the _Cols payment amounts; other rows remain in
                        ' the Detalle table. CDbl throws on a null column value, which ends the
                        ' copy early and sets _MsgError.
                        _Cols.FP_Efectivo = CDbl(lQ.Data.Rows(0).Item("FP_Efectivo"))
                        _Cols.FP_Tarjeta = CDbl(lQ.Data.Rows(0).Item("FP_Tarjeta"))
                        _Cols.FP_Cheque = CDbl(lQ.Data.Rows(0).Item("FP_Cheque"))
                        _Cols.FP_Monedero = CDbl(lQ.Data.Rows(0).Item("FP_Monedero"))
                        _Cols.FP_NotaCredito = CDbl(lQ.Data.Rows(0).Item("FP_NotaCredito"))
                        _Cols.FP_Cupon = CDbl(lQ.Data.Rows(0).Item("FP_Cupon"))
                    End If
                End If
            End With
        Catch ex As Exception
            ' Amounts assigned before the exception stay in _Cols, so a partial copy is possible
            ' when the result is False.
            lResult = False
            _MsgError = ex.Message
        End Try
        Return lResult
    End Function

End Class
