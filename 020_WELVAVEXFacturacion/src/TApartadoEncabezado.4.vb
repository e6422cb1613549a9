' Builds and runs queries through the TQuery builder over layaway headers, their receipts and
' their detail lines, loading each result into the instance's shared _Data set. The public list
' methods share one flow: add selected columns, tables and conditions, call Open, then on success
' set _Eof from the row count, call Clear, add the result table and blank _MsgError. On failure
' they log through Save_Msg, copy the text to _MsgError and return False. The queue check and the
' detail builder take their key from the current _Cols values. The two search lists take theirs
' from a ParamFilter and call _Cols.Initialize after loading.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES


Partial Public Class TApartadoEncabezado
    Inherits TManagerTable

    ''' <summary>
    ''' Finds queue rows in Ticket_Cola_Acumulados whose receipt was applied to the document
    ''' currently in _Cols, so _Cols.Emp_Id, Suc_Id, Caja_Id and Factura_Id must be set first. True
    ''' only means the query ran. Whether any row matched is read from _Eof, so a successful call
    ''' with no matches returns True with _Eof set.
    ''' </summary>
    Public Function List_FactTieneApartadoEnCola() As Boolean
        Try

            ' The query runs on the connection of _Transaccion, so it sees work done in that
            ' transaction.
            Dim Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion())


            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Tipo"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Caja_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Id"))

            ' Both tables are listed with no join clause. The field-to-field Where conditions
            ' below do the joining, so only rows that satisfy them are returned.
            Query.From(New WELVAVEX.AccesoDatos.TFrom("Ticket_Cola_Acumulados", "A", True))
            Query.From(New WELVAVEX.AccesoDatos.TFrom("Recibo", "R", True))


            Query.Where(New WELVAVEX.AccesoDatos.TField("R", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Query.Where(New WELVAVEX.AccesoDatos.TField("R", "Suc_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
            Query.Where(New WELVAVEX.AccesoDatos.TField("R", "Caja_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Caja_Id"))
            ' The queue row stores the receipt number in its Factura_Id column, so R.Recibo_Id is
            ' matched against A.Factura_Id.
            Query.Where(New WELVAVEX.AccesoDatos.TField("R", "Recibo_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Factura_Id"))

            ' These conditions compare the receipt's document columns (Suc_Documento,
            ' Caja_Documento, Documento_Id) with the current _Cols key. Rows are kept only when
            ' they belong to receipts applied to this document.
            Query.Where(New WELVAVEX.AccesoDatos.TField("R", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("R", "Suc_Documento"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("R", "Caja_Documento"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Caja_Id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("R", "Documento_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Factura_Id))


            If Query.Open Then
                ' _Eof is True when RowCount is zero or less, so callers can tell "ran but found
                ' nothing" apart from a failed query.
                _Eof = Query.RowCount <= 0
                ' Clear runs before the new table is added, so what it resets cannot discard this
                ' result.
                Me.Clear()
                _Data.Tables.Add(Query.Data)

                _MsgError = ""

                Return True
            Else
                ' Query failures are logged with the method name as the source, while exceptions
                ' below use ex.Source.
                Save_Msg(Me, Query.MSG_Error, "List_FactTieneApartadoEnCola")
                _MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Search list over Apartado_Encabezado joined to Sucursal to get the branch name. Columns are
    ''' aliased to Sucursal, Caja, Factura, Fecha, Cliente and Monto, the same names
    ''' List_Recibo_Para_Busqueda produces, so both results share those column names.
    ''' </summary>
    Public Function List_Fact_Para_Busqueda(Param As ParamFilter) As Boolean
        Try

            Dim Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion())

            Query.Selected(New WELVAVEX.AccesoDatos.TField("S", "Suc_Id", "Sucursal"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("S", "Suc_Nombre", "Sucursal_Nombre"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "TipoDoc_id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Caja_Id", "Caja"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Id", "Factura"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Fecha", "Fecha"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Cliente", "Cliente"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "CF_Tarjeta_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Total", "Monto"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cliente_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Usuario_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Vendedor_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "PreFactura_id"))

            Query.From(New WELVAVEX.AccesoDatos.TFrom("Sucursal", "S", True))
            Query.From(New WELVAVEX.AccesoDatos.TFrom("Apartado_Encabezado", "A", True))

            Query.Where(New WELVAVEX.AccesoDatos.TField("S", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Query.Where(New WELVAVEX.AccesoDatos.TField("S", "Suc_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))

            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.TipoDocumento))
            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Sucursal))
            ' A Caja of zero or less adds no register filter, so every register of the branch is
            ' searched.
            If Param.Caja > 0 Then Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Caja_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Caja))

            ' TipoFiltro picks one extra filter. A value other than FACTURA, FECHA or TEXT adds
            ' none, and the list covers all documents of that company, type and branch.
            If Param.TipoFiltro = TParam.FACTURA Then
                Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Factura_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.FECHA Then
                Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New WELVAVEX.AccesoDatos.TValue(Param.FechaDesde))
                ' The upper bound is FechaHasta plus one day with a strict less-than. With
                ' FechaHasta at midnight, rows up to just before the next midnight match, so the
                ' whole last day is included. Because AddDays works on the full value, a time part
                ' in FechaHasta moves the bound by that time too.
                Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Factura_Fecha"), OperadoresFiltros.Menor, New WELVAVEX.AccesoDatos.TValue(Param.FechaHasta.AddDays(1)))
            ElseIf Param.TipoFiltro = TParam.TEXT Then
                ' In text mode the date range is used only when the date parts of both dates are
                ' after 1900/01/01. If either date is at or before it, the range is skipped and
                ' only the name condition narrows the list.
                If Param.FechaDesde.Date > CDate("1900/01/01") And Param.FechaHasta.Date > CDate("1900/01/01") Then
                    Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New WELVAVEX.AccesoDatos.TValue(Param.FechaDesde))
                    Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Factura_Fecha"), OperadoresFiltros.Menor, New WELVAVEX.AccesoDatos.TValue(Param.FechaHasta.AddDays(1)))
                End If
                ' The client-name condition passes operator code 6 with Param.Nombre wrapped in a
                ' TConjunto. How it matches is decided inside the query builder.
                Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Factura_Cliente"), 6, New WELVAVEX.AccesoDatos.TConjunto(Param.Nombre))
            End If

            ' Sorted by branch name ascending, then by document number descending, so within each
            ' branch the highest numbers come first.
            Query.OrdenBy(New WELVAVEX.AccesoDatos.TField("S", "Suc_Nombre"), WELVAVEX.AccesoDatos.TipoOrden.Ascendente)
            Query.OrdenBy(New WELVAVEX.AccesoDatos.TField("A", "Factura_Id"), WELVAVEX.AccesoDatos.TipoOrden.Descendente)

            If Query.Open Then
                _Eof = Query.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(Query.Data)

                _MsgError = ""

                ' Only the two search lists call _Cols.Initialize after loading. The queue check
                ' and the detail builder read their key from _Cols, so after a search _Cols must
                ' be set to a document again before calling them.
                _Cols.Initialize()

                Return True
            Else
                Save_Msg(Me, Query.MSG_Error, "List_Fact_Para_Busqueda")
                _MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Search list over Recibo (alias A), joined to Sucursal for the branch name and to the layaway
    ''' header (alias E) the receipt was applied to, which supplies the client name. Recibo_Id is
    ''' aliased as Factura, so results line up with List_Fact_Para_Busqueda.
    ''' </summary>
    Public Function List_Recibo_Para_Busqueda(Param As ParamFilter) As Boolean
        Try

            Dim Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion())

            Query.Selected(New WELVAVEX.AccesoDatos.TField("S", "Suc_Id", "Sucursal"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("S", "Suc_Nombre", "Sucursal_Nombre"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Caja_Id", "Caja"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Recibo_Id", "Factura"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Recibo_Fecha", "Fecha"))

            Query.Selected(New WELVAVEX.AccesoDatos.TField("E", "Factura_Cliente", "Cliente"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Recibo_Total", "Monto"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cliente_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Usuario_Id"))

            Query.From(New WELVAVEX.AccesoDatos.TFrom("Sucursal", "S", True))
            Query.From(New WELVAVEX.AccesoDatos.TFrom("Recibo", "A", True))
            Query.From(New WELVAVEX.AccesoDatos.TFrom("Apartado_Encabezado", "E", True))

            Query.Where(New WELVAVEX.AccesoDatos.TField("S", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Query.Where(New WELVAVEX.AccesoDatos.TField("S", "Suc_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))

            ' Company, branch and register filters apply to the receipt's own Suc_Id and Caja_Id,
            ' not to the branch or register of the document it was applied to.
            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Sucursal))
            If Param.Caja > 0 Then Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Caja_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Caja))

            ' The header join fixes E.TipoDoc_id to TTipoDoc.APARTADO. It then matches E's branch,
            ' register and number to the receipt's Suc_Documento, Caja_Documento and Documento_Id,
            ' so receipts with no matching layaway header are left out of the result.
            Query.Where(New WELVAVEX.AccesoDatos.TField("E", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Query.Where(New WELVAVEX.AccesoDatos.TField("E", "TipoDoc_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(TTipoDoc.APARTADO))
            Query.Where(New WELVAVEX.AccesoDatos.TField("E", "Suc_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Suc_Documento"))
            Query.Where(New WELVAVEX.AccesoDatos.TField("E", "Caja_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Caja_Documento"))
            Query.Where(New WELVAVEX.AccesoDatos.TField("E", "Factura_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Documento_Id"))

            If Param.TipoFiltro = TParam.FACTURA Then
                ' In FACTURA mode Param.Id is compared with the receipt number, not with the
                ' header's document number.
                Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Recibo_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.FECHA Then
                Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Recibo_Fecha"), OperadoresFiltros.MayorOIgual, New WELVAVEX.AccesoDatos.TValue(Param.FechaDesde))
                Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Recibo_Fecha"), OperadoresFiltros.Menor, New WELVAVEX.AccesoDatos.TValue(Param.FechaHasta.AddDays(1)))
            ElseIf Param.TipoFiltro = TParam.TEXT Then
                If Param.FechaDesde.Date > CDate("1900/01/01") And Param.FechaHasta.Date > CDate("1900/01/01") Then
                    Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Recibo_Fecha"), OperadoresFiltros.MayorOIgual, New WELVAVEX.AccesoDatos.TValue(Param.FechaDesde))
                    Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Recibo_Fecha"), OperadoresFiltros.Menor, New WELVAVEX.AccesoDatos.TValue(Param.FechaHasta.AddDays(1)))
                End If
                ' The name filter reads the client from the layaway header, because the receipt
                ' columns selected here hold no client name.
                Query.Where(New WELVAVEX.AccesoDatos.TField("E", "Factura_Cliente"), 6, New WELVAVEX.AccesoDatos.TConjunto(Param.Nombre))
            End If

            Query.OrdenBy(New WELVAVEX.AccesoDatos.TField("S", "Suc_Nombre"), WELVAVEX.AccesoDatos.TipoOrden.Ascendente)
            ' Sorted by branch name, then by receipt number descending.
            Query.OrdenBy(New WELVAVEX.AccesoDatos.TField("A", "Recibo_Id"), WELVAVEX.AccesoDatos.TipoOrden.Descendente)

            If Query.Open Then
                _Eof = Query.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(Query.Data)

                _MsgError = ""

                _Cols.Initialize()

                Return True
            Else
                Save_Msg(Me, Query.MSG_Error, "List_Recibo_Para_Busqueda")
                _MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills a query supplied by the caller with detail columns from the table named by
    ''' pTablaDetalle, aliased A. The query is not opened here: the caller owns it and runs it. Any
    ''' detail table passed in must have every column listed below, or the query fails when the
    ''' caller runs it.
    ''' </summary>
    Private Sub List_Detail_GenerarQuery(pQuery As WELVAVEX.AccesoDatos.TQuery, pTablaDetalle As String)
        pQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
        pQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "TipoDoc_id"))
        pQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
        pQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Caja_Id"))
        pQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Id"))
        pQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Id"))
        pQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
        ' Detalle_Articulo_Nombre is exposed as Articulo_Nombre for consumers of the result.
        pQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Articulo_Nombre", "Articulo_Nombre"))
        pQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Bodega_Id"))
        pQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Fecha"))
        pQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Cantidad"))
        pQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Saldo"))
        pQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Costo_Unitario"))
        pQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Precio_Unitario"))
        pQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Descuento_Monto"))
        pQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Descuento_Porc"))
        pQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Impuesto_Monto"))
        pQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Impuesto_Porc"))
        pQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Gasto_Monto"))
        pQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Puntaje"))
        pQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Total"))
        pQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Costo_Unitario_Dolar"))
        pQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Tipo_Cambio"))
        pQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Tiene_Serie"))
        pQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Unidad_Simbolo"))
        pQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Peso_Total"))
        pQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Precio_Original"))

        pQuery.From(New WELVAVEX.AccesoDatos.TFrom(pTablaDetalle, "A", True))

        ' The full document key comes from _Cols, so _Cols must hold the target document before
        ' this runs.
        pQuery.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
        pQuery.Where(New WELVAVEX.AccesoDatos.TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.TipoDoc_id))
        pQuery.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
        pQuery.Where(New WELVAVEX.AccesoDatos.TField("A", "Caja_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Caja_Id))
        pQuery.Where(New WELVAVEX.AccesoDatos.TField("A", "Factura_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Factura_Id))
        ' Keeps only lines where Detalle_Cantidad minus Detalle_Saldo is greater than zero. For
        ' example, quantity 5 with saldo 2 gives 3 and is kept, while quantity 4 with saldo 4
        ' gives 0 and is dropped.
        pQuery.Where(New WELVAVEX.AccesoDatos.TExpOperation(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Cantidad"), WELVAVEX.AccesoDatos.OperacionExp.Resta, New WELVAVEX.AccesoDatos.TField("A", "Detalle_Saldo")), WELVAVEX.AccesoDatos.OperadoresFiltros.Mayor, New WELVAVEX.AccesoDatos.TValue(0))
    End Sub

End Class
