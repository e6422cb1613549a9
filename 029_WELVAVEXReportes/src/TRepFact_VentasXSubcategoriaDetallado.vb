' Builds the SQL for the detailed sales report by branch, category, subcategory and article,
' drawing on the daily article statistics table, and passes the returned table on under a fixed
' name. Generar_Query fills the inherited _Query with descriptive columns, summed amounts and a
' computed sale total. It joins branch, statistics, article, category and subcategory through
' equality conditions, filters by company, branches, categories and dates, and sets the sort
' order. LlenarDataSet adds the copy made by GenerarEncabezado to the inherited _Datos set.
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Clase para imprimir reporte de Ventas Por Subcategoria Detallado.
''' </summary>
Public Class TRepFact_VentasXSubcategoriaDetallado
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes2")
    End Sub

    Protected Overrides Sub Generar_Query()


        ' Chains the sale-total expression from left to right: ((Exento + Gravado) - Descuento) +
        ' Gasto + Impuesto. For example, 100 exempt, 200 taxed, 30 discount, 5 expense and 26 tax
        ' give 301. Only the last link, oExpOperacion4, goes into the select list.
        Dim oExpOperacion1 As New WELVAVEX.AccesoDatos.TExpOperation(New WELVAVEX.AccesoDatos.TField("E", "Estadistica_Precio_Exento", "Estadistica_Precio_Exento"), Accesodatos.OperacionExp.Suma, New WELVAVEX.AccesoDatos.TField("E", "Estadistica_Precio_Gravado"))
        Dim oExpOperacion2 As New WELVAVEX.AccesoDatos.TExpOperation(oExpOperacion1, Accesodatos.OperacionExp.Resta, New WELVAVEX.AccesoDatos.TField("E", "Estadistica_Descuento"))
        Dim oExpOperacion3 As New WELVAVEX.AccesoDatos.TExpOperation(oExpOperacion2, WELVAVEX.AccesoDatos.OperacionExp.Suma, New WELVAVEX.AccesoDatos.TField("E", "Estadistica_Gasto"))
        Dim oExpOperacion4 As New WELVAVEX.AccesoDatos.TExpOperation(oExpOperacion3, WELVAVEX.AccesoDatos.OperacionExp.Suma, New WELVAVEX.AccesoDatos.TField("E", "Estadistica_Impuesto"))

        With _Query
            .Selected(New WELVAVEX.AccesoDatos.TField("S", "Emp_Id", "Empresa_ID"))
            .Selected(New WELVAVEX.AccesoDatos.TField("S", "Suc_Id", "Sucursal_Id"))
            .Selected(New WELVAVEX.AccesoDatos.TField("S", "Suc_Nombre", "Sucursal_Nombre"))
            .Selected(New WELVAVEX.AccesoDatos.TField("CA", "Categoria_Id", "Categoria_ID"))
            .Selected(New WELVAVEX.AccesoDatos.TField("CA", "Categoria_Nombre", "Categoria_Nombre"))
            .Selected(New WELVAVEX.AccesoDatos.TField("SB", "SubCategoria_ID", "SubCategoria_ID"))
            .Selected(New WELVAVEX.AccesoDatos.TField("SB", "SubCategoria_Nombre", "SubCategoria_Nombre"))
            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_ID", "Articulo_ID"))
            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Nombre", "Articulo_Nombre"))
            ' Every statistics column is summed, so the branch, category, subcategory and article
            ' columns are the only plain ones.
            .Selected(New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("E", "Estadistica_Precio_Exento", ""), "Ventas_Exentas"))
            .Selected(New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("E", "Estadistica_Precio_Gravado", ""), "Ventas_Gravadas"))
            .Selected(New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("E", "Estadistica_Descuento", ""), "Descuentos"))
            .Selected(New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("E", "Estadistica_Impuesto", ""), "Impuestos"))
            ' Venta_Total sums the chained expression. Gasto is both inside it and listed on its
            ' own, while Costo is listed but does not enter it.
            .Selected(New WELVAVEX.AccesoDatos.TSum(oExpOperacion4, "Venta_Total"))
            .Selected(New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("E", "Estadistica_Gasto", ""), "Gasto"))
            .Selected(New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("E", "Estadistica_Costo", ""), "Costo"))

            ' The five tables are linked only through the Where equalities below.
            .From(New WELVAVEX.AccesoDatos.TFrom("Sucursal", "S", True))

            .From(New WELVAVEX.AccesoDatos.TFrom("Estadistica_Vta_Dia_Articulo", "E", True))
            .From(New WELVAVEX.AccesoDatos.TFrom("Articulo_info", "A", True))
            .From(New WELVAVEX.AccesoDatos.TFrom("Categoria_Articulo", "CA", True))
            .From(New WELVAVEX.AccesoDatos.TFrom("SubCategoria_Articulo", "SB", True))


            ' The company and branch filters act on S, and the statistics rows are tied to S by
            ' company and branch, so only the chosen branches' statistics remain.
            .Where(New WELVAVEX.AccesoDatos.TField("S", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Param.Empresa))
            .Where(New WELVAVEX.AccesoDatos.TField("S", "Suc_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(_Param.Sucursales))
            ' Categories are filtered without any empty-string check, so _Param.Categorias is
            ' always part of the query; the same set is applied again on CA below.
            .Where(New WELVAVEX.AccesoDatos.TField("A", "Categoria_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(_Param.Categorias))
            ' Inclusive date range on the statistics date, compared as text from TDateTOString, so
            ' the bounds must use that same text form.
            .Where(New WELVAVEX.AccesoDatos.TDateTOString(New WELVAVEX.AccesoDatos.TField("E", "Fecha_Id")), WELVAVEX.AccesoDatos.OperadoresFiltros.MayorOIgual, New WELVAVEX.AccesoDatos.TValue(_Param.Fecha_Inicio))
            .Where(New WELVAVEX.AccesoDatos.TDateTOString(New WELVAVEX.AccesoDatos.TField("E", "Fecha_Id")), WELVAVEX.AccesoDatos.OperadoresFiltros.MenorOIgual, New WELVAVEX.AccesoDatos.TValue(_Param.Fecha_Fin))
            .Where(New WELVAVEX.AccesoDatos.TField("E", "Emp_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("S", "Emp_ID"))
            .Where(New WELVAVEX.AccesoDatos.TField("E", "Suc_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("S", "Suc_ID"))
            .Where(New WELVAVEX.AccesoDatos.TField("E", "Emp_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_ID"))
            .Where(New WELVAVEX.AccesoDatos.TField("E", "Articulo_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Articulo_ID"))

            .Where(New WELVAVEX.AccesoDatos.TField("CA", "Emp_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_ID"))
            .Where(New WELVAVEX.AccesoDatos.TField("CA", "Categoria_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(_Param.Categorias))
            .Where(New WELVAVEX.AccesoDatos.TField("CA", "Categoria_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Categoria_ID"))

            .Where(New WELVAVEX.AccesoDatos.TField("CA", "Categoria_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("SB", "Categoria_ID"))

            .Where(New WELVAVEX.AccesoDatos.TField("SB", "Emp_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_ID"))

            ' The subcategory is matched on company, category and subcategory together, so equal
            ' SubCategoria_ID values under different categories are not mixed.
            .Where(New WELVAVEX.AccesoDatos.TField("SB", "Categoria_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Categoria_ID"))
            .Where(New WELVAVEX.AccesoDatos.TField("SB", "SubCategoria_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "SubCategoria_ID"))

            ' Sorting by branch, category, subcategory and article name, all ascending, keeps the
            ' rows of each branch, category and subcategory next to each other.
            .OrdenBy("S", "Suc_Nombre", WELVAVEX.AccesoDatos.TipoOrden.Ascendente)
            .OrdenBy("CA", "Categoria_Nombre", WELVAVEX.AccesoDatos.TipoOrden.Ascendente)
            .OrdenBy("SB", "SubCategoria_Nombre", WELVAVEX.AccesoDatos.TipoOrden.Ascendente)
            .OrdenBy("A", "Articulo_Nombre", WELVAVEX.AccesoDatos.TipoOrden.Ascendente)
        End With

    End Sub


    ''' <summary>
    ''' Only a table that is not Nothing adds anything to _Datos; unlike the client-article report,
    ''' Dt is not renamed here first.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    ''' <summary>
    ''' Names Dt VentasXSubCategoriaDetallado and returns its copy, which carries the same name.
    ''' Adding the copy rather than Dt lets the rows reach _Datos even if Dt belongs to another
    ''' DataSet.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As System.Data.DataTable) As DataTable
        Dim nDt As New DataTable("VentasXSubCategoriaDetallado")

        Dt.TableName = "VentasXSubCategoriaDetallado"
        nDt = Dt.Copy

        Return nDt
    End Function

End Class
