' Builds a profit report per branch and article from daily article sales statistics. Generar_Query
' describes the SQL through the query-builder objects. It selects branch and article fields plus
' summed sales, cost, price, discount and expense, joins branches, article info and statistics on
' company, branch and article, and filters by the report parameters. LlenarDataSet takes a
' DataTable whose columns carry those aliases and passes it to GenerarEncabezado. That method
' copies each row into a new UtilidadEstadistica table and adds two margin percentages.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRepFact_UtilidadXArticuloEst
    Inherits TReporteBase

    ''' <summary>
    ''' Passes the parameters and the dataset name "DsReportes" to the base report; the filters
    ''' below read their values through _Param.
    ''' </summary>
    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()

        '-------------------------------------------------------------
        '   Venta_Total = Estadistica_Precio_Exento + Estadistica_Precio_Gravado + Gasto_Total - Total_Descuento
        Dim EstPrecioExento1 As TExpresion = New TField("E", "Estadistica_Precio_Exento", "Estadistica_Precio_Exento")
        Dim EstPrecioGravado1 As TExpresion = New TField("E", "Estadistica_Precio_Gravado", "Estadistica_Precio_Gravado")
        Dim Sum_EstPrecioExento_EstPrecioGravado As New TExpOperation(EstPrecioExento1, OperacionExp.Suma, EstPrecioGravado1, "Venta_Total")
        Dim Gasto As TExpresion = New TField("E", "Estadistica_Gasto")
        Dim Sum As New TExpOperation(Sum_EstPrecioExento_EstPrecioGravado, OperacionExp.Suma, Gasto, "Gasto_Total")
        Dim Descuento = New TField("E", "Estadistica_Descuento")
        Dim Rest As New TExpOperation(Sum, OperacionExp.Resta, Descuento, "Total_Descuento")

        With _Query

            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            ' The article's main code is returned under the alias Articulo_Id, so the report shows
            ' that code, while the join below still uses the internal A.Articulo_Id.
            .Selected(New TField("A", "Articulo_Codigo_Principal", "Articulo_Id"))
            .Selected(New TField("A", "Articulo_Nombre", "Articulo_Nombre"))
            .Selected(New TSum(Rest, "Venta_Total"))
            .Selected(New TSum(New TField("E", "Estadistica_Costo"), "Costo_Total"))
            .Selected(New TSum(New TField("E", "Estadistica_Precio"), "Precio_Total"))
            .Selected(New TSum(New TField("E", "Estadistica_Descuento"), "Descuento_Total"))
            .Selected(New TSum(New TField("E", "Estadistica_Gasto"), "Gasto_Total"))

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Articulo_Info", "A", True))
            .From(New TFrom("Estadistica_Vta_Dia_Articulo", "E", True))

            ' Company and branch filters come from the parameters; the whole Sucursales value is
            ' handed to TConjunto as the IN set.
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' Fecha_Id is rendered as yyyyMMdd text and compared with the start and end
            ' parameters, both inclusive; that text format sorts in date order, so the comparison
            ' selects a date range.
            .Where(New TDateTOString(New TField("E", "Fecha_Id"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Fecha_Id"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            ' The article filter is optional: an empty Articulos string keeps every article of the
            ' selected branches.
            If _Param.Articulos <> "" Then
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If
            ' Only statistic rows with a cost of at least 1 are kept, so every Costo_Total sum is
            ' at least 1 and the Margen_Costo division below has a nonzero divisor.
            .Where(New TField("E", "Estadistica_Costo"), OperadoresFiltros.MayorOIgual, New TValue(1))
            ' These equalities act as the joins: article and statistic rows must share the
            ' branch's company, and statistic rows must also match the branch and the article.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("E", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)
        End With

    End Sub

    ''' <summary>
    ''' The built table is added to the report dataset only when a result table exists; with Nothing
    ''' the dataset gets no UtilidadEstadistica table.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    ''' <summary>
    ''' Codigo and Agrupado are declared but never assigned here, so they stay DBNull; the layout is
    ''' the same as the category report's table.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Dt_Utilidad As New DataTable("UtilidadEstadistica")

        With Dt_Utilidad.Columns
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

        Dim Row_UtilidadEstadistica As DataRow

        If Not IsNothing(Dt) Then
            For Each Row_Origen As DataRow In Dt.Rows
                Row_UtilidadEstadistica = Dt_Utilidad.NewRow
                With Row_UtilidadEstadistica
                    .Item("Suc_Id") = Row_Origen("Suc_Id")
                    .Item("Suc_Nombre") = Row_Origen("Suc_Nombre")
                    .Item("Articulo_Id") = Row_Origen("Articulo_Id")
                    .Item("Articulo_Nombre") = Row_Origen("Articulo_Nombre")
                    .Item("Venta_Total") = Row_Origen("Venta_Total")
                    .Item("Costo_Total") = Row_Origen("Costo_Total")
                    ' Margin over cost as a percentage: Venta_Total 150 and Costo_Total 100 give
                    ' (150 - 100) * 100 / 100 = 50.
                    .Item("Margen_Costo") = (Row_Origen("Venta_Total") - Row_Origen("Costo_Total")) * 100 / Row_Origen("Costo_Total")
                    ' Margin measured against the summed Estadistica_Precio: with Precio_Total 200
                    ' the same row gives 50 * 100 / 200 = 25.
                    .Item("Margen_Precio") = (Row_Origen("Venta_Total") - Row_Origen("Costo_Total")) * 100 / Row_Origen("Precio_Total")
                    .Item("Descuento_Total") = Row_Origen("Descuento_Total")
                    .Item("Gasto_Total") = Row_Origen("Gasto_Total")
                    .Item("Precio") = Row_Origen("Precio_Total")
                End With
                Dt_Utilidad.Rows.Add(Row_UtilidadEstadistica)
            Next
        End If

        Return Dt_Utilidad

    End Function
End Class
