' Builds one table for the dashboard that joins store targets with four row sources, each rolled
' up per company, month, zone, store type, store and the Nivel1–Nivel3 hierarchy. The four sources
' are daily statistics and inventory shrinkage movements from roughly the last 91 days, plus
' today's invoices and today's tickets. Four TQuery objects are built on the current transaction's
' connection and then combined in a TUnion. The combined rows are post-processed to fill the
' elapsed-days column, and the result is appended to the shared _Data DataSet. Callers read the
' table from _Data only when the method returns True; otherwise the error is recorded through
' Metodos.Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Seguridad

Partial Public Class TDashboardData
    Inherits TManagerTable


    ''' <summary>
    ''' Returns True after adding the combined table to Me._Data, and False after any failure. It
    ''' relies on Me._Transaccion already holding an open connection, because every query and the
    ''' union are created on it. Each SELECT branch must list exactly the same 21 columns in the
    ''' same order and with matching types: 12 descriptive columns, four money sums, three target
    ''' columns, the elapsed-days placeholder and the adjustment column. The union lines them up by
    ''' position, not by alias.
    ''' </summary>
    Public Function Lista_MERMAS_BD() As Boolean
        Try

            'Compras 
            Dim compra As New TQuery(Me._Transaccion.Conexion)

            'Ventas 
            Dim venta As New TQuery(Me._Transaccion.Conexion)

            'Venta Ticket
            Dim ventatick As New TQuery(Me._Transaccion.Conexion)

            'Movimiento de inventario 
            Dim mermas As New TQuery(Me._Transaccion.Conexion)

            'Union de todos 
            Dim CostoVentaBD As New TUnion(Me._Transaccion.Conexion)

            ' These four sums feed the Exento, Gravado, Descuento and Impuesto slots in the
            ' statistics branch, so that its money columns line up with the invoice and ticket
            ' sums of the other branches.
            Dim sumMetaMonto As New TSum(New TField("A", "Estadistica_Precio_Exento"), "Exento")
            Dim sumMetaDias As New TSum(New TField("A", "Estadistica_Precio_Gravado"), "Gravado")
            Dim sumPorcMerma As New TSum(New TField("A", "Estadistica_Descuento"), "Descuento")
            Dim sumMes As New TSum(New TField("A", "Estadistica_Impuesto"), "Impuesto")
            ' The three target columns are wrapped in IsNull with a default of 0, so a missing
            ' target value reads as zero instead of NULL. The same three objects are reused in
            ' every branch, which keeps slots 17 to 19 identical across the union.
            Dim hdrMeta_Monto As New TIsNull(New TField("H", "Meta_Monto"), New TValue(0), "Meta_Monto")
            Dim hdrMeta_Dias_Habiles As New TIsNull(New TField("H", "Porc_Merma"), New TValue(0), "Porc_Merma")
            Dim hdrPorc_Merma As New TIsNull(New TField("H", "Meta_Dias_Habiles"), New TValue(0), "Meta_Dias_Habiles")
            ' A constant 0 is selected here as a placeholder. It reserves the
            ' Meta_Dias_Transcurrido column, which is overwritten per row after the union is
            ' opened.
            Dim hdrMeta_Dias_Transcurrido As New TValue(0, "Meta_Dias_Transcurrido")
            Dim ajuste As New TValue(0, "Ajuste")

            '#Region "Metas"

            compra.Selected(New TField("A", "Emp_Id"))
            ' Builds the period key as year followed by a two-digit month. For a date in March
            ' 2024, Datepart(yyyy) gives 2024 and RIGHT(100 + 3, 2) turns 103 into "03", so the
            ' key is "202403". The same expression is used to join Sucursal_Meta and is later
            ' parsed by the row loop.
            compra.Selected(New TField("", "Convert(Varchar,Datepart(yyyy,Fecha_Id))  +  RIGHT(100 + Datepart(mm,Fecha_Id),2)", "Periodo"))
            compra.Selected(New TField("D", "Zona_Id"))
            compra.Selected(New TField("D", "Zona_Nombre"))
            compra.Selected(New TField("C", "TipoSucursal_Id"))
            compra.Selected(New TField("C", "TipoSucursal_Nombre"))
            compra.Selected(New TField("B", "Suc_Id"))
            compra.Selected(New TField("B", "Suc_Nombre"))
            compra.Selected(New TField("B", "Suc_Direccion"))
            compra.Selected(New TField("E", "Nivel1_Nombre"))
            compra.Selected(New TField("F", "Nivel2_Nombre"))
            compra.Selected(New TField("G", "Nivel3_Nombre"))
            compra.Selected(sumMetaMonto)
            compra.Selected(sumMetaDias)
            compra.Selected(sumPorcMerma)
            compra.Selected(sumMes)
            compra.Selected(hdrMeta_Monto)
            compra.Selected(hdrMeta_Dias_Habiles)
            compra.Selected(hdrPorc_Merma)
            compra.Selected(hdrMeta_Dias_Transcurrido)
            compra.Selected(ajuste)

            ' The tables are listed in the FROM clause and joined through the equality conditions
            ' below. A row therefore survives only if every lookup and a matching Sucursal_Meta
            ' row exist for its company, store and month.
            compra.From(New TFrom("Sucursal", "B", True))
            compra.From(New TFrom("Tipo_Sucursal", "C", True))
            compra.From(New TFrom("Zona", "D", True))
            compra.From(New TFrom("Nivel1", "E", True))
            compra.From(New TFrom("Nivel2", "F", True))
            compra.From(New TFrom("Nivel3", "G", True))
            compra.From(New TFrom("Estadistica_Vta_Dia_Sucursal", "A", True))
            compra.From(New TFrom("Sucursal_Meta", "H", True))

            ' Each lookup table is tied to the store row on Emp_Id plus its own key. Nivel2 and
            ' Nivel3 also repeat the parent level ids, because their keys are composite.
            compra.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            compra.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))

            compra.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            compra.Where(New TField("B", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("C", "TipoSucursal_Id"))

            compra.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            compra.Where(New TField("B", "Zona_Id"), OperadoresFiltros.Igual, New TField("D", "Zona_Id"))

            compra.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            compra.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("E", "Nivel1_id"))

            compra.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            compra.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("F", "Nivel1_id"))
            compra.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("F", "Nivel2_id"))

            compra.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
            compra.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("G", "Nivel1_id"))
            compra.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("G", "Nivel2_id"))
            compra.Where(New TField("B", "Nivel3_id"), OperadoresFiltros.Igual, New TField("G", "Nivel3_id"))

            ' Sucursal_Meta is matched on company, store and the period key computed from
            ' A.Fecha_Id. A statistics row from a month that has no target row is dropped
            ' entirely.
            compra.Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            compra.Where(New TField("H", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            compra.Where(New TField("H", "Periodo"), OperadoresFiltros.Igual, New TField("Convert(Varchar,Datepart(yyyy,A.Fecha_Id))  +  RIGHT(100 + Datepart(mm,A.Fecha_Id),2)"))

            ' Rows with a zero company or store id are excluded.
            compra.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Diferente, New TValue(0))
            compra.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))

            ''se hizoe sta modificacion para que solo jale los 3 mese anteriores
            compra.Where(New TField("A", "Fecha_Id"), OperadoresFiltros.MayorOIgual, New TValue(Now.Date.AddDays(-91)))

            '#End Region


            '#Region "Ventas sin Ticket"

            Dim sumVentaExento As New TSum(New TField("A", "Factura_Exento_Bruto"), "Exento")
            ' The invoice amounts are given the same aliases as the statistics sums, so their
            ' position and name match the first branch of the union.
            Dim sumVentaGravado As New TSum(New TField("A", "Factura_Gravado_Bruto"), "Gravado")
            Dim sumVentaDescuento As New TSum(New TField("A", "Factura_Descuento"), "Descuento")
            Dim sumVentaImpuesto As New TSum(New TField("A", "Factura_Impuesto"), "Impuesto")


            ' Round-tripping through the short date string strips the time, leaving today at
            ' midnight. This value bounds both invoice branches.
            Dim FechaPeriodoBD As DateTime = CDate(Now.ToShortDateString)


            venta.Selected(New TField("A", "Emp_Id"))
            venta.Selected(New TField("", "Convert(Varchar,Datepart(yyyy,Factura_Fecha))  +  RIGHT(100 + Datepart(mm,Factura_Fecha),2)", "Periodo"))
            venta.Selected(New TField("D", "Zona_Id"))
            venta.Selected(New TField("D", "Zona_Nombre"))
            venta.Selected(New TField("C", "TipoSucursal_Id"))
            venta.Selected(New TField("C", "TipoSucursal_Nombre"))
            venta.Selected(New TField("B", "Suc_Id"))
            venta.Selected(New TField("B", "Suc_Nombre"))
            venta.Selected(New TField("B", "Suc_Direccion"))
            venta.Selected(New TField("E", "Nivel1_Nombre"))
            venta.Selected(New TField("F", "Nivel2_Nombre"))
            venta.Selected(New TField("G", "Nivel3_Nombre"))
            venta.Selected(sumVentaExento)
            venta.Selected(sumVentaGravado)
            venta.Selected(sumVentaDescuento)
            venta.Selected(sumVentaImpuesto)
            venta.Selected(hdrMeta_Monto)
            venta.Selected(hdrMeta_Dias_Habiles)
            venta.Selected(hdrPorc_Merma)
            venta.Selected(hdrMeta_Dias_Transcurrido)
            venta.Selected(ajuste)

            ' Invoice headers are the fact table for this branch. The joins and the zero-id
            ' filters mirror the statistics branch, and only the period expression uses
            ' Factura_Fecha.
            venta.From(New TFrom("Factura_Encabezado", "A", True))
            venta.From(New TFrom("Sucursal", "B", True))
            venta.From(New TFrom("Tipo_Sucursal", "C", True))
            venta.From(New TFrom("Zona", "D", True))
            venta.From(New TFrom("Nivel1", "E", True))
            venta.From(New TFrom("Nivel2", "F", True))
            venta.From(New TFrom("Nivel3", "G", True))
            venta.From(New TFrom("Sucursal_Meta", "H", True))

            venta.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            venta.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))

            venta.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            venta.Where(New TField("B", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("C", "TipoSucursal_Id"))

            venta.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            venta.Where(New TField("B", "Zona_Id"), OperadoresFiltros.Igual, New TField("D", "Zona_Id"))

            venta.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            venta.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("E", "Nivel1_id"))

            venta.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            venta.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("F", "Nivel1_id"))
            venta.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("F", "Nivel2_id"))

            venta.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
            venta.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("G", "Nivel1_id"))
            venta.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("G", "Nivel2_id"))
            venta.Where(New TField("B", "Nivel3_id"), OperadoresFiltros.Igual, New TField("G", "Nivel3_id"))

            venta.Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            venta.Where(New TField("H", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            ' The target row is matched on the month of the invoice date, using the same
            ' year-plus-two-digit-month expression as the select list.
            venta.Where(New TField("H", "Periodo"), OperadoresFiltros.Igual, New TField("Convert(Varchar,Datepart(yyyy,A.Factura_Fecha))  +  RIGHT(100 + Datepart(mm,A.Factura_Fecha),2)"))

            venta.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Diferente, New TValue(0))
            venta.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))

            ' These two filters form the half-open range from today inclusive to tomorrow
            ' exclusive, with both bounds sent as yyyyMMdd strings. If today is the 15th, only
            ' invoices dated on the 15th pass, whatever their time of day.
            venta.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Format(FechaPeriodoBD, "yyyyMMdd")))
            venta.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(Format(FechaPeriodoBD.AddDays(1), "yyyyMMdd")))

            '#End Region


            '#Region "VentaTicket"

            Dim sumVentaExento_ As New TSum(New TField("A", "Factura_Exento_Bruto"), "Exento")
            ' These sums mirror those of the invoice branch. They are separate objects, but they
            ' read the same column names from Ticket_Encabezado.
            Dim sumVentaGravado_ As New TSum(New TField("A", "Factura_Gravado_Bruto"), "Gravado")
            Dim sumVentaDescuento_ As New TSum(New TField("A", "Factura_Descuento"), "Descuento")
            Dim sumVentaImpuesto_ As New TSum(New TField("A", "Factura_Impuesto"), "Impuesto")

            ventatick.Selected(New TField("A", "Emp_Id"))
            ventatick.Selected(New TField("", "Convert(Varchar,Datepart(yyyy,Factura_Fecha))  +  RIGHT(100 + Datepart(mm,Factura_Fecha),2)", "Periodo"))
            ventatick.Selected(New TField("D", "Zona_Id"))
            ventatick.Selected(New TField("D", "Zona_Nombre"))
            ventatick.Selected(New TField("C", "TipoSucursal_Id"))
            ventatick.Selected(New TField("C", "TipoSucursal_Nombre"))
            ventatick.Selected(New TField("B", "Suc_Id"))
            ventatick.Selected(New TField("B", "Suc_Nombre"))
            ventatick.Selected(New TField("B", "Suc_Direccion"))
            ventatick.Selected(New TField("E", "Nivel1_Nombre"))
            ventatick.Selected(New TField("F", "Nivel2_Nombre"))
            ventatick.Selected(New TField("G", "Nivel3_Nombre"))
            ventatick.Selected(sumVentaExento_)
            ventatick.Selected(sumVentaGravado_)
            ventatick.Selected(sumVentaDescuento_)
            ventatick.Selected(sumVentaImpuesto_)
            ventatick.Selected(hdrMeta_Monto)
            ventatick.Selected(hdrMeta_Dias_Habiles)
            ventatick.Selected(hdrPorc_Merma)
            ventatick.Selected(hdrMeta_Dias_Transcurrido)
            ventatick.Selected(ajuste)

            ventatick.From(New TFrom("Sucursal", "B", True))
            ventatick.From(New TFrom("Tipo_Sucursal", "C", True))
            ventatick.From(New TFrom("Zona", "D", True))
            ventatick.From(New TFrom("Nivel1", "E", True))
            ventatick.From(New TFrom("Nivel2", "F", True))
            ventatick.From(New TFrom("Nivel3", "G", True))
            ' Ticket headers take the place of invoice headers. The rest of this branch copies the
            ' invoice branch column for column, including the Factura_Fecha names.
            ventatick.From(New TFrom("Ticket_Encabezado", "A", True))
            ventatick.From(New TFrom("Sucursal_Meta", "H", True))

            ventatick.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            ventatick.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))

            ventatick.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            ventatick.Where(New TField("B", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("C", "TipoSucursal_Id"))

            ventatick.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            ventatick.Where(New TField("B", "Zona_Id"), OperadoresFiltros.Igual, New TField("D", "Zona_Id"))

            ventatick.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            ventatick.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("E", "Nivel1_id"))

            ventatick.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            ventatick.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("F", "Nivel1_id"))
            ventatick.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("F", "Nivel2_id"))

            ventatick.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
            ventatick.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("G", "Nivel1_id"))
            ventatick.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("G", "Nivel2_id"))
            ventatick.Where(New TField("B", "Nivel3_id"), OperadoresFiltros.Igual, New TField("G", "Nivel3_id"))

            ventatick.Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            ventatick.Where(New TField("H", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            ventatick.Where(New TField("H", "Periodo"), OperadoresFiltros.Igual, New TField("Convert(Varchar,Datepart(yyyy,A.Factura_Fecha))  +  RIGHT(100 + Datepart(mm,A.Factura_Fecha),2)"))

            ' This branch uses the same today-only window as the invoice branch, so the ticket
            ' rows also cover only the current day.
            ventatick.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Format(FechaPeriodoBD, "yyyyMMdd")))
            ventatick.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(Format(FechaPeriodoBD.AddDays(1), "yyyyMMdd")))

            ventatick.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Diferente, New TValue(0))
            ventatick.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))

            '#End Region

            '#Region "MERMAS"

            Dim sumMermas As New TSum(New TField("A", "Mov_Total * -1"), "Ajuste")

            ' The shrinkage branch takes its period from Mov_Fecha_Aplicado, the date the movement
            ' was applied, so the target lookup uses that month.
            mermas.Selected(New TField("A", "Emp_Id"))
            mermas.Selected(New TField("", "Convert(Varchar,Datepart(yyyy,A.Mov_Fecha_Aplicado))  +  RIGHT(100 + Datepart(mm,A.Mov_Fecha_Aplicado),2)", "Periodo"))
            mermas.Selected(New TField("D", "Zona_Id"))
            mermas.Selected(New TField("D", "Zona_Nombre"))
            mermas.Selected(New TField("C", "TipoSucursal_Id"))
            mermas.Selected(New TField("C", "TipoSucursal_Nombre"))
            mermas.Selected(New TField("B", "Suc_Id"))
            mermas.Selected(New TField("B", "Suc_Nombre"))
            mermas.Selected(New TField("B", "Suc_Direccion"))
            mermas.Selected(New TField("E", "Nivel1_Nombre"))
            mermas.Selected(New TField("F", "Nivel2_Nombre"))
            mermas.Selected(New TField("G", "Nivel3_Nombre"))
            ' These four constant zeros fill the Exento, Gravado, Descuento and Impuesto slots, so
            ' that shrinkage rows add nothing to the sales amounts when they are combined.
            mermas.Selected(New TValue(0))
            mermas.Selected(New TValue(0))
            mermas.Selected(New TValue(0))
            mermas.Selected(New TValue(0))
            mermas.Selected(hdrMeta_Monto)
            mermas.Selected(hdrMeta_Dias_Habiles)
            mermas.Selected(hdrPorc_Merma)
            ' Zero placeholder for the elapsed-days slot, matching the alias-bearing value of the
            ' first branch.
            mermas.Selected(New TValue(0))
            ' Sums Mov_Total multiplied by -1 into the Ajuste column, which is the last slot. For
            ' example, a movement total of -150 contributes 150.
            mermas.Selected(sumMermas)

            mermas.From(New TFrom("Sucursal", "B", True))
            mermas.From(New TFrom("Tipo_Sucursal", "C", True))
            mermas.From(New TFrom("Zona", "D", True))
            mermas.From(New TFrom("Nivel1", "E", True))
            mermas.From(New TFrom("Nivel2", "F", True))
            mermas.From(New TFrom("Nivel3", "G", True))
            mermas.From(New TFrom("Mov_Inventario_Encabezado", "A", True))
            ' The movement type table is joined on company and type id, so each movement can be
            ' classified by its Tipo_Mov_Merma flag below.
            mermas.From(New TFrom("Tipo_Mov_Inventario", "I", True))
            mermas.From(New TFrom("Sucursal_Meta", "H", True))

            mermas.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("I", "Emp_Id"))
            mermas.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TField("I", "Tipo_Id"))

            mermas.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            mermas.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))

            mermas.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            mermas.Where(New TField("B", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("C", "TipoSucursal_Id"))

            mermas.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            mermas.Where(New TField("B", "Zona_Id"), OperadoresFiltros.Igual, New TField("D", "Zona_Id"))

            mermas.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            mermas.Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("E", "Nivel1_Id"))

            mermas.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            mermas.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("F", "Nivel1_id"))
            mermas.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("F", "Nivel2_id"))

            mermas.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
            mermas.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("G", "Nivel1_id"))
            mermas.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("G", "Nivel2_id"))
            mermas.Where(New TField("B", "Nivel3_id"), OperadoresFiltros.Igual, New TField("G", "Nivel3_id"))

            ' Keeps only movements whose type has Tipo_Mov_Merma equal to 1. All other inventory
            ' movements are left out of the adjustment.
            mermas.Where(New TField("I", "Tipo_Mov_Merma"), OperadoresFiltros.Igual, New TValue(1))

            mermas.Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            mermas.Where(New TField("H", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            ' The target row for a movement is found through the month in which that movement was
            ' applied.
            mermas.Where(New TField("H", "Periodo"), OperadoresFiltros.Igual, New TField("Convert(Varchar,Datepart(yyyy,A.Mov_Fecha_Aplicado))  +  RIGHT(100 + Datepart(mm,A.Mov_Fecha_Aplicado),2)"))

            mermas.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Diferente, New TValue(0))
            mermas.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))

            ''se hizoe sta modificacion para que solo jale los 3 mese anteriores
            mermas.Where(New TField("A", "Mov_Fecha_Aplicado"), OperadoresFiltros.MayorOIgual, New TValue(Now.Date.AddDays(-91)))

            '#End Region

            'Agrego pero el orden 
            CostoVentaBD.AddSql(compra)
            ' The order of AddSql decides the branch order in the combined statement. The first
            ' branch, statistics, carries the aliases that the later positional branches inherit.
            CostoVentaBD.AddSql(venta)
            CostoVentaBD.AddSql(ventatick)
            CostoVentaBD.AddSql(mermas)

            ' Open runs the combined statement. When it returns False, the error text is read from
            ' the union's MSG_Error and nothing is added to _Data.
            If CostoVentaBD.Open Then

                ' The loop rewrites the elapsed-days column row by row in the returned DataTable
                ' before that table is handed to _Data.
                For Each rowdatos As DataRow In CostoVentaBD.Data.Rows
                    ' Takes the first day of the row's period, moves forward one month and steps
                    ' back one day to get the month's last day. For "202402" this gives
                    ' 2024-02-29, so the value is 29. The lowercase "periodo" still resolves,
                    ' because DataRow lookup by column name falls back to a case-insensitive
                    ' match.
                    rowdatos("Meta_Dias_Transcurrido") = CDate(rowdatos("periodo").ToString.Substring(0, 4) & "-" & rowdatos("periodo").ToString.Substring(4, 2) & "-01").AddMonths(1).AddDays(-1).Day

                    ' For the current month, the elapsed days are today's day of the month rather
                    ' than the month length. On the 15th, for example, the value is 15.
                    If rowdatos("Periodo") = Now.Year.ToString & Format(Now.Month, "00") Then
                        rowdatos("Meta_Dias_Transcurrido") = Now.Day
                    End If

                    ' Caps the elapsed days at the value in the Meta_Dias_Habiles column. If that
                    ' column is 0, which is the IsNull default, the result is 0.
                    If (rowdatos("Meta_Dias_Transcurrido") > rowdatos("Meta_Dias_Habiles")) Then
                        rowdatos("Meta_Dias_Transcurrido") = rowdatos("Meta_Dias_Habiles")
                    End If

                Next



                ' The union's DataTable itself is added to the shared DataSet, which is how
                ' callers of this class reach the result.
                Me._Data.Tables.Add(CostoVentaBD.Data)
                Return True
            Else

                ' When Open fails, only Save_Msg is called, under the tag "Lista_Mentas".
                ' _MsgError is left unchanged in this path.
                Metodos.Save_Msg(Me, CostoVentaBD.MSG_Error, "Lista_Mentas")
                Return False

            End If

        Catch ex As Exception

            ' An exception raised while building, running or post-processing the queries is logged
            ' with its source and also stored in _MsgError before the method returns False.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False

        Finally


        End Try
    End Function


End Class
