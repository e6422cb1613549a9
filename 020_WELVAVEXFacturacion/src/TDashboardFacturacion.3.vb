' Produces per-branch sales-versus-goal rows for the billing dashboard by combining three queries
' in one union: daily branch statistics for roughly the last 91 days, today's invoice headers and
' today's ticket headers. Each query has the same column list and the same branch, type, zone and
' level joins. Each also joins to Sucursal_Meta on company, branch and the yyyyMM period, so its
' rows line up with the others. After the union is opened, code fills in an elapsed-days figure
' for each row, stores the table in the class's _Data set and projects the rows into
' TRegMetasDashboard objects. Any failure is logged and yields Nothing instead of a list.
Imports System.Data.SqlClient
Imports WELVAVEX.InterfazConta
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports QRCoder
Imports Welvavex.Parametros
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.InterfazAPI
Partial Public Class TDashboardFacturacion
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Returns one TRegMetasDashboard per union row, or Nothing when the union cannot be opened or
    ''' any step throws, so callers must test for Nothing before using the result. As a side effect,
    ''' the loaded DataTable is added to _Data.
    ''' </summary>
    Public Function Lista_Metas() As List(Of TRegMetasDashboard)
        Dim Lista As New List(Of TRegMetasDashboard)
        Try
            ' All three queries and the union use the transaction's connection, so they run on the
            ' same connection as the rest of this manager.
            Dim Lsql As New TQuery(_Transaccion.Conexion)
            Dim Lsql2 As New TQuery(_Transaccion.Conexion)
            Dim Lsql3 As New TQuery(_Transaccion.Conexion)

            Dim Lunion As New TUnion(_Transaccion.Conexion)
            ' These four sums give the first union branch the columns Exento, Gravado, Descuento
            ' and Impuesto, in that order. The invoice and ticket queries alias their own source
            ' columns to the same four names so the union columns match.
            Dim LsumPreciExento As New TSum(New TField("A", "Estadistica_Precio_Exento"), "Exento")
            Dim LsumPrecioGravado As New TSum(New TField("A", "Estadistica_Precio_Gravado"), "Gravado")
            Dim LsumDescuento As New TSum(New TField("A", "Estadistica_Descuento"), "Descuento")
            Dim LsumImpuesto As New TSum(New TField("A", "Estadistica_Impuesto"), "Impuesto")
            ' The goal amount and working-days columns fall back to 0 when null. The same objects
            ' are reused in all three queries.
            Dim lIsNullMetaMonto As New TIsNull(New TField("H", "Meta_Monto"), New TValue(0), "Meta_Monto")
            Dim lIsNullMetaDiasHabiles As New TIsNull(New TField("H", "Meta_Dias_Habiles"), New TValue(0), "Meta_Dias_Habiles")
            ' Constant 0 placeholder. The real elapsed-days value is written into this column
            ' after loading, because it depends on today's date and on the row's period.
            Dim lDiasTranscurridos As New TValue(0, "Meta_Dias_Transcurrido")

            Lsql.Selected(New TField("A", "Emp_Id"))
            ' Builds a six-character yyyyMM period: the year as text plus the last two characters
            ' of 100 + month. Month 3 gives 103 and so "03". Both the goal join and the day
            ' calculations after loading rely on this exact shape.
            Lsql.Selected(New TField("", "Convert(Varchar,Datepart(yyyy,Fecha_Id))  +  RIGHT(100 + Datepart(mm,Fecha_Id),2)", "Periodo"))
            Lsql.Selected(New TField("D", "Zona_Id"))
            Lsql.Selected(New TField("D", "Zona_Nombre"))
            Lsql.Selected(New TField("C", "TipoSucursal_Id"))
            Lsql.Selected(New TField("C", "TipoSucursal_Nombre"))
            Lsql.Selected(New TField("B", "Suc_Id"))
            Lsql.Selected(New TField("B", "Suc_Nombre"))
            Lsql.Selected(New TField("B", "Suc_Direccion"))
            Lsql.Selected(New TField("E", "Nivel1_Nombre"))
            Lsql.Selected(New TField("F", "Nivel2_Nombre"))
            Lsql.Selected(New TField("G", "Nivel3_Nombre"))
            Lsql.Selected(LsumPreciExento)
            Lsql.Selected(LsumPrecioGravado)
            Lsql.Selected(LsumDescuento)
            Lsql.Selected(LsumImpuesto)
            Lsql.Selected(lIsNullMetaMonto)
            Lsql.Selected(lIsNullMetaDiasHabiles)
            Lsql.Selected(lDiasTranscurridos)

            ' Joins are expressed as where equalities below. Each lookup table is matched on
            ' Emp_Id plus its own key, and the level tables are matched on the branch's full level
            ' path: Nivel3 needs the Nivel1, Nivel2 and Nivel3 ids.
            Lsql.From(New TFrom("Sucursal", "B", True))
            Lsql.From(New TFrom("Tipo_Sucursal", "C", True))
            Lsql.From(New TFrom("Zona", "D", True))
            Lsql.From(New TFrom("Nivel1", "E", True))
            Lsql.From(New TFrom("Nivel2", "F", True))
            Lsql.From(New TFrom("Nivel3", "G", True))
            Lsql.From(New TFrom("Estadistica_Vta_Dia_Sucursal", "A", True))
            Lsql.From(New TFrom("Sucursal_Meta", "H", True))

            Lsql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Lsql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))

            Lsql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Lsql.Where(New TField("B", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("C", "TipoSucursal_Id"))

            Lsql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            Lsql.Where(New TField("B", "Zona_Id"), OperadoresFiltros.Igual, New TField("D", "Zona_Id"))

            Lsql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            Lsql.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("E", "Nivel1_id"))

            Lsql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            Lsql.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("F", "Nivel1_id"))
            Lsql.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("F", "Nivel2_id"))

            Lsql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
            Lsql.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("G", "Nivel1_id"))
            Lsql.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("G", "Nivel2_id"))
            Lsql.Where(New TField("B", "Nivel3_id"), OperadoresFiltros.Igual, New TField("G", "Nivel3_id"))

            ' The goal row is matched by company, branch and the same yyyyMM period computed from
            ' A.Fecha_Id. Because this is an equality join, a branch-month with no Sucursal_Meta
            ' row drops out of the result entirely.
            Lsql.Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Lsql.Where(New TField("H", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Lsql.Where(New TField("H", "Periodo"), OperadoresFiltros.Igual, New TField("Convert(Varchar,Datepart(yyyy,A.Fecha_Id))  +  RIGHT(100 + Datepart(mm,A.Fecha_Id),2)"))

            ' Rows whose company or branch id is 0 are excluded.
            Lsql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Diferente, New TValue(0))
            Lsql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
            ' The lower bound uses Now including its time of day, so the window starts 91 days
            ' back at the current clock time, not at midnight.
            Lsql.Where(New TField("A", "Fecha_Id"), OperadoresFiltros.MayorOIgual, New TValue(Now.AddDays(-91)))

            ' The round trip through the short date string drops the time part, leaving today at
            ' midnight. This value sets the today-only bounds of the invoice and ticket queries.
            Dim FechaHoy As Date = CDate(Now.ToShortDateString)

            ' Invoice totals, aliased to the same four names as the statistics sums so the union
            ' columns line up.
            Dim LsumE As New TSum(New TField("A", "Factura_Exento_Bruto"), "Exento")
            Dim LsumG As New TSum(New TField("A", "Factura_Gravado_Bruto"), "Gravado")
            Dim LsumD As New TSum(New TField("A", "Factura_Descuento"), "Descuento")
            Dim LsumI As New TSum(New TField("A", "Factura_Impuesto"), "Impuesto")

            Lsql2.Selected(New TField("A", "Emp_Id"))
            Lsql2.Selected(New TField("", "Convert(Varchar,Datepart(yyyy,Factura_Fecha))  +  RIGHT(100 + Datepart(mm,Factura_Fecha),2)", "Periodo"))
            Lsql2.Selected(New TField("D", "Zona_Id"))
            Lsql2.Selected(New TField("D", "Zona_Nombre"))
            Lsql2.Selected(New TField("C", "TipoSucursal_Id"))
            Lsql2.Selected(New TField("C", "TipoSucursal_Nombre"))
            Lsql2.Selected(New TField("B", "Suc_Id"))
            Lsql2.Selected(New TField("B", "Suc_Nombre"))
            Lsql2.Selected(New TField("B", "Suc_Direccion"))
            Lsql2.Selected(New TField("E", "Nivel1_Nombre"))
            Lsql2.Selected(New TField("F", "Nivel2_Nombre"))
            Lsql2.Selected(New TField("G", "Nivel3_Nombre"))
            Lsql2.Selected(LsumE)
            Lsql2.Selected(LsumG)
            Lsql2.Selected(LsumD)
            Lsql2.Selected(LsumI)
            Lsql2.Selected(lIsNullMetaMonto)
            Lsql2.Selected(lIsNullMetaDiasHabiles)
            Lsql2.Selected(lDiasTranscurridos)

            ' Invoice headers feed the second union branch. The fact table is listed first here,
            ' but the join conditions are the same as in the statistics query.
            Lsql2.From(New TFrom("Factura_Encabezado", "A", True))
            Lsql2.From(New TFrom("Sucursal", "B", True))
            Lsql2.From(New TFrom("Tipo_Sucursal", "C", True))
            Lsql2.From(New TFrom("Zona", "D", True))
            Lsql2.From(New TFrom("Nivel1", "E", True))
            Lsql2.From(New TFrom("Nivel2", "F", True))
            Lsql2.From(New TFrom("Nivel3", "G", True))
            Lsql2.From(New TFrom("Sucursal_Meta", "H", True))

            Lsql2.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Lsql2.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))

            Lsql2.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Lsql2.Where(New TField("B", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("C", "TipoSucursal_Id"))

            Lsql2.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            Lsql2.Where(New TField("B", "Zona_Id"), OperadoresFiltros.Igual, New TField("D", "Zona_Id"))

            Lsql2.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            Lsql2.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("E", "Nivel1_id"))

            Lsql2.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            Lsql2.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("F", "Nivel1_id"))
            Lsql2.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("F", "Nivel2_id"))

            Lsql2.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
            Lsql2.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("G", "Nivel1_id"))
            Lsql2.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("G", "Nivel2_id"))
            Lsql2.Where(New TField("B", "Nivel3_id"), OperadoresFiltros.Igual, New TField("G", "Nivel3_id"))

            Lsql2.Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Lsql2.Where(New TField("H", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            ' The period is computed from Factura_Fecha, so today's invoices match the current
            ' month's goal row.
            Lsql2.Where(New TField("H", "Periodo"), OperadoresFiltros.Igual, New TField("Convert(Varchar,Datepart(yyyy,A.Factura_Fecha))  +  RIGHT(100 + Datepart(mm,A.Factura_Fecha),2)"))

            Lsql2.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Diferente, New TValue(0))
            Lsql2.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
            ' Today's invoices, from today up to, but not including, tomorrow. Both bounds are
            ' passed as yyyyMMdd strings.
            Lsql2.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Format(FechaHoy, "yyyyMMdd")))
            ' The upper bound is the next day's yyyyMMdd and is exclusive, so invoices stamped at
            ' any time today are counted and none from the following day.
            Lsql2.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(Format(FechaHoy.AddDays(+1), "yyyyMMdd")))

            ' The ticket query gets its own set of sum objects rather than reusing LsumE through
            ' LsumI. The aliases stay the same.
            Dim LsumE2 As New TSum(New TField("A", "Factura_Exento_Bruto"), "Exento")
            Dim LsumG2 As New TSum(New TField("A", "Factura_Gravado_Bruto"), "Gravado")
            Dim LsumD2 As New TSum(New TField("A", "Factura_Descuento"), "Descuento")
            Dim LsumI2 As New TSum(New TField("A", "Factura_Impuesto"), "Impuesto")

            Lsql3.Selected(New TField("A", "Emp_Id"))
            Lsql3.Selected(New TField("", "Convert(Varchar,Datepart(yyyy,Factura_Fecha))  +  RIGHT(100 + Datepart(mm,Factura_Fecha),2)", "Periodo"))
            Lsql3.Selected(New TField("D", "Zona_Id"))
            Lsql3.Selected(New TField("D", "Zona_Nombre"))
            Lsql3.Selected(New TField("C", "TipoSucursal_Id"))
            Lsql3.Selected(New TField("C", "TipoSucursal_Nombre"))
            Lsql3.Selected(New TField("B", "Suc_Id"))
            Lsql3.Selected(New TField("B", "Suc_Nombre"))
            Lsql3.Selected(New TField("B", "Suc_Direccion"))
            Lsql3.Selected(New TField("E", "Nivel1_Nombre"))
            Lsql3.Selected(New TField("F", "Nivel2_Nombre"))
            Lsql3.Selected(New TField("G", "Nivel3_Nombre"))
            Lsql3.Selected(LsumE2)
            Lsql3.Selected(LsumG2)
            Lsql3.Selected(LsumD2)
            Lsql3.Selected(LsumI2)
            Lsql3.Selected(lIsNullMetaMonto)
            Lsql3.Selected(lIsNullMetaDiasHabiles)
            Lsql3.Selected(lDiasTranscurridos)

            Lsql3.From(New TFrom("Sucursal", "B", True))
            Lsql3.From(New TFrom("Tipo_Sucursal", "C", True))
            Lsql3.From(New TFrom("Zona", "D", True))
            Lsql3.From(New TFrom("Nivel1", "E", True))
            Lsql3.From(New TFrom("Nivel2", "F", True))
            Lsql3.From(New TFrom("Nivel3", "G", True))
            ' Ticket headers are filtered and matched to the goal period through a column named
            ' Factura_Fecha, just as in the invoice query.
            Lsql3.From(New TFrom("Ticket_Encabezado", "A", True))
            Lsql3.From(New TFrom("Sucursal_Meta", "H", True))

            Lsql3.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Lsql3.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))

            Lsql3.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Lsql3.Where(New TField("B", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("C", "TipoSucursal_Id"))

            Lsql3.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            Lsql3.Where(New TField("B", "Zona_Id"), OperadoresFiltros.Igual, New TField("D", "Zona_Id"))

            Lsql3.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            Lsql3.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("E", "Nivel1_id"))

            Lsql3.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            Lsql3.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("F", "Nivel1_id"))
            Lsql3.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("F", "Nivel2_id"))

            Lsql3.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
            Lsql3.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("G", "Nivel1_id"))
            Lsql3.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("G", "Nivel2_id"))
            Lsql3.Where(New TField("B", "Nivel3_id"), OperadoresFiltros.Igual, New TField("G", "Nivel3_id"))

            Lsql3.Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Lsql3.Where(New TField("H", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            ' The goal period for ticket rows comes from the ticket's Factura_Fecha, in the same
            ' yyyyMM shape as the other two queries.
            Lsql3.Where(New TField("H", "Periodo"), OperadoresFiltros.Igual, New TField("Convert(Varchar,Datepart(yyyy,A.Factura_Fecha))  +  RIGHT(100 + Datepart(mm,A.Factura_Fecha),2)"))

            ' This is the same today-only window as the invoice query, built from FechaHoy.
            Lsql3.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Format(FechaHoy, "yyyyMMdd")))
            Lsql3.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(Format(FechaHoy.AddDays(+1), "yyyyMMdd")))
            Lsql3.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Diferente, New TValue(0))
            Lsql3.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))

            ' The union order is statistics, then invoices, then tickets. All three must keep an
            ' identical column count and order for the union to combine them.
            Lunion.AddSql(Lsql)
            Lunion.AddSql(Lsql2)
            Lunion.AddSql(Lsql3)

            ' Open returns False on failure and leaves the reason in MSG_Error.
            If Lunion.Open() Then
                For Each row As DataRow In Lunion.Data.Rows
                    ' By default, elapsed days is the last day of the period's month. The yyyyMM
                    ' text becomes the first of that month, one month is added and one day is
                    ' removed. For month 02 in a non-leap year this is the first of month 03 minus
                    ' one day, which gives 28.
                    row("Meta_Dias_Transcurrido") = CDate(row("periodo").ToString.Substring(0, 4) & "-" & row("periodo").ToString.Substring(4, 2) & "-01").AddMonths(1).AddDays(-1).Day
                    ' Rows for the current month use today's day number instead, so a goal month
                    ' still in progress counts only the days passed so far.
                    If row("Periodo") = Now.Year.ToString & Format(Now.Month, "00") Then
                        row("Meta_Dias_Transcurrido") = Now.Day
                    End If
                    ' Elapsed days never exceed the goal's working days. For example, day 25 with
                    ' 22 working days stores 22. A working-days value of 0, including a null
                    ' replaced by the ISNULL column, forces elapsed days to 0.
                    If row("Meta_Dias_Transcurrido") > row("Meta_Dias_Habiles") Then
                        row("Meta_Dias_Transcurrido") = row("Meta_Dias_Habiles")
                    End If
                Next
                ' The adjusted table, with its elapsed-days column filled in, is added to the
                ' class's _Data set.
                _Data.Tables.Add(Lunion.Data)
            Else
                ' A failure here is only logged, under the name "Lista_Ventas". Execution then
                ' continues to the second Open below.
                Metodos.Save_Msg(Me, Lunion.MSG_Error, "Lista_Ventas")
            End If

            ' Open is called again for the projection. When it returns False the list becomes
            ' Nothing, and this second failure is not logged.
            If Lunion.Open Then
                ' This recomputes the elapsed days from Periodo instead of reading the column set
                ' in the loop above, and applies the same working-days cap.
                Lista = (From DataRow In Lunion.Data.Rows
                    Select New TRegMetasDashboard With {
                        .Emp_Id = DataRow("Emp_Id"),
                        .Periodo = DataRow("Periodo"),
                        .Zona_Id = DataRow("Zona_Id"),
                        .Zona_Nombre = DataRow("Zona_Nombre"),
                        .Tipo_Sucursal_Id = DataRow("TipoSucursal_Id"),
                        .Tipo_Sucursal_Nombre = DataRow("TipoSucursal_Nombre"),
                        .Suc_Id = DataRow("Suc_Id"),
                        .Suc_Nombre = DataRow("Suc_Nombre"),
                        .Suc_Direccion = DataRow("Suc_Direccion"),
                        .Descuento = DataRow("Descuento"),
                        .Nivel1_Nombre = DataRow("Nivel1_Nombre"),
                        .Nivel2_Nombre = DataRow("Nivel2_Nombre"),
                        .Nivel3_Nombre = DataRow("Nivel3_Nombre"),
                        .Exento = DataRow("Exento"),
                        .Gravado = DataRow("Gravado"),
                        .Impuesto = DataRow("Impuesto"),
                        .Meta_Monto = DataRow("Meta_Monto"),
                        .Meta_Dias_Habiles = DataRow("Meta_Dias_Habiles"),
                        .Meta_Dias_Transacurridos = Math.Min(CInt(IIf(DataRow("Periodo") = Now.Year.ToString & Format(Now.Month, "00"), Now.Day, CDate(DataRow("Periodo").ToString.Substring(0, 4) & "-" & DataRow("Periodo").ToString.Substring(4, 2) & "-01").AddMonths(1).AddDays(-1).Day)), CInt(DataRow("Meta_Dias_Habiles"))),
                        .FechaGeneracion = Now
                    }).ToList
            Else
                Lista = Nothing
            End If
        Catch ex As Exception
            ' Any exception, including a failed conversion of a column value during the
            ' projection, is logged with its source and kept in _MsgError. The method then returns
            ' Nothing instead of a partial list.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Lista = Nothing
        End Try

        Return Lista
    End Function

End Class
