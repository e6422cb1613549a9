' Builds one dashboard table that sets each branch's monthly sales goal beside its actual sales,
' and adds it to the inherited _Data data set. Lista_METAS_BD builds three grouped queries on the
' shared _Transaccion.Conexion: daily statistics for roughly the last 91 days, today's invoices
' and today's tickets. Each query is joined to the same branch hierarchy (branch type, zone, three
' Nivel levels) and to Sucursal_Meta by company, branch and a year-month Periodo key. The queries
' are combined by a TUnion. A pass over the rows then fills in the elapsed goal days for each row.
' The method returns True on success; on failure it logs the error and returns False.
Partial Public Class TDashboardData
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' Returns True only after the union opens and its table is added to _Data. Both failure paths
    ''' log a message and return False, but only the exception path also sets _MsgError.
    ''' </summary>
    Public Function Lista_METAS_BD() As Boolean
        Try
            ' The three queries and the union share the transaction's connection, so they all run
            ' against the same open session.
            Dim _QSucursal_Meta As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim _QVentasTodo As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim _QTickets As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            ' The union takes all three queries, so they must select the same columns in the same
            ' order: 12 descriptive columns, then 4 sums, then 3 goal columns. Adding or moving a
            ' column in one query means changing the other two the same way.
            Dim _QUnion As New WELVAVEX.AccesoDatos.TUnion(_Transaccion.Conexion)
            ' The alias names Exento, Gravado, Descuento and Impuesto are reused by the invoice
            ' and ticket sums, so that each measure lands in the same union column whatever its
            ' source table.
            Dim Exento As New WELVAVEX.AccesoDatos.TSum(New AccesoDatos.TField("A", "Estadistica_Precio_Exento"), "Exento")
            Dim Gravado As New WELVAVEX.AccesoDatos.TSum(New AccesoDatos.TField("A", "Estadistica_Precio_Gravado"), "Gravado")
            Dim Descuento As New WELVAVEX.AccesoDatos.TSum(New AccesoDatos.TField("A", "Estadistica_Descuento"), "Descuento")
            Dim Impuesto As New WELVAVEX.AccesoDatos.TSum(New AccesoDatos.TField("A", "Estadistica_Impuesto"), "Impuesto")


            'Meta Monto
            Dim Meta_Monto As New AccesoDatos.TIsNull(New WELVAVEX.AccesoDatos.TField("H", "Meta_Monto"), New AccesoDatos.TValue(0), "Meta_Monto")
            ' IsNull turns a missing goal amount or working-day count into 0. That keeps later
            ' arithmetic and the comparison in the row loop away from DBNull. A 0 in
            ' Meta_Dias_Habiles also caps the elapsed days at 0.
            Dim Meta_Dias_Habiles As New AccesoDatos.TIsNull(New WELVAVEX.AccesoDatos.TField("H", "Meta_Dias_Habiles"), New AccesoDatos.TValue(0), "Meta_Dias_Habiles")
            ' Selected as the constant 0 only so the result table has a Meta_Dias_Transcurrido
            ' column. The loop after the union overwrites its value in every row.
            Dim Meta_Dias_Transcurrido As New AccesoDatos.TValue(0, "Meta_Dias_Transcurrido")
            With _QSucursal_Meta
                .Selected(New AccesoDatos.TField("A", "Emp_Id"))
                ' Periodo is the four-digit year followed by a two-digit month. For month 3, 100 +
                ' 3 = 103 and RIGHT(...,2) gives 03, so the key ends in 03. This text must match
                ' Sucursal_Meta.Periodo exactly and the format that the row loop parses back.
                .Selected(New AccesoDatos.TField("", "Convert(Varchar,Datepart(yyyy,Fecha_Id))  +  RIGHT(100 + Datepart(mm,Fecha_Id),2)", "Periodo"))
                .Selected(New AccesoDatos.TField("D", "Zona_Id"))
                .Selected(New AccesoDatos.TField("D", "Zona_Nombre"))
                .Selected(New AccesoDatos.TField("C", "TipoSucursal_Id"))
                .Selected(New AccesoDatos.TField("C", "TipoSucursal_Nombre"))
                .Selected(New AccesoDatos.TField("B", "Suc_Id"))
                .Selected(New AccesoDatos.TField("B", "Suc_Nombre"))
                .Selected(New AccesoDatos.TField("B", "Suc_Direccion"))
                .Selected(New AccesoDatos.TField("E", "Nivel1_Nombre"))
                .Selected(New AccesoDatos.TField("F", "Nivel2_Nombre"))
                .Selected(New AccesoDatos.TField("G", "Nivel3_Nombre"))

                .Selected(Exento)
                .Selected(Gravado)
                .Selected(Descuento)
                .Selected(Impuesto)

                .Selected(Meta_Monto)
                .Selected(Meta_Dias_Habiles)
                .Selected(Meta_Dias_Transcurrido)
                ' Every table gets an alias, and the select, join and filter fields refer to
                ' tables only by these aliases. Changing an alias means changing every TField that
                ' uses it.
                .From(New WELVAVEX.AccesoDatos.TFrom("Sucursal", "B", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Tipo_Sucursal", "C", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Zona", "D", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Nivel1", "E", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Nivel2", "F", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Nivel3", "G", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Estadistica_Vta_Dia_Sucursal", "A", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Sucursal_Meta", "H", True))
                ' Joins the daily statistics to their branch, then the branch to its type, zone
                ' and Nivel1-3 rows. Every hierarchy join also matches Emp_Id, so one company's
                ' codes never pair with another company's.
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("B", "Suc_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("C", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "TipoSucursal_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("C", "TipoSucursal_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("D", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Zona_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("D", "Zona_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("E", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Nivel1_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("E", "Nivel1_id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("F", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Nivel1_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("F", "Nivel1_id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Nivel2_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("F", "Nivel2_id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("G", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Nivel1_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("G", "Nivel1_id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Nivel2_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("G", "Nivel2_id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Nivel3_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("G", "Nivel3_id"))

                ' Matches each statistics row to the goal for its own company, branch and calendar
                ' month.
                .Where(New WELVAVEX.AccesoDatos.TField("H", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("H", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
                ' The right-hand side is the same year-month expression, qualified with alias A
                ' and passed as raw SQL text. It must build the key in the same way as the Periodo
                ' column selected above.
                .Where(New WELVAVEX.AccesoDatos.TField("H", "Periodo"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("Convert(Varchar,Datepart(yyyy,A.Fecha_Id))  +  RIGHT(100 + Datepart(mm,A.Fecha_Id),2)"))

                ' Rows with a company or branch id of 0 are left out of the dashboard.
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.diferente, New WELVAVEX.AccesoDatos.TValue(0))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.diferente, New WELVAVEX.AccesoDatos.TValue(0))
                ' The statistics window starts at midnight 91 days back, day-aligned like the
                ' invoice and ticket queries.
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Fecha_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.MayorOIgual, New WELVAVEX.AccesoDatos.TValue(Now.Date.AddDays(-91)))

            End With
            ' Today at midnight: the current time is turned into its short date text and parsed
            ' back, so the time of day is dropped. The invoice and ticket filters build their
            ' one-day window from this value.
            Dim Hoy = CDate(Now.ToShortDateString)
            ' Invoice sums read the gross exempt and taxed amounts plus discount and tax, under
            ' the same aliases as the statistics sums.
            Dim ExentoFactura As New WELVAVEX.AccesoDatos.TSum(New AccesoDatos.TField("A", "Factura_Exento_Bruto"), "Exento")
            Dim GravadoFactura As New WELVAVEX.AccesoDatos.TSum(New AccesoDatos.TField("A", "Factura_Gravado_Bruto"), "Gravado")
            Dim DescuentoFactura As New WELVAVEX.AccesoDatos.TSum(New AccesoDatos.TField("A", "Factura_Descuento"), "Descuento")
            Dim ImpuestoFactura As New WELVAVEX.AccesoDatos.TSum(New AccesoDatos.TField("A", "Factura_Impuesto"), "Impuesto")
            ' Same 19-column layout as the statistics query. Here Periodo comes from
            ' Factura_Fecha, so today's invoices fall under the current month's key.
            With _QVentasTodo
                .Selected(New AccesoDatos.TField("A", "Emp_Id"))
                .Selected(New AccesoDatos.TField("", "Convert(Varchar,Datepart(yyyy,Factura_Fecha))  +  RIGHT(100 + Datepart(mm,Factura_Fecha),2)", "Periodo"))
                .Selected(New AccesoDatos.TField("D", "Zona_Id"))
                .Selected(New AccesoDatos.TField("D", "Zona_Nombre"))
                .Selected(New AccesoDatos.TField("C", "TipoSucursal_Id"))
                .Selected(New AccesoDatos.TField("C", "TipoSucursal_Nombre"))
                .Selected(New AccesoDatos.TField("B", "Suc_Id"))
                .Selected(New AccesoDatos.TField("B", "Suc_Nombre"))
                .Selected(New AccesoDatos.TField("B", "Suc_Direccion"))
                .Selected(New AccesoDatos.TField("E", "Nivel1_Nombre"))
                .Selected(New AccesoDatos.TField("F", "Nivel2_Nombre"))
                .Selected(New AccesoDatos.TField("G", "Nivel3_Nombre"))

                .Selected(ExentoFactura)
                .Selected(GravadoFactura)
                .Selected(DescuentoFactura)
                .Selected(ImpuestoFactura)
                .Selected(Meta_Monto)
                .Selected(Meta_Dias_Habiles)
                .Selected(Meta_Dias_Transcurrido)

                ' Invoice headers take alias A, so the shared join and filter fields on A apply to
                ' them unchanged.
                .From(New WELVAVEX.AccesoDatos.TFrom("Factura_Encabezado", "A", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Sucursal", "B", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Tipo_Sucursal", "C", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Zona", "D", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Nivel1", "E", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Nivel2", "F", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Nivel3", "G", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Sucursal_Meta", "H", True))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("B", "Suc_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("C", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "TipoSucursal_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("C", "TipoSucursal_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("D", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Zona_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("D", "Zona_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("E", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Nivel1_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("E", "Nivel1_id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("F", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Nivel1_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("F", "Nivel1_id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Nivel2_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("F", "Nivel2_id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("G", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Nivel1_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("G", "Nivel1_id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Nivel2_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("G", "Nivel2_id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Nivel3_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("G", "Nivel3_id"))

                ' Each invoice row is paired with its branch goal for the month of the invoice
                ' date, which is the same rule the statistics query uses.
                .Where(New WELVAVEX.AccesoDatos.TField("H", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("H", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("H", "Periodo"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("Convert(Varchar,Datepart(yyyy,A.Factura_Fecha))  +  RIGHT(100 + Datepart(mm,A.Factura_Fecha),2)"))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.diferente, New WELVAVEX.AccesoDatos.TValue(0))

                .Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.diferente, New WELVAVEX.AccesoDatos.TValue(0))

                ' Half-open window from today at midnight up to, but not including, tomorrow at
                ' midnight. Both bounds are passed as yyyyMMdd text, so only invoices dated today
                ' are summed.
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Factura_Fecha"), WELVAVEX.AccesoDatos.OperadoresFiltros.MayorOIgual, New WELVAVEX.AccesoDatos.TValue(Format(Hoy, "yyyyMMdd")))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Factura_Fecha"), WELVAVEX.AccesoDatos.OperadoresFiltros.menor, New WELVAVEX.AccesoDatos.TValue(Format(Hoy.AddDays(1), "yyyyMMdd")))


            End With
            ' Ticket sums read the same Factura_* column names as the invoice sums, on the ticket
            ' header table.
            Dim ExentoTicket As New WELVAVEX.AccesoDatos.TSum(New AccesoDatos.TField("A", "Factura_Exento_Bruto"), "Exento")
            Dim GravadoTicket As New WELVAVEX.AccesoDatos.TSum(New AccesoDatos.TField("A", "Factura_Gravado_Bruto"), "Gravado")
            Dim DescuentoTicket As New WELVAVEX.AccesoDatos.TSum(New AccesoDatos.TField("A", "Factura_Descuento"), "Descuento")
            Dim ImpuestoTicket As New WELVAVEX.AccesoDatos.TSum(New AccesoDatos.TField("A", "Factura_Impuesto"), "Impuesto")

            ' Third union member. It has the same column layout, joins and goal matching as the
            ' invoice query, applied to ticket headers.
            With _QTickets
                .Selected(New AccesoDatos.TField("A", "Emp_Id"))
                .Selected(New AccesoDatos.TField("", "Convert(Varchar,Datepart(yyyy,Factura_Fecha))  +  RIGHT(100 + Datepart(mm,Factura_Fecha),2)", "Periodo"))
                .Selected(New AccesoDatos.TField("D", "Zona_Id"))
                .Selected(New AccesoDatos.TField("D", "Zona_Nombre"))
                .Selected(New AccesoDatos.TField("C", "TipoSucursal_Id"))
                .Selected(New AccesoDatos.TField("C", "TipoSucursal_Nombre"))
                .Selected(New AccesoDatos.TField("B", "Suc_Id"))
                .Selected(New AccesoDatos.TField("B", "Suc_Nombre"))
                .Selected(New AccesoDatos.TField("B", "Suc_Direccion"))
                .Selected(New AccesoDatos.TField("E", "Nivel1_Nombre"))
                .Selected(New AccesoDatos.TField("F", "Nivel2_Nombre"))
                .Selected(New AccesoDatos.TField("G", "Nivel3_Nombre"))

                .Selected(ExentoTicket)
                .Selected(GravadoTicket)
                .Selected(DescuentoTicket)
                .Selected(ImpuestoTicket)
                .Selected(Meta_Monto)
                .Selected(Meta_Dias_Habiles)
                .Selected(Meta_Dias_Transcurrido)

                .From(New WELVAVEX.AccesoDatos.TFrom("Sucursal", "B", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Tipo_Sucursal", "C", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Zona", "D", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Nivel1", "E", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Nivel2", "F", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Nivel3", "G", True))
                ' Ticket headers take alias A here, so the hierarchy and goal joins written
                ' against A work without change.
                .From(New WELVAVEX.AccesoDatos.TFrom("Ticket_Encabezado", "A", True))
                .From(New WELVAVEX.AccesoDatos.TFrom("Sucursal_Meta", "H", True))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("B", "Suc_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("C", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "TipoSucursal_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("C", "TipoSucursal_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("D", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Zona_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("D", "Zona_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("E", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Nivel1_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("E", "Nivel1_id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("F", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Nivel1_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("F", "Nivel1_id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Nivel2_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("F", "Nivel2_id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("G", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Nivel1_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("G", "Nivel1_id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Nivel2_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("G", "Nivel2_id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Nivel3_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("G", "Nivel3_id"))
                .Where(New WELVAVEX.AccesoDatos.TField("H", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("H", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("H", "Periodo"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("Convert(Varchar,Datepart(yyyy,A.Factura_Fecha))  +  RIGHT(100 + Datepart(mm,A.Factura_Fecha),2)"))

                ' Same one-day yyyyMMdd window as the invoice query, so tickets also count only
                ' for the current day.
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Factura_Fecha"), WELVAVEX.AccesoDatos.OperadoresFiltros.MayorOIgual, New WELVAVEX.AccesoDatos.TValue(Format(Hoy, "yyyyMMdd")))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Factura_Fecha"), WELVAVEX.AccesoDatos.OperadoresFiltros.menor, New WELVAVEX.AccesoDatos.TValue(Format(Hoy.AddDays(1), "yyyyMMdd")))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.diferente, New WELVAVEX.AccesoDatos.TValue(0))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.diferente, New WELVAVEX.AccesoDatos.TValue(0))

            End With
            ' The union members are added in this order: statistics, then invoices, then tickets.
            ' All three share one goal-column layout.
            _QUnion.AddSql(_QSucursal_Meta)
            _QUnion.AddSql(_QVentasTodo)
            _QUnion.AddSql(_QTickets)
            ' If the union fails to open, the flow jumps to the label that logs the union's own
            ' error message, skipping the row loop and the table registration.
            If _QUnion.Open = False Then GoTo SQL_Fail
            ' Each row in the union result is rewritten in place before the table is handed to
            ' _Data.
            For Each _dr As DataRow In _QUnion.Data.Rows

                ' Rebuilds the first day of the row's month from the six-character Periodo, adds a
                ' month and steps back a day to get the month's last day. For a key ending in 04,
                ' day one of month 4 becomes day one of month 5, then day 30 of month 4, so 30. A
                ' past month therefore counts every calendar day as elapsed.
                _dr.Item("Meta_Dias_Transcurrido") = CDate(_dr.Item("periodo").ToString.Substring(0, 4) & "-" & _dr.Item("periodo").ToString.Substring(4, 2) & "-01").AddMonths(1).AddDays(-1).Day
                ' For the current month, the count becomes today's day of the month instead. The
                ' key is built here in the same year plus zero-padded-month form as the SQL
                ' expression.
                If _dr.Item("Periodo") = Now.Year.ToString & Format(Now.Month, "00") Then
                    _dr.Item("Meta_Dias_Transcurrido") = Now.Day
                End If
                ' The elapsed count never exceeds the goal's working days. A 30-day month with
                ' Meta_Dias_Habiles of 22 stores 22, and a missing goal (IsNull 0) stores 0.
                If _dr.Item("Meta_Dias_Transcurrido") > _dr.Item("Meta_Dias_Habiles") Then
                    _dr.Item("Meta_Dias_Transcurrido") = _dr.Item("Meta_Dias_Habiles")
                End If
            Next
            ' The union's DataTable becomes part of the inherited _Data set, which is how callers
            ' reach the result after this method returns True.
            _Data.Tables.Add(_QUnion.Data)

            Return True
' Reached only through the GoTo when the union fails to open. The success path returns before this
' label.
SQL_Fail:
            ' Logs the union's own error text under the tag passed here. _MsgError is left
            ' unchanged on this path.
            MENSAJES.Metodos.Save_Msg(Me, _QUnion.MSG_Error, "Lista_Mentas")
            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
