' Builds the shrinkage dashboard data for the billing module. Lista_Mermas assembles four SELECT
' statements with the TQuery builder, combines them through a TUnion on the connection of the
' inherited _Transaccion, and maps each returned row into a TRegMermasDashboard. The four branches
' read daily sales statistics, today's invoices, today's tickets and inventory movements flagged
' as shrinkage. Each branch attaches the same branch, zone, branch type and three-level hierarchy
' names, plus that month's values from Sucursal_Meta. The union matches columns by position, so
' every branch must add its select items in the same order. Exceptions are passed to Save_Msg and
' kept in _MsgError instead of being thrown.
Imports WELVAVEX.AccesoDatos
#Region "Imports de Framework de Aplicación"
Imports WELVAVEX.AccesoTablas
#End Region
Imports WELVAVEX.MENSAJES

Partial Public Class TDashboardFacturacion
    Inherits TManagerTable

#Region "Campos del reporte del dashboard"

    ''' <summary>
    ''' Returns one list item per union row, or Nothing when the union fails to open or any step
    ''' throws. An opened union with no rows yields an empty list, so callers must tell Nothing
    ''' apart from empty. The sales branches fill Exento, Gravado, Descuento and Impuesto and leave
    ''' Ajuste at 0. The inventory branch fills only Ajuste. Rows are not merged, so one branch and
    ''' month can appear in rows from several sources.
    ''' </summary>
    Public Function Lista_Mermas() As List(Of TRegMermasDashboard)
        Dim Lista As New List(Of TRegMermasDashboard)
        Try
            ' All four queries and the union share the connection held by _Transaccion.
            Dim Sql As New TQuery(_Transaccion.Conexion)
            Dim Sql1 As New TQuery(_Transaccion.Conexion)
            Dim Sql2 As New TQuery(_Transaccion.Conexion)
            Dim Sql3 As New TQuery(_Transaccion.Conexion)

            Dim oSqlUnion As New TUnion(_Transaccion.Conexion)
            ' The statistics branch is added to the union first, so the aliases of these sums
            ' become the column names that the mapping reads. Exento, Gravado, Descuento and
            ' Impuesto must keep these exact aliases.
            Dim Sql_Exento1 As New TSum(New TField("A", "Estadistica_Precio_Exento"), "Exento")
            Dim Sql_Gravado1 As New TSum(New TField("A", "Estadistica_Precio_Gravado"), "Gravado")


            Dim Sql_Descuento1 As New TSum(New TField("A", "Estadistica_Descuento"), "Descuento")
            Dim sql_Impuesto1 As New TSum(New TField("A", "Estadistica_Impuesto"), "Impuesto")

            ' The same target objects are reused in all four branches. IsNull turns a null value
            ' into 0, so Meta_Monto, Porc_Merma and Meta_Dias_Habiles arrive as numbers even when
            ' Sucursal_Meta holds nulls.
            Dim sql_Meta_Monto As New TIsNull(New TField("H", "Meta_Monto"), New TValue(0), "Meta_Monto")
            Dim sql_Meta_Porc As New TIsNull(New TField("H", "Porc_Merma"), New TValue(0), "Porc_Merma")

            Dim sql_Dias_Habiles As New TIsNull(New TField("H", "Meta_Dias_Habiles"), New TValue(0), "Meta_Dias_Habiles")
            ' This constant 0 only keeps the Meta_Dias_Transcurrido position in the union. The
            ' mapping never reads this column and computes the elapsed days from Periodo instead.
            Dim sql_Dias_Transcurridos As New TValue(0, "Meta_Dias_Transcurrido")

            ' The sales branches report no inventory adjustment, so they put 0 here. Only the
            ' inventory branch puts a sum in the Ajuste position.
            Dim sql_Ajustes As New TValue(0, "Ajuste")


            Sql.Selected(New TField("A", "Emp_Id"))
            ' Builds the period key as the year followed by a two-digit month. Adding 100 before
            ' RIGHT(...,2) pads the month: month 3 gives 103 and then '03', while month 11 gives
            ' 111 and then '11'. The same expression is used in the Sucursal_Meta match and in
            ' every other branch, so all copies must change together.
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

            ' The aggregates follow the twelve descriptive columns. Positions 13 to 16 must hold
            ' Exento, Gravado, Descuento and Impuesto in that order in every branch.
            Sql.Selected(Sql_Exento1)
            Sql.Selected(Sql_Gravado1)
            Sql.Selected(Sql_Descuento1)
            Sql.Selected(sql_Impuesto1)

            ' Positions 17 to 21 hold the three target values, the elapsed-days constant and
            ' Ajuste. The other branches repeat this same order.
            Sql.Selected(sql_Meta_Monto)
            Sql.Selected(sql_Meta_Porc)
            Sql.Selected(sql_Dias_Habiles)
            Sql.Selected(sql_Dias_Transcurridos)
            Sql.Selected(sql_Ajustes)


            ' The tables are related only through the Where equalities that follow. The alias
            ' letters used in those fields must match the aliases given here.
            Sql.From(New TFrom("Sucursal", "B", True))
            Sql.From(New TFrom("Tipo_Sucursal", "C", True))
            Sql.From(New TFrom("Zona", "D", True))
            Sql.From(New TFrom("Nivel1", "E", True))
            Sql.From(New TFrom("Nivel2", "F", True))
            Sql.From(New TFrom("Nivel3", "G", True))
            Sql.From(New TFrom("Estadistica_Vta_Dia_Sucursal", "A", True))
            Sql.From(New TFrom("Sucursal_Meta", "H", True))


            ' Sales statistics are tied to their branch by company and branch id. Every lookup
            ' table is keyed by company as well, so each join pair includes Emp_Id.
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))

            Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Sql.Where(New TField("B", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("C", "TipoSucursal_Id"))
            Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            Sql.Where(New TField("B", "Zona_Id"), OperadoresFiltros.Igual, New TField("D", "Zona_Id"))
            Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            Sql.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("E", "Nivel1_id"))
            Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            ' Nivel2 is keyed by its own id together with its Nivel1 id, and Nivel3 by all three
            ' level ids. A level id therefore identifies a row only together with its parent ids.
            Sql.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("F", "Nivel1_id"))
            Sql.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("F", "Nivel2_id"))
            Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
            Sql.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("G", "Nivel1_id"))
            Sql.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("G", "Nivel2_id"))
            Sql.Where(New TField("B", "Nivel3_id"), OperadoresFiltros.Igual, New TField("G", "Nivel3_id"))

            ' Targets are matched per company, branch and month. A daily statistics row picks up
            ' the Sucursal_Meta row for the month its Fecha_Id falls in.
            Sql.Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sql.Where(New TField("H", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Sql.Where(New TField("H", "Periodo"), OperadoresFiltros.Igual, New TField("Convert(Varchar,Datepart(yyyy,A.Fecha_Id))  +  RIGHT(100 + Datepart(mm,A.Fecha_Id),2)"))
            ' Rows with company id 0 or branch id 0 are excluded from this and every other branch.
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Diferente, New TValue(0))
            Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
            ' Limits rows to roughly the last 91 days. Now keeps its time of day, so the cutoff is
            ' 91 days before the current moment, and Mayor excludes that exact instant.
            Sql.Where(New TField("A", "Fecha_Id"), OperadoresFiltros.Mayor, New TValue(Now.AddDays(-91)))

            ' Converting to the short date string and back drops the time of day, leaving today at
            ' midnight. The invoice and ticket date bounds are built from this value.
            Dim Hoy As Date = CDate(Now.ToShortDateString)

            ' The invoice branch sums gross exempt amount, gross taxed amount, discount and tax
            ' from the invoice headers. These sums land in the same positions as the statistics
            ' sums.
            Dim Sql_Exento2 As New TSum(New TField("A", "Factura_Exento_Bruto"), "Exento")
            Dim Sql_Gravado2 As New TSum(New TField("A", "Factura_Gravado_Bruto"), "Gravado")
            Dim Sql_Descuento2 As New TSum(New TField("A", "Factura_Descuento"), "Descuento")
            Dim sql_Impuesto2 As New TSum(New TField("A", "Factura_Impuesto"), "Impuesto")


            ' The column order mirrors the statistics branch exactly; only the period is derived
            ' from Factura_Fecha.
            Sql1.Selected(New TField("A", "Emp_Id"))
            Sql1.Selected(New TField("", "Convert(Varchar,Datepart(yyyy,Factura_Fecha))  +  RIGHT(100 + Datepart(mm,Factura_Fecha),2)", "Periodo"))
            Sql1.Selected(New TField("D", "Zona_Id"))
            Sql1.Selected(New TField("D", "Zona_Nombre"))
            Sql1.Selected(New TField("C", "TipoSucursal_Id"))
            Sql1.Selected(New TField("C", "TipoSucursal_Nombre"))
            Sql1.Selected(New TField("B", "Suc_Id"))
            Sql1.Selected(New TField("B", "Suc_Nombre"))
            Sql1.Selected(New TField("B", "Suc_Direccion"))

            Sql1.Selected(New TField("E", "Nivel1_Nombre"))
            Sql1.Selected(New TField("F", "Nivel2_Nombre"))
            Sql1.Selected(New TField("G", "Nivel3_Nombre"))

            Sql1.Selected(Sql_Exento2)
            Sql1.Selected(Sql_Gravado2)
            Sql1.Selected(Sql_Descuento2)
            Sql1.Selected(sql_Impuesto2)
            Sql1.Selected(sql_Meta_Monto)
            Sql1.Selected(sql_Meta_Porc)
            Sql1.Selected(sql_Dias_Habiles)
            Sql1.Selected(sql_Dias_Transcurridos)
            Sql1.Selected(sql_Ajustes)


            Sql1.From(New TFrom("Factura_Encabezado", "A", True))
            Sql1.From(New TFrom("Sucursal", "B", True))
            Sql1.From(New TFrom("Tipo_Sucursal", "C", True))
            Sql1.From(New TFrom("Zona", "D", True))
            Sql1.From(New TFrom("Nivel1", "E", True))
            Sql1.From(New TFrom("Nivel2", "F", True))
            Sql1.From(New TFrom("Nivel3", "G", True))
            Sql1.From(New TFrom("Sucursal_Meta", "H", True))

            Sql1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Sql1.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))

            Sql1.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Sql1.Where(New TField("B", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("C", "TipoSucursal_Id"))
            Sql1.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            Sql1.Where(New TField("B", "Zona_Id"), OperadoresFiltros.Igual, New TField("D", "Zona_Id"))
            Sql1.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            Sql1.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("E", "Nivel1_id"))
            Sql1.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            Sql1.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("F", "Nivel1_id"))
            Sql1.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("F", "Nivel2_id"))
            Sql1.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
            Sql1.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("G", "Nivel1_id"))
            Sql1.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("G", "Nivel2_id"))
            Sql1.Where(New TField("B", "Nivel3_id"), OperadoresFiltros.Igual, New TField("G", "Nivel3_id"))

            Sql1.Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sql1.Where(New TField("H", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            ' The target month is derived from the invoice date, so today's invoices pick up the
            ' current month's target row.
            Sql1.Where(New TField("H", "Periodo"), OperadoresFiltros.Igual, New TField("Convert(Varchar,Datepart(yyyy,A.Factura_Fecha))  +  RIGHT(100 + Datepart(mm,A.Factura_Fecha),2)"))
            Sql1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Diferente, New TValue(0))
            Sql1.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
            ' The two bounds keep invoices from today's midnight inclusive and strictly before
            ' tomorrow's.
            Sql1.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Format(Hoy, "yyyyMMdd")))
            Sql1.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(Format(Hoy.AddDays(1), "yyyyMMdd")))


            Dim Sql_Exento3 As New TSum(New TField("A", "Factura_Exento_Bruto"), "Exento")
            Dim Sql_Gravado3 As New TSum(New TField("A", "Factura_Gravado_Bruto"), "Gravado")
            Dim Sql_Descuento3 As New TSum(New TField("A", "Factura_Descuento"), "Descuento")
            Dim sql_Impuesto3 As New TSum(New TField("A", "Factura_Impuesto"), "Impuesto")

            ' The ticket branch has the same shape as the invoice branch but reads
            ' Ticket_Encabezado, whose date column is also named Factura_Fecha here.
            Sql2.Selected(New TField("A", "Emp_Id"))
            Sql2.Selected(New TField("", "Convert(Varchar,Datepart(yyyy,Factura_Fecha))  +  RIGHT(100 + Datepart(mm,Factura_Fecha),2)", "Periodo"))
            Sql2.Selected(New TField("D", "Zona_Id"))
            Sql2.Selected(New TField("D", "Zona_Nombre"))

            Sql2.Selected(New TField("C", "TipoSucursal_Id"))
            Sql2.Selected(New TField("C", "TipoSucursal_Nombre"))

            Sql2.Selected(New TField("B", "Suc_Id"))
            Sql2.Selected(New TField("B", "Suc_Nombre"))
            Sql2.Selected(New TField("B", "Suc_Direccion"))
            Sql2.Selected(New TField("E", "Nivel1_Nombre"))
            Sql2.Selected(New TField("F", "Nivel2_Nombre"))
            Sql2.Selected(New TField("G", "Nivel3_Nombre"))
            Sql2.Selected(Sql_Exento3)
            Sql2.Selected(Sql_Gravado3)
            Sql2.Selected(Sql_Descuento3)
            Sql2.Selected(sql_Impuesto3)

            ' Monto de mermas
            Sql2.Selected(sql_Meta_Monto)
            Sql2.Selected(sql_Meta_Porc)
            Sql2.Selected(sql_Dias_Habiles)
            Sql2.Selected(sql_Dias_Transcurridos)
            Sql2.Selected(sql_Ajustes)


            Sql2.From(New TFrom("Sucursal", "B", True))
            Sql2.From(New TFrom("Tipo_Sucursal", "C", True))
            Sql2.From(New TFrom("Zona", "D", True))
            Sql2.From(New TFrom("Nivel1", "E", True))
            Sql2.From(New TFrom("Nivel2", "F", True))
            Sql2.From(New TFrom("Nivel3", "G", True))
            Sql2.From(New TFrom("Ticket_Encabezado", "A", True))
            Sql2.From(New TFrom("Sucursal_Meta", "H", True))

            Sql2.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Sql2.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))

            Sql2.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Sql2.Where(New TField("B", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("C", "TipoSucursal_Id"))
            Sql2.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            Sql2.Where(New TField("B", "Zona_Id"), OperadoresFiltros.Igual, New TField("D", "Zona_Id"))
            Sql2.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            Sql2.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("E", "Nivel1_id"))
            Sql2.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            Sql2.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("F", "Nivel1_id"))
            Sql2.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("F", "Nivel2_id"))
            Sql2.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
            Sql2.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("G", "Nivel1_id"))
            Sql2.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("G", "Nivel2_id"))
            Sql2.Where(New TField("B", "Nivel3_id"), OperadoresFiltros.Igual, New TField("G", "Nivel3_id"))
            Sql2.Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sql2.Where(New TField("H", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Sql2.Where(New TField("H", "Periodo"), OperadoresFiltros.Igual, New TField("Convert(Varchar,Datepart(yyyy,A.Factura_Fecha))  +  RIGHT(100 + Datepart(mm,A.Factura_Fecha),2)"))
            ' Tickets are limited to today, using the same Hoy-based bounds as invoices.
            Sql2.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Format(Hoy, "yyyyMMdd")))
            Sql2.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(Format(Hoy.AddDays(1), "yyyyMMdd")))
            Sql2.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Diferente, New TValue(0))
            Sql2.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
            ' The adjustment is the negated movement total, so movements with totals of 100 and 50
            ' sum to -150.
            Dim Sql_Ajustes3 As New TSum(New TField("A", "Mov_Total * -1"), "Ajuste")


            Sql3.Selected(New TField("A", "Emp_Id"))
            ' The inventory branch takes its period from the date on which each movement was
            ' applied.
            Sql3.Selected(New TField("", "Convert(Varchar,Datepart(yyyy,A.Mov_Fecha_Aplicado))  +  RIGHT(100 + Datepart(mm,A.Mov_Fecha_Aplicado),2)", "Periodo"))
            Sql3.Selected(New TField("D", "Zona_Id"))
            Sql3.Selected(New TField("D", "Zona_Nombre"))
            Sql3.Selected(New TField("C", "TipoSucursal_Id"))
            Sql3.Selected(New TField("C", "TipoSucursal_Nombre"))
            Sql3.Selected(New TField("B", "Suc_Id"))
            Sql3.Selected(New TField("B", "Suc_Nombre"))
            Sql3.Selected(New TField("B", "Suc_Direccion"))
            Sql3.Selected(New TField("E", "Nivel1_Nombre"))
            Sql3.Selected(New TField("F", "Nivel2_Nombre"))
            Sql3.Selected(New TField("G", "Nivel3_Nombre"))

            ' These four unaliased zeros fill the Exento, Gravado, Descuento and Impuesto
            ' positions. The union takes column names from the first query, so these positions are
            ' still read under those names.
            Sql3.Selected(New TValue(0))
            Sql3.Selected(New TValue(0))
            Sql3.Selected(New TValue(0))
            Sql3.Selected(New TValue(0))

            'Monto de mermas
            Sql3.Selected(sql_Meta_Monto)
            Sql3.Selected(sql_Meta_Porc)
            Sql3.Selected(sql_Dias_Habiles)
            ' A zero in the Meta_Dias_Transcurrido position keeps the column count equal to the
            ' other branches.
            Sql3.Selected(New TValue(0))

            ' This last position is read as Ajuste and mapped to Ajuste_Inv.
            Sql3.Selected(Sql_Ajustes3)

            Sql3.From(New TFrom("Sucursal", "B", True))
            Sql3.From(New TFrom("Tipo_Sucursal", "C", True))
            Sql3.From(New TFrom("Zona", "D", True))
            Sql3.From(New TFrom("Nivel1", "E", True))
            Sql3.From(New TFrom("Nivel2", "F", True))
            Sql3.From(New TFrom("Nivel3", "G", True))
            Sql3.From(New TFrom("Mov_Inventario_Encabezado", "A", True))
            Sql3.From(New TFrom("Tipo_Mov_Inventario", "I", True))
            Sql3.From(New TFrom("Sucursal_Meta", "H", True))

            ' Each movement header is joined to its movement type by company and type id, so that
            ' the shrinkage flag on the type can be tested.
            Sql3.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("I", "Emp_Id"))
            Sql3.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TField("I", "Tipo_Id"))


            Sql3.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Sql3.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            Sql3.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Sql3.Where(New TField("B", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("C", "TipoSucursal_Id"))
            Sql3.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            Sql3.Where(New TField("B", "Zona_Id"), OperadoresFiltros.Igual, New TField("D", "Zona_Id"))
            Sql3.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            Sql3.Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("E", "Nivel1_Id"))
            Sql3.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            Sql3.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("F", "Nivel1_id"))
            Sql3.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("F", "Nivel2_id"))
            Sql3.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
            Sql3.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("G", "Nivel1_id"))
            Sql3.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("G", "Nivel2_id"))
            Sql3.Where(New TField("B", "Nivel3_id"), OperadoresFiltros.Igual, New TField("G", "Nivel3_id"))

            ' Only movement types whose Tipo_Mov_Merma equals 1 contribute adjustment rows.
            Sql3.Where(New TField("I", "Tipo_Mov_Merma"), OperadoresFiltros.Igual, New TValue(1))

            Sql3.Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sql3.Where(New TField("H", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Sql3.Where(New TField("H", "Periodo"), OperadoresFiltros.Igual, New TField("Convert(Varchar,Datepart(yyyy,A.Mov_Fecha_Aplicado))  +  RIGHT(100 + Datepart(mm,A.Mov_Fecha_Aplicado),2)"))

            Sql3.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Diferente, New TValue(0))
            Sql3.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
            ' This cutoff uses Now.Date, so it falls at midnight 91 days ago. Movements applied
            ' later that same day are kept.
            Sql3.Where(New TField("A", "Mov_Fecha_Aplicado"), OperadoresFiltros.Mayor, New TValue(Now.Date.AddDays(-91)))

            ' The order of the AddSql calls sets which query comes first. The first one, the
            ' statistics branch, supplies the column names that the mapping below reads.
            oSqlUnion.AddSql(Sql)
            oSqlUnion.AddSql(Sql1)
            oSqlUnion.AddSql(Sql2)
            oSqlUnion.AddSql(Sql3)

            ' Open runs the combined statement and reports whether it succeeded; the rows are then
            ' read from Data.
            If oSqlUnion.Open Then
                ' Each row is handled late-bound as Object, so name lookups and assignments
                ' convert at run time; a missing column or unconvertible value throws into the
                ' Catch. For the current period, Meta_Dias_Transacurridos is today's day of the
                ' month. For any other period it is that month's last day: parse the first of the
                ' month, add one month, step back a day. A period ending in 04 gives 30. IIf
                ' evaluates both arguments, so this date parse runs for every row.
                Lista = (From A In oSqlUnion.Data.Rows.Cast(Of Object)()
                    Select New TRegMermasDashboard With {
                                .Emp_Id = A("Emp_Id"),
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
                                .Meta_Monto = A("Meta_Monto"),
                                .Meta_Porc = A("Porc_Merma"),
                                .Ajuste_Inv = A("Ajuste"),
                                .Meta_Dias_Habiles = A("Meta_Dias_Habiles"),
                                .Meta_Dias_Transacurridos = IIf(A("Periodo") = Now.Year.ToString & Format(Now.Month, "00"), Now.Day, CDate(A("Periodo").ToString.Substring(0, 4) & "-" & A("Periodo").ToString.Substring(4, 2) & "-01").AddMonths(1).AddDays(-1).Day),
                                .FechaGeneracion = Now
                        }).ToList
            Else
                ' A union that fails to open yields Nothing, not an empty list.
                Lista = Nothing
            End If
        Catch ex As Exception
            ' The exception message and source go to Save_Msg, and the message is also kept in
            ' _MsgError. Nothing is then returned instead of rethrowing.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Lista = Nothing
        End Try
        ' Both failure paths have already set Lista to Nothing. This single assignment therefore
        ' returns either the mapped list or Nothing.
        Lista_Mermas = Lista
    End Function
#End Region

End Class
