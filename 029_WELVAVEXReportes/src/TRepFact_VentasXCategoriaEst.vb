' Builds a sales-by-category query for one company, a set of branches, a set of categories and a
' date range, and stores its result in the report dataset. Generar_Query fills the inherited
' _Query with branch and category columns plus summed amounts, taking every filter value from
' _Param. LlenarDataSet receives the resulting DataTable and adds a copy of it, named "Ventas", to
' _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Parametros
Public Class TRepFact_VentasXCategoriaEst : Inherits TReporteBase
    '================================================================
    'Nombre:            New
    'Tipo Función:      Sub
    '   Constructor
    '================================================================
    Sub New(ByVal pParamRep As AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
    '----------------------------------------------------------------------------------
    '   Genera el Query
    '----------------------------------------------------------------------------------
    Protected Overrides Sub Generar_Query()

        ' The amount expressions are nested, each wrapping the previous one: exempt plus taxed
        ' price, minus discount, plus expense, plus tax. For example, exempt 10, taxed 90,
        ' discount 5, expense 2 and tax 7 give 10+90-5+2+7 = 104.
        Dim Venta_Total As New TExpOperation((New TField("E", "Estadistica_Precio_Exento", "Estadistica_Precio_Exento")), OperacionExp.Suma,
                                                          (New TField("E", "Estadistica_Precio_Gravado")))


        Dim Venta_Neta As New TExpOperation((Venta_Total), OperacionExp.Resta,
                                                        (New TField("E", "Estadistica_Descuento")))

        Dim Venta_Gasto As New TExpOperation((Venta_Neta), OperacionExp.Suma,
                                                        (New TField("E", "Estadistica_Gasto")))

        ' Only this last expression is selected, so any change to the chain must end here to reach
        ' the "Venta_Total" column.
        Dim Venta_Total_Impuesto As New TExpOperation((Venta_Gasto), OperacionExp.Suma,
                                                        (New TField("E", "Estadistica_Impuesto")))

        With _Query
            '1- Los campos o codigos que retornara la consulta.
            .Selected(New TField("S", "Emp_Id", "Empresa_ID"))
            .Selected(New TField("S", "Suc_Id", "Sucursal_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Sucursal_Nombre"))

            .Selected(New TField("C", "Categoria_Id", "Codigo"))
            .Selected(New TField("C", "Categoria_Nombre", "Nombre"))
            ' Each amount column is summed on its own. Because Venta_Total sums the combined
            ' expression, it equals the exempt and taxed sales minus discounts plus expenses and
            ' taxes, all taken from these same sums.
            .Selected(New TSum(New TField("E", "Estadistica_Precio_Exento", ""), "Ventas_Exentas"))
            .Selected(New TSum(New TField("E", "Estadistica_Precio_Gravado", ""), "Ventas_Gravadas"))
            .Selected(New TSum(New TField("E", "Estadistica_Descuento", ""), "Descuentos"))
            .Selected(New TSum(New TField("E", "Estadistica_Impuesto", ""), "Impuestos"))
            .Selected(New TSum(Venta_Total_Impuesto, "Venta_Total"))
            .Selected(New TSum(New TField("E", "Estadistica_Gasto", ""), "Gasto"))

            '3- Aplicando la consulta a las tablas requeridas
            .From(New TFrom("Sucursal", "S", True))
            ' The three tables are joined only through the Where conditions below, so removing one
            ' of those conditions multiplies rows across tables.
            .From(New TFrom("Estadistica_Vta_Dia_Categoria", "E", True))
            .From(New TFrom("Categoria_Articulo", "C", True))

            '4- Las condiciones para filtar por Tablas
            .Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            ' The branch list from the parameters restricts the Sucursal rows, and the E-to-S
            ' conditions then carry that restriction to the statistics.
            .Where(New TField("S", "Suc_id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' Fecha_ID is turned into yyyyMMdd text before it is compared, so Fecha_Inicio and
            ' Fecha_Fin must use the same text form for the range to bound by date. Both bounds
            ' are inclusive.
            .Where(New TDateTOString(New TField("E", "Fecha_ID"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Fecha_ID"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            ' Statistics rows must match the branch on both company and branch id.
            .Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_ID"))
            .Where(New TField("E", "Suc_id"), OperadoresFiltros.Igual, New TField("S", "Suc_id"))


            ' The category filter applies to C. It reaches the statistics only through the C-to-E
            ' company and category conditions that follow.
            .Where(New TField("C", "Categoria_Id"), OperadoresFiltros.En, New TConjunto(_Param.Categorias))
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            .Where(New TField("C", "Categoria_Id"), OperadoresFiltros.Igual, New TField("E", "Categoria_Id"))


            '5- El cmapo por el cual se debe ordernar
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            ' Rows come out sorted by branch name, then by category name within each branch.
            .OrdenBy("C", "Categoria_Nombre", TipoOrden.Ascendente)

        End With
    End Sub
    '================================================================
    'Nombre:            Llenar Dataset
    'Tipo Función:      Sub
    '   Ejecuta la consulta al motor de datos
    'Parametros:        
    '================================================================
    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        ' When no DataTable is returned, no table is added and _Datos keeps only what it already
        ' holds.
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Table As New DataTable
        ' The source table is renamed before the copy, so the copy added to _Datos is named
        ' "Ventas". The DataTable created on the line above is replaced by the copy.
        Dt.TableName = "Ventas"
        Table = Dt.Copy
        Return Table
    End Function
End Class
