' Queries a receipt's stored differences and invoice totals for printing, lists pending CEDI
' invoices, and runs a stored procedure that generates a CEDI order. Each method builds a TQuery
' or TStoreProcedure on the connection of _Transaccion. The filter keys come from _Cols or from
' parameters. Successful result sets are appended as tables to the shared _Data DataSet, and
' failures are recorded through Save_Msg and _MsgError with a False return. _Cols.Estado decides
' whether history tables or live tables are read, so it must be loaded before either print method
' runs.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Catalogos

Partial Public Class TBoletaLocal
    Inherits TManagerTable

    'Indica la tabla asociada a la clase

    Public Function Imprimir_Diferencias() As Boolean
        ' Returns True only when the difference query opens and yields at least one row, and that
        ' row set is appended to _Data. An empty result sets _MsgError to "No hay diferencias",
        ' and a failed open or an exception is logged through Save_Msg; both return False.
        Try
            Dim LvQuery As New TQuery(_Transaccion.Conexion)
            With LvQuery
                ' Most columns come from alias A; the joined tables supply names, with D for the
                ' branch, E for the warehouse, C for the supplier and B for the invoice number.
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("D", "Suc_Nombre"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("E", "Bodega_Nombre"))
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("A", "Boleta_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Boleta_Art_Nombre"))
                .Selected(New TField("A", "Prov_Id"))
                .Selected(New TField("C", "Prov_Nombre"))
                .Selected(New TField("B", "Detalle_Num_Factura"))
                .Selected(New TField("A", "Orden_Cantidad"))
                .Selected(New TField("A", "Orden_Costo_Neto"))
                .Selected(New TField("A", "Factura_Cantidad"))
                .Selected(New TField("A", "Boleta_Cantidad"))
                .Selected(New TField("A", "Boleta_Costo_Neto"))
                .Selected(New TField("A", "Detalle_Nota"))
                .Selected(New TField("A", "Boleta_Scaneo"))
                .Selected(New TField("A", "Detalle_Faltante"))
                .Selected(New TField("A", "Detalle_Devolucion"))
                ' Both difference amounts are returned already multiplied by Boleta_Scaneo, under
                ' their original column names. For example, a Detalle_Dif_Costo of 2.5 with
                ' Boleta_Scaneo 4 comes out as 10, and a Boleta_Scaneo of 0 yields 0.
                .Selected(New TExpOperation(New TField("A", "Detalle_Dif_Costo"), OperacionExp.Mult,
                                            New TField("A", "Boleta_Scaneo"), "Detalle_Dif_Costo"))
                .Selected(New TExpOperation(New TField("A", "Detalle_Dif_Bonif_Monto"), OperacionExp.Mult,
                                            New TField("A", "Boleta_Scaneo"), "Detalle_Dif_Bonif_Monto"))
                ' When _Cols.Estado is "AP" the differences are read from the _Hist table,
                ' otherwise from the live table; both get alias A, so the rest of the query is the
                ' same.
                If _Cols.Estado = "AP" Then
                    .From(New TFrom("Inv_Entrada_Diferencia_Hist", "A", True))
                Else
                    .From(New TFrom("Inv_Entrada_Diferencia", "A", True))
                End If
                .From(New TFrom("Boleta_Local_Factura", "B", True))
                .From(New TFrom("Proveedor", "C", True))
                .From(New TFrom("Sucursal", "D", True))
                .From(New TFrom("Bodega", "E", True))
                ' The first five conditions pin the rows to this receipt's keys from _Cols and to
                ' the difference type in _TipoDiferencia; the remaining field-to-field conditions
                ' act as inner joins.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                .Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
                .Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(_TipoDiferencia))
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                .Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
                .Where(New TField("B", "Boleta_Id"), OperadoresFiltros.Igual, New TField("A", "Boleta_Id"))
                ' The invoice row in B is matched on A.Factura_Numero, so a difference whose
                ' invoice number has no row in Boleta_Local_Factura is left out of the report.
                .Where(New TField("B", "Detalle_Num_Factura"), OperadoresFiltros.Igual, New TField("A", "Factura_Numero"))
                .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("C", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))
                .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                ' E is joined on D's company and branch, which are already tied to A's, plus A's
                ' warehouse.
                .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))
                .Where(New TField("E", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
            End With
            If LvQuery.Open Then
                If LvQuery.RowCount > 0 Then
                    ' Each successful call appends another table to _Data. DataSet.Tables.Add
                    ' throws if a table with the same name is already there, and the Catch turns
                    ' that into a False return.
                    _Data.Tables.Add(LvQuery.Data)
                    Imprimir_Diferencias = True
                Else
                    _MsgError = "No hay diferencias"
                    Imprimir_Diferencias = False
                End If
            Else
                ' Query errors are logged with the method name as the source and copied to
                ' _MsgError, so the caller can read them after the False return.
                Save_Msg(Me, LvQuery.MSG_Error, "Imprimir_Diferencias")
                _MsgError = LvQuery.MSG_Error
                Imprimir_Diferencias = False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Imprimir_Diferencias = False
        End Try
    End Function

    ''' <summary>
    ''' Follows the same result and error pattern as Imprimir_Diferencias, but returns one row per
    ''' invoice header of the receipt, pairing each Factura_ amount with its Prov_ counterpart.
    ''' </summary>
    Public Function Imprimir_Diferencias_Facturas() As Boolean
        Try
            Dim LvQuery As New TQuery(_Transaccion.Conexion)
            With LvQuery
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("B", "Suc_Nombre"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("C", "Bodega_Nombre"))
                ' Orden_Id is taken from the receipt header E, not from the invoice header A.
                .Selected(New TField("E", "Orden_Id"))
                .Selected(New TField("A", "Boleta_Id"))
                .Selected(New TField("A", "Prov_Id"))
                .Selected(New TField("D", "Prov_Nombre"))
                .Selected(New TField("A", "Factura_Id"))
                .Selected(New TField("A", "Factura_Subtotal_Gravado"))
                .Selected(New TField("A", "Prov_Subtotal_Gravado"))
                .Selected(New TField("A", "Factura_Subtotal_Exento"))
                .Selected(New TField("A", "Prov_Subtotal_Exento"))
                .Selected(New TField("A", "Factura_Descuento_Gravado"))
                .Selected(New TField("A", "Prov_Descuento_Gravado"))
                .Selected(New TField("A", "Factura_Descuento_Exento"))
                .Selected(New TField("A", "Prov_Descuento_Exento"))
                .Selected(New TField("A", "Factura_Impuesto"))
                .Selected(New TField("A", "Prov_Impuesto"))
                .Selected(New TField("A", "Factura_Total"))
                .Selected(New TField("A", "Prov_Total"))
                ' Diferencia is Factura_Total minus Prov_Total. For a total of 1000 against a
                ' supplier total of 950 it is 50, and it goes negative when the supplier total is
                ' higher.
                .Selected(New TExpOperation(New TField("A", "Factura_Total"), OperacionExp.Resta,
                                            New TField("A", "Prov_Total"), "Diferencia"))
                .From(New TFrom("Boleta_Local_Fact_Enc", "A", True))
                .From(New TFrom("Sucursal", "B", True))
                .From(New TFrom("Bodega", "C", True))
                .From(New TFrom("Proveedor", "D", True))
                ' This is the same Estado "AP" switch as in the difference report, here choosing
                ' between the history and live receipt header under alias E; only this join source
                ' changes.
                If _Cols.Estado = "AP" Then
                    .From(New TFrom("Boleta_Local_Encabezado_Hist", "E", True))
                Else
                    .From(New TFrom("Boleta_Local_Encabezado", "E", True))
                End If
                ' Only the receipt keys from _Cols filter the rows here, with no difference-type
                ' condition.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                .Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                .Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
                .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("D", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))
                ' E must have a header row for the same receipt, so invoice headers without one
                ' are not reported.
                .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                .Where(New TField("E", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
                .Where(New TField("E", "Boleta_Id"), OperadoresFiltros.Igual, New TField("A", "Boleta_Id"))

            End With
            If LvQuery.Open Then
                If LvQuery.RowCount > 0 Then
                    _Data.Tables.Add(LvQuery.Data)
                    Imprimir_Diferencias_Facturas = True
                Else
                    _MsgError = "No hay diferencias"
                    Imprimir_Diferencias_Facturas = False
                End If
            Else
                Save_Msg(Me, LvQuery.MSG_Error, "Imprimir_Diferencias_Facturas")
                _MsgError = LvQuery.MSG_Error
                Imprimir_Diferencias_Facturas = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Imprimir_Diferencias_Facturas = False
        End Try

    End Function


    ''' <summary>
    ''' Lists the invoices of the given company and branch whose Factura_Estado is "PE", ordered by
    ''' Factura_Id, with the name for their Cedi_id looked up in Sucursal. Unlike the print methods,
    ''' an empty result returns False without setting _MsgError.
    ''' </summary>
    Public Function ConsultarFacturasCEDI(pEmp_Id As Integer, pSuc_Id As Integer) As Boolean
        Try
            Dim _Qry As New TQuery(_Transaccion.Conexion)
            _Qry.Selected(New TField("A", "Emp_Id"))
            _Qry.Selected(New TField("A", "Suc_Id"))
            _Qry.Selected(New TField("A", "Pedido_Id"))
            _Qry.Selected(New TField("A", "Subpedido_Id"))
            _Qry.Selected(New TField("A", "Factura_Id"))
            _Qry.Selected(New TField("A", "Orden_Id"))
            _Qry.Selected(New TField("A", "Cedi_id"))
            ' The third argument names the output column, so the branch name arrives as
            ' Cedi_Nombre instead of Suc_Nombre.
            _Qry.Selected(New TField("S", "Suc_Nombre", "Cedi_Nombre"))
            _Qry.Selected(New TField("A", "Factura_Estado"))
            _Qry.Selected(New TField("A", "Factura_Subtotal"))
            _Qry.Selected(New TField("A", "Factura_Descuento"))
            _Qry.Selected(New TField("A", "Factura_Impuesto"))
            _Qry.Selected(New TField("A", "Factura_ProntoPago"))
            _Qry.Selected(New TField("A", "Factura_Total"))

            _Qry.From(New TFrom("Sucursal", "S", True))
            _Qry.From(New TFrom("Boleta_Local_Factura_CEDI", "A", True))

            _Qry.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            ' Sucursal rows with Suc_Id 0 are excluded, so an invoice whose Cedi_id is 0 is never
            ' returned.
            _Qry.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))

            _Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            _Qry.Where(New TField("A", "Factura_Estado"), OperadoresFiltros.Igual, New TValue("PE"))
            ' Cedi_id is joined to Sucursal's Suc_id to resolve the name; invoices whose Cedi_id
            ' has no branch row in the same company drop out.
            _Qry.Where(New TField("A", "Cedi_id"), OperadoresFiltros.Igual, New TField("S", "Suc_id"))
            _Qry.OrdenBy(New TField("A", "Factura_Id"), TipoOrden.Ascendente)

            If _Qry.Open() Then
                If _Qry.RowCount > 0 Then
                    ' _Eof is cleared and Clear() is called only when rows were found and before
                    ' the new table is added, so a call that finds no rows leaves the earlier
                    ' state untouched.
                    _Eof = False
                    Clear()
                    ' The table is named "Fact_CEDI" so callers can find it in _Data by name. A
                    ' DataSet rejects duplicate table names, so a repeat call depends on the
                    ' earlier "Fact_CEDI" table no longer being in _Data; otherwise Add throws and
                    ' the Catch returns False.
                    _Qry.Data.TableName = "Fact_CEDI"
                    _Data.Tables.Add(_Qry.Data)
                    ConsultarFacturasCEDI = True
                Else
                    ConsultarFacturasCEDI = False
                End If
            Else
                Save_Msg(Me, _Qry.MSG_Error, "ConsultarFacturasCEDI")
                _MsgError = _Qry.MSG_Error
                ConsultarFacturasCEDI = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ConsultarFacturasCEDI = False
        End Try
    End Function

    ''' <summary>
    ''' Runs INV_Boleta_Loc_CEDI_Gen_Orden for the given company, branch, pPedido and user. It
    ''' stores the Orden_id from the first result row into _Cols.Orden_Id.
    ''' </summary>
    Public Function CreaOrdenCEDI(pEmp_Id As Integer, pSuc_Id As Integer, pPedido As Long, pUsuario_Id As Long) As Boolean
        Try
            Dim _Sp As New TStoreProcedure(_Transaccion.Conexion)
            _Sp.SpName = "INV_Boleta_Loc_CEDI_Gen_Orden"
            ' ResultData is set so the procedure's result rows are read back into _Sp.Data, which
            ' supplies the new order number.
            _Sp.ResultData = True

            ' Parameters are added by position, so this order of company, branch, pPedido and user
            ' must match the procedure's parameter list.
            _Sp.Param(New TValue(pEmp_Id), TTipoParamSP.Input)
            _Sp.Param(New TValue(pSuc_Id), TTipoParamSP.Input)
            _Sp.Param(New TValue(pPedido), TTipoParamSP.Input)
            _Sp.Param(New TValue(pUsuario_Id), TTipoParamSP.Input)

            If _Sp.Execute Then
                ' A successful run that returns no rows still returns True but leaves
                ' _Cols.Orden_Id unchanged. A DBNull Orden_id makes CLng throw, which the Catch
                ' reports as False.
                If _Sp.Data.Rows.Count > 0 Then
                    _Cols.Orden_Id = CLng(_Sp.Data.Rows(0).Item("Orden_id"))
                End If
                CreaOrdenCEDI = True
            Else
                Save_Msg(Me, _Sp.MSG_Error, "CreaOrdenCEDI")
                _MsgError = _Sp.MSG_Error
                CreaOrdenCEDI = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            CreaOrdenCEDI = False
        End Try
    End Function
End Class
