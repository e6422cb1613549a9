' Builds one sales dashboard list by running three aggregate queries over the same branch
' hierarchy and merging them with a union. The first query covers the daily per-branch sales
' statistics from the last 91 days. The second covers invoice headers dated today, and the third
' covers ticket headers dated today. Each query joins the source table to the branch, branch type,
' zone and three level tables, then emits the same twelve descriptive columns and four sums in the
' same order. The merged rows are mapped into TRegVentasDashboard objects, and any failure is
' logged and reported as Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TDashboardFacturacion : Inherits TManagerTable

#Region "Lista_Ventas"

    ''' <summary>
    ''' Returns one entry per union row, an empty list when the union opens with no rows, or Nothing
    ''' when the union fails to open or anything throws, so callers must check for Nothing
    ''' separately from an empty list.
    ''' </summary>
    Public Function Lista_Ventas() As List(Of WELVAVEX.AccesoTablas.TRegVentasDashboard)
        Dim myLista As New List(Of WELVAVEX.AccesoTablas.TRegVentasDashboard)
        Try

            ' All four query objects share the connection of the current _Transaccion, so the
            ' method must be called while that transaction holds an open connection.
            Dim QGet As New TQuery(_Transaccion.Conexion)
            Dim QGetFac As New TQuery(_Transaccion.Conexion)
            Dim QGetTiq As New TQuery(_Transaccion.Conexion)
            ' The union collects the three queries in the order they are added, and it is the only
            ' object actually opened against the database.
            Dim myUnion As New TUnion(_Transaccion.Conexion)

                ' The four sums are aliased Exento, Gravado, Descuento and Impuesto, and the other
                ' two queries reuse these exact aliases so the mapping below can read every row by
                ' the same names.
                Dim iExentoSum As TSum = New TSum(New TField("A", "Estadistica_Precio_Exento"), "Exento")
                Dim iGravadoSum As TSum = New TSum(New TField("A", "Estadistica_Precio_Gravado"), "Gravado")
                Dim iDescuentoSum As TSum = New TSum(New TField("A", "Estadistica_Descuento"), "Descuento")
                Dim iImpuestoSum As TSum = New TSum(New TField("A", "Estadistica_Impuesto"), "Impuesto")

                QGet.Selected(New TField("A", "Emp_Id"))
                ' Builds a six-character yyyymm period text from the date. For month 3, RIGHT(100
                ' + 3, 2) turns 103 into "03", which is appended to the four-digit year. For month
                ' 11, 111 yields "11", so the month is always two digits.
                QGet.Selected(New TField("", "Convert(Varchar,Datepart(yyyy,Fecha_Id))  +  RIGHT(100 + Datepart(mm,Fecha_Id),2)", "Periodo"))
                QGet.Selected(New TField("D", "Zona_Id"))
                QGet.Selected(New TField("D", "Zona_Nombre"))
                QGet.Selected(New TField("C", "TipoSucursal_Id"))
                QGet.Selected(New TField("C", "TipoSucursal_Nombre"))
                QGet.Selected(New TField("B", "Suc_Id"))
                QGet.Selected(New TField("B", "Suc_Nombre"))
                QGet.Selected(New TField("B", "Suc_Direccion"))
                QGet.Selected(New TField("E", "Nivel1_Nombre"))
                QGet.Selected(New TField("F", "Nivel2_Nombre"))
                QGet.Selected(New TField("G", "Nivel3_Nombre"))

                QGet.Selected(iExentoSum)
                QGet.Selected(iGravadoSum)
                QGet.Selected(iDescuentoSum)
                QGet.Selected(iImpuestoSum)

                ' Alias A is the source table, and B through G are the shared lookup tables; the
                ' later Where clauses depend on exactly these aliases.
                QGet.From(New TFrom("Estadistica_Vta_Dia_Sucursal", "A", True))
                QGet.From(New TFrom("Sucursal", "B", True))
                QGet.From(New TFrom("Tipo_Sucursal", "C", True))
                QGet.From(New TFrom("Zona", "D", True))
                QGet.From(New TFrom("Nivel1", "E", True))
                QGet.From(New TFrom("Nivel2", "F", True))
                QGet.From(New TFrom("Nivel3", "G", True))

                ' These conditions act as inner joins, so a source row whose branch, branch type,
                ' zone or level record is missing drops out of the result rather than appearing
                ' with empty names.
                QGet.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                QGet.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
                QGet.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                QGet.Where(New TField("B", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("C", "TipoSucursal_Id"))
                QGet.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                QGet.Where(New TField("B", "Zona_Id"), OperadoresFiltros.Igual, New TField("D", "Zona_Id"))

                ' The level tables are keyed hierarchically: Nivel1 matches on company and level
                ' 1, Nivel2 adds level 2, and Nivel3 adds level 3.
                QGet.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                QGet.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("E", "Nivel1_id"))

                QGet.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
                QGet.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("F", "Nivel1_id"))
                QGet.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("F", "Nivel2_id"))

                QGet.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
                QGet.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("G", "Nivel1_id"))
                QGet.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("G", "Nivel2_id"))
                QGet.Where(New TField("B", "Nivel3_id"), OperadoresFiltros.Igual, New TField("G", "Nivel3_id"))
                ' Rows for company 0 are excluded from every one of the three queries.
                QGet.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Diferente, New TValue(0))
                ' Now.AddDays(-91) keeps the current time of day, so the window starts 91 days
                ' back at this exact moment rather than at midnight.
                QGet.Where(New TField("A", "Fecha_Id"), OperadoresFiltros.MayorOIgual, New TValue(Now.AddDays(-91)))

                ' Round-tripping Now through its short date text drops the time of day, giving
                ' today's midnight for the half-open ranges used by the invoice and ticket
                ' queries.
                Dim _FechaHoy As Date = CDate(Now.ToShortDateString)

                ' The invoice query sums the gross exempt and gross taxed amounts under the same
                ' aliases as the statistics query, so both kinds of row land in the same dashboard
                ' fields.
                Dim iExentoSumBrutoFact As TSum = New TSum(New TField("A", "Factura_Exento_Bruto"), "Exento")
                Dim iGravadoSumBrutoFact As TSum = New TSum(New TField("A", "Factura_Gravado_Bruto"), "Gravado")
                Dim iDescuentoSumFact As TSum = New TSum(New TField("A", "Factura_Descuento"), "Descuento")
                Dim iImpuestoSumFact As TSum = New TSum(New TField("A", "Factura_Impuesto"), "Impuesto")

                QGetFac.Selected(New TField("A", "Emp_Id"))
                ' The period here uses the unqualified Factura_Fecha column and must produce the
                ' same alias, Periodo, as the statistics query.
                QGetFac.Selected(New TField("", "Convert(Varchar,Datepart(yyyy,Factura_Fecha))  +  RIGHT(100 + Datepart(mm,Factura_Fecha),2)", "Periodo"))
                QGetFac.Selected(New TField("D", "Zona_Id"))
                QGetFac.Selected(New TField("D", "Zona_Nombre"))
                QGetFac.Selected(New TField("C", "TipoSucursal_Id"))
                QGetFac.Selected(New TField("C", "TipoSucursal_Nombre"))
                QGetFac.Selected(New TField("B", "Suc_Id"))
                QGetFac.Selected(New TField("B", "Suc_Nombre"))
                QGetFac.Selected(New TField("B", "Suc_Direccion"))
                QGetFac.Selected(New TField("E", "Nivel1_Nombre"))
                QGetFac.Selected(New TField("F", "Nivel2_Nombre"))
                QGetFac.Selected(New TField("G", "Nivel3_Nombre"))

                QGetFac.Selected(iExentoSumBrutoFact)
                QGetFac.Selected(iGravadoSumBrutoFact)
                QGetFac.Selected(iDescuentoSumFact)
                QGetFac.Selected(iImpuestoSumFact)
                ' The invoice headers replace the statistics table as alias A, while the lookup
                ' aliases B through G and their join conditions are repeated unchanged.
                QGetFac.From(New TFrom("Factura_Encabezado", "A", True))
                QGetFac.From(New TFrom("Sucursal", "B", True))
                QGetFac.From(New TFrom("Tipo_Sucursal", "C", True))
                QGetFac.From(New TFrom("Zona", "D", True))
                QGetFac.From(New TFrom("Nivel1", "E", True))
                QGetFac.From(New TFrom("Nivel2", "F", True))
                QGetFac.From(New TFrom("Nivel3", "G", True))

                QGetFac.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                QGetFac.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
                QGetFac.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                QGetFac.Where(New TField("B", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("C", "TipoSucursal_Id"))
                QGetFac.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                QGetFac.Where(New TField("B", "Zona_Id"), OperadoresFiltros.Igual, New TField("D", "Zona_Id"))

                QGetFac.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                QGetFac.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("E", "Nivel1_id"))

                QGetFac.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
                QGetFac.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("F", "Nivel1_id"))
                QGetFac.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("F", "Nivel2_id"))

                QGetFac.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
                QGetFac.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("G", "Nivel1_id"))
                QGetFac.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("G", "Nivel2_id"))
                QGetFac.Where(New TField("B", "Nivel3_id"), OperadoresFiltros.Igual, New TField("G", "Nivel3_id"))

                ' The date test is half-open: it includes today from midnight and stops before
                ' tomorrow's yyyyMMdd value. For example, a header stamped at 23:59 today is kept,
                ' while one at midnight tomorrow is not.
                QGetFac.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Format(_FechaHoy, "yyyyMMdd")))
                QGetFac.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(Format(_FechaHoy.AddDays(1), "yyyyMMdd")))
                QGetFac.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Diferente, New TValue(0))

                ' The ticket query reads columns named Factura_* from Ticket_Encabezado and
                ' aliases them exactly as the other two queries do.
                Dim iExentoSumBruto As TSum = New TSum(New TField("A", "Factura_Exento_Bruto"), "Exento")
                Dim iGravadoSumBruto As TSum = New TSum(New TField("A", "Factura_Gravado_Bruto"), "Gravado")
                Dim iDescuentoSumTick As TSum = New TSum(New TField("A", "Factura_Descuento"), "Descuento")
                Dim iImpuestoSumTick As TSum = New TSum(New TField("A", "Factura_Impuesto"), "Impuesto")

                QGetTiq.Selected(New TField("A", "Emp_Id"))
                QGetTiq.Selected(New TField("", "Convert(Varchar,Datepart(yyyy,Factura_Fecha))  +  RIGHT(100 + Datepart(mm,Factura_Fecha),2)", "Periodo"))
                QGetTiq.Selected(New TField("D", "Zona_Id"))
                QGetTiq.Selected(New TField("D", "Zona_Nombre"))
                QGetTiq.Selected(New TField("C", "TipoSucursal_Id"))
                QGetTiq.Selected(New TField("C", "TipoSucursal_Nombre"))
                QGetTiq.Selected(New TField("B", "Suc_Id"))
                QGetTiq.Selected(New TField("B", "Suc_Nombre"))
                QGetTiq.Selected(New TField("B", "Suc_Direccion"))
                QGetTiq.Selected(New TField("E", "Nivel1_Nombre"))
                QGetTiq.Selected(New TField("F", "Nivel2_Nombre"))
                QGetTiq.Selected(New TField("G", "Nivel3_Nombre"))

                QGetTiq.Selected(iExentoSumBruto)
                QGetTiq.Selected(iGravadoSumBruto)
                QGetTiq.Selected(iDescuentoSumTick)
                QGetTiq.Selected(iImpuestoSumTick)

                ' The table list and join conditions mirror the invoice query exactly, with only
                ' the header table swapped.
                QGetTiq.From(New TFrom("Ticket_Encabezado", "A", True))
                QGetTiq.From(New TFrom("Sucursal", "B", True))
                QGetTiq.From(New TFrom("Tipo_Sucursal", "C", True))
                QGetTiq.From(New TFrom("Zona", "D", True))
                QGetTiq.From(New TFrom("Nivel1", "E", True))
                QGetTiq.From(New TFrom("Nivel2", "F", True))
                QGetTiq.From(New TFrom("Nivel3", "G", True))

                QGetTiq.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                QGetTiq.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
                QGetTiq.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                QGetTiq.Where(New TField("B", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("C", "TipoSucursal_Id"))
                QGetTiq.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                QGetTiq.Where(New TField("B", "Zona_Id"), OperadoresFiltros.Igual, New TField("D", "Zona_Id"))

                QGetTiq.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                QGetTiq.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("E", "Nivel1_id"))

                QGetTiq.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
                QGetTiq.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("F", "Nivel1_id"))
                QGetTiq.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("F", "Nivel2_id"))

                QGetTiq.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
                QGetTiq.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("G", "Nivel1_id"))
                QGetTiq.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("G", "Nivel2_id"))
                QGetTiq.Where(New TField("B", "Nivel3_id"), OperadoresFiltros.Igual, New TField("G", "Nivel3_id"))

                ' Uses the same single-day window as the invoice query, built from the same
                ' _FechaHoy, so both queries cover the same calendar day.
                QGetTiq.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Format(_FechaHoy, "yyyyMMdd")))
                QGetTiq.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(Format(_FechaHoy.AddDays(1), "yyyyMMdd")))
                QGetTiq.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Diferente, New TValue(0))

                '_________________________________________________________________________________
                myUnion.AddSql(QGet)
                ' A union needs every query to return the same number of columns in the same order
                ' with compatible types. Adding a column to one of the three queries therefore
                ' requires adding it to the other two at the same position.
                myUnion.AddSql(QGetFac)
                myUnion.AddSql(QGetTiq)
                ' When Open returns False, no exception is raised and the method falls through to
                ' return Nothing.
                If myUnion.Open = True Then
                    ' Each row is read by column name and assigned to the record's properties. A
                    ' value that cannot be converted to its property's type throws and ends in the
                    ' Catch below, discarding the whole list. FechaGeneracion takes Now per row,
                    ' so its values can differ slightly across rows.
                    myLista = myUnion.Data.Rows.Cast(Of Object).Select(Function(A) New TRegVentasDashboard With {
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
                       .FechaGeneracion = Now
                       }).ToList
                Else
                    ' Nothing, not an empty list, signals that the union could not be opened.
                    myLista = Nothing
                End If
            Catch ex As Exception
                ' The exception message is logged together with its source, and also kept in
                ' _MsgError so the caller can read it after receiving Nothing.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                myLista = Nothing
            End Try
            ' The single exit point returns the filled list, an empty list or Nothing, depending
            ' on the path taken above.
            Return myLista
    End Function

#End Region

End Class
