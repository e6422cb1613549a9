' Builds two sales-profit reports from the daily statistics tables and puts each result into the
' report's DataSet. Each class follows the same path: Generar_Query fills the shared _Query
' builder with selected fields, sums, tables, filters, join conditions and ordering, all driven by
' the _Param values entered in the UI. LlenarDataSet then receives the resulting DataTable and
' adds a named table to _Datos. The best-selling-articles report passes its rows through
' unchanged. The levels report rebuilds them with fixed column types and two computed margin
' percentages.
Imports System.Data
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES

#Region "Reporte 05: Utilidad por Mejores Articulos vendidos"

''' <summary>
''' Report 05 lists the top articles per branch with their summed line counts and net sales (exempt
''' plus taxed price minus discount).
''' </summary>
Public Class TRepFact_UtilidadXMejorArt
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' Venta_Neta adds the exempt and taxed prices, and Venta_Total subtracts the discount from
    ''' that. For example, 80 exempt plus 20 taxed with a 10 discount sums to 90 per row.
    ''' </summary>
    Protected Overrides Sub Generar_Query()
        Dim Venta_Neta As New TExpOperation(New TField("E", "Estadistica_Precio_Exento", "Estadistica_Precio_Exento"), OperacionExp.Suma, New TField("E", "Estadistica_Precio_Gravado", "Estadistica_Precio_Gravado"), "Venta_Total")
        Dim Venta_Total As New TExpOperation(Venta_Neta, OperacionExp.Resta, New TField("E", "Estadistica_Descuento"), "Total_Descuento")

        With _Query
            ' The row limit travels inside the alias string of the first selected field, so this
            ' field must stay first. For example, TopArticulos = 10 gives the alias "Top 10 S".
            .Selected(New TField("Top " & _Param.TopArticulos.ToString & " S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))

            .Selected(New TField("A", "Articulo_Codigo_Principal", "Articulo_Id"))
            .Selected(New TField("A", "Articulo_Nombre", "Articulo_Nombre"))
            .Selected(New TField("C", "Categoria_Id", "Categoria_Id"))
            .Selected(New TField("C", "Categoria_Nombre", "Categoria_Nombre"))

            .Selected(New TSum(New TField("E", "Estadistica_Cantidad_Lineas"), "Estadistica_Cantidad_Lineas"))
            .Selected(New TSum(Venta_Total, "Venta_Total"))

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Articulo_Info", "A", True))
            .From(New TFrom("Categoria_Articulo", "C", True))
            .From(New TFrom("Estadistica_Vta_Dia_Articulo", "E", True))


            ' Seteamos las condiciones para los filtros que se ingresaron desde la UI.
            ' Filtro por Empresa
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Param.Empresa))

            ' Filtro de Sucursales
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(Me._Param.Sucursales))

            ' Filtro por fechas
            .Where(New TDateTOString(New TField("E", "Fecha_Id"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(Me._Param.Fecha_Inicio))
            ' Fecha_Id is turned into an eight-digit year-month-day string, so the comparison only
            ' orders by date when Fecha_Inicio and Fecha_Fin use that same form.
            .Where(New TDateTOString(New TField("E", "Fecha_Id"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(Me._Param.Fecha_Fin))

            .Where(New TField("C", "Categoria_Id"), OperadoresFiltros.En, New TConjunto(Me._Param.Categorias))
            ' Statistic rows whose cost is below 1 are left out of the report.
            .Where(New TField("E", "Estadistica_Costo"), OperadoresFiltros.MayorOIgual, New TValue(1))


            ' las condiciones para hacer que todo cuadre
            ' codigo principal
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            ' The category is joined to the article by company and article id, so an article
            ' linked to several of the chosen categories shows up once per category.
            .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            ' Estadistica
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            ' The statistics row must match both the branch and the article within the same
            ' company. Without these conditions the tables would cross-join and inflate the sums.
            .Where(New TField("E", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            ' This sorts by the summed alias, so within each branch the highest-selling articles
            ' come first.
            .OrdenBy(New TField("Venta_Total"), TipoOrden.Descendente)
        End With
    End Sub

    ''' <summary>
    ''' When Dt is Nothing no table is added, so _Datos then has no "UtilidadMejorProducto" table.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Dt_Rst As DataTable = New DataTable("UtilidadMejorProducto")
        ' The copy keeps the source table's name, so the rename has to come before Copy for the
        ' result to carry "UtilidadMejorProducto".
        Dt.TableName = "UtilidadMejorProducto"
        Dt_Rst = Dt.Copy

        Return Dt_Rst
    End Function

End Class

#End Region

#Region "Reporte 06: Utilidad por Niveles de Productos (Grafica) "

''' <summary>
''' Report 06 totals costs, sales, profit, discount, expense and service per branch and its
''' three-level classification, feeding a chart.
''' </summary>
Public Class TRepFact_UtilidadXPorNiveles
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        Dim Venta_Neta As New TExpOperation(New TField("E", "Estadistica_Precio_Exento", "Estadistica_Precio_Exento"), OperacionExp.Suma, New TField("E", "Estadistica_Precio_Gravado"), "Venta_Total")
        Dim Venta_Bruta As New TExpOperation(Venta_Neta, OperacionExp.Suma, New TField("E", "Estadistica_Gasto"))
        Dim Total_Servicios As New TExpOperation(Venta_Bruta, OperacionExp.Suma, New TField("E", "Estadistica_Servicio"))
        Dim Venta_Total As New TExpOperation(Total_Servicios, OperacionExp.Resta, New TField("E", "Estadistica_Descuento"))
        ' The chain is exempt + taxed + expense + service - discount, and profit subtracts the
        ' cost from that. For example, 100 + 50 + 5 + 10 - 15 = 150 in sales, and with a cost of
        ' 90 the profit is 60.
        Dim Utilidad_Total As New TExpOperation(Venta_Total, OperacionExp.Resta, New TField("E", "Estadistica_Costo", "Estadistica_Costo"))

        With _Query
            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("N1", "Nivel1_Nombre", "Nivel1_Nombre"))
            .Selected(New TField("N2", "Nivel2_Nombre", "Nivel2_Nombre"))
            .Selected(New TField("N3", "Nivel3_Nombre", "Nivel3_Nombre"))
            .Selected(New TSum(New TField("E", "Estadistica_Costo"), "Costo_Total"))
            ' Precio_Total is not copied to the output table. It is only the divisor for
            ' Margen_Precio in GenerarEncabezado.
            .Selected(New TSum(New TField("E", "Estadistica_Precio"), "Precio_Total"))
            .Selected(New TSum(Venta_Total, "Venta_Total"))
            .Selected(New TSum(Utilidad_Total, "Utilidad_Total"))
            .Selected(New TSum(New TField("E", "Estadistica_Descuento"), "Descuento_Monto"))

            ' Añado el Total de Gasto y Servicio....
            .Selected(New TSum(New TField("E", "Estadistica_Gasto"), "Gasto_Total"))
            .Selected(New TSum(New TField("E", "Estadistica_Servicio"), "Servicio_Total"))

            .From(New TFrom("Sucursal", "S", True))

            .From(New TFrom("Nivel1", "N1", True))
            .From(New TFrom("Nivel2", "N2", True))
            .From(New TFrom("Nivel3", "N3", True))
            ' Only branch-level daily statistics are read, so every figure is per branch, not per
            ' article.
            .From(New TFrom("Estadistica_Vta_Dia_Sucursal", "E", True))


            ' Seteamos las condiciones para los filtros que se ingresaron desde la UI.
            ' Filtro por Empresa
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Param.Empresa))

            ' Filtro de Sucursales
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(Me._Param.Sucursales))

            ' Filtro por fechas
            .Where(New TDateTOString(New TField("E", "Fecha_Id"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(Me._Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Fecha_Id"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(Me._Param.Fecha_Fin))

            ' las condiciones para hacer que todo cuadre
            ' Nivel 1
            .Where(New TField("N1", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            ' The levels are reached through the branch's own Nivel ids, so the Nivel names
            ' describe how the branch is classified.
            .Where(New TField("N1", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("S", "Nivel1_Id"))

            ' Nivel 2
            .Where(New TField("N2", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("N2", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("S", "Nivel1_Id"))
            .Where(New TField("N2", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("S", "Nivel2_Id"))

            ' Nivel 3
            .Where(New TField("N3", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("N3", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("S", "Nivel1_Id"))
            .Where(New TField("N3", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("S", "Nivel2_Id"))
            ' Each level is matched on all of its parent ids as well as the company, because a
            ' level id alone is only unique within its parent.
            .Where(New TField("N3", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("S", "Nivel3_Id"))

            ' Estadistica
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("N1", "Nivel1_Nombre", TipoOrden.Ascendente)
            .OrdenBy("N2", "Nivel2_Nombre", TipoOrden.Ascendente)
            .OrdenBy("N3", "Nivel3_Nombre", TipoOrden.Ascendente)
        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        ' The output schema is fixed here, so a row copied below must supply every column it sets
        ' under these exact names.
        Dim Dt_Rst As DataTable = New DataTable("UtilidadXSucursalEst")

        With Dt_Rst.Columns
            .Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
            .Add(New DataColumn("Suc_Nombre", Type.GetType("System.String")))
            .Add(New DataColumn("Nivel1_Nombre", Type.GetType("System.String")))
            .Add(New DataColumn("Nivel2_Nombre", Type.GetType("System.String")))
            .Add(New DataColumn("Nivel3_Nombre", Type.GetType("System.String")))
            .Add(New DataColumn("Costo_Total", Type.GetType("System.Double")))
            .Add(New DataColumn("Venta_Total", Type.GetType("System.Double")))
            .Add(New DataColumn("Utilidad_Total", Type.GetType("System.Double")))
            .Add(New DataColumn("Margen_Costo", Type.GetType("System.Double")))
            .Add(New DataColumn("Margen_Precio", Type.GetType("System.Double")))
            .Add(New DataColumn("Descuento_Monto", Type.GetType("System.Double")))
            .Add(New DataColumn("Gasto_Total", Type.GetType("System.Double")))
            .Add(New DataColumn("Servicio_Total", Type.GetType("System.Double")))
        End With

        ' When Dt is Nothing, an empty table with this schema is still returned and added.
        If Not IsNothing(Dt) Then
            Dim Dr As DataRow

            For Each Reg As Data.DataRow In Dt.Rows
                Dr = Dt_Rst.NewRow

                Dr("Suc_Id") = Reg("Suc_Id")
                Dr("Suc_Nombre") = Reg("Suc_Nombre")
                Dr("Nivel1_Nombre") = Reg("Nivel1_Nombre")
                Dr("Nivel2_Nombre") = Reg("Nivel2_Nombre")
                Dr("Nivel3_Nombre") = Reg("Nivel3_Nombre")
                Dr("Costo_Total") = Reg("Costo_Total")
                Dr("Venta_Total") = Reg("Venta_Total")
                Dr("Utilidad_Total") = Reg("Utilidad_Total")
                ' The margin is figured on cost. With Venta_Total 150 and Costo_Total 100 it is
                ' (150 - 100) * 100 / 100 = 50. Because sums are linear, Venta_Total - Costo_Total
                ' equals Utilidad_Total.
                Dr("Margen_Costo") = (Reg("Venta_Total") - Reg("Costo_Total")) * 100 / Reg("Costo_Total")
                ' The margin is figured on list price, using the same profit. With a profit of 50
                ' and Precio_Total 200 it gives 25.
                Dr("Margen_Precio") = (Reg("Venta_Total") - Reg("Costo_Total")) * 100 / Reg("Precio_Total")
                Dr("Descuento_Monto") = Reg("Descuento_Monto")

                ' Añado el Total de Gasto y Servicio....
                Dr("Gasto_Total") = Reg("Gasto_Total")
                Dr("Servicio_Total") = Reg("Servicio_Total")

                ' Rows keep the query's order: branch name, then the three level names ascending.
                Dt_Rst.Rows.Add(Dr)
            Next
        End If

        Return Dt_Rst
    End Function


End Class

#End Region
