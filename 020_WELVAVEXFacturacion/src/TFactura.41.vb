' Lists the documents paid through one external service authorizer within a date range, as
' tickets, invoices and receipts together, each with its response state, authorization number,
' reference, chain and seller data. A single grouped subquery over
' Autorizador_Servicio_Bitacora_Local is built first. All three branch queries left-join that same
' object, so the log filters apply the same way to every branch. Each branch also inner-joins its
' own external-service detail table for the authorizer, and the three branches are combined in a
' UNION. A non-empty result goes into the class's _Data set. Errors are logged and reported as
' False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas
Imports NReco.PdfGenerator
Imports Neodynamic.WinControls.BarcodeProfessional

Partial Public Class TFactura
    Inherits TManagerTable

    ''' <summary>
    ''' Returns True only when the union returns at least one row. It returns False both for zero
    ''' rows and for any exception, so only the log tells the two apart. Emp_Id, Suc_Id and
    ''' TipoDoc_id come from Me._Cols and must be set before the call. pFiltroBusqueda adds an
    ''' equality filter on pNumero only for "Referencia" or "Documento"; any other value, including
    ''' Nothing, adds no extra filter.
    ''' </summary>
    Public Function Obtiene_Transacciones_ServicioExterno(pFechaDesde As Date, pFechaHasta As Date, pNumero As String, pFiltroBusqueda As String, pAutorizador_Id As Integer) As Boolean
        Try
            ' This query is the derived table aliased ASBL in the ticket, invoice and receipt
            ' joins. Changing it changes all three branches, and the joins there depend on its
            ' Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id and Factura_Id columns.
            Dim SqlTicket As New TQuery(Me._Transaccion.Conexion)
            With SqlTicket
                .Selected(New TField("ASBL", "Emp_Id"))
                .Selected(New TField("ASBL", "TipoDoc_Id"))
                .Selected(New TField("ASBL", "Suc_Id"))
                .Selected(New TField("ASBL", "Caja_Id"))
                .Selected(New TField("ASBL", "Factura_Id"))
                .Selected(New TField("ASBL", "BitacoraLocal_Id"))
                .Selected(New TField("ASBL", "Autorizador_Id"))
                .Selected(New TField("ASBL", "Servicio_Id"))
                .Selected(New TField("ASBL", "Referencia"))
                .Selected(New TField("ASBL", "Servicio_Referencia"))
                .Selected(New TField("ASBL", "Factura_Servicio_Externo"))
                .From(New TFrom("Autorizador_Servicio_Bitacora_Local", "ASBL", True))
                .Where(New TField("ASBL", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                .Where(New TField("ASBL", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
                ' The authorizer is filtered here as well as in each detail join. The log rows and
                ' the detail rows must therefore both belong to pAutorizador_Id for the ASBL
                ' columns to be filled.
                .Where(New TField("ASBL", "Autorizador_Id"), OperadoresFiltros.Igual, New TValue(pAutorizador_Id))
                .Where(New TField("ASBL", "Bitacora_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pFechaDesde))
                ' Adding one day to pFechaHasta and using strict less-than keeps the whole end
                ' day. With pFechaHasta at midnight of day D, a row stamped 18:00 on D passes,
                ' while a row at 00:00 on D+1 does not. The same pattern is used for each branch's
                ' document date.
                .Where(New TField("ASBL", "Bitacora_Fecha"), OperadoresFiltros.Menor, New TValue(pFechaHasta.AddDays(1)))
                .Where(New TField("ASBL", "Estado"), OperadoresFiltros.Diferente, New TValue("TE"))
                .Where(New TField("ASBL", "Servicio_Proceso"), OperadoresFiltros.Igual, New TValue("PAG"))
                ' The group list is every selected column, so each distinct log combination
                ' becomes one row. This also lets Count(Estado) be checked per combination.
                .GroupBy("ASBL", "Emp_Id")
                .GroupBy("ASBL", "TipoDoc_Id")
                .GroupBy("ASBL", "Suc_Id")
                .GroupBy("ASBL", "Caja_Id")
                .GroupBy("ASBL", "Factura_Id")
                .GroupBy("ASBL", "BitacoraLocal_Id")
                .GroupBy("ASBL", "Autorizador_Id")
                .GroupBy("ASBL", "Servicio_Id")
                .GroupBy("ASBL", "Referencia")
                .GroupBy("ASBL", "Servicio_Referencia")
                ' The text of this last GroupBy also carries a having condition, placed after the
                ' group list. It keeps only groups with TipoDoc_Id 1 or 3 and at least three log
                ' rows that passed the filters above and have a non-null Estado. A combination
                ' with two qualifying rows is dropped, and its documents get null ASBL columns
                ' through the left joins.
                .GroupBy("ASBL", "Factura_Servicio_Externo having TipoDoc_Id in (1,3) and Count(Estado) >= 3")
            End With

            ' The Estado column is a CASE on the ticket detail's response code, with null replaced
            ' by "99". A null code becomes "99" and shows "Pendiente de Confirmación". "00", "0"
            ' and "200" give "Exitosa", and "51" gives "Error". Any other code, such as "05",
            ' falls to the default "Fallida".
            Dim CaseTicket As New TCase(
                New TIsNull(New TField("TDSE", "rCodigoRespuesta"), New TValue("99")),
                New TValue("Fallida"),
                "Estado"
            )

            With CaseTicket
                .AddWhen(New TValue("00"), New TValue("Exitosa"))
                .AddWhen(New TValue("0"), New TValue("Exitosa"))
                .AddWhen(New TValue("200"), New TValue("Exitosa"))
                .AddWhen(New TValue("51"), New TValue("Error"))
                .AddWhen(New TValue("99"), New TValue("Pendiente de Confirmación"))
            End With

            ' Transaccion is "AP" when the text-cast Factura_Devolucion id is null and "AN"
            ' otherwise.
            Dim CaseFactura As New TCase(
                New TIsNull(New TCast(New TField("FD", "Factura_Id"), TypeField.Varchar), New TValue("AP")),
                New TValue("AN"),
                "Transaccion"
            )

            With CaseFactura
                .AddWhen(New TValue("AP"), New TValue("AP"))
            End With

            Dim JoinSucursalTicket As New TJoin(TTipoJoin.Left, "Sucursal", "S", True)
            With JoinSucursalTicket
                .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
                .Where(New TField("TE", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            End With

            ' Cadena is reached through Sucursal's Cadena_Id, so this join refers to alias S and
            ' must follow JoinSucursalTicket in the From list.
            Dim JoinCadenaTicket As New TJoin(TTipoJoin.Left, "Cadena", "C", True)
            With JoinCadenaTicket
                .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("S", "Cadena_Id"), OperadoresFiltros.Igual, New TField("C", "Cadena_Id"))
            End With

            Dim JoinVendedorTicket As New TJoin(TTipoJoin.Left, "Vendedor", "V", True)
            With JoinVendedorTicket
                .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TField("V", "Emp_Id"))
                .Where(New TField("TE", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("V", "Vendedor_Id"))
            End With

            ' This is a left join to the grouped subquery on the full five-part document key. A
            ' ticket with no qualifying log group is still listed, with its Bitacora,
            ' Servicio_Externo and Servicio_Referencia columns null.
            Dim JoinAutorizadorServicioTicket As New TJoin(TTipoJoin.Left, SqlTicket, "ASBL")
            With JoinAutorizadorServicioTicket
                .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TField("ASBL", "Emp_Id"))
                .Where(New TField("TE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("ASBL", "TipoDoc_Id"))
                .Where(New TField("TE", "Suc_Id"), OperadoresFiltros.Igual, New TField("ASBL", "Suc_Id"))
                .Where(New TField("TE", "Caja_Id"), OperadoresFiltros.Igual, New TField("ASBL", "Caja_Id"))
                .Where(New TField("TE", "Factura_Id"), OperadoresFiltros.Igual, New TField("ASBL", "Factura_Id"))
            End With

            ' This inner join is what limits the ticket branch to tickets that have detail rows
            ' for pAutorizador_Id. A ticket with several such rows yields several rows; Distinct
            ' only merges rows that are identical in every column.
            Dim JoinTicketDetalleServicioExterno As New TJoin(TTipoJoin.Inner, "Ticket_Detalle_ServExterno", "TDSE", True)
            With JoinTicketDetalleServicioExterno
                .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TField("TDSE", "Emp_Id"))
                .Where(New TField("TE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("TDSE", "TipoDoc_Id"))
                .Where(New TField("TE", "Suc_Id"), OperadoresFiltros.Igual, New TField("TDSE", "Suc_Id"))
                .Where(New TField("TE", "Caja_Id"), OperadoresFiltros.Igual, New TField("TDSE", "Caja_Id"))
                .Where(New TField("TE", "Factura_Id"), OperadoresFiltros.Igual, New TField("TDSE", "Factura_Id"))
                .Where(New TField("TDSE", "Autorizador_Id"), OperadoresFiltros.Igual, New TValue(pAutorizador_Id))
            End With

            ' Left join: a ticket is returned with or without a matching Factura_Devolucion row.
            ' The receipt query has no such join.
            Dim JoinFacturaDevolucion As New TJoin(TTipoJoin.Left, "Factura_Devolucion", "FD", True)
            With JoinFacturaDevolucion
                .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TField("FD", "Emp_Id"))
                .Where(New TField("TE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("FD", "TipoDoc_Factura"))
                .Where(New TField("TE", "Suc_Id"), OperadoresFiltros.Igual, New TField("FD", "Suc_Factura"))
                .Where(New TField("TE", "Caja_Id"), OperadoresFiltros.Igual, New TField("FD", "Caja_Factura"))
                .Where(New TField("TE", "Factura_Id"), OperadoresFiltros.Igual, New TField("FD", "Factura_Id"))
            End With

            ' In the ticket branch, each ISNULL prefers the detail value and falls back to the
            ' header. Caja and Documento always equal the header values, because the inner join
            ' makes them equal. Only Fecha and Monto can really differ, when the detail columns
            ' are null.
            Dim sqlExt As New TQuery(Me._Transaccion.Conexion)
            With sqlExt
                .Distinct = True
                .Selected(New TIsNull(New TField("TDSE", "Caja_Id"), New TField("TE", "Caja_Id"), "Caja"))
                .Selected(New TIsNull(New TField("TDSE", "Factura_Id"), New TField("TE", "Factura_Id"), "Documento"))
                .Selected(New TIsNull(New TField("TDSE", "FechaTransaccion"), New TField("TE", "Factura_Fecha"), "Fecha"))
                .Selected(New TIsNull(New TField("TDSE", "pMonto"), New TField("TE", "Factura_Total"), "Monto"))
                .Selected(CaseTicket)
                ' A null authorization number becomes an empty string rather than null, so
                ' consumers of the Autorizacion column never see null from any branch.
                .Selected(New TIsNull(New TField("TDSE", "NumAutorizacion"), New TValue(""), "Autorizacion"))
                ' When the detail row's authorizer is null, the value falls back to the log
                ' group's authorizer. That can also be null if no log group matched.
                .Selected(New TIsNull(New TField("TDSE", "Autorizador_Id"), New TField("ASBL", "Autorizador_Id"), "Autorizador"))
                .Selected(New TIsNull(New TField("TDSE", "Servicio_Id"), New TField("ASBL", "Servicio_Id"), "Servicio"))
                .Selected(New TIsNull(New TField("TDSE", "pReferencia"), New TField("ASBL", "Referencia"), "Referencia"))
                .Selected(New TField("ASBL", "BitacoraLocal_Id", "Bitacora"))
                .Selected(New TField("ASBL", "Factura_Servicio_Externo", "Servicio_Externo"))
                .Selected(CaseFactura)
                ' The ticket branch labels itself "Factura", the same as the invoice branch. Tabla
                ' therefore separates only receipts, labelled "Recibo", from the other two.
                .Selected(New TValue("Factura", "Tabla"))
                .Selected(New TValue("Linea", "Ambiente"))
                ' Both arguments name the same column, so this yields ASBL.Servicio_Referencia
                ' unchanged, null included. The receipt branch is the only one that prefers a
                ' detail-table value here.
                .Selected(New TIsNull(New TField("ASBL", "Servicio_Referencia"), New TField("ASBL", "Servicio_Referencia"), "Servicio_Referencia"))
                .Selected(New TField("C", "Cadena_Nombre", "Cadena_Nombre"))
                .Selected(New TField("C", "Cadena_Cedula_Juridica", "Cadena_Cedula"))
                .Selected(New TField("C", "Cadena_Razon_Social", "Cadena_Razon_Social"))
                .Selected(New TField("V", "Vendedor_Id", "Vendedor"))
                .Selected(New TField("V", "Vendedor_Nombre_Completo", "Vendedor_Nombre"))
                ' The header table is the base of the join chain. The joins are listed in order:
                ' Sucursal before Cadena, which depends on S, and the detail and return joins
                ' last.
                .From(New TFrom("Ticket_Encabezado", "TE", True))
                .From(JoinSucursalTicket)
                .From(JoinCadenaTicket)
                .From(JoinVendedorTicket)
                .From(JoinAutorizadorServicioTicket)
                .From(JoinTicketDetalleServicioExterno)
                .From(JoinFacturaDevolucion)
                .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                ' TipoDoc_id comes from the current columns. The ticket branch and the invoice
                ' branch both filter on the same document type value.
                .Where(New TField("TE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.TipoDoc_id))
                .Where(New TField("TE", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
                .Where(New TField("TE", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pFechaDesde))
                .Where(New TField("TE", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(pFechaHasta.AddDays(1)))

                ' A "Referencia" search compares against ASBL.Referencia, not against the detail
                ' table's pReferencia. Because the comparison sits in the outer where, it also
                ' drops every ticket with no matching log group, which turns the left join into an
                ' inner one for that search.
                Select Case pFiltroBusqueda
                    Case "Referencia"
                        .Where(New TField("ASBL", "Referencia"), OperadoresFiltros.Igual, New TValue(pNumero))
                    Case "Documento"
                        ' A "Documento" search matches the ticket header's external service
                        ' number, so it works even when no log group exists.
                        .Where(New TField("TE", "Factura_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(pNumero))
                End Select
            End With

            ' The invoice branch uses the same code-to-state mapping as the ticket one, but reads
            ' the response code from the invoice detail alias FDSE.
            Dim CaseFacturaExterno As New TCase(
                New TIsNull(New TField("FDSE", "rCodigoRespuesta"), New TValue("99")),
                New TValue("Fallida"),
                "Estado"
            )

            With CaseFacturaExterno
                .AddWhen(New TValue("00"), New TValue("Exitosa"))
                .AddWhen(New TValue("0"), New TValue("Exitosa"))
                .AddWhen(New TValue("200"), New TValue("Exitosa"))
                .AddWhen(New TValue("51"), New TValue("Error"))
                .AddWhen(New TValue("99"), New TValue("Pendiente de Confirmación"))
            End With

            ' This object is built separately but produces the same AP/AN result for the invoice
            ' branch as CaseFactura does for tickets. The invoice branch uses its own
            ' Factura_Devolucion join, under the same alias FD.
            Dim CaseFactura_ As New TCase(
                New TIsNull(New TCast(New TField("FD", "Factura_Id"), TypeField.Varchar), New TValue("AP")),
                New TValue("AN"),
                "Transaccion"
            )

            With CaseFactura_
                .AddWhen(New TValue("AP"), New TValue("AP"))
            End With

            ' The invoice joins repeat the ticket joins key for key, with FE in place of TE. The
            ' aliases S, C, V, ASBL and FD are reused, which works because each branch is a
            ' separate select.
            Dim JoinSucursalFactura As New TJoin(TTipoJoin.Left, "Sucursal", "S", True)
            With JoinSucursalFactura
                .Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
                .Where(New TField("FE", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            End With

            Dim JoinCadenaFactura As New TJoin(TTipoJoin.Left, "Cadena", "C", True)
            With JoinCadenaFactura
                .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("S", "Cadena_Id"), OperadoresFiltros.Igual, New TField("C", "Cadena_Id"))
            End With

            Dim JoinVendedorFactura As New TJoin(TTipoJoin.Left, "Vendedor", "V", True)
            With JoinVendedorFactura
                .Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TField("V", "Emp_Id"))
                .Where(New TField("FE", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("V", "Vendedor_Id"))
            End With

            ' This is the same SqlTicket object as in the ticket branch, so the invoice branch
            ' sees the same grouped log rows and the same having condition.
            Dim JoinAutorizadorServicioFactura As New TJoin(TTipoJoin.Left, SqlTicket, "ASBL")
            With JoinAutorizadorServicioFactura
                .Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TField("ASBL", "Emp_Id"))
                .Where(New TField("FE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("ASBL", "TipoDoc_Id"))
                .Where(New TField("FE", "Suc_Id"), OperadoresFiltros.Igual, New TField("ASBL", "Suc_Id"))
                .Where(New TField("FE", "Caja_Id"), OperadoresFiltros.Igual, New TField("ASBL", "Caja_Id"))
                .Where(New TField("FE", "Factura_Id"), OperadoresFiltros.Igual, New TField("ASBL", "Factura_Id"))
            End With

            ' This inner join limits the invoice branch to invoices with detail rows for
            ' pAutorizador_Id, as the ticket detail join does for tickets.
            Dim JoinFacturaDetalleServicioExterno As New TJoin(TTipoJoin.Inner, "Factura_Detalle_ServExterno", "FDSE", True)
            With JoinFacturaDetalleServicioExterno
                .Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TField("FDSE", "Emp_Id"))
                .Where(New TField("FE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("FDSE", "TipoDoc_Id"))
                .Where(New TField("FE", "Suc_Id"), OperadoresFiltros.Igual, New TField("FDSE", "Suc_Id"))
                .Where(New TField("FE", "Caja_Id"), OperadoresFiltros.Igual, New TField("FDSE", "Caja_Id"))
                .Where(New TField("FE", "Factura_Id"), OperadoresFiltros.Igual, New TField("FDSE", "Factura_Id"))
                .Where(New TField("FDSE", "Autorizador_Id"), OperadoresFiltros.Igual, New TValue(pAutorizador_Id))
            End With

            Dim JoinFacturaDevolucion_ As New TJoin(TTipoJoin.Left, "Factura_Devolucion", "FD", True)
            With JoinFacturaDevolucion_
                .Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TField("FD", "Emp_Id"))
                .Where(New TField("FE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("FD", "TipoDoc_Factura"))
                .Where(New TField("FE", "Suc_Id"), OperadoresFiltros.Igual, New TField("FD", "Suc_Factura"))
                .Where(New TField("FE", "Caja_Id"), OperadoresFiltros.Igual, New TField("FD", "Caja_Factura"))
                .Where(New TField("FE", "Factura_Id"), OperadoresFiltros.Igual, New TField("FD", "Factura_Id"))
            End With

            ' The column list must keep the same count and order as the ticket branch, because the
            ' union matches columns by position, not by alias.
            Dim SQL_SE_ENCABEZADO As New TQuery(Me._Transaccion.Conexion)
            With SQL_SE_ENCABEZADO
                .Distinct = True
                .Selected(New TIsNull(New TField("FDSE", "Caja_Id"), New TField("FE", "Caja_Id"), "Caja"))
                .Selected(New TIsNull(New TField("FDSE", "Factura_Id"), New TField("FE", "Factura_Id"), "Documento"))
                .Selected(New TIsNull(New TField("FDSE", "FechaTransaccion"), New TField("FE", "Factura_Fecha"), "Fecha"))
                .Selected(New TIsNull(New TField("FDSE", "pMonto"), New TField("FE", "Factura_Total"), "Monto"))
                .Selected(CaseFacturaExterno)
                .Selected(New TIsNull(New TField("FDSE", "NumAutorizacion"), New TValue(""), "Autorizacion"))
                .Selected(New TIsNull(New TField("FDSE", "Autorizador_Id"), New TField("ASBL", "Autorizador_Id"), "Autorizador"))
                .Selected(New TIsNull(New TField("FDSE", "Servicio_Id"), New TField("ASBL", "Servicio_Id"), "Servicio"))
                .Selected(New TIsNull(New TField("FDSE", "pReferencia"), New TField("ASBL", "Referencia"), "Referencia"))
                .Selected(New TField("ASBL", "BitacoraLocal_Id", "Bitacora"))
                .Selected(New TField("ASBL", "Factura_Servicio_Externo", "Servicio_Externo"))
                .Selected(CaseFactura_)
                .Selected(New TValue("Factura", "Tabla"))
                .Selected(New TValue("Linea", "Ambiente"))
                .Selected(New TIsNull(New TField("ASBL", "Servicio_Referencia"), New TField("ASBL", "Servicio_Referencia"), "Servicio_Referencia"))
                .Selected(New TField("C", "Cadena_Nombre", "Cadena_Nombre"))
                .Selected(New TField("C", "Cadena_Cedula_Juridica", "Cadena_Cedula"))
                .Selected(New TField("C", "Cadena_Razon_Social", "Cadena_Razon_Social"))
                .Selected(New TField("V", "Vendedor_Id", "Vendedor"))
                .Selected(New TField("V", "Vendedor_Nombre_Completo", "Vendedor_Nombre"))
                .From(New TFrom("Factura_Encabezado", "FE", True))
                .From(JoinSucursalFactura)
                .From(JoinCadenaFactura)
                .From(JoinVendedorFactura)
                .From(JoinAutorizadorServicioFactura)
                .From(JoinFacturaDetalleServicioExterno)
                .From(JoinFacturaDevolucion_)
                .Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                .Where(New TField("FE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.TipoDoc_id))
                .Where(New TField("FE", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
                .Where(New TField("FE", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pFechaDesde))
                .Where(New TField("FE", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(pFechaHasta.AddDays(1)))

                ' As in the ticket branch, a "Referencia" search drops invoices with no matching
                ' log group, while a "Documento" search uses the invoice header's own external
                ' service number.
                Select Case pFiltroBusqueda
                    Case "Referencia"
                        .Where(New TField("ASBL", "Referencia"), OperadoresFiltros.Igual, New TValue(pNumero))
                    Case "Documento"
                        .Where(New TField("FE", "Factura_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(pNumero))
                End Select
            End With

            ' The receipt state mapping is identical, but reads the response code from the receipt
            ' detail alias CRSE.
            Dim CaseRecibo As New TCase(
                New TIsNull(New TField("CRSE", "rCodigoRespuesta"), New TValue("99")),
                New TValue("Fallida"),
                "Estado"
            )

            With CaseRecibo
                .AddWhen(New TValue("00"), New TValue("Exitosa"))
                .AddWhen(New TValue("0"), New TValue("Exitosa"))
                .AddWhen(New TValue("200"), New TValue("Exitosa"))
                .AddWhen(New TValue("51"), New TValue("Error"))
                .AddWhen(New TValue("99"), New TValue("Pendiente de Confirmación"))
            End With

            Dim JoinSucursalRecibo As New TJoin(TTipoJoin.Left, "Sucursal", "S", True)
            With JoinSucursalRecibo
                .Where(New TField("CR", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
                .Where(New TField("CR", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            End With

            Dim JoinCadenaRecibo As New TJoin(TTipoJoin.Left, "Cadena", "C", True)
            With JoinCadenaRecibo
                .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("S", "Cadena_Id"), OperadoresFiltros.Igual, New TField("C", "Cadena_Id"))
            End With

            ' For receipts, the seller columns come from the receipt's Cobrador_id, not from a
            ' Vendedor_Id, so Vendedor and Vendedor_Nombre hold the collector.
            Dim JoinVendedorRecibo As New TJoin(TTipoJoin.Left, "Vendedor", "V", True)
            With JoinVendedorRecibo
                .Where(New TField("CR", "Emp_Id"), OperadoresFiltros.Igual, New TField("V", "Emp_Id"))
                .Where(New TField("CR", "Cobrador_id"), OperadoresFiltros.Igual, New TField("V", "Vendedor_Id"))
            End With

            ' Receipts match the log groups through Tipo_Id to TipoDoc_Id and Recibo_Id to
            ' Factura_Id. Together with the Tipo_Id = 3 filter below, only log groups of type 3
            ' can attach to a receipt.
            Dim JoinAutorizadorServicioRecibo As New TJoin(TTipoJoin.Left, SqlTicket, "ASBL")
            With JoinAutorizadorServicioRecibo
                .Where(New TField("CR", "Emp_Id"), OperadoresFiltros.Igual, New TField("ASBL", "Emp_Id"))
                .Where(New TField("CR", "Tipo_Id"), OperadoresFiltros.Igual, New TField("ASBL", "TipoDoc_Id"))
                .Where(New TField("CR", "Suc_Id"), OperadoresFiltros.Igual, New TField("ASBL", "Suc_Id"))
                .Where(New TField("CR", "Caja_Id"), OperadoresFiltros.Igual, New TField("ASBL", "Caja_Id"))
                .Where(New TField("CR", "Recibo_Id"), OperadoresFiltros.Igual, New TField("ASBL", "Factura_Id"))
            End With

            ' This inner join keeps only receipts with external-service detail rows for
            ' pAutorizador_Id. Tipo_Id is part of the key because the detail table is keyed by
            ' type as well.
            Dim JoinReciboDetalleServicioExterno As New TJoin(TTipoJoin.Inner, "CxC_Recibo_ServExterno", "CRSE", True)
            With JoinReciboDetalleServicioExterno
                .Where(New TField("CR", "Emp_Id"), OperadoresFiltros.Igual, New TField("CRSE", "Emp_Id"))
                .Where(New TField("CR", "Suc_Id"), OperadoresFiltros.Igual, New TField("CRSE", "Suc_Id"))
                .Where(New TField("CR", "Caja_Id"), OperadoresFiltros.Igual, New TField("CRSE", "Caja_Id"))
                .Where(New TField("CR", "Recibo_Id"), OperadoresFiltros.Igual, New TField("CRSE", "Recibo_Id"))
                .Where(New TField("CR", "Tipo_Id"), OperadoresFiltros.Igual, New TField("CRSE", "Tipo_Id"))
                .Where(New TField("CRSE", "Autorizador_Id"), OperadoresFiltros.Igual, New TValue(pAutorizador_Id))
            End With

            ' The receipt branch has no Factura_Devolucion join. Its Transaccion column is the
            ' receipt's own Recibo_Estado instead of the AP/AN case.
            Dim SqlRecibo As New TQuery(Me._Transaccion.Conexion)
            With SqlRecibo
                .Distinct = True
                .Selected(New TIsNull(New TField("CRSE", "Caja_Id"), New TField("CR", "Caja_Id"), "Caja"))
                .Selected(New TIsNull(New TField("CRSE", "Recibo_Id"), New TField("CR", "Recibo_Id"), "Documento"))
                .Selected(New TIsNull(New TField("CRSE", "FechaTransaccion"), New TField("CR", "Recibo_Fecha"), "Fecha"))
                .Selected(New TIsNull(New TField("CRSE", "pMonto"), New TField("CR", "Recibo_Monto"), "Monto"))
                .Selected(CaseRecibo)
                .Selected(New TIsNull(New TField("CRSE", "NumAutorizacion"), New TValue(""), "Autorizacion"))
                .Selected(New TIsNull(New TField("CRSE", "Autorizador_Id"), New TField("ASBL", "Autorizador_Id"), "Autorizador"))
                .Selected(New TIsNull(New TField("CRSE", "Servicio_Id"), New TField("ASBL", "Servicio_Id"), "Servicio"))
                .Selected(New TIsNull(New TField("CRSE", "pReferencia"), New TField("ASBL", "Referencia"), "Referencia"))
                .Selected(New TField("ASBL", "BitacoraLocal_Id", "Bitacora"))
                .Selected(New TField("ASBL", "Factura_Servicio_Externo", "Servicio_Externo"))
                .Selected(New TField("CR", "Recibo_Estado", "Transaccion"))
                .Selected(New TValue("Recibo", "Tabla"))
                .Selected(New TValue("Linea", "Ambiente"))
                ' Unlike the other branches, this Servicio_Referencia prefers the receipt detail's
                ' external code and falls back to the log group's reference only when that code is
                ' null.
                .Selected(New TIsNull(New TField("CRSE", "Servicio_Codigo_Externo"), New TField("ASBL", "Servicio_Referencia"), "Servicio_Referencia"))
                .Selected(New TField("C", "Cadena_Nombre", "Cadena_Nombre"))
                .Selected(New TField("C", "Cadena_Cedula_Juridica", "Cadena_Cedula"))
                .Selected(New TField("C", "Cadena_Razon_Social", "Cadena_Razon_Social"))
                .Selected(New TField("V", "Vendedor_Id", "Vendedor"))
                .Selected(New TField("V", "Vendedor_Nombre_Completo", "Vendedor_Nombre"))
                .From(New TFrom("CxC_Recibo", "CR", True))
                .From(JoinSucursalRecibo)
                .From(JoinCadenaRecibo)
                .From(JoinVendedorRecibo)
                .From(JoinAutorizadorServicioRecibo)
                .From(JoinReciboDetalleServicioExterno)
                .Where(New TField("CR", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                .Where(New TField("CR", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
                ' The receipt type is fixed at 3 rather than taken from _Cols.TipoDoc_id, so the
                ' receipt branch does not follow the document type set on the class.
                .Where(New TField("CR", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(3))
                .Where(New TField("CR", "Recibo_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pFechaDesde))
                .Where(New TField("CR", "Recibo_Fecha"), OperadoresFiltros.Menor, New TValue(pFechaHasta.AddDays(1)))

                Select Case pFiltroBusqueda
                    Case "Referencia"
                        .Where(New TField("ASBL", "Referencia"), OperadoresFiltros.Igual, New TValue(pNumero))
                    Case "Documento"
                        .Where(New TField("CR", "Recibo_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(pNumero))
                End Select

                ' The ordering uses the output aliases Caja, Documento and Fecha with an empty
                ' table alias, so it refers to the selected columns rather than to a CR column.
                .OrdenBy(New TField("", "Caja"), TipoOrden.Ascendente)
                .OrdenBy(New TField("", "Documento"), TipoOrden.Ascendente)
                .OrdenBy(New TField("", "Fecha"), TipoOrden.Ascendente)
            End With

            ' Aplicar_Union_All is False, so the branches are combined with UNION and rows
            ' identical across all twenty columns appear once. Each of the three selects lists the
            ' same twenty columns in the same order, so a new column must be added at the same
            ' position in all three.
            Dim SQl_SE As New TUnion(Me._Transaccion.Conexion)
            With SQl_SE
                .Aplicar_Union_All = False
                .AddSql(sqlExt)
                .AddSql(SQL_SE_ENCABEZADO)
                .AddSql(SqlRecibo)

                ' A failed Open is turned into an exception carrying MSG_Error. The catch below
                ' logs it and returns False.
                If .Open() Then
                    If .RowCount > 0 Then
                        ' Clear() runs only on the non-empty path, so a search with no rows or an
                        ' error leaves _Data as this method found it.
                        Clear()
                        Me._Data.Tables.Add(.Data)
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            ' The method name is passed with the message so that the logged entry identifies where
            ' the failure came from.
            Metodos.Save_Msg(Me, ex.Message, "Obtiene_Transacciones_ServicioExterno")
            Return False
        End Try
    End Function
End Class
