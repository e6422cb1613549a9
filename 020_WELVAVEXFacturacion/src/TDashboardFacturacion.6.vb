' Builds today's sales figures for the dashboard by summing exempt, taxed, discount and tax
' amounts per company, month period, zone, branch type, branch and three hierarchy levels. One
' query reads invoice headers and a second, built the same way, reads ticket headers. A union
' joins the two and the resulting rows are mapped into TRegDiarioDashboard objects. Both queries
' must keep the same columns in the same order, with the same aliases, so that the union lines up
' and the mapping can read each column by name.
Imports System.Linq
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.Parametros
Imports WELVAVEX.MENSAJES

Partial Class TDashboardFacturacion
    Inherits TManagerTable
#Region "Métodos del Objeto"

#Region "Métodos de Consulta de Datos"

    ''' <summary>
    ''' Returns the mapped list, or an empty list when nothing was sold today. Returns Nothing when
    ''' the union fails to open or any exception is raised, so callers must check for Nothing before
    ''' use.
    ''' </summary>
    Public Function Lista_Diario() As List(Of TRegDiarioDashboard)


        Dim oList As New List(Of TRegDiarioDashboard)

        Try


            ' Both queries and the union share the transaction's connection, so they run inside
            ' the same transaction as the rest of the manager's work.
            Dim oQCab_F As New TQuery(_Transaccion.Conexion)
            Dim oQCab_T As New TQuery(_Transaccion.Conexion)
            Dim oUnion As New TUnion(_Transaccion.Conexion)
            Dim dFecha As Date
            ' Assigning the short date string back to a Date drops the time of day, so dFecha
            ' holds midnight of the current day and can bound the date window below.
            dFecha = Now.ToShortDateString

            ' The aliases Exento, Gravado, Descuento and Impuesto are the names the mapping reads
            ' later, and they must match the ticket query's aliases.
            Dim oSumExento_F As New TSum(New TField("A", "Factura_Exento_Bruto"), "Exento")
            Dim oSumGravado_F As New TSum(New TField("A", "Factura_Gravado_Bruto"), "Gravado")
            Dim oSumDescuento_F As New TSum(New TField("A", "Factura_Descuento"), "Descuento")
            Dim oSumimpuesto_F As New TSum(New TField("A", "Factura_Impuesto"), "Impuesto")

            oQCab_F.Selected(New TField("A", "Emp_Id"))
            ' Builds a six-character period of year then two-digit month. For month 3, 100 + 3
            ' gives 103, and RIGHT keeps "03", so single-digit months get a leading zero.
            oQCab_F.Selected(New TField("", "Convert(Varchar,Datepart(yyyy,Factura_Fecha))  +  RIGHT(100 + Datepart(mm,Factura_Fecha),2)", "Periodo"))
            oQCab_F.Selected(New TField("D", "Zona_Id"))
            oQCab_F.Selected(New TField("D", "Zona_Nombre"))
            oQCab_F.Selected(New TField("C", "TipoSucursal_Id"))
            oQCab_F.Selected(New TField("C", "TipoSucursal_Nombre"))
            oQCab_F.Selected(New TField("B", "Suc_Id"))
            oQCab_F.Selected(New TField("B", "Suc_Nombre"))
            oQCab_F.Selected(New TField("B", "Suc_Direccion"))
            oQCab_F.Selected(New TField("E", "Nivel1_Nombre"))
            oQCab_F.Selected(New TField("F", "Nivel2_Nombre"))
            oQCab_F.Selected(New TField("G", "Nivel3_Nombre"))
            oQCab_F.Selected(oSumExento_F)
            oQCab_F.Selected(oSumGravado_F)
            oQCab_F.Selected(oSumDescuento_F)
            oQCab_F.Selected(oSumimpuesto_F)

            ' Seven tables are listed under aliases A to G and joined through the Where conditions
            ' below rather than through explicit joins.
            oQCab_F.From(New TFrom("Factura_Encabezado", "A", True))
            oQCab_F.From(New TFrom("Sucursal", "B", True))
            oQCab_F.From(New TFrom("Tipo_Sucursal", "C", True))
            oQCab_F.From(New TFrom("Zona", "D", True))
            oQCab_F.From(New TFrom("Nivel1", "E", True))
            oQCab_F.From(New TFrom("Nivel2", "F", True))
            oQCab_F.From(New TFrom("Nivel3", "G", True))

            ' Every lookup table is matched on Emp_Id as well as its own key, because those keys
            ' only identify a row within a company. Nivel2 needs the Nivel1 and Nivel2 ids, and
            ' Nivel3 needs all three level ids. Leaving out a condition would multiply the summed
            ' amounts across unrelated rows.
            oQCab_F.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            oQCab_F.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            oQCab_F.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            oQCab_F.Where(New TField("B", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("C", "TipoSucursal_Id"))
            oQCab_F.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            oQCab_F.Where(New TField("B", "Zona_Id"), OperadoresFiltros.Igual, New TField("D", "Zona_Id"))
            oQCab_F.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            oQCab_F.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("E", "Nivel1_id"))
            oQCab_F.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            oQCab_F.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("F", "Nivel1_id"))
            oQCab_F.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("F", "Nivel2_id"))
            oQCab_F.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
            oQCab_F.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("G", "Nivel1_id"))
            oQCab_F.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("G", "Nivel2_id"))
            oQCab_F.Where(New TField("B", "Nivel3_id"), OperadoresFiltros.Igual, New TField("G", "Nivel3_id"))

            ' The window is half-open, from today inclusive to tomorrow exclusive, so it catches
            ' every time of day today. AddDays rolls over month and year ends, so the last day of
            ' a month still gets a correct upper bound.
            oQCab_F.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Format(dFecha, "yyyyMMdd")))
            oQCab_F.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(Format(dFecha.AddDays(1), "yyyyMMdd")))
            ' Keeps only rows whose Emp_Id is greater than zero.
            oQCab_F.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Mayor, New TValue(0))

            ' The ticket query gets its own TSum objects with the same aliases, so its column
            ' names match the invoice query.
            Dim oSumExento_T As New TSum(New TField("A", "Factura_Exento_Bruto"), "Exento")
            Dim oSumGravado_T As New TSum(New TField("A", "Factura_Gravado_Bruto"), "Gravado")
            Dim oSumDescuento_T As New TSum(New TField("A", "Factura_Descuento"), "Descuento")
            Dim oSumimpuesto_T As New TSum(New TField("A", "Factura_Impuesto"), "Impuesto")

            oQCab_T.Selected(New TField("A", "Emp_Id"))
            oQCab_T.Selected(New TField("", "Convert(Varchar,Datepart(yyyy,Factura_Fecha))  +  RIGHT(100 + Datepart(mm,Factura_Fecha),2)", "Periodo"))
            oQCab_T.Selected(New TField("D", "Zona_Id"))
            oQCab_T.Selected(New TField("D", "Zona_Nombre"))
            oQCab_T.Selected(New TField("C", "TipoSucursal_Id"))
            oQCab_T.Selected(New TField("C", "TipoSucursal_Nombre"))
            oQCab_T.Selected(New TField("B", "Suc_Id"))
            oQCab_T.Selected(New TField("B", "Suc_Nombre"))
            oQCab_T.Selected(New TField("B", "Suc_Direccion"))
            oQCab_T.Selected(New TField("E", "Nivel1_Nombre"))
            oQCab_T.Selected(New TField("F", "Nivel2_Nombre"))
            oQCab_T.Selected(New TField("G", "Nivel3_Nombre"))
            oQCab_T.Selected(oSumExento_T)
            oQCab_T.Selected(oSumGravado_T)
            oQCab_T.Selected(oSumDescuento_T)
            oQCab_T.Selected(oSumimpuesto_T)

            ' The only difference from the invoice query is the source table. The same column
            ' names are read from Ticket_Encabezado, including Factura_Fecha in the date filter
            ' further down.
            oQCab_T.From(New TFrom("Ticket_Encabezado", "A", True))
            oQCab_T.From(New TFrom("Sucursal", "B", True))
            oQCab_T.From(New TFrom("Tipo_Sucursal", "C", True))
            oQCab_T.From(New TFrom("Zona", "D", True))
            oQCab_T.From(New TFrom("Nivel1", "E", True))
            oQCab_T.From(New TFrom("Nivel2", "F", True))
            oQCab_T.From(New TFrom("Nivel3", "G", True))

            oQCab_T.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            oQCab_T.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            oQCab_T.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            oQCab_T.Where(New TField("B", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("C", "TipoSucursal_Id"))
            oQCab_T.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            oQCab_T.Where(New TField("B", "Zona_Id"), OperadoresFiltros.Igual, New TField("D", "Zona_Id"))
            oQCab_T.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            oQCab_T.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("E", "Nivel1_id"))
            oQCab_T.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            oQCab_T.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("F", "Nivel1_id"))
            oQCab_T.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("F", "Nivel2_id"))
            oQCab_T.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
            oQCab_T.Where(New TField("B", "Nivel1_id"), OperadoresFiltros.Igual, New TField("G", "Nivel1_id"))
            oQCab_T.Where(New TField("B", "Nivel2_id"), OperadoresFiltros.Igual, New TField("G", "Nivel2_id"))
            oQCab_T.Where(New TField("B", "Nivel3_id"), OperadoresFiltros.Igual, New TField("G", "Nivel3_id"))

            ' Uses the same half-open window for today as the invoice query, so both halves of the
            ' union cover the same day.
            oQCab_T.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Format(dFecha, "yyyyMMdd")))
            oQCab_T.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(Format(dFecha.AddDays(1), "yyyyMMdd")))
            oQCab_T.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Mayor, New TValue(0))


            ' Invoice rows come first and ticket rows second. The amounts are not added together
            ' across the two sources here, so a branch with both invoices and tickets can appear
            ' as one row from each.
            oUnion.AddSql(oQCab_F)
            oUnion.AddSql(oQCab_T)

            ' A failed Open returns Nothing rather than an empty list, which lets callers tell a
            ' query failure apart from a day with no sales.
            If Not oUnion.Open() Then
                oList = Nothing
            Else
                ' Each column is read by its alias, so renaming an alias in either query breaks
                ' this mapping at run time. FechaGeneracion is set from Now for each row as it is
                ' built.
                oList = (From oRow In oUnion.Data.Rows Select v = New TRegDiarioDashboard With
                {.Emp_Id = oRow.Item("Emp_Id"),
                 .Periodo = oRow.Item("Periodo"),
                 .Zona_Id = oRow.Item("Zona_Id"),
                 .Zona_Nombre = oRow.Item("Zona_Nombre"),
                 .Tipo_Sucursal_Id = oRow.Item("TipoSucursal_Id"),
                 .Tipo_Sucursal_Nombre = oRow.Item("TipoSucursal_Nombre"),
                 .Suc_Id = oRow.Item("Suc_Id"),
                 .Suc_Nombre = oRow.Item("Suc_Nombre"),
                 .Suc_Direccion = oRow.Item("Suc_Direccion"),
                 .Descuento = oRow.Item("Descuento"),
                 .Nivel1_Nombre = oRow.Item("Nivel1_Nombre"),
                 .Nivel2_Nombre = oRow.Item("Nivel2_Nombre"),
                 .Nivel3_Nombre = oRow.Item("Nivel3_Nombre"),
                 .Exento = oRow.Item("Exento"),
                 .Gravado = oRow.Item("Gravado"),
                 .Impuesto = oRow.Item("Impuesto"),
                 .FechaGeneracion = Now}).ToList
            End If

        Catch ex As Exception
            ' The error is logged through Save_Msg and kept in _MsgError before the method returns
            ' Nothing, so the caller can read the reason afterwards.
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            oList = Nothing
        End Try
        Return oList

    End Function

#End Region

#End Region


End Class
