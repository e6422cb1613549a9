' Builds the per-branch rows for an average-ticket dashboard by joining three SQL queries with a
' union and mapping each result row to a TRegTicketPromedioDashboard. The first query sums stored
' daily statistics from about the last 91 days. The second counts and sums today's rows in
' Factura_Encabezado, and the third does the same for Ticket_Encabezado. Each query joins the
' branch to its type, zone, three hierarchy levels and the Sucursal_Meta row for the month of the
' record. All three select the same columns in the same order, so the union lines up by position.
' Queries run on the connection of the inherited _Transaccion, and a failure is logged and stored
' in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Partial Public Class TDashboardFacturacion
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Lista Dashboard"

    ''' <summary>
    ''' Rows from the three sources stay separate records, and nothing here merges them by branch or
    ''' period. An empty list means the union opened with no rows. Nothing means it did not open or
    ''' an exception was thrown, so callers must check for both.
    ''' </summary>
    Public Function Lista_Ticket_Promedio() As List(Of TRegTicketPromedioDashboard)
        ' Starts empty, but the failure paths below replace it with Nothing.
        Dim Lista_Retorno As New List(Of TRegTicketPromedioDashboard)
        'Metas & SUMMARY o promedio de ticket  de hace 3 Meses Habiles 
        Try
            ' Three independent queries and the union that wraps them, all on the connection of
            ' the current transaction.
            Dim Sql As New TQuery(_Transaccion.Conexion)
            Dim Sql_Metas As New TQuery(_Transaccion.Conexion)
            Dim Sql_Promedio_Ticket As New TQuery(_Transaccion.Conexion)
            Dim Sql_Union As New TUnion(_Transaccion.Conexion)

            ' These sums are used only by the statistics query. The document queries build their
            ' own sums over Factura_* columns but reuse these aliases, so the union columns keep
            ' matching names.
            Dim Exento As New TSum(New TField("A", "Estadistica_Precio_Exento"), "Exento")
            Dim Gravado As New TSum(New TField("A", "Estadistica_Precio_Gravado"), "Gravado")
            Dim Descuento As New TSum(New TField("A", "Estadistica_Descuento"), "Descuento")
            Dim Impuesto As New TSum(New TField("A", "Estadistica_Impuesto"), "Impuesto")

            ' Goal columns from Sucursal_Meta, with null values turned into 0. The same instances
            ' are added to all three queries, so each union branch carries them under the same
            ' alias and in the same position.
            Dim Meta_Monto As New TIsNull(New TField("H", "Meta_Monto"), New TValue(0), "Meta_Monto")
            Dim Meta_Dias_Habiles As New TIsNull(New TField("H", "Meta_Dias_Habiles"), New TValue(0), "Meta_Dias_Habiles")
            Dim Promedio_Ticket As New TIsNull(New TField("H", "Monto_Ticket_Promedio"), New TValue(0), "Monto_Ticket_Promedio")

            ' This constant 0 only keeps the column count equal across the union. The mapping
            ' below ignores it and works out elapsed days in memory from Periodo.
            Dim Dias_Transcurridos As New TValue(0, "Meta_Dias_Transcurrido")

            Sql.Selected(New TField("A", "Emp_Id"))
            ' Builds the year followed by the zero-padded month as text. RIGHT(100 + month, 2)
            ' turns month 7 into 107 and keeps 07, so the result is the four-digit year plus 07.
            ' The same expression matches Sucursal_Meta.Periodo in the Where below.
            Sql.Selected(New TField("", "Convert(Varchar,Datepart(yyyy,Fecha_Id))  +  RIGHT(100 + Datepart(mm,Fecha_Id),2)", "Periodo"))
            Sql.Selected(New TField("D", "Zona_Id"))
            Sql.Selected(New TField("D", "Zona_Nombre"))
            Sql.Selected(New TField("C", "TipoSucursal_Id"))
            Sql.Selected(New TField("C", "TipoSucursal_Nombre"))
            Sql.Selected(New TField("B", "Suc_Id"))
            Sql.Selected(New TField("B", "Suc_Nombre"))
            Sql.Selected(New TField("B", "Suc_Direccion"))
            Sql.Selected(New TField("E", "Nivel1_Nombre"))
            Sql.Selected(New TField("F", "Nivel2_Nombre"))
            Sql.Selected(New TField("G", "Nivel3_Nombre"))
            ' Sums the stored daily customer counts. In the other two queries the same position
            ' holds a count of document rows.
            Sql.Selected(New TSum(New TField("A", "Estadistica_Clientes"), "Cantidad_Clientes"))
            Sql.Selected(Exento)
            Sql.Selected(Gravado)
            Sql.Selected(Descuento)
            Sql.Selected(Impuesto)
            Sql.Selected(Meta_Monto)
            Sql.Selected(Meta_Dias_Habiles)
            Sql.Selected(Promedio_Ticket)
            Sql.Selected(Dias_Transcurridos)

            ' All tables are listed in From and linked only by the Where equalities below. A row
            ' survives only when every lookup finds a match: branch, type, zone, each hierarchy
            ' level and the monthly goal.
            Sql.From(New TFrom("Sucursal", "B", True))
            Sql.From(New TFrom("Tipo_Sucursal", "C", True))
            Sql.From(New TFrom("Zona", "D", True))
            Sql.From(New TFrom("Nivel1", "E", True))
            Sql.From(New TFrom("Nivel2", "F", True))
            Sql.From(New TFrom("Nivel3", "G", True))
            ' Daily statistics per branch. Each row's Fecha_Id decides which goal period it pairs
            ' with.
            Sql.From(New TFrom("Estadistica_Vta_Dia_Sucursal", "A", True))
            Sql.From(New TFrom("Sucursal_Meta", "H", True))

            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Sql.Where(New TField("B", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("C", "TipoSucursal_Id"))
            Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            Sql.Where(New TField("B", "Zona_Id"), OperadoresFiltros.Igual, New TField("D", "Zona_Id"))
            Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            ' Hierarchy levels use compound keys. Level 2 matches on levels 1 and 2, level 3 on
            ' all three, and each also matches the company id.
            Sql.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("E", "Nivel1_id"))
            Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            Sql.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("F", "Nivel1_id"))
            Sql.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("F", "Nivel2_id"))
            Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
            Sql.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("G", "Nivel1_id"))
            Sql.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("G", "Nivel2_id"))
            Sql.Where(New TField("B", "Nivel3_id"), OperadoresFiltros.Igual, New TField("G", "Nivel3_id"))
            ' Pairs each statistics row with the goal of the same company, branch and month. A
            ' branch with no goal for a month contributes nothing for that month.
            Sql.Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sql.Where(New TField("H", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Sql.Where(New TField("H", "Periodo"), OperadoresFiltros.Igual, New TField("Convert(Varchar,Datepart(yyyy,A.Fecha_Id))  +  RIGHT(100 + Datepart(mm,A.Fecha_Id),2)"))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Mayor, New TValue(0))
            Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
            ' This bound keeps the current time of day, unlike Fecha_Limite below. Which rows on
            ' the boundary day qualify therefore depends on when the method runs.
            Sql.Where(New TField("A", "Fecha_Id"), OperadoresFiltros.MayorOIgual, New TValue(Now.AddDays(-91)))
            ' Only branches whose goal has a positive average ticket are reported. This also rules
            ' out a null Monto_Ticket_Promedio, so in returned rows that column's IsNull never
            ' substitutes 0.
            Sql.Where(New TField("H", "Monto_Ticket_Promedio"), OperadoresFiltros.Mayor, New TValue(0))

            ' Converting through the short date string drops the time, leaving today at midnight.
            ' It bounds both document queries to today's calendar day.
            Dim Fecha_Limite As Date = Now.ToShortDateString()

            Dim Sum_Exento As New TSum(New TField("A", "Factura_Exento_Bruto"), "Exento")
            Dim Sum_Gravado As New TSum(New TField("A", "Factura_Gravado_Bruto"), "Gravado")
            Dim Sum_Descuento As New TSum(New TField("A", "Factura_Descuento"), "Descuento")
            Dim Sum_Impuesto As New TSum(New TField("A", "Factura_Impuesto"), "Impuesto")
            ' Shared by the invoice and ticket queries. Because Emp_Id > 0 is filtered, no
            ' matching row has a null Emp_Id, so every matching document row is counted.
            Dim Cantidad_Clientes As New TCount(New TField("A", "Emp_Id"), "Cantidad_Clientes")

            ' Same 21 columns in the same order as the statistics query. A UNION matches columns
            ' by position, so adding, removing or reordering one here needs the same change in the
            ' other two queries.
            Sql_Metas.Selected(New TField("A", "Emp_Id"))
            Sql_Metas.Selected(New TField("", "Convert(Varchar,Datepart(yyyy,Factura_Fecha))  +  RIGHT(100 + Datepart(mm,Factura_Fecha),2)", "Periodo"))
            Sql_Metas.Selected(New TField("D", "Zona_Id"))
            Sql_Metas.Selected(New TField("D", "Zona_Nombre"))
            Sql_Metas.Selected(New TField("C", "TipoSucursal_Id"))
            Sql_Metas.Selected(New TField("C", "TipoSucursal_Nombre"))
            Sql_Metas.Selected(New TField("B", "Suc_Id"))
            Sql_Metas.Selected(New TField("B", "Suc_Nombre"))
            Sql_Metas.Selected(New TField("B", "Suc_Direccion"))
            Sql_Metas.Selected(New TField("E", "Nivel1_Nombre"))
            Sql_Metas.Selected(New TField("F", "Nivel2_Nombre"))
            Sql_Metas.Selected(New TField("G", "Nivel3_Nombre"))
            Sql_Metas.Selected(Cantidad_Clientes)
            Sql_Metas.Selected(Sum_Exento)
            Sql_Metas.Selected(Sum_Gravado)
            Sql_Metas.Selected(Sum_Descuento)
            Sql_Metas.Selected(Sum_Impuesto)
            Sql_Metas.Selected(Meta_Monto)
            Sql_Metas.Selected(Meta_Dias_Habiles)
            Sql_Metas.Selected(Promedio_Ticket)
            Sql_Metas.Selected(Dias_Transcurridos)

            Sql_Metas.From(New TFrom("Factura_Encabezado", "A", True))
            Sql_Metas.From(New TFrom("Sucursal", "B", True))
            Sql_Metas.From(New TFrom("Tipo_Sucursal", "C", True))
            Sql_Metas.From(New TFrom("Zona", "D", True))
            Sql_Metas.From(New TFrom("Nivel1", "E", True))
            Sql_Metas.From(New TFrom("Nivel2", "F", True))
            Sql_Metas.From(New TFrom("Nivel3", "G", True))
            Sql_Metas.From(New TFrom("Sucursal_Meta", "H", True))

            Sql_Metas.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Sql_Metas.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            Sql_Metas.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Sql_Metas.Where(New TField("B", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("C", "TipoSucursal_Id"))
            Sql_Metas.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            Sql_Metas.Where(New TField("B", "Zona_Id"), OperadoresFiltros.Igual, New TField("D", "Zona_Id"))
            Sql_Metas.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            Sql_Metas.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("E", "Nivel1_id"))
            Sql_Metas.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            Sql_Metas.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("F", "Nivel1_id"))
            Sql_Metas.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("F", "Nivel2_id"))
            Sql_Metas.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
            Sql_Metas.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("G", "Nivel1_id"))
            Sql_Metas.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("G", "Nivel2_id"))
            Sql_Metas.Where(New TField("B", "Nivel3_id"), OperadoresFiltros.Igual, New TField("G", "Nivel3_id"))
            Sql_Metas.Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sql_Metas.Where(New TField("H", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            ' The period comes from Factura_Fecha, so today's invoices pair with the current
            ' month's goal.
            Sql_Metas.Where(New TField("H", "Periodo"), OperadoresFiltros.Igual, New TField("Convert(Varchar,Datepart(yyyy,A.Factura_Fecha))  +  RIGHT(100 + Datepart(mm,A.Factura_Fecha),2)"))
            Sql_Metas.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Mayor, New TValue(0))
            Sql_Metas.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
            ' A half-open range on yyyyMMdd text: on or after today and before tomorrow, so only
            ' documents dated today match whatever their time. On the 31st of a month, AddDays(1)
            ' gives the 1st of the next month, so the upper bound rolls over correctly.
            Sql_Metas.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Format(Fecha_Limite, "yyyyMMdd")))
            Sql_Metas.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(Format(Fecha_Limite.AddDays(1), "yyyyMMdd")))
            Sql_Metas.Where(New TField("H", "Monto_Ticket_Promedio"), OperadoresFiltros.Mayor, New TValue(0))

            ' Separate sum instances for the ticket query. They read the same Factura_* column
            ' names from Ticket_Encabezado and keep the same aliases.
            Dim Sum_Exento_Anulado As New TSum(New TField("A", "Factura_Exento_Bruto"), "Exento")
            Dim Sum_Gravado_Anulado As New TSum(New TField("A", "Factura_Gravado_Bruto"), "Gravado")
            Dim Sum_Descuento_Anulado As New TSum(New TField("A", "Factura_Descuento"), "Descuento")
            Dim Sum_Impuesto_Anulado As New TSum(New TField("A", "Factura_Impuesto"), "Impuesto")

            ' Mirrors the invoice query column for column, reading from Ticket_Encabezado instead.
            Sql_Promedio_Ticket.Selected(New TField("A", "Emp_Id"))
            Sql_Promedio_Ticket.Selected(New TField("", "Convert(Varchar,Datepart(yyyy,Factura_Fecha))  +  RIGHT(100 + Datepart(mm,Factura_Fecha),2)", "Periodo"))
            Sql_Promedio_Ticket.Selected(New TField("D", "Zona_Id"))
            Sql_Promedio_Ticket.Selected(New TField("D", "Zona_Nombre"))
            Sql_Promedio_Ticket.Selected(New TField("C", "TipoSucursal_Id"))
            Sql_Promedio_Ticket.Selected(New TField("C", "TipoSucursal_Nombre"))
            Sql_Promedio_Ticket.Selected(New TField("B", "Suc_Id"))
            Sql_Promedio_Ticket.Selected(New TField("B", "Suc_Nombre"))
            Sql_Promedio_Ticket.Selected(New TField("B", "Suc_Direccion"))
            Sql_Promedio_Ticket.Selected(New TField("E", "Nivel1_Nombre"))
            Sql_Promedio_Ticket.Selected(New TField("F", "Nivel2_Nombre"))
            Sql_Promedio_Ticket.Selected(New TField("G", "Nivel3_Nombre"))
            Sql_Promedio_Ticket.Selected(Cantidad_Clientes)
            Sql_Promedio_Ticket.Selected(Sum_Exento_Anulado)
            Sql_Promedio_Ticket.Selected(Sum_Gravado_Anulado)
            Sql_Promedio_Ticket.Selected(Sum_Descuento_Anulado)
            Sql_Promedio_Ticket.Selected(Sum_Impuesto_Anulado)
            Sql_Promedio_Ticket.Selected(Meta_Monto)
            Sql_Promedio_Ticket.Selected(Meta_Dias_Habiles)
            Sql_Promedio_Ticket.Selected(Promedio_Ticket)
            Sql_Promedio_Ticket.Selected(Dias_Transcurridos)

            Sql_Promedio_Ticket.From(New TFrom("Sucursal", "B", True))
            Sql_Promedio_Ticket.From(New TFrom("Tipo_Sucursal", "C", True))
            Sql_Promedio_Ticket.From(New TFrom("Zona", "D", True))
            Sql_Promedio_Ticket.From(New TFrom("Nivel1", "E", True))
            Sql_Promedio_Ticket.From(New TFrom("Nivel2", "F", True))
            Sql_Promedio_Ticket.From(New TFrom("Nivel3", "G", True))
            ' Ticket headers are filtered, and assigned a period, through their Factura_Fecha
            ' column, just like invoices.
            Sql_Promedio_Ticket.From(New TFrom("Ticket_Encabezado", "A", True))
            Sql_Promedio_Ticket.From(New TFrom("Sucursal_Meta", "H", True))

            Sql_Promedio_Ticket.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Sql_Promedio_Ticket.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            Sql_Promedio_Ticket.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Sql_Promedio_Ticket.Where(New TField("B", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("C", "TipoSucursal_Id"))
            Sql_Promedio_Ticket.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            Sql_Promedio_Ticket.Where(New TField("B", "Zona_Id"), OperadoresFiltros.Igual, New TField("D", "Zona_Id"))
            Sql_Promedio_Ticket.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            Sql_Promedio_Ticket.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("E", "Nivel1_id"))
            Sql_Promedio_Ticket.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            Sql_Promedio_Ticket.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("F", "Nivel1_id"))
            Sql_Promedio_Ticket.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("F", "Nivel2_id"))
            Sql_Promedio_Ticket.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
            Sql_Promedio_Ticket.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("G", "Nivel1_id"))
            Sql_Promedio_Ticket.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("G", "Nivel2_id"))
            Sql_Promedio_Ticket.Where(New TField("B", "Nivel3_id"), OperadoresFiltros.Igual, New TField("G", "Nivel3_id"))
            Sql_Promedio_Ticket.Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sql_Promedio_Ticket.Where(New TField("H", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Sql_Promedio_Ticket.Where(New TField("H", "Periodo"), OperadoresFiltros.Igual, New TField("Convert(Varchar,Datepart(yyyy,A.Factura_Fecha))  +  RIGHT(100 + Datepart(mm,A.Factura_Fecha),2)"))
            ' Same today-only range as the invoice query, built from the same Fecha_Limite, so
            ' both cover the same day.
            Sql_Promedio_Ticket.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Format(Fecha_Limite, "yyyyMMdd")))
            Sql_Promedio_Ticket.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(Format(Fecha_Limite.AddDays(1), "yyyyMMdd")))
            Sql_Promedio_Ticket.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Mayor, New TValue(0))
            Sql_Promedio_Ticket.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))

            Sql_Promedio_Ticket.Where(New TField("H", "Monto_Ticket_Promedio"), OperadoresFiltros.Mayor, New TValue(0))
            ' The order of AddSql sets the order of the union branches. The result columns take
            ' their names from the first query, and the mapping reads them by those names.
            Sql_Union.AddSql(Sql)
            Sql_Union.AddSql(Sql_Metas)
            Sql_Union.AddSql(Sql_Promedio_Ticket)
            ' When Open returns False the method returns Nothing, just as on an exception, but
            ' this code sets no _MsgError on that path. On success each row is indexed late-bound
            ' as Object, which needs Option Strict Off, and values are converted at run time by
            ' alias.
            If Sql_Union.Open() Then
                ' Dias_Transacurridos is today's day number for the current month's period. For
                ' any other period it is that month's last day: build the first of the month from
                ' Periodo, add one month and go back one day, so a period ending in 02 in a
                ' non-leap year gives 28. IIf evaluates both branches, so the month-end date is
                ' parsed for every row. Now is read separately for each row, so FechaGeneracion
                ' can differ slightly between rows.
                Lista_Retorno = (From A In Sql_Union.Data.Rows.Cast(Of Object) _
                                Select New TRegTicketPromedioDashboard With {.Emp_Id = A("Emp_Id"),
                                                                            .Periodo = A("Periodo"),
                                                                            .Zona_Id = A("Zona_Id"),
                                                                            .Zona_Nombre = A("Zona_Nombre"),
                                                                            .Tipo_Sucursal_Id = A("TipoSucursal_Id"),
                                                                            .Tipo_Sucursal_Nombre = A("TipoSucursal_Nombre"),
                                                                            .Suc_Id = A("Suc_Id"),
                                                                            .Suc_Nombre = A("Suc_Nombre"),
                                                                            .Suc_Direccion = A("Suc_Direccion"),
                                                                            .Descuento = A("Descuento"),
                                                                            .Nivel1_Nombre = A("Nivel1_Nombre"),
                                                                            .Nivel2_Nombre = A("Nivel2_Nombre"),
                                                                            .Nivel3_Nombre = A("Nivel3_Nombre"),
                                                                            .Exento = A("Exento"),
                                                                            .Gravado = A("Gravado"),
                                                                            .Impuesto = A("Impuesto"),
                                                                            .Monto = A("Meta_Monto"),
                                                                            .Dias_Habiles = A("Meta_Dias_Habiles"),
                                                                            .Dias_Transacurridos = IIf(A("Periodo") = Now.Year.ToString() & Format(Now.Month, "00"), Now.Day, CDate(A("Periodo").ToString.Substring(0, 4) & "-" & A("Periodo").ToString.Substring(4, 2) & "-" & "01").AddMonths(1).AddDays(-1).Day),
                                                                            .TicketProm = A("Monto_Ticket_Promedio"),
                                                                            .CantidadClientes = A("Cantidad_Clientes"),
                                                                            .FechaGeneracion = Now}).ToList
            Else
                Lista_Retorno = Nothing
            End If
        Catch ex As Exception
            ' The exception is logged against this instance and its message is kept in _MsgError.
            ' The result is discarded so the caller receives Nothing.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Lista_Retorno = Nothing
        End Try
        Return Lista_Retorno
    End Function

#End Region
End Class
