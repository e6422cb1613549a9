' Reads one stored document from a table named by the caller, using two queries that share the
' same key: Emp_Id, Suc_Id, Caja_Id and Factura_Id taken from _Cols, plus the document type passed
' in. The header query puts its result table in _Data and then copies the first row, field by
' field, into _RegFactura. The detail query puts its rows into a new DataSet held by
' _RegFactura.Detalle. Both functions return a Boolean instead of throwing, and leave the reason
' for a False result in _MsgError. _Cols must hold the key values before either query runs.
Partial Public Class TApartadoEncabezado
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Builds a select of the header columns from table pTabla under alias A, with an equality
    ''' filter on each key part, and opens it. Returns True only when the query opens and yields at
    ''' least one row. A failed open leaves _Eof and _Data as they were before the call.
    ''' </summary>
    Private Function Consulta_Encabezado(ByVal pTabla As String, ByVal pTipoDocumento As Integer) As Boolean
        Try
            Dim xSQL As New AccesoDatos.TQuery(_Transaccion.Conexion)
            ' The select list must contain every column that Record_Load_Factura reads, because
            ' that method looks up each value by column name in the returned row.
            xSQL.Selected(New AccesoDatos.TField("A", "Emp_Id"))
            xSQL.Selected(New AccesoDatos.TField("A", "TipoDoc_id"))
            xSQL.Selected(New AccesoDatos.TField("A", "Suc_Id"))
            xSQL.Selected(New AccesoDatos.TField("A", "Caja_Id"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_Id"))
            xSQL.Selected(New AccesoDatos.TField("A", "Tipo_Id"))
            xSQL.Selected(New AccesoDatos.TField("A", "SubDoc_id"))
            xSQL.Selected(New AccesoDatos.TField("A", "Bodega_Id"))
            xSQL.Selected(New AccesoDatos.TField("A", "Cliente_Id"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_Cliente"))
            xSQL.Selected(New AccesoDatos.TField("A", "Operacion_id"))
            xSQL.Selected(New AccesoDatos.TField("A", "Cierre_id"))
            xSQL.Selected(New AccesoDatos.TField("A", "Usuario_Id"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_Usuario"))
            xSQL.Selected(New AccesoDatos.TField("A", "Vendedor_Id"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_Vendedor"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_Fecha"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_Articulos"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_Puntos"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_Costo"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_Exento"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_Exento_Bruto"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_Gravado"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_Gravado_Bruto"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_Subtotal"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_Descuento"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_Impuesto"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_Gasto"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_Total_Sin_Redondeo"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_Redondeo"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_Total"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_Saldo"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_Porc_Desc_Global"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_AcumMonedero"))
            xSQL.Selected(New AccesoDatos.TField("A", "MonederoTarj_id"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_OnLine"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_FP_Efectivo"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_FP_Tarjeta"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_FP_Cheque"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_FP_Monedero"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_FP_NotaCredito"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_FP_Cupon"))
            xSQL.Selected(New AccesoDatos.TField("A", "CF_Tarjeta_Id"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_Nota_Encabezado"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_Nota_Pie"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_Unidad_Simbolo"))
            xSQL.From(New AccesoDatos.TFrom(pTabla, "A", True))
            ' Every key value except the document type comes from _Cols, so the caller sets those
            ' fields before calling; pTipoDocumento is the only key value supplied per call.
            xSQL.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            xSQL.Where(New AccesoDatos.TField("A", "TipoDoc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pTipoDocumento))
            xSQL.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
            xSQL.Where(New AccesoDatos.TField("A", "Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Caja_Id))
            xSQL.Where(New AccesoDatos.TField("A", "Factura_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Factura_Id))
            ' When the query cannot be opened, its own error text is copied to _MsgError.
            If xSQL.Open Then
                If xSQL.RowCount > 0 Then
                    _Eof = False
                    ' Clear is called before the result table is added. Record_Load_Factura then
                    ' reads _Data.Tables(0), so it reads this query's table only if _Data holds no
                    ' other table at that point.
                    Clear()
                    _Data.Tables.Add(xSQL.Data)
                    ' If several rows match the key, only the first is copied into _RegFactura. An
                    ' exception from this call is caught below, after _Eof has already been set to
                    ' False and the table added to _Data.
                    Record_Load_Factura()
                    Return True
                Else
                    ' An empty result is kept apart from a failed open: only this path sets _Eof
                    ' to True, and the failed-open path leaves _Eof unchanged.
                    _Eof = True
                    _MsgError = "No hay datos"
                    Return False
                End If
            Else
                _MsgError = xSQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Any exception, including one raised inside Record_Load_Factura, becomes a False
            ' result with its message in _MsgError.
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Selects the line columns for the same key as Consulta_Encabezado. Unlike the header query,
    ''' it does not touch _Data, _Eof or Clear; its result goes only to _RegFactura.Detalle.
    ''' </summary>
    Private Function Consulta_Detalle(pTabla As String, pTipoDocumento As Integer) As Boolean
        Try
            Dim xSQL As New AccesoDatos.TQuery(_Transaccion.Conexion)
            ' No line value is copied into fields here, so callers read each line from the Detalle
            ' table by column name.
            xSQL.Selected(New AccesoDatos.TField("A", "Emp_Id"))
            xSQL.Selected(New AccesoDatos.TField("A", "TipoDoc_id"))
            xSQL.Selected(New AccesoDatos.TField("A", "Suc_Id"))
            xSQL.Selected(New AccesoDatos.TField("A", "Caja_Id"))
            xSQL.Selected(New AccesoDatos.TField("A", "Factura_Id"))
            xSQL.Selected(New AccesoDatos.TField("A", "Detalle_Id"))
            xSQL.Selected(New AccesoDatos.TField("A", "Articulo_Id"))
            xSQL.Selected(New AccesoDatos.TField("A", "Detalle_Articulo_Nombre", "Articulo_Nombre"))
            xSQL.Selected(New AccesoDatos.TField("A", "Bodega_Id"))
            xSQL.Selected(New AccesoDatos.TField("A", "Detalle_Fecha"))
            xSQL.Selected(New AccesoDatos.TField("A", "Detalle_Cantidad"))
            xSQL.Selected(New AccesoDatos.TField("A", "Detalle_Saldo"))
            xSQL.Selected(New AccesoDatos.TField("A", "Detalle_Costo_Unitario"))
            xSQL.Selected(New AccesoDatos.TField("A", "Detalle_Precio_Unitario"))
            xSQL.Selected(New AccesoDatos.TField("A", "Detalle_Descuento_Monto"))
            xSQL.Selected(New AccesoDatos.TField("A", "Detalle_Descuento_Porc"))
            xSQL.Selected(New AccesoDatos.TField("A", "Detalle_Impuesto_Monto"))
            xSQL.Selected(New AccesoDatos.TField("A", "Detalle_Impuesto_Porc"))
            xSQL.Selected(New AccesoDatos.TField("A", "Detalle_Gasto_Monto"))
            xSQL.Selected(New AccesoDatos.TField("A", "Detalle_Puntaje"))
            xSQL.Selected(New AccesoDatos.TField("A", "Detalle_Total"))
            xSQL.Selected(New AccesoDatos.TField("A", "Detalle_AcumMonedero"))
            xSQL.Selected(New AccesoDatos.TField("A", "Detalle_PorcMonedero"))
            xSQL.Selected(New AccesoDatos.TField("A", "Detalle_Regalo"))
            xSQL.Selected(New AccesoDatos.TField("A", "Detalle_Unidad_Simbolo"))
            xSQL.Selected(New AccesoDatos.TField("A", "Detalle_Peso_Total"))

            xSQL.From(New AccesoDatos.TFrom(pTabla, "A", True))
            xSQL.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            xSQL.Where(New AccesoDatos.TField("A", "TipoDoc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pTipoDocumento))
            xSQL.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
            xSQL.Where(New AccesoDatos.TField("A", "Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Caja_Id))
            xSQL.Where(New AccesoDatos.TField("A", "Factura_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Factura_Id))
            If xSQL.Open Then
                ' A new DataSet replaces any earlier Detalle before the table is added, so lines
                ' from a document read earlier are not mixed in. This happens even when no rows
                ' come back.
                _RegFactura.Detalle = New DataSet
                ' The table is named so that it can be looked up by the name Detalle in the
                ' DataSet, not only by position.
                xSQL.Data.TableName = "Detalle"
                _RegFactura.Detalle.Tables.Add(xSQL.Data)
                ' True means at least one line exists. A document with no lines returns False here
                ' even though the query succeeded: Detalle then holds an empty table and _MsgError
                ' is not changed.
                Return xSQL.RowCount > 0
            Else
                _MsgError = xSQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Resets _RegFactura with Initialize, then copies row 0 of _Data.Tables(0) into it. It expects
    ''' that table to have at least one row, which Consulta_Encabezado checks through RowCount
    ''' before calling. Most properties drop the Factura_ prefix of their column (Factura_Total goes
    ''' to Total), while the id columns keep their names.
    ''' </summary>
    Private Sub Record_Load_Factura()
        _RegFactura.Initialize()
        With _Data.Tables(0).Rows(0)
            ' Each value is assigned as read from the row. A column missing from the select list
            ' makes the Item lookup throw, which Consulta_Encabezado reports through _MsgError.
            _RegFactura.Emp_Id = .Item("Emp_Id")
            _RegFactura.TipoDoc_id = .Item("TipoDoc_id")
            _RegFactura.Suc_Id = .Item("Suc_Id")
            _RegFactura.Caja_Id = .Item("Caja_Id")
            _RegFactura.Factura_Id = .Item("Factura_Id")
            _RegFactura.Tipo_Id = .Item("Tipo_Id")
            _RegFactura.SubDoc_id = .Item("SubDoc_id")
            _RegFactura.Bodega_Id = .Item("Bodega_Id")
            _RegFactura.Cliente_Id = .Item("Cliente_Id")
            _RegFactura.Cliente = .Item("Factura_Cliente")
            _RegFactura.Operacion_id = .Item("Operacion_id")
            _RegFactura.Cierre_id = .Item("Cierre_id")
            _RegFactura.Usuario_Id = .Item("Usuario_Id")
            _RegFactura.Usuario = .Item("Factura_Usuario")
            _RegFactura.Vendedor_Id = .Item("Vendedor_Id")
            _RegFactura.Vendedor = .Item("Factura_Vendedor")
            _RegFactura.Fecha = .Item("Factura_Fecha")
            _RegFactura.Articulos = .Item("Factura_Articulos")
            _RegFactura.Puntos = .Item("Factura_Puntos")
            _RegFactura.Costo = .Item("Factura_Costo")
            _RegFactura.Exento = .Item("Factura_Exento")
            _RegFactura.Exento_Bruto = .Item("Factura_Exento_Bruto")
            _RegFactura.Gravado = .Item("Factura_Gravado")
            _RegFactura.Gravado_Bruto = .Item("Factura_Gravado_Bruto")
            _RegFactura.Subtotal = .Item("Factura_Subtotal")
            _RegFactura.Descuento = .Item("Factura_Descuento")
            _RegFactura.Impuesto = .Item("Factura_Impuesto")
            _RegFactura.Gasto = .Item("Factura_Gasto")
            ' The total before rounding, the rounding amount and the final total are each copied
            ' from their own columns; none is computed from the others here.
            _RegFactura.Total_Sin_Redondeo = .Item("Factura_Total_Sin_Redondeo")
            _RegFactura.Redondeo = .Item("Factura_Redondeo")
            _RegFactura.Total = .Item("Factura_Total")
            _RegFactura.Saldo = .Item("Factura_Saldo")
            _RegFactura.Porc_Desc_Global = .Item("Factura_Porc_Desc_Global")
            _RegFactura.AcumMonedero = .Item("Factura_AcumMonedero")
            _RegFactura.MonederoTarj_id = .Item("MonederoTarj_id")
            _RegFactura.OnLine = .Item("Factura_OnLine")
            ' The amounts paid by each payment method are copied one column at a time. Nothing
            ' here checks that they add up to Total or Saldo.
            _RegFactura.FP_Efectivo = .Item("Factura_FP_Efectivo")
            _RegFactura.FP_Tarjeta = .Item("Factura_FP_Tarjeta")
            _RegFactura.FP_Cheque = .Item("Factura_FP_Cheque")
            _RegFactura.FP_Monedero = .Item("Factura_FP_Monedero")
            _RegFactura.FP_NotaCredito = .Item("Factura_FP_NotaCredito")
            _RegFactura.FP_Cupon = .Item("Factura_FP_Cupon")
            _RegFactura.CF_Tarjeta_Id = .Item("CF_Tarjeta_Id")
            _RegFactura.Nota_Encabezado = .Item("Factura_Nota_Encabezado")
            _RegFactura.Nota_Pie = .Item("Factura_Nota_Pie")
            _RegFactura.Unidad_Simbolo = .Item("Factura_Unidad_Simbolo")
        End With
    End Sub
End Class
