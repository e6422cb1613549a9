' Builds the detail-level local-order report, with one row per order line carrying the order
' header, branch and supplier names, and the article's code and name. Generar_Query fills the
' inherited _Query from the inherited _Param filters. LlenarDataSet takes a result table, names it
' Orden_Local_DE and adds a copy of it to the inherited _Datos through GenerarEncabezado.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos.Contable
Imports WELVAVEX.Catalogos
Public Class TRepInv_OrdenLocalDetalle
    Inherits TReporteBase

    ''' <summary>
    ''' Passes the report parameters and the name "DsReportes" to the base constructor; this class
    ''' keeps no state of its own.
    ''' </summary>
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' The tables are listed in From with no join clauses, so the equalities between key columns in
    ''' the Where calls below are what link them; dropping one of those pairs would multiply rows
    ''' across the unlinked table.
    ''' </summary>
    Protected Overrides Sub Generar_Query()
        With _Query

            ' Each order header joins to every one of its detail lines, so these header values
            ' repeat on each output row of the same order.
            .Selected(New TField("OrdLoc", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("OrdLoc", "Prov_Id", "Prov_Id"))
            .Selected(New TField("P", "Prov_Nombre", "Prov_Nombre"))
            .Selected(New TField("OrdLoc", "Orden_Id", "Orden_Id"))
            .Selected(New TField("OrdLoc", "Orden_Fecha_Crea", "Orden_Fecha_Crea"))
            .Selected(New TField("OrdLoc", "Orden_Fecha_Aplica", "Orden_Fecha_Aplica"))
            .Selected(New TField("OrdLoc", "Orden_Fecha_Anula", "Orden_Fecha_Anula"))
            .Selected(New TField("OrdLoc", "Orden_Costo_Bruto", "Orden_Costo_Bruto"))
            .Selected(New TField("OrdLoc", "Orden_Descuento", "Orden_Descuento"))
            .Selected(New TField("OrdLoc", "Orden_ProntoPago", "Orden_ProntoPago"))
            .Selected(New TField("OrdLoc", "Orden_Impuesto", "Orden_Impuesto"))
            .Selected(New TField("OrdLoc", "Orden_Gasto", "Orden_Gasto"))
            .Selected(New TField("OrdLoc", "Orden_Costo_Neto", "Orden_Costo_Neto"))
            .Selected(New TField("OrdLoc", "Orden_Estado", "Orden_Estado"))

            ' The article's main code, not its internal key, comes out under the alias
            ' Articulo_Id, so anything reading that column gets the code.
            .Selected(New TField("A", "Articulo_Codigo_Principal", "Articulo_Id"))
            .Selected(New TField("A", "Articulo_Nombre", "Articulo_Nombre"))

            .Selected(New TField("OrdLocDet", "Detalle_Sugerido", "Detalle_Sugerido"))
            .Selected(New TField("OrdLocDet", "Detalle_Cantidad", "Detalle_Cantidad"))
            .Selected(New TField("OrdLocDet", "Detalle_Bonifica", "Detalle_Bonifica"))
            .Selected(New TField("OrdLocDet", "Detalle_Costo_Bruto", "Detalle_Costo_Bruto"))
            .Selected(New TField("OrdLocDet", "Detalle_Descuento", "Detalle_Descuento"))
            .Selected(New TField("OrdLocDet", "Detalle_ProntoPago", "Detalle_ProntoPago"))
            .Selected(New TField("OrdLocDet", "Detalle_Costo_Neto", "Detalle_Costo_Neto"))
            .Selected(New TField("OrdLocDet", "Detalle_Impuesto", "Detalle_Impuesto"))
            .Selected(New TField("OrdLocDet", "Detalle_Gasto", "Detalle_Gasto"))
            .Selected(New TField("OrdLocDet", "Detalle_Total", "Detalle_Total"))

            .From(New TFrom("Orden_Local_Encabezado", "OrdLoc", True))
            .From(New TFrom("Orden_Local_Detalle", "OrdLocDet", True))

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Proveedor", "P", True))
            .From(New TFrom("Articulo_Info", "A", True))

            ' Company must match exactly and branch must be in the chosen set; every other table
            ' is tied back to these header columns, so these two filters scope the whole result.
            .Where(New TField("OrdLoc", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("OrdLoc", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

            ' Detail lines are tied to their header by company, branch and order number.
            .Where(New TField("OrdLocDet", "Emp_Id"), OperadoresFiltros.Igual, New TField("OrdLoc", "Emp_Id"))
            .Where(New TField("OrdLocDet", "Suc_Id"), OperadoresFiltros.En, New TField("OrdLoc", "Suc_Id"))
            .Where(New TField("OrdLocDet", "Orden_Id"), OperadoresFiltros.En, New TField("OrdLoc", "Orden_Id"))

            If Not _Param.TodosArticulos Then
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If

            ' Article info is matched by the detail line's company and article key, and the code
            ' and name shown come from that row.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.En, New TField("OrdLocDet", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TField("OrdLocDet", "Articulo_Id"))

            ' Branch and supplier rows add only the display names Suc_Nombre and Prov_Nombre, each
            ' matched on company plus its own key.
            .Where(New TField("S", "Emp_ID"), OperadoresFiltros.Igual, New TField("OrdLoc", "Emp_ID"))
            .Where(New TField("S", "Suc_ID"), OperadoresFiltros.Igual, New TField("OrdLoc", "Suc_ID"))

            .Where(New TField("P", "Emp_ID"), OperadoresFiltros.Igual, New TField("OrdLoc", "Emp_ID"))
            .Where(New TField("P", "Prov_Id"), OperadoresFiltros.Igual, New TField("OrdLoc", "Prov_Id"))

            ' Only orders in the requested state are kept. The Select below picks the date column
            ' for the range: RE and AP use the apply date, GU the creation date and AN the
            ' cancellation date, while any other state code adds no date range.
            .Where(New TField("OrdLoc", "Orden_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))
            ' The state is upper-cased only for this choice, so "an" still selects the
            ' cancellation-date range, while the equality filter above uses the value as given.
            Select Case _Param.Estado.ToUpper()
                Case "RE"
                    ' The date becomes fixed-width year-month-day text and is compared as a
                    ' string, so Fecha_Inicio and Fecha_Fin must be in that same text form.
                    ' Because the width is fixed, text order matches date order, and both bounds
                    ' are inclusive.
                    .Where(New TDateTOString(New TField("OrdLoc", "Orden_Fecha_Aplica"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                    .Where(New TDateTOString(New TField("OrdLoc", "Orden_Fecha_Aplica"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
                Case "GU"
                    .Where(New TDateTOString(New TField("OrdLoc", "Orden_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                    .Where(New TDateTOString(New TField("OrdLoc", "Orden_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
                Case "AP"
                    .Where(New TDateTOString(New TField("OrdLoc", "Orden_Fecha_Aplica"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                    .Where(New TDateTOString(New TField("OrdLoc", "Orden_Fecha_Aplica"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
                Case "AN"
                    .Where(New TDateTOString(New TField("OrdLoc", "Orden_Fecha_Anula"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                    .Where(New TDateTOString(New TField("OrdLoc", "Orden_Fecha_Anula"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            End Select

            ' Sorting by branch name and then order number keeps each order's lines together
            ' within its branch.
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("OrdLoc", "Orden_Id", TipoOrden.Ascendente)
        End With
    End Sub

    ''' <summary>
    ''' A Nothing table is ignored and no Orden_Local_DE table is added. The rename must come before
    ''' GenerarEncabezado, because the copy it returns takes its name from Dt.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "Orden_Local_DE"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    ''' <summary>
    ''' Returns a full copy of Dt with schema and rows. A DataTable can belong to only one DataSet,
    ''' and the copy belongs to none, so it can go into _Datos wherever Dt itself lives.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim DTDatos As New DataTable("Orden_Local_DE")

        DTDatos = Dt.Copy()
        Return DTDatos
    End Function
End Class
