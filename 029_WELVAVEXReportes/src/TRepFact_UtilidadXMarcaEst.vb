' Builds a profit report by brand from daily article sales statistics. Generar_Query sets up the
' selection, joins, filters and ordering on the inherited _Query. LlenarDataSet passes the
' returned DataTable to GenerarEncabezado and adds the reshaped result to _Datos. That function
' copies each row and adds two margin percentages. Brand id and name go into the generic columns
' Codigo and Agrupado, matching the column layout and UtilidadEstadistica table name of
' TRepFact_UtilidadXDeptoEst.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TRepFact_UtilidadXMarcaEst
    Inherits TReporteBase

    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        ' The nested expressions end in Total_Descuento = Exento + Gravado + Gasto - Descuento;
        ' for example 80 + 60 + 10 - 5 = 145.
        Dim Venta_Total As New TExpOperation(New TField("E", "Estadistica_Precio_Exento", "Estadistica_Precio_Exento"), OperacionExp.Suma, New TField("E", "Estadistica_Precio_Gravado", "Estadistica_Precio_Gravado"), "Venta_Total")
        Dim Gasto_Total As New TExpOperation(Venta_Total, OperacionExp.Suma, New TField("E", "Estadistica_Gasto"), "Gasto_Total")
        Dim Total_Descuento As New TExpOperation(Gasto_Total, OperacionExp.Resta, New TField("E", "Estadistica_Descuento"), "Total_Descuento")

        With _Query
            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))

            .Selected(New TField("A", "Articulo_Codigo_Principal", "Articulo_Id"))
            .Selected(New TField("A", "Articulo_Nombre", "Articulo_Nombre"))

            .Selected(New TField("M", "Marca_Id", "Codigo"))
            .Selected(New TField("M", "Marca_Nombre", "Agrupado"))

            ' That composite expression is what gets summed as Venta_Total, so expenses are added
            ' and discounts subtracted in the reported sale.
            .Selected(New TSum(Total_Descuento, "Venta_Total"))
            .Selected(New TSum(New TField("E", "Estadistica_Costo"), "Costo_Total"))
            .Selected(New TSum(New TField("E", "Estadistica_Precio"), "Precio_Total"))
            .Selected(New TSum(New TField("E", "Estadistica_Descuento"), "Descuento_Total"))
            .Selected(New TSum(New TField("E", "Estadistica_Gasto"), "Gasto_Total"))

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Articulo_Info", "A", True))
            .From(New TFrom("Marca", "M", True))
            .From(New TFrom("Estadistica_Vta_Dia_Articulo", "E", True))

            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' Dates are compared as YYYYMMdd text, so the parameters must come in that format;
            ' both limits are inclusive.
            .Where(New TDateTOString(New TField("E", "Fecha_Id"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Fecha_Id"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            ' Brand filtering uses the article's Marca_Id, limited to the ids in _Param.Marcas.
            .Where(New TField("A", "Marca_Id"), OperadoresFiltros.En, New TConjunto(_Param.Marcas))
            ' Rows costing less than 1 are excluded, which keeps every summed Costo_Total at 1 or
            ' more for the Margen_Costo division.
            .Where(New TField("E", "Estadistica_Costo"), OperadoresFiltros.MayorOIgual, New TValue(1))

            ' These equalities join article to brand by company and brand id, and statistics to
            ' branch and article by company, branch and article id.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TField("S", "Emp_Id"))
            .Where(New TField("M", "Emp_Id"), OperadoresFiltros.igual, New TField("A", "Emp_Id"))
            .Where(New TField("M", "Marca_Id"), OperadoresFiltros.igual, New TField("A", "Marca_Id"))

            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.igual, New TField("S", "Emp_Id"))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.igual, New TField("S", "Suc_Id"))

            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.igual, New TField("A", "Emp_Id"))
            .Where(New TField("E", "Articulo_Id"), OperadoresFiltros.igual, New TField("A", "Articulo_Id"))

            ' Ordering is by branch name, then brand name, then article name.
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("M", "Marca_Nombre", TipoOrden.Ascendente)
            .OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)
        End With
    End Sub

    ''' <summary>
    ''' A missing query result leaves _Datos without this table.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If

    End Sub
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim nTabla As New DataTable("UtilidadEstadistica")
        With nTabla.Columns
            .Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
            .Add(New DataColumn("Suc_Nombre", Type.GetType("System.String")))

            .Add(New DataColumn("Articulo_Id", Type.GetType("System.String")))
            .Add(New DataColumn("Articulo_Nombre", Type.GetType("System.String")))

            .Add(New DataColumn("Codigo", Type.GetType("System.Int32")))
            .Add(New DataColumn("Agrupado", Type.GetType("System.String")))

            .Add(New DataColumn("Venta_Total", Type.GetType("System.Double")))
            .Add(New DataColumn("Costo_Total", Type.GetType("System.Double")))
            .Add(New DataColumn("Margen_Costo", Type.GetType("System.Double")))
            .Add(New DataColumn("Margen_Precio", Type.GetType("System.Double")))
            .Add(New DataColumn("Descuento_Total", Type.GetType("System.Double")))
            .Add(New DataColumn("Gasto_Total", Type.GetType("System.Double")))
            .Add(New DataColumn("Precio", Type.GetType("System.Double")))
        End With
        If Not IsNothing(Dt) Then
            Dim Dr As DataRow
            Dim nFila As DataRow
            For Each Dr In Dt.Rows
                nFila = nTabla.NewRow
                nFila("Suc_Id") = Dr("Suc_Id")
                nFila("Suc_Nombre") = Dr("Suc_Nombre")

                nFila("Articulo_Id") = Dr("Articulo_Id")
                nFila("Articulo_Nombre") = Dr("Articulo_Nombre")

                ' Brand id and name come through the aliases Codigo and Agrupado.
                nFila("Codigo") = Dr("Codigo")
                nFila("Agrupado") = Dr("Agrupado")

                nFila("Venta_Total") = Dr("Venta_Total")
                nFila("Costo_Total") = Dr("Costo_Total")
                ' Margin over cost in percent: Venta_Total 150 and Costo_Total 100 give (150 -
                ' 100) * 100 / 100 = 50.
                nFila("Margen_Costo") = ((Dr("Venta_Total") - Dr("Costo_Total")) * 100) / Dr("Costo_Total")
                ' Margin over the summed list price: with Precio_Total 200 the same figures give
                ' (150 - 100) * 100 / 200 = 25.
                nFila("Margen_Precio") = ((Dr("Venta_Total") - Dr("Costo_Total")) * 100) / Dr("Precio_Total")
                nFila("Descuento_Total") = Dr("Descuento_Total")
                nFila("Gasto_Total") = Dr("Gasto_Total")
                ' Precio_Total is written to the output column Precio.
                nFila("Precio") = Dr("Precio_Total")

                nTabla.Rows.Add(nFila)
            Next
        End If


        Return nTabla
    End Function
End Class
