' Builds a sales-by-client report from two query objects, one over Factura_Encabezado labelled
' "CERRADAS" and one over Ticket_Encabezado labelled "ABIERTAS". Both queries are added to the
' inherited _Union. Generar_Query picks the summary form, which sums the amount columns, or the
' detail form, which lists each document's fields, according to _Param.Detallado. Both forms share
' the same joins and filters on company, clients, branches, document type and date range.
' LlenarDataSet takes the resulting DataTable and stores a copy named "VentasxCliente" in _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Report class that fills the inherited _Query/_Union, _Param, _Transaccion and _Datos members.
''' </summary>
Public Class TRepFact_VentasXCliente
    Inherits TReporteBase
    Public Sub New(ByVal pParamRep As TParamRep)
        ' "DsReportes" is handed to the base constructor together with the report parameters.
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' Both branches clear _Query and add exactly two queries to _Union, so the report's shape
    ''' depends only on the Detallado flag.
    ''' </summary>
    Protected Overrides Sub Generar_Query()

        If _Param.Detallado Then
            Generar_Query_Detalle()
        Else
            Generar_Query_Resumen()
        End If

    End Sub

    ''' <summary>
    ''' A Nothing table is ignored, so _Datos gets no "VentasxCliente" table in that case.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    ''' <summary>
    ''' Dt is renamed before Copy, so the returned copy carries the name "VentasxCliente" with Dt's
    ''' schema and rows. Dt itself also keeps the new name, and the table built on the declaration
    ''' line is replaced by the copy.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Tabla As New DataTable("VentasxCliente")
        Dt.TableName = "VentasxCliente"
        Tabla = Dt.Copy
        Return Tabla
    End Function

    ''' <summary>
    ''' Summary form: amount columns are wrapped in TSum, and each document's own id and date are
    ''' replaced by constants.
    ''' </summary>
    Private Sub Generar_Query_Resumen()

        ' Clears _Query because the results come from the two queries added to _Union at the end.
        _Query = Nothing
        Dim Q1 As New TQuery(_Transaccion.Conexion), Q2 As New TQuery(_Transaccion.Conexion)

        With Q1
            .Selected(New TField("C", "Cliente_Id", "Cliente_Id"))
            .Selected(New TField("C", "Cliente_Nombre", "Cliente_Nombre"))
            .Selected(New TField("S", "Suc_ID", "Suc_ID"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            ' The constant label marks which source each row comes from: "CERRADAS" here for
            ' Factura_Encabezado, "ABIERTAS" in Q2 for Ticket_Encabezado.
            .Selected(New TValue("CERRADAS", "Factura_Estado"))
            ' Constant "1" placeholders keep the Factura_Id and Factura_Fecha column names present
            ' in the summary result.
            .Selected(New TValue("1", "Factura_Id"))
            .Selected(New TValue("1", "Factura_Fecha"))
            .Selected(New TSum(New TField("E", "Factura_Exento_Bruto", ""), "Factura_Exento_Bruto"))
            .Selected(New TSum(New TField("E", "Factura_Gravado_bruto", ""), "Factura_Gravado_Bruto"))
            .Selected(New TSum(New TField("E", "Factura_Descuento", ""), "Factura_Descuento"))
            .Selected(New TSum(New TField("E", "Factura_Impuesto", ""), "Factura_Impuesto"))
            .Selected(New TSum(New TField("E", "Factura_Gasto", ""), "Factura_Gasto"))
            ' The source column Factura_Servicios is exposed under the alias Factura_Servicio, the
            ' name used in every query of this class.
            .Selected(New TSum(New TField("E", "Factura_Servicios", ""), "Factura_Servicio"))
            .Selected(New TSum(New TField("E", "Factura_Total", ""), "Factura_Total"))

            ' The three tables are related only through the Where conditions below on Emp_id,
            ' Suc_ID and Cliente_Id.
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Cliente", "C", True))
            .From(New TFrom("Factura_Encabezado", "E", True))

            .Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            If Not _Param.TodosClientes Then
                .Where(New TField("C", "Cliente_Id"), OperadoresFiltros.En, New TConjunto(_Param.Clientes))
            End If

            .Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))
            ' The branch filter always applies, so _Param.Sucursales has to hold the branches
            ' wanted even when all clients are selected.
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

            .Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
            ' Documents whose TipoDoc_id is 0 are left out.
            .Where(New TField("E", "TipoDoc_id"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("E", "Suc_ID"), OperadoresFiltros.Igual, New TField("S", "Suc_ID"))
            .Where(New TField("E", "Cliente_Id"), OperadoresFiltros.Igual, New TField("C", "Cliente_Id"))
            ' The date is converted to yyyyMMdd text and compared as a string, so Fecha_Inicio and
            ' Fecha_Fin must use the same eight-digit format. Both bounds are inclusive, and in
            ' that format string order matches calendar order.
            .Where(New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
        End With

        With Q2
            .Selected(New TField("C", "Cliente_Id", "Cliente_Id"))
            .Selected(New TField("C", "Cliente_Nombre", "Cliente_Nombre"))
            .Selected(New TField("S", "Suc_ID", "Suc_ID"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            ' Q2 mirrors Q1 column by column, in the same order and with the same aliases, so the
            ' two results line up in the union.
            .Selected(New TValue("ABIERTAS", "Factura_Estado"))
            .Selected(New TValue("1", "Factura_Id"))
            .Selected(New TValue("1", "Factura_Fecha"))
            .Selected(New TSum(New TField("E", "Factura_Exento_Bruto", ""), "Factura_Exento_Bruto"))
            .Selected(New TSum(New TField("E", "Factura_Gravado_bruto", ""), "Factura_Gravado_Bruto"))
            .Selected(New TSum(New TField("E", "Factura_Descuento", ""), "Factura_Descuento"))
            .Selected(New TSum(New TField("E", "Factura_Impuesto", ""), "Factura_Impuesto"))
            .Selected(New TSum(New TField("E", "Factura_Gasto", ""), "Factura_Gasto"))
            .Selected(New TSum(New TField("E", "Factura_Servicios", ""), "Factura_Servicio"))
            .Selected(New TSum(New TField("E", "Factura_Total", ""), "Factura_Total"))

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Cliente", "C", True))
            ' The ticket table is read with the same column names as the invoice table, including
            ' Factura_Fecha and the Factura_ amount fields.
            .From(New TFrom("Ticket_Encabezado", "E", True))

            .Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            If Not _Param.TodosClientes Then
                .Where(New TField("C", "Cliente_Id"), OperadoresFiltros.En, New TConjunto(_Param.Clientes))
            End If

            .Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

            .Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
            .Where(New TField("E", "TipoDoc_id"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("E", "Suc_ID"), OperadoresFiltros.Igual, New TField("S", "Suc_ID"))
            .Where(New TField("E", "Cliente_Id"), OperadoresFiltros.Igual, New TField("C", "Cliente_Id"))
            .Where(New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            ' Only Q2 is given an ordering, by ascending branch name.
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)

        End With

        ' The invoice query is added before the ticket query, and both use the same open
        ' connection from _Transaccion.
        _Union.AddSql(Q1)
        _Union.AddSql(Q2)

    End Sub

    ''' <summary>
    ''' Detail form: same joins and filters as the summary, but it returns each document's own
    ''' columns with no aggregation.
    ''' </summary>
    Private Sub Generar_Query_Detalle()

        _Query = Nothing
        Dim Q1 As New TQuery(_Transaccion.Conexion), Q2 As New TQuery(_Transaccion.Conexion)

        With Q1
            .Selected(New TField("C", "Cliente_Id", "Cliente_Id"))
            .Selected(New TField("C", "Cliente_Nombre", "Cliente_Nombre"))
            .Selected(New TField("S", "Suc_ID", "Suc_ID"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TValue("CERRADAS", "Factura_Estado"))

            ' Caja_Id and TipoDoc_id appear only in the detail form, so it has two more columns
            ' than the summary form.
            .Selected(New TField("E", "Caja_Id"))
            .Selected(New TField("E", "TipoDoc_id"))
            .Selected(New TField("E", "Factura_Id"))
            .Selected(New TField("E", "Factura_Fecha"))
            .Selected(New TField("E", "Factura_Exento_Bruto"))
            .Selected(New TField("E", "Factura_Gravado_bruto"))
            .Selected(New TField("E", "Factura_Descuento"))
            .Selected(New TField("E", "Factura_Impuesto"))
            ' Factura_Gasto is aliased to its own name, and Factura_Servicios is renamed to
            ' Factura_Servicio, matching the summary column names.
            .Selected(New TField("E", "Factura_Gasto", "Factura_Gasto"))
            .Selected(New TField("E", "Factura_Servicios", "Factura_Servicio"))
            .Selected(New TField("E", "Factura_Total"))

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Cliente", "C", True))
            .From(New TFrom("Factura_Encabezado", "E", True))

            .Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            If Not _Param.TodosClientes Then
                .Where(New TField("C", "Cliente_Id"), OperadoresFiltros.En, New TConjunto(_Param.Clientes))
            End If

            .Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

            .Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
            ' As in the summary, documents of TipoDoc_id 0 are skipped and the date bounds are
            ' inclusive yyyyMMdd strings.
            .Where(New TField("E", "TipoDoc_id"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("E", "Suc_ID"), OperadoresFiltros.Igual, New TField("S", "Suc_ID"))
            .Where(New TField("E", "Cliente_Id"), OperadoresFiltros.Igual, New TField("C", "Cliente_Id"))

            .Where(New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
        End With

        With Q2
            .Selected(New TField("C", "Cliente_Id", "Cliente_Id"))
            .Selected(New TField("C", "Cliente_Nombre", "Cliente_Nombre"))
            .Selected(New TField("S", "Suc_ID", "Suc_ID"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            ' Rows from Ticket_Encabezado are labelled "ABIERTAS" so they can be told apart from
            ' the invoice rows in the combined result.
            .Selected(New TValue("ABIERTAS", "Factura_Estado"))

            .Selected(New TField("E", "Caja_Id"))
            .Selected(New TField("E", "TipoDoc_id"))
            .Selected(New TField("E", "Factura_Id", ""))
            .Selected(New TField("E", "Factura_Fecha", ""))
            .Selected(New TField("E", "Factura_Exento_Bruto", ""))
            .Selected(New TField("E", "Factura_Gravado_bruto", ""))
            .Selected(New TField("E", "Factura_Descuento", ""))
            .Selected(New TField("E", "Factura_Impuesto", ""))
            .Selected(New TField("E", "Factura_Gasto", "Factura_Gasto"))
            .Selected(New TField("E", "Factura_Servicios", "Factura_Servicio"))
            .Selected(New TField("E", "Factura_Total", ""))

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Cliente", "C", True))
            ' The same branch and client joins are applied to the ticket table through its Emp_id,
            ' Suc_ID and Cliente_Id columns.
            .From(New TFrom("Ticket_Encabezado", "E", True))

            .Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            If Not _Param.TodosClientes Then
                .Where(New TField("C", "Cliente_Id"), OperadoresFiltros.En, New TConjunto(_Param.Clientes))
            End If

            .Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

            .Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
            .Where(New TField("E", "TipoDoc_id"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("E", "Suc_ID"), OperadoresFiltros.Igual, New TField("S", "Suc_ID"))
            .Where(New TField("E", "Cliente_Id"), OperadoresFiltros.Igual, New TField("C", "Cliente_Id"))
            .Where(New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            ' As in the summary form, the ascending branch-name ordering is attached to the second
            ' query only.
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)

        End With

        ' Invoices are added first and tickets second, mirroring the summary form.
        _Union.AddSql(Q1)
        _Union.AddSql(Q2)

    End Sub

End Class
