' Builds the order-detail report: one query joins order headers, their detail lines, the branch
' table twice (once for the order's branch and once for its distribution center), the warehouse
' and article info. Rows are filtered by company, branch, order status, an optional article list
' and a date range on a column chosen by status. Query pieces are added to the inherited _Query,
' and every filter value is read from the inherited _Param. LlenarDataSet receives the result
' table, names it "PedidoDetalle" and adds a copy of it to the inherited _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepInv_PedidoDetalle
    Inherits WELVAVEX.Reportes.TReporteBase

    ''' <summary>
    ''' Hands the report parameters and the fixed name "DsReportes" to TReporteBase, which decides
    ''' how they are used.
    ''' </summary>
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        ' A computed column for each detail line, net cost times quantity. For example, a cost of
        ' 2.50 and a quantity of 4 give a Detalle_Total of 10.00. It is selected between
        ' Detalle_Descuento and Detalle_Impuesto, so it keeps that position in the column order.
        Dim Detalle_Total As New TExpOperation(New TField("PedDet", "Detalle_Costo_Neto", "Detalle_Costo_Neto"), OperacionExp.Mult, New TField("PedDet", "Detalle_Cantidad", "Detalle_Cantidad"), "Detalle_Total")
        With _Query
            .Selected(New TField("PED", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("PED", "Cedi_Id", "Cedi_Id"))
            ' Alias D is a second copy of Sucursal. It is joined on Cedi_Id further down, so this
            ' column is the distribution center's name rather than the order's branch name.
            .Selected(New TField("D", "Suc_Nombre", "Cedi_Nombre"))
            .Selected(New TField("PED", "Bodega_Cedi", "Bodega_Cedi"))
            .Selected(New TField("BOD", "Bodega_Nombre", "Bodega_Nombre"))
            .Selected(New TField("PED", "Pedido_Id", "Pedido_Id"))
            .Selected(New TField("PED", "Pedido_Fecha_Crea", "Pedido_Fecha_Crea"))
            .Selected(New TField("PED", "Pedido_Fecha_Aplica", "Pedido_Fecha_Aplica"))
            .Selected(New TField("PED", "Pedido_Fecha_Prepara", "Pedido_Fecha_Prepara"))
            .Selected(New TField("PED", "Pedido_Fecha_Anula", "Pedido_Fecha_Anula"))
            .Selected(New TField("PED", "Pedido_Costo_Bruto", "Pedido_Costo_Bruto"))
            .Selected(New TField("PED", "Pedido_Descuento", "Pedido_Descuento"))
            .Selected(New TField("PED", "Pedido_Impuesto", "Pedido_Impuesto"))
            .Selected(New TField("PED", "Pedido_Costo_Neto", "Pedido_Costo_Neto"))
            ' The status column is the requested status in upper case, not each row's stored
            ' value. When "AP" is requested, orders stored as PR are therefore also shown as AP.
            .Selected(New TValue(_Param.Estado.ToUpper(), "Pedido_Estado"))
            ' The article's main code is exposed under the alias Articulo_Id, while the article
            ' filter and the join both use the table's own Articulo_Id column.
            .Selected(New TField("A", "Articulo_Codigo_Principal", "Articulo_Id"))
            .Selected(New TField("A", "Articulo_Nombre", "Articulo_Nombre"))
            .Selected(New TField("PedDet", "Detalle_Costo_Bruto", "Detalle_Costo_Bruto"))
            .Selected(New TField("PedDet", "Detalle_Descuento", "Detalle_Descuento"))
            .Selected(Detalle_Total)
            .Selected(New TField("PedDet", "Detalle_Impuesto", "Detalle_Impuesto"))
            .Selected(New TField("PedDet", "Detalle_Sugerido", "Detalle_Sugerido"))
            .Selected(New TField("PedDet", "Detalle_Cantidad", "Detalle_Cantidad"))
            .Selected(New TField("PedDet", "Detalle_Costo_Neto", "Detalle_Costo_Neto"))
            .From(New TFrom("Pedido_Encabezado", "PED", True))
            .From(New TFrom("Pedido_Detalle", "PedDet", True))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Bodega", "BOD", True))
            .From(New TFrom("Sucursal", "D", True))
            .From(New TFrom("Articulo_Info", "A", True))

            .Where(New TField("PED", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            ' A non-empty Sucursales string is used as an IN list. When it is empty, the filter
            ' falls back to the single Sucursal value.
            If _Param.Sucursales <> "" Then
                .Where(New TField("PED", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            Else
                .Where(New TField("PED", "Suc_Id"), OperadoresFiltros.En, New TValue(_Param.Sucursal))
            End If
            ' These three conditions tie each detail line to its header by company, branch and
            ' order id, giving one output row per detail line.
            .Where(New TField("PedDet", "Emp_Id"), OperadoresFiltros.Igual, New TField("PED", "Emp_Id"))
            .Where(New TField("PedDet", "Suc_Id"), OperadoresFiltros.En, New TField("PED", "Suc_Id"))
            .Where(New TField("PedDet", "Pedido_Id"), OperadoresFiltros.En, New TField("PED", "Pedido_Id"))
            .Where(New TField("S", "Emp_ID"), OperadoresFiltros.Igual, New TField("PED", "Emp_ID"))
            .Where(New TField("S", "Suc_ID"), OperadoresFiltros.Igual, New TField("PED", "Suc_ID"))

            .Where(New TField("D", "Emp_ID"), OperadoresFiltros.Igual, New TField("PED", "Emp_ID"))
            .Where(New TField("D", "Suc_ID"), OperadoresFiltros.Igual, New TField("PED", "Cedi_ID"))

            ' Only the upper-cased status is compared here. The Else branch passes _Param.Estado
            ' exactly as given.
            If _Param.Estado.ToUpper() = "AP" Then
                .Where(New TField("PED", "Pedido_Estado"), OperadoresFiltros.En, New TConjunto("'AP','PR'"))
            Else
                .Where(New TField("PED", "Pedido_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))
            End If


            .Where(New TField("BOD", "Emp_ID"), OperadoresFiltros.Igual, New TField("PED", "Emp_ID"))
            .Where(New TField("BOD", "Suc_ID"), OperadoresFiltros.Igual, New TField("PED", "Suc_ID"))
            .Where(New TField("BOD", "Bodega_Id"), OperadoresFiltros.Igual, New TField("PED", "Bodega_Cedi"))

            ' The article list is applied only when not all articles are requested. Otherwise
            ' every article on the order's detail lines is kept.
            If _Param.TodosArticulos = False Then
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.En, New TField("PED", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TField("PedDet", "Articulo_Id"))

            ' The status picks the date column to filter on. RE, AP and PR use the apply date, GU
            ' uses the creation date and AN uses the cancellation date. Any other status gets no
            ' date range at all.
            Select Case _Param.Estado.ToUpper()
                Case "RE"
                    ' Dates are compared as Ymd strings, so Fecha_Inicio and Fecha_Fin must
                    ' use the same format. Both the start and the end are inclusive.
                    .Where(New TDateTOString(New TField("PED", "Pedido_Fecha_Aplica"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                    .Where(New TDateTOString(New TField("PED", "Pedido_Fecha_Aplica"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
                Case "GU"
                    .Where(New TDateTOString(New TField("PED", "Pedido_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                    .Where(New TDateTOString(New TField("PED", "Pedido_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
                Case "AP"
                    .Where(New TDateTOString(New TField("PED", "Pedido_Fecha_Aplica"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                    .Where(New TDateTOString(New TField("PED", "Pedido_Fecha_Aplica"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
                Case "AN"
                    .Where(New TDateTOString(New TField("PED", "Pedido_Fecha_Anula"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                    .Where(New TDateTOString(New TField("PED", "Pedido_Fecha_Anula"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
                Case "PR"
                    .Where(New TDateTOString(New TField("PED", "Pedido_Fecha_Aplica"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                    .Where(New TDateTOString(New TField("PED", "Pedido_Fecha_Aplica"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            End Select
            ' Rows are sorted by branch name and then by order id, so all detail lines of one
            ' order stay together.
            .OrdenBy("S", "Suc_Nombre")
            .OrdenBy("PED", "Pedido_Id")
        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As System.Data.DataTable)
        ' If no table arrives, nothing is added to _Datos.
        If Not IsNothing(Dt) Then
            ' The name must be set before the copy is made, because the copy keeps this table
            ' name.
            Dt.TableName = "PedidoDetalle"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub
    ''' <summary>
    ''' Returns Dt.Copy(), which duplicates both the schema and the rows. The table built on the
    ''' first line is replaced by that copy, so the result is whatever Dt held, including its name.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As System.Data.DataTable) As System.Data.DataTable
        Dim dtReporte As New DataTable("PedidoDetalle")

        dtReporte = Dt.Copy

        Return dtReporte
    End Function
End Class
