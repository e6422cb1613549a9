Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRepFact_UtilidadXProveedorEst
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")

    End Sub

    Protected Overrides Sub Generar_Query()

        ' Venta_Total is built up in three steps: exempt price plus taxed price, plus expense,
        ' minus discount. For example, 100 + 50 + 5 − 10 = 145.
        Dim vVenta As TExpOperation = New TExpOperation _
            (New TField("E", "Estadistica_Precio_Exento", "Estadistica_Precio_Exento"), OperacionExp.Suma,
             New TField("E", "Estadistica_Precio_Gravado", "Estadistica_Precio_Gravado"), "Venta_Total")

        Dim vCosto_Gastos As TExpOperation = _
            New TExpOperation(vVenta, OperacionExp.Suma, New TField("E", "Estadistica_Gasto"), "Gasto_Total")

        Dim vCosto_Total As TExpOperation = _
            New TExpOperation(vCosto_Gastos, OperacionExp.Resta, New TField("E", "Estadistica_Descuento"), "Total_Descuento")


        With _Query

            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            ' The aliases Articulo_Id, Codigo and Agrupado are the names GenerarEncabezado
            ' reads, so a rename here must also be made there.
            .Selected(New TField("A", "Articulo_Codigo_Principal", "Articulo_Id"))
            .Selected(New TField("A", "Articulo_Nombre", "Articulo_Nombre"))
            .Selected(New TField("P", "Prov_Id", "Codigo"))
            .Selected(New TField("P", "Prov_Nombre", "Agrupado"))
            ' This sums the full expression from the steps above. The inner aliases
            ' Gasto_Total and Total_Descuento are not the output columns; the real Gasto_Total
            ' and Descuento_Total come from the plain sums below.
            .Selected(New TSum(vCosto_Total, "Venta_Total"))
            .Selected(New TSum(New TField("E", "Estadistica_Costo"), "Costo_Total"))
            .Selected(New TSum(New TField("E", "Estadistica_Precio"), "Precio_Total"))
            .Selected(New TSum(New TField("E", "Estadistica_Descuento"), "Descuento_Total"))
            .Selected(New TSum(New TField("E", "Estadistica_Gasto"), "Gasto_Total"))


            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Articulo_Info", "A", True))
            .From(New TFrom("Articulo_X_Proveedor", "AP", True))
            .From(New TFrom("Proveedor", "P", True))
            .From(New TFrom("Estadistica_Vta_Dia_Articulo", "E", True))


            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("E", "Fecha_Id"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio.Date))
            .Where(New TField("E", "Fecha_Id"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.Date.AddDays(1)))
            .Where(New TField("AP", "Prov_Id"), OperadoresFiltros.En, New TConjunto(_Param.Proveedores))
            ' Every row that enters the sums has a cost of at least 1. This keeps Costo_Total
            ' above zero for the division in Margen_Costo.
            .Where(New TField("E", "Estadistica_Costo"), OperadoresFiltros.MayorOIgual, New TValue(1))


            ' The tables are joined through these conditions, and every pair also matches on
            ' Emp_Id so data from different companies never mixes. An article linked to
            ' several selected suppliers appears once under each of them.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("AP", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("AP", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            .Where(New TField("P", "Emp_Id"), OperadoresFiltros.Igual, New TField("AP", "Emp_Id"))
            .Where(New TField("P", "Prov_Id"), OperadoresFiltros.Igual, New TField("AP", "Prov_Id"))
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("E", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("P", "Prov_Nombre", TipoOrden.Ascendente)
            .OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)


        End With


    End Sub


    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)

        ' A missing result adds no table to the dataset.
        If Not IsNothing(Dt) Then _Datos.Tables.Add(GenerarEncabezado(Dt))

    End Sub

    Private Function GenerarEncabezado(ByVal Dt As System.Data.DataTable) As System.Data.DataTable

        Dim vTabla As New System.Data.DataTable("UtilidadEstadistica")

        With vTabla.Columns
            .Add(New System.Data.DataColumn("Suc_Id", System.Type.GetType("System.Int32")))
            .Add(New System.Data.DataColumn("Suc_Nombre", System.Type.GetType("System.String")))
            .Add(New System.Data.DataColumn("Articulo_Id", System.Type.GetType("System.String")))
            .Add(New System.Data.DataColumn("Articulo_Nombre", System.Type.GetType("System.String")))
            .Add(New System.Data.DataColumn("Codigo", System.Type.GetType("System.Int32")))
            .Add(New System.Data.DataColumn("Agrupado", System.Type.GetType("System.String")))
            .Add(New System.Data.DataColumn("Venta_Total", System.Type.GetType("System.Double")))
            .Add(New System.Data.DataColumn("Costo_Total", System.Type.GetType("System.Double")))
            .Add(New System.Data.DataColumn("Margen_Costo", System.Type.GetType("System.Double")))
            .Add(New System.Data.DataColumn("Margen_Precio", System.Type.GetType("System.Double")))
            .Add(New System.Data.DataColumn("Descuento_Total", System.Type.GetType("System.Double")))
            .Add(New System.Data.DataColumn("Gasto_Total", System.Type.GetType("System.Double")))
            .Add(New System.Data.DataColumn("Precio", System.Type.GetType("System.Double")))
        End With

        Dim vFila As System.Data.DataRow

        ' With no data, the table is returned with its columns but no rows.
        If IsNothing(Dt) Then Return vTabla

        For Each vFilaConsulta As System.Data.DataRow In Dt.Rows

            vFila = vTabla.NewRow
            vFila("Suc_Id") = vFilaConsulta("Suc_Id")
            vFila("Suc_Nombre") = vFilaConsulta("Suc_Nombre")
            vFila("Articulo_Id") = vFilaConsulta("Articulo_Id")
            vFila("Articulo_Nombre") = vFilaConsulta("Articulo_Nombre")
            vFila("Codigo") = vFilaConsulta("Codigo")
            vFila("Agrupado") = vFilaConsulta("Agrupado")
            vFila("Venta_Total") = vFilaConsulta("Venta_Total")
            vFila("Costo_Total") = vFilaConsulta("Costo_Total")
            ' Both margins are computed from the same profit, once over cost and once over
            ' price. For example, with Venta 145, Costo 100 and Precio 120, Margen_Costo is 45
            ' and Margen_Precio is 37.5.
            vFila("Margen_Costo") = ((vFilaConsulta("Venta_Total") - vFilaConsulta("Costo_Total")) * 100) / vFilaConsulta("Costo_Total")
            vFila("Margen_Precio") = ((vFilaConsulta("Venta_Total") - vFilaConsulta("Costo_Total")) * 100) / vFilaConsulta("Precio_Total")
            vFila("Descuento_Total") = vFilaConsulta("Descuento_Total")
            vFila("Gasto_Total") = vFilaConsulta("Gasto_Total")
            vFila("Precio") = vFilaConsulta("Precio_Total")
            vTabla.Rows.Add(vFila)

        Next

        Return vTabla

    End Function


End Class
