' Loads the printable data for a ticket that paid an external service and stores it as a table in
' the class's data set. One query joins the ticket header and its external-service detail with the
' seller, service, query-key, branch and chain tables, filtered by the key currently held in
' _Cols. When a reprint is requested, a second query of the same shape reads the invoice header
' and detail tables, and the two are combined with a union. The function returns True only when
' rows come back, and False when nothing matches or an error occurs; on error it also records the
' message in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Net.Mail
Imports WELVAVEX.InterfazConta
Imports QRCoder
Imports InterfazAPI
Imports InterfazAPI.Emisor
Imports System.Security.Cryptography.X509Certificates

Partial Public Class TFactura
    Inherits TManagerTable

#Region "Eventos"
#End Region

#Region "Atributos"

#End Region

#Region "Metodos"

#Region "Metodos Para Retaguardia"

#Region "Retaguardia"
    ''' <summary>
    ''' pReimpresion chooses which date feeds the Fecha column and whether the invoice-table query
    ''' is added through the union. The result table replaces the current _Data contents only on
    ''' success.
    ''' </summary>
    Function Imprimir_ServicioExterno_BN(pReimpresion As Boolean) As Boolean
        Try
            ' The select list order matters: the reprint query below must keep the same number and
            ' order of columns, so that a union can line them up by position.
            Dim Qv_Factura As New TQuery(_Transaccion.Conexion)

            With Qv_Factura
                .Selected(New TField("TE", "Suc_Id", "Sucursal"))
                .Selected(New TField("TE", "Caja_Id", "Caja"))
                .Selected(New TField("TE", "Factura_Id", "Numero"))
                .Selected(New TField("TE", "Factura_Servicio_Externo", "Documento"))
                .Selected(New TField("TDS", "Autorizador_Id", "Autorizador"))
                .Selected(New TField("TDS", "Servicio_Agencia", "Agencia"))
                .Selected(New TField("TDS", "Servicio_Nombre", "Servicio"))
                ' On reprint the date comes from the header's Factura_Fecha; on a first print it
                ' comes from the detail row's FechaTransaccion.
                If pReimpresion = True Then
                    .Selected(New TField("TE", "Factura_Fecha", "Fecha"))
                Else
                    .Selected(New TField("TDS", "FechaTransaccion", "Fecha"))
                End If
                .Selected(New TField("V", "Vendedor_Id", "IdVendedor"))
                .Selected(New TField("V", "Vendedor_Nombre_Completo", "Vendedor"))
                .Selected(New TField("TDS", "Mensaje", "Documento"))
                .Selected(New TField("TDS", "pReferencia", "Telefono"))
                .Selected(New TField("TDS", "NumAutorizacion", "Llave"))
                .Selected(New TField("TDS", "pMonto", "Monto"))
                .Selected(New TField("SE", "Servicio_Empresa_Servicio_Nombre", "Empresa"))
                .Selected(New TField("SE", "Servicio_Pie_Pagina", "Leyenda"))
                .Selected(New TField("SELC", "Servicio_Llave_Nombre", "Llave_Consulta"))
                .Selected(New TField("TDS", "Servicio_Recibo_Numero", "Numero"))
                .Selected(New TField("TDS", "Servicio_Recibo_Periodo", "Periodo"))
                .Selected(New TField("TDS", "Servicio_Recibo_Vencimiento", "Vencimiento"))
                .Selected(New TField("TDS", "Servicio_Recibo_Cliente", "Cliente"))
                .Selected(New TField("TDS", "Servicio_Recibo_Conceptos_Informativos", "Conceptos_Informativos"))
                .Selected(New TField("TDS", "Servicio_Recibo_Conceptos_Pagos", "Conceptos_Pagos"))
                .Selected(New TField("TDS", "Servicio_Recibo_Moneda", "Moneda"))
                .Selected(New TField("TDS", "Factura_Moneda_Tipo_Cambio", "Tipo_Cambio"))
                .Selected(New TField("C", "Cadena_Nombre", "Cadena_Nombre"))
                .Selected(New TField("C", "Cadena_Cedula_Juridica", "Cadena_Cedula"))
                .Selected(New TField("C", "Cadena_Razon_Social", "Cadena_Razon_Social"))

                ' Joins are written as WHERE equalities rather than explicit JOINs. A ticket
                ' lacking a matching row in any of these seven tables therefore produces no rows,
                ' and the function returns False.
                .From(New TFrom("Ticket_Encabezado", "TE", True))
                .From(New TFrom("Vendedor", "V", True))
                .From(New TFrom("Ticket_Detalle_ServExterno", "TDS", True))
                .From(New TFrom("Servicio_Externo", "SE", True))
                .From(New TFrom("Servicio_Externo_Llave_Consulta", "SELC", True))
                .From(New TFrom("Sucursal", "S", True))
                .From(New TFrom("Cadena", "C", True))

                ' These five filters pin the ticket header to the record key loaded in _Cols:
                ' company, document type, branch, cash register and number.
                .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("TE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("TE", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("TE", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("TE", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

                ' The header carries only the seller id, so the seller's name is fetched by
                ' matching company and Vendedor_Id.
                .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TField("V", "Emp_Id"))
                .Where(New TField("TE", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("V", "Vendedor_Id"))

                ' The detail row shares the header's full five-part key.
                .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TField("TDS", "Emp_Id"))
                .Where(New TField("TE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("TDS", "TipoDoc_Id"))
                .Where(New TField("TE", "Suc_Id"), OperadoresFiltros.Igual, New TField("TDS", "Suc_Id"))
                .Where(New TField("TE", "Caja_Id"), OperadoresFiltros.Igual, New TField("TDS", "Caja_Id"))
                .Where(New TField("TE", "Factura_Id"), OperadoresFiltros.Igual, New TField("TDS", "Factura_Id"))

                ' The service definition is reached through the detail's company, authorizer and
                ' service ids. It supplies the company name and footer legend.
                .Where(New TField("TDS", "Emp_Id"), OperadoresFiltros.Igual, New TField("SE", "Emp_Id"))
                .Where(New TField("TDS", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("SE", "Autorizador_Id"))
                .Where(New TField("TDS", "Servicio_Id"), OperadoresFiltros.Igual, New TField("SE", "Servicio_Id"))


                ' The query-key row needs the same three ids plus the detail's
                ' Servicio_Llave_Consulta value, matched against SELC.Servicio_Llave_Id.
                .Where(New TField("TDS", "Emp_Id"), OperadoresFiltros.Igual, New TField("SELC", "Emp_Id"))
                .Where(New TField("TDS", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("SELC", "Autorizador_Id"))
                .Where(New TField("TDS", "Servicio_Id"), OperadoresFiltros.Igual, New TField("SELC", "Servicio_Id"))
                .Where(New TField("TDS", "Servicio_Llave_Consulta"), OperadoresFiltros.Igual, New TField("SELC", "Servicio_Llave_Id"))


                'NO se si el SELC.servicio_llave_id es el correcto

                .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
                ' The chain's name, legal id and business name are reached through the header's
                ' branch, then the branch's Cadena_Id.
                .Where(New TField("TE", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
                .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("S", "Cadena_Id"), OperadoresFiltros.Igual, New TField("C", "Cadena_Id"))
            End With

            ' A reprint also looks in the invoice tables, because the document may exist there
            ' rather than in the ticket tables.
            If pReimpresion = True Then

                Dim Qv_FacturaAnterior As New TQuery(_Transaccion.Conexion)



                With Qv_FacturaAnterior
                    ' Mirrors the ticket query column for column, with FE and FDS in place of TE
                    ' and TDS. Any column added to or removed from one query must be changed in
                    ' the other at the same position. Here Fecha always comes from
                    ' FDS.FechaTransaccion.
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


                    ' Same seven-table shape as the ticket query, with the invoice header and
                    ' external-service detail tables in place of the ticket ones.
                    .From(New TFrom("Factura_Encabezado", "FE", True))
                    .From(New TFrom("Vendedor", "V", True))
                    .From(New TFrom("Factura_Detalle_ServExterno", "FDS", True))
                    .From(New TFrom("Servicio_Externo", "SE", True))
                    .From(New TFrom("Servicio_Externo_Llave_Consulta", "SELC", True))
                    .From(New TFrom("Sucursal", "S", True))
                    .From(New TFrom("Cadena", "C", True))

                    ' Uses the same _Cols key as the ticket query, so both halves of the union
                    ' look up the same document number.
                    .Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    .Where(New TField("FE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                    .Where(New TField("FE", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                    .Where(New TField("FE", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                    .Where(New TField("FE", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

                    .Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TField("V", "Emp_Id"))
                    .Where(New TField("FE", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("V", "Vendedor_Id"))

                    ' The invoice detail is tied to its header by the full five-part key, as in
                    ' the ticket query.
                    .Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TField("FDS", "Emp_Id"))
                    .Where(New TField("FE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("FDS", "TipoDoc_Id"))
                    .Where(New TField("FE", "Suc_Id"), OperadoresFiltros.Igual, New TField("FDS", "Suc_Id"))
                    .Where(New TField("FE", "Caja_Id"), OperadoresFiltros.Igual, New TField("FDS", "Caja_Id"))
                    .Where(New TField("FE", "Factura_Id"), OperadoresFiltros.Igual, New TField("FDS", "Factura_Id"))


                    ' The service and query-key joins repeat the ticket query's conditions, using
                    ' the invoice detail's ids.
                    .Where(New TField("FDS", "Emp_Id"), OperadoresFiltros.Igual, New TField("SE", "Emp_Id"))
                    .Where(New TField("FDS", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("SE", "Autorizador_Id"))
                    .Where(New TField("FDS", "Servicio_Id"), OperadoresFiltros.Igual, New TField("SE", "Servicio_Id"))



                    .Where(New TField("FDS", "Emp_Id"), OperadoresFiltros.Igual, New TField("SELC", "Emp_Id"))
                    .Where(New TField("FDS", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("SELC", "Autorizador_Id"))
                    .Where(New TField("FDS", "Servicio_Id"), OperadoresFiltros.Igual, New TField("SELC", "Servicio_Id"))
                    .Where(New TField("FDS", "Servicio_Llave_Consulta"), OperadoresFiltros.Igual, New TField("SELC", "Servicio_Llave_Id"))


                    'NO se si el SELC.servicio_llave_id es el correcto


                    .Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
                    ' The chain lookup goes through the invoice header's branch, as in the ticket
                    ' query.
                    .Where(New TField("FE", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
                    .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                    .Where(New TField("S", "Cadena_Id"), OperadoresFiltros.Igual, New TField("C", "Cadena_Id"))
                End With

                ' The union runs both queries on the same transaction connection and returns their
                ' combined rows in one table.
                Dim Qr_Union As New TUnion(_Transaccion.Conexion)
                With Qr_Union
                    ' The ALL option is turned off for this union. If the document appears in both
                    ' sources, the rows come back as the union without ALL returns them.
                    .Aplicar_Union_All = False
                    .AddSql(Qv_Factura)
                    .AddSql(Qv_FacturaAnterior)

                    ' Open reports failure with False and puts its reason in MSG_Error. That
                    ' reason is rethrown so the outer Catch can store it.
                    If .Open Then
                        ' No matching rows is not an error: the function returns False, leaves
                        ' _MsgError untouched and keeps the existing data.
                        If .RowCount > 0 Then
                            ' Clear runs only after rows are found, so an empty or failed lookup
                            ' leaves previously loaded data in place. The new result is then added
                            ' as a table of _Data.
                            Me.Clear()
                            Me._Data.Tables.Add(.Data)
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        Throw New Exception(.MSG_Error)
                    End If

                End With
            Else
                ' A first print reads only the ticket tables, with the same success, empty and
                ' error handling as the union path.
                With Qv_Factura
                    If .Open Then
                        If .RowCount > 0 Then
                            Me.Clear()
                            Me._Data.Tables.Add(.Data)
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        Throw New Exception(.MSG_Error)
                    End If
                End With
            End If

        Catch ex As Exception
            ' Query failures and any other exception end here. Callers can tell an error from a
            ' simple miss only by checking _MsgError, since both return False.
            _MsgError = ex.Message
            Return False
        End Try
    End Function



#End Region


#End Region


#End Region


#Region "Operadores"
#End Region


End Class
