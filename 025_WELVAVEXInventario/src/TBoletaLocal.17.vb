' Writes the detail lines of a local boleta, rolls their amounts up into its header row, and
' stamps the boleta on the inventory entry counts it uses. All work goes through the connection of
' the current transaction in _Transaccion. The methods share the key columns held in _Cols
' (Emp_Id, Suc_Id, Bodega_Id, Boleta_Id), so Boleta_Id must already be set before any of them
' runs. Insertar_Detalle has to run before Update_Encabezado_Linea, because the header totals are
' sums over the rows already stored in Boleta_Local_Detalle. Each method reports failure the same
' way: it logs through Save_Msg, copies the text into _MsgError and returns False instead of
' throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Seguridad
Imports WELVAVEX.AccesoTablas
Imports System.Data
Imports WELVAVEX.CuentasXCobrar
Imports System.Data.SqlClient
Imports WELVAVEX.Comunicacion
Imports System.Windows.Forms
Imports WELVAVEX.Catalogos
Imports System.Linq
Imports WELVAVEX.Parametros
Partial Public Class TBoletaLocal

    Inherits TManagerTable


    ''' <summary>
    ''' Recomputes the header totals from the stored detail rows of the boleta identified by the
    ''' four keys in _Cols, and writes them together with state GU to Boleta_Local_Encabezado.
    ''' </summary>
    Private Function Update_Encabezado_Linea() As Boolean
        Try
            Dim Qr As New TQuery(Me._Transaccion.Conexion)
            Dim Up As New TUpdate(Me._Transaccion.Conexion)

            ' Per-line tax on the bonus quantity: Detalle_Impuesto times Detalle_Bonificacion when
            ' Detalle_Bonifica_CalcIV is 1, otherwise 0, so only flagged lines contribute to the
            ' ImpuestoBon sum.
            Dim CaseImp As TCase = New TCase(New TField("Detalle_Bonifica_CalcIV"), New TValue(0), "ImpuestoBon")
            CaseImp.AddWhen(New TValue(1), New TExpOperation(New TField("Detalle_Impuesto"), OperacionExp.Mult, New TField("Detalle_Bonificacion")))

            ' Each amount is unit value times scanned quantity, summed over the lines. ISNULL
            ' turns the NULL that SUM gives for a boleta with no lines into 0, so the header gets
            ' zeros rather than NULLs.
            Qr.Selected(New TIsNull(New TSum(New TExpOperation(New TField("Detalle_Costo_Bruto"), OperacionExp.Mult, New TField("Detalle_Cantidad_Scaneo"))), New TValue(0), "Subtotal"))
            Qr.Selected(New TIsNull(New TSum(New TExpOperation(New TField("Detalle_Descuento"), OperacionExp.Mult, New TField("Detalle_Cantidad_Scaneo"))), New TValue(0), "Descuento"))
            Qr.Selected(New TIsNull(New TSum(New TExpOperation(New TField("Detalle_Impuesto"), OperacionExp.Mult, New TField("Detalle_Cantidad_Scaneo"))), New TValue(0), "Impuesto"))
            Qr.Selected(New TIsNull(New TSum(CaseImp), New TValue(0), "ImpuestoBon"))

            Qr.From(New TFrom("Boleta_Local_Detalle", True))
            Qr.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Qr.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
            Qr.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Bodega_Id))
            Qr.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Boleta_Id))

            ' An aggregate query without GROUP BY returns one row even when no detail rows match,
            ' so row 0 is the only row read.
            If Qr.Open AndAlso Qr.RowCount > 0 Then
                Up.Table = "Boleta_Local_Encabezado"

                Up.SetValue("Boleta_Subtotal", New TValue(Qr.Data.Rows(0)("Subtotal")))
                Up.SetValue("Boleta_Descuento", New TValue(Qr.Data.Rows(0)("Descuento")))
                Up.SetValue("Boleta_Impuesto", New TValue(Qr.Data.Rows(0)("Impuesto")))
                ' Total is subtotal minus discount plus tax. For example, 1000 - 100 + 117 gives
                ' 1017. ImpuestoBon does not enter this figure.
                Up.SetValue("Boleta_Total", New TValue(Qr.Data.Rows(0)("Subtotal") - Qr.Data.Rows(0)("Descuento") + Qr.Data.Rows(0)("Impuesto")))

                ' Only the subtotal gets a dollar copy. It is converted from the company's local
                ' currency to its dollar currency through _Moneda_Tipo_Cambio, using that object's
                ' current Col.Monto.
                Up.SetValue("Boleta_Subtotal_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(Me._Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1, _Moneda_Tipo_Cambio.Col.Monto, Qr.Data.Rows(0)("Subtotal"))))

                Up.SetValue("Boleta_Estado", New TValue("GU"))

                ' The update filters on the same four keys as the query, so it touches only this
                ' boleta's header.
                Up.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                Up.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
                Up.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Bodega_Id))
                Up.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Boleta_Id))
            End If

            ' On success the transaction is left open. Committing or rolling back is left to the
            ' caller.
            If Up.Execute Then
                Return True
            Else
                Save_Msg(Me, Up.MSG_Error, "Actualizar_Encabezado")
                Me._MsgError = Up.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Marks the entry-count headers of this order (or of the CEDI pedido) with the boleta id in
    ''' Documento_Aplica_Conteo, limited to the count ids listed in the Conteos table of _Data.
    ''' </summary>
    Private Function Update_Conteos_Detalle(ByVal pTipo As Int16) As Boolean
        Try
            ' Reloads the company, branch, warehouse and order keys from the first Encabezado row.
            ' Boleta_Id is not reloaded here and keeps whatever value _Cols already holds.
            Dim dr As DataRow = Me._Data.Tables("Encabezado").Rows(0)
            Me._Cols.Emp_Id = dr("Emp_Id")
            Me._Cols.Suc_Id = dr("Suc_Id")
            Me._Cols.Bodega_Id = dr("Bodega_Id")
            Me._Cols.Orden_Id = dr("Orden_Id")

            Dim Ids_Conteos As String = Nothing
            Dim w_ids As String = Nothing
            ' Builds a comma-separated id list for the IN filter. For example, rows with Conteo_Id
            ' 5 and 8 give "5,8," and then "5,8" after the trailing comma is trimmed.
            If Me._Data.Tables.Contains("Conteos") AndAlso Me._Data.Tables("Conteos").Rows.Count >= 1 Then
                Dim _row As DataRow = Nothing
                For Each _row In Me._Data.Tables("Conteos").Rows
                    If Ids_Conteos = Nothing Then
                        Ids_Conteos += _row("Conteo_Id").ToString + ","
                    Else
                        Ids_Conteos += _row("Conteo_Id").ToString + ","
                    End If
                Next

                w_ids = Ids_Conteos.TrimEnd(",")
            End If

            Dim Up As New TUpdate(Me._Transaccion.Conexion)
            Up.Table = "INV_Conteo_Entrada_Encabezado"
            Up.SetValue("Documento_Aplica_Conteo", New TValue(Me._Cols.Boleta_Id))
            Up.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Up.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))

            ' A positive _Pedido_Id means the counts were taken against the pedido. In that case
            ' the count document is matched by pedido id and the count type is forced to Cedi,
            ' whatever the caller passed in pTipo.
            If _Pedido_Id > 0 Then
                Up.Where(New TField("conteo_documento"), OperadoresFiltros.Igual, New TValue(_Pedido_Id))

                pTipo = TConteoEntrada.Tipo_Conteo.Cedi
            Else
                ' Otherwise the counts are matched by the order id read from the Encabezado row,
                ' using the caller's pTipo.
                Up.Where(New TField("conteo_documento"), OperadoresFiltros.Igual, New TValue(Me._Cols.Orden_Id))
            End If
            Up.Where(New TField("Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(pTipo))
            ' Limits the update to the ids collected above, passed as a TConjunto for the IN
            ' operator.
            Up.Where(New TField("", "conteo_id"), OperadoresFiltros.En, New TConjunto(w_ids))

            If Up.Execute Then
                Return True
            Else
                Save_Msg(Me, Up.MSG_Error, "INV_Conteo_Entrada_Encabezado")
                Me._MsgError = Up.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts one Boleta_Local_Detalle row for each row of the second table in _Data. Each row
    ''' gets a new Detalle_id, and the inserts stop at the first failure.
    ''' </summary>
    Private Function Insertar_Detalle() As Boolean
        Try
            Dim Insert As New TInsert(Me._Transaccion.Conexion)
            Dim row_Detalle As DataRow
            Dim cm As New TMonedaCambio(Me._Transaccion.Conexion)

            ' The table is taken by position (index 1), not by name, so the detail table must be
            ' the second table in _Data.
            For Each row_Detalle In Me._Data.Tables(1).Rows
                ' A fresh id is taken for every line. The value is also left in _ColsDetalle after
                ' the loop ends.
                Me._ColsDetalle.Detalle_Id = ObtieneProximoRegistro()
                Insert.Table = "Boleta_Local_Detalle"

                Insert.Into("Emp_Id", New TValue(Me._Cols.Emp_Id))
                Insert.Into("Suc_Id", New TValue(Me._Cols.Suc_Id))
                Insert.Into("Bodega_Id", New TValue(Me._Cols.Bodega_Id))
                Insert.Into("Boleta_Id", New TValue(Me._Cols.Boleta_Id))
                Insert.Into("Detalle_id", New TValue(Me._ColsDetalle.Detalle_Id))
                Insert.Into("Detalle_Num_Factura", New TValue(row_Detalle("Detalle_Num_Factura")))
                Insert.Into("Detalle_Art_Nombre", New TValue(row_Detalle("Detalle_Art_Nombre")))
                Insert.Into("Detalle_Tipo_Linea", New TValue(row_Detalle("Detalle_Tipo_Linea")))
                Insert.Into("Articulo_Id", New TValue(row_Detalle("Articulo_Id")))
                Insert.Into("Detalle_Fecha", New TValue(row_Detalle("Detalle_Fecha")))
                Insert.Into("Detalle_Transito", New TValue(row_Detalle("Detalle_Transito")))
                Insert.Into("Detalle_Bulto", New TValue(row_Detalle("Detalle_Bulto")))
                Insert.Into("Detalle_Cantidad_Pedida", New TValue(row_Detalle("Detalle_Cantidad_Pedida")))
                Insert.Into("Detalle_Cantidad_Entrada", New TValue(row_Detalle("Detalle_Cantidad_Entrada")))
                Insert.Into("Detalle_Cantidad_Facturada", New TValue(row_Detalle("Detalle_Cantidad_Facturada")))
                Insert.Into("Detalle_Cantidad_Scaneo", New TValue(row_Detalle("Detalle_Cantidad_Scaneo")))

                Insert.Into("Detalle_Bonificacion", New TValue(row_Detalle("Detalle_Bonificacion")))

                Insert.Into("Detalle_Costo_Bruto", New TValue(row_Detalle("Detalle_Costo_Bruto")))
                Insert.Into("Detalle_Porc_Descuento", New TValue(row_Detalle("Detalle_Porc_Descuento")))
                Insert.Into("Detalle_Descuento", New TValue(row_Detalle("Detalle_Descuento")))
                Insert.Into("Detalle_Costo_Neto", New TValue(row_Detalle("Detalle_Costo_Neto")))
                Insert.Into("Detalle_Porc_Impuesto", New TValue(row_Detalle("Detalle_Porc_Impuesto")))
                Insert.Into("Detalle_Impuesto", New TValue(row_Detalle("Detalle_Impuesto")))
                Insert.Into("Detalle_SubTotal_Bruto", New TValue(row_Detalle("Detalle_SubTotal_Bruto")))

                Insert.Into("Detalle_SubTotal_Neto", New TValue(row_Detalle("Detalle_SubTotal_Neto")))
                Insert.Into("Detalle_Gasto", New TValue(row_Detalle("Detalle_Gasto")))
                Insert.Into("Detalle_Gasto_Externo", New TValue(row_Detalle("Detalle_Gasto_Externo")))
                Insert.Into("Detalle_Total", New TValue(row_Detalle("Detalle_Total")))
                Insert.Into("Detalle_Bonificacion_Monto", New TValue(row_Detalle("Detalle_Bonificacion_Monto")))
                Insert.Into("Detalle_Costo_Promedio_Inv", New TValue(row_Detalle("Detalle_Costo_Promedio_Inv")))
                Insert.Into("Detalle_Ultimo_Costo_Inv", New TValue(row_Detalle("Detalle_Ultimo_Costo_Inv")))
                ' Dollar costs are converted from local to dollar currency. The net cost uses
                ' _Moneda_Tipo_Cambio, while the last inventory cost uses the separate cm
                ' instance, passed _Moneda_Tipo_Cambio's current Col.Monto.
                Insert.Into("Detalle_Costo_Neto_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(Me._Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1, _Moneda_Tipo_Cambio.Col.Monto, row_Detalle("Detalle_Costo_Neto"))))
                Insert.Into("Detalle_Ultimo_Costo_Inv_Dolar", New TValue(cm.Aplica_Cambio(Me._Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1, _Moneda_Tipo_Cambio.Col.Monto, row_Detalle("Detalle_Ultimo_Costo_Inv"))))
                ' Stores the rate value from _Moneda_Tipo_Cambio.Col.Monto with the line, next to
                ' the converted dollar amounts.
                Insert.Into("Detalle_Tipo_Cambio", New TValue(_Moneda_Tipo_Cambio.Col.Monto))

                Insert.Into("Detalle_Factor_Unidades", New TValue(row_Detalle("Detalle_Factor_Unidades")))
                Insert.Into("Detalle_Pedido_Esp", New TValue(row_Detalle("Detalle_Pedido_Esp")))
                Insert.Into("Detalle_Bonifica_CalcIV", New TValue(row_Detalle("Detalle_Bonifica_CalcIV")))
                ' Detalle_Auditado is optional in the source table, so it is written only when the
                ' column exists. Every other column is read unconditionally and must be present.
                If row_Detalle.Table.Columns.Contains("Detalle_Auditado") Then
                    Insert.Into("Detalle_Auditado", New TValue(row_Detalle("Detalle_Auditado")))
                End If
                Insert.Into("Detalle_Bonifica_AfectaCosto", New TValue(row_Detalle("Detalle_Bonifica_AfectaCosto")))
                Insert.Into("Detalle_Costo_Bruto_Orden", New TValue(row_Detalle("Detalle_Costo_Bruto_Orden")))
                Insert.Into("Detalle_Descuento_Orden", New TValue(row_Detalle("Detalle_Descuento_Orden")))
                Insert.Into("Detalle_Impuesto_Orden", New TValue(row_Detalle("Detalle_Impuesto_Orden")))
                Insert.Into("Detalle_Impuesto_Bonifica", New TValue(row_Detalle("Detalle_Impuesto_Bonifica")))

                ' The same TInsert object is reused for every row, so Clear is needed after each
                ' insert. Without it the next row's Into calls would add to the previous column
                ' set. On failure, rows already inserted in this loop remain in the transaction.
                If Insert.Execute Then
                    Insert.Clear()
                Else
                    Save_Msg(Me, Insert.MSG_Error, "Insertar_Detalle")
                    Me._MsgError = Insert.MSG_Error
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
