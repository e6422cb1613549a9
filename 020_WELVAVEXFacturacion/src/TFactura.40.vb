' Looks up the printable data for an external-service payment by reading two parallel sources: one
' query over the ticket tables and another over the invoice tables. Both queries use the same keys
' from _Cols and join to the vendor, external service, lookup key, branch and chain tables. They
' are combined in a TUnion, so a match from either source comes back as one result table. On
' success that table is added to _Data. An empty result or any failure returns False, with the
' reason left in _MsgError.
Imports WELVAVEX.Catalogos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Seguridad
Imports WELVAVEX.MENSAJES.Metodos

Partial Public Class TFactura
    Inherits TManagerTable

    ''' <summary>
    ''' Returns True only when at least one row was found and stored. False covers both "no rows"
    ''' and errors, and the caller tells them apart through _MsgError and _Eof, since only the empty
    ''' case sets _Eof.
    ''' </summary>
    Public Function ServExterno_Impresion() As Boolean
        Try

            ' Q1, Q2 and the union share the current transaction's connection, so the lookup runs
            ' on the same connection as the surrounding work.
            Dim Q1 As New TQuery(_Transaccion.Conexion)
            Dim Q2 As New TQuery(_Transaccion.Conexion)
            ' Rs holds both queries. Its Data property is read afterwards as a single table
            ' combining their rows.
            Dim Rs As New TUnion(_Transaccion.Conexion)

            With Q1
                ' The ticket select list sets the column layout of the combined result. Q2 repeats
                ' the same aliases in the same order so that each column lines up across both
                ' halves of the union.
                .Selected(New TField("TE", "Suc_Id", "Sucursal"))
                .Selected(New TField("TE", "Caja_Id", "Caja"))
                .Selected(New TField("TE", "Factura_Id", "Numero"))
                .Selected(New TField("TE", "Factura_Servicio_Externo", "Documento"))
                .Selected(New TField("TDS", "Autorizador_Id", "Autorizador"))
                .Selected(New TField("TDS", "Servicio_Agencia", "Agencia"))
                .Selected(New TField("TDS", "Servicio_Nombre", "Servicio"))
                .Selected(New TField("TDS", "FechaTransaccion", "Fecha"))
                .Selected(New TField("V", "Vendedor_Id", "IdVendedor"))
                .Selected(New TField("V", "Vendedor_Nombre_Completo", "Vendedor"))
                .Selected(New TField("TDS", "Mensaje", "Documento"))
                .Selected(New TField("TDS", "pReferencia", "Telefono"))
                .Selected(New TField("TDS", "NumAutorizacion", "Llave"))
                .Selected(New TField("TDS", "pMonto", "Monto"))
                .Selected(New TField("SE", "Servicio_Empresa_Servicio_Nombre", "Empresa"))
                .Selected(New TField("SE", "Servicio_Pie_Pagina", "Leyenda"))
                .Selected(New TField("SELC", "Servicio_Llave_Nombre", "Llave_Consulta"))

                ' The receipt fields come from the detail row of the external service: number,
                ' period, due date, customer, concept lists, currency and exchange rate.
                .Selected(New TField("TDS", "Servicio_Recibo_Numero", "Numero"))
                .Selected(New TField("TDS", "Servicio_Recibo_Periodo", "Periodo"))
                .Selected(New TField("TDS", "Servicio_Recibo_Vencimiento", "Vencimiento"))
                .Selected(New TField("TDS", "Servicio_Recibo_Cliente", "Cliente"))
                .Selected(New TField("TDS", "Servicio_Recibo_Conceptos_Informativos", "Conceptos_Informativos"))
                .Selected(New TField("TDS", "Servicio_Recibo_Conceptos_Pagos", "Conceptos_Pagos"))
                .Selected(New TField("TDS", "Servicio_Recibo_Moneda", "Moneda"))
                .Selected(New TField("TDS", "Factura_Moneda_Tipo_Cambio", "Tipo_Cambio"))
                ' The chain's name, legal ID and business name come through the branch (S), which
                ' links the ticket's branch to its chain.
                .Selected(New TField("C", "Cadena_Nombre", "Cadena_Nombre"))
                .Selected(New TField("C", "Cadena_Cedula_Juridica", "Cadena_Cedula"))
                .Selected(New TField("C", "Cadena_Razon_Social", "Cadena_Razon_Social"))

                ' Seven tables are listed with no explicit join clause. The equality conditions in
                ' the Where calls below do the work of the joins.
                .From(New TFrom("Ticket_Encabezado", "TE", True))
                .From(New TFrom("Vendedor", "V", True))
                .From(New TFrom("Ticket_Detalle_ServExterno", "TDS", True))
                .From(New TFrom("Servicio_Externo", "SE", True))
                .From(New TFrom("Servicio_Externo_Llave_Consulta", "SELC", True))
                .From(New TFrom("Sucursal", "S", True))
                .From(New TFrom("Cadena", "C", True))

                ' These five filters use the values currently held in _Cols, so _Cols must be
                ' loaded with company, document type, branch, register and invoice number before
                ' the call.
                .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("TE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("TE", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("TE", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                ' The header is matched on its Factura_Servicio_Externo column, not on its own
                ' Factura_Id. _Cols.Factura_Id therefore selects every header that points to that
                ' external-service document.
                .Where(New TField("TE", "Factura_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

                ' Header to vendor. Because every condition is an equality, a header with no
                ' matching vendor row drops out of the result entirely.
                .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TField("V", "Emp_Id"))
                .Where(New TField("TE", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("V", "Vendedor_Id"))

                ' Header to its external-service detail, on all five key columns (company,
                ' document type, branch, register, number). A header without a detail row yields
                ' nothing.
                .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TField("TDS", "Emp_Id"))
                .Where(New TField("TE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("TDS", "TipoDoc_Id"))
                .Where(New TField("TE", "Suc_Id"), OperadoresFiltros.Igual, New TField("TDS", "Suc_Id"))
                .Where(New TField("TE", "Caja_Id"), OperadoresFiltros.Igual, New TField("TDS", "Caja_Id"))
                .Where(New TField("TE", "Factura_Id"), OperadoresFiltros.Igual, New TField("TDS", "Factura_Id"))

                ' Detail to the external service definition, keyed by company, authorizer and
                ' service. The service definition supplies the company name and footer text.
                .Where(New TField("TDS", "Emp_Id"), OperadoresFiltros.Igual, New TField("SE", "Emp_Id"))
                .Where(New TField("TDS", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("SE", "Autorizador_Id"))
                .Where(New TField("TDS", "Servicio_Id"), OperadoresFiltros.Igual, New TField("SE", "Servicio_Id"))

                ' The lookup-key table uses the same three keys plus the detail's
                ' Servicio_Llave_Consulta. The extra key picks the one key name that was used for
                ' the query.
                .Where(New TField("TDS", "Emp_Id"), OperadoresFiltros.Igual, New TField("SELC", "Emp_Id"))
                .Where(New TField("TDS", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("SELC", "Autorizador_Id"))
                .Where(New TField("TDS", "Servicio_Id"), OperadoresFiltros.Igual, New TField("SELC", "Servicio_Id"))
                .Where(New TField("TDS", "Servicio_Llave_Consulta"), OperadoresFiltros.Igual, New TField("SELC", "Servicio_Llave_Id"))

                ' The header's branch row is needed only as the bridge to the chain (C). No
                ' columns of S are selected.
                .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
                .Where(New TField("TE", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
                .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("S", "Cadena_Id"), OperadoresFiltros.Igual, New TField("C", "Cadena_Id"))
            End With

            ' This second select mirrors Q1 line for line, reading the invoice tables instead of
            ' the ticket tables. Any column added to or removed from one select must be mirrored
            ' in the other.
            With Q2
                .Selected(New TField("FE", "Suc_Id", "Sucursal"))
                .Selected(New TField("FE", "Caja_Id", "Caja"))
                .Selected(New TField("FE", "Factura_Id", "Numero"))
                .Selected(New TField("FE", "Factura_Servicio_Externo", "Documento"))
                .Selected(New TField("FDS", "Autorizador_Id", "Autorizador"))
                .Selected(New TField("FDS", "Servicio_Agencia", "Agencia"))
                .Selected(New TField("FDS", "Servicio_Nombre", "Servicio"))
                .Selected(New TField("FDS", "FechaTransaccion", "Fecha"))
                .Selected(New TField("V", "Vendedor_Id", "IdVendedor"))
                .Selected(New TField("V", "Vendedor_Nombre_Completo", "Vendedor"))
                .Selected(New TField("FDS", "Mensaje", "Documento"))
                .Selected(New TField("FDS", "pReferencia", "Telefono"))
                .Selected(New TField("FDS", "NumAutorizacion", "Llave"))
                .Selected(New TField("FDS", "pMonto", "Monto"))
                .Selected(New TField("SE", "Servicio_Empresa_Servicio_Nombre", "Empresa"))
                .Selected(New TField("SE", "Servicio_Pie_Pagina", "Leyenda"))
                .Selected(New TField("SELC", "Servicio_Llave_Nombre", "Llave_Consulta"))

                .Selected(New TField("FDS", "Servicio_Recibo_Numero", "Numero"))
                .Selected(New TField("FDS", "Servicio_Recibo_Periodo", "Periodo"))
                .Selected(New TField("FDS", "Servicio_Recibo_Vencimiento", "Vencimiento"))
                .Selected(New TField("FDS", "Servicio_Recibo_Cliente", "Cliente"))
                .Selected(New TField("FDS", "Servicio_Recibo_Conceptos_Informativos", "Conceptos_Informativos"))
                .Selected(New TField("FDS", "Servicio_Recibo_Conceptos_Pagos", "Conceptos_Pagos"))
                .Selected(New TField("FDS", "Servicio_Recibo_Moneda", "Moneda"))
                .Selected(New TField("FDS", "Factura_Moneda_Tipo_Cambio", "Tipo_Cambio"))
                .Selected(New TField("C", "Cadena_Nombre", "Cadena_Nombre"))
                .Selected(New TField("C", "Cadena_Cedula_Juridica", "Cadena_Cedula"))
                .Selected(New TField("C", "Cadena_Razon_Social", "Cadena_Razon_Social"))

                ' The invoice header and detail tables replace the ticket tables. The joined
                ' tables after them are the same as in Q1.
                .From(New TFrom("Factura_Encabezado", "FE", True))
                .From(New TFrom("Vendedor", "V", True))
                .From(New TFrom("Factura_Detalle_ServExterno", "FDS", True))
                .From(New TFrom("Servicio_Externo", "SE", True))
                .From(New TFrom("Servicio_Externo_Llave_Consulta", "SELC", True))
                .From(New TFrom("Sucursal", "S", True))
                .From(New TFrom("Cadena", "C", True))


                ' These are the same _Cols filters as in Q1, so both halves look for the same
                ' document whichever table it was saved in.
                .Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("FE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("FE", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("FE", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                ' As in Q1, the invoice header is matched through its Factura_Servicio_Externo
                ' column against _Cols.Factura_Id.
                .Where(New TField("FE", "Factura_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

                .Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TField("V", "Emp_Id"))
                .Where(New TField("FE", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("V", "Vendedor_Id"))

                .Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TField("FDS", "Emp_Id"))
                .Where(New TField("FE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("FDS", "TipoDoc_Id"))
                .Where(New TField("FE", "Suc_Id"), OperadoresFiltros.Igual, New TField("FDS", "Suc_Id"))
                .Where(New TField("FE", "Caja_Id"), OperadoresFiltros.Igual, New TField("FDS", "Caja_Id"))
                .Where(New TField("FE", "Factura_Id"), OperadoresFiltros.Igual, New TField("FDS", "Factura_Id"))

                .Where(New TField("FDS", "Emp_Id"), OperadoresFiltros.Igual, New TField("SE", "Emp_Id"))
                .Where(New TField("FDS", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("SE", "Autorizador_Id"))
                .Where(New TField("FDS", "Servicio_Id"), OperadoresFiltros.Igual, New TField("SE", "Servicio_Id"))

                .Where(New TField("FDS", "Emp_Id"), OperadoresFiltros.Igual, New TField("SELC", "Emp_Id"))
                .Where(New TField("FDS", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("SELC", "Autorizador_Id"))
                .Where(New TField("FDS", "Servicio_Id"), OperadoresFiltros.Igual, New TField("SELC", "Servicio_Id"))
                .Where(New TField("FDS", "Servicio_Llave_Consulta"), OperadoresFiltros.Igual, New TField("SELC", "Servicio_Llave_Id"))

                .Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
                .Where(New TField("FE", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
                .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("S", "Cadena_Id"), OperadoresFiltros.Igual, New TField("C", "Cadena_Id"))

            End With
            ' The order of adding puts the ticket query first and the invoice query second within
            ' the union.
            Rs.AddSql(Q1)
            Rs.AddSql(Q2)

            ' A False from Open is turned into an exception below, so an error in opening and an
            ' error in building the query both end in the same Catch handling.
            If Rs.Open() Then
                ' RowCount covers the rows from both queries together. For example, one ticket row
                ' and zero invoice rows gives 1, which counts as success.
                If Rs.RowCount > 0 Then
                    ' Clear runs only when data was found, just before the combined table is added
                    ' to _Data. On the empty path _Data is not touched.
                    Clear()
                    _Data.Tables.Add(Rs.Data)
                    Return True
                Else
                    ' In the empty case the object is marked at end-of-data, and _Cols is reset.
                    ' The keys used for the search are not kept after a miss.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' Rs.MSG_Error carries the union's own error text, which reaches _MsgError and
                ' Save_Msg through the Catch.
                Throw New Exception(Rs.MSG_Error)
            End If

        Catch ex As Exception
            ' Every exception, including a failed Open, is logged with this object and the
            ' exception source. The method then reports it through _MsgError instead of passing it
            ' on.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
