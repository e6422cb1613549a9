' Builds and runs a sales report grouped by branch, category and subcategory, drawing daily
' subcategory sales figures and limiting them to one company, a set of branches, a set of
' categories and an inclusive date range. Generar_Query fills the inherited _Query with summed
' amounts, table joins, filters and ordering from the inherited _Param. LlenarDataSet then
' receives the result table and adds a copy to the inherited _Datos under the name
' VentasXSubCategoria. LiteralSql escapes the category text before it is embedded in a
' table-function call.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Data
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Catalogos
Imports Welvavex.Parametros
Imports Newtonsoft.Json
Public Class TRepFact_VentasXSubcategoria
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        ' Venta_Total is built as exempt plus taxed, minus discount, plus expense, plus tax. For
        ' example, 100 exempt, 200 taxed, 30 discount, 10 expense and 26 tax give 306.
        Dim Oper As TExpOperation = New TExpOperation(New TField("E", "Estadistica_Precio_Exento",
                                                        "Estadistica_Precio_Exento"), OperacionExp.Suma, New TField("E", "Estadistica_Precio_Gravado"))
        Dim OperDos As TExpOperation = New TExpOperation(Oper, OperacionExp.Resta, New TField("E", "Estadistica_Descuento"))
        Dim OperTres As TExpOperation = New TExpOperation(OperDos, OperacionExp.Suma, New TField("E", "Estadistica_Gasto"))
        Dim OperCuatro As TExpOperation = New TExpOperation(OperTres, OperacionExp.Suma, New TField("E", "Estadistica_Impuesto"))

        With _Query
            .Selected(New TField("S", "Emp_Id", "Empresa_ID"))
            .Selected(New TField("S", "Suc_Id", "Sucursal_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Sucursal_Nombre"))
            .Selected(New TField("CA", "Categoria_Id", "Categoria_ID"))
            .Selected(New TField("CA", "Categoria_Nombre", "Categoria_Nombre"))
            .Selected(New TField("SB", "SubCategoria_ID", "Codigo"))
            .Selected(New TField("SB", "SubCategoria_Nombre", "Nombre"))
            .Selected(New TSum(New TField("E", "Estadistica_Precio_Exento", ""), "Ventas_Exentas"))
            .Selected(New TSum(New TField("E", "Estadistica_Precio_Gravado", ""), "Ventas_Gravadas"))
            .Selected(New TSum(New TField("E", "Estadistica_Descuento", ""), "Descuentos"))
            .Selected(New TSum(New TField("E", "Estadistica_Impuesto", ""), "Impuestos"))
            .Selected(New TSum(OperCuatro, "Venta_Total"))
            .Selected(New TSum(New TField("E", "Estadistica_Gasto", ""), "Gasto"))
            .Selected(New TSum(New TField("E", "Estadistica_Costo", ""), "Costo"))
            .From(New TFrom("Sucursal", "S"))
            .From(New TFrom("Estadistica_Vta_Dia_Subcat", "E"))
            .From(New TFrom("Categoria_Articulo", "CA"))
            .From(New TFrom("SubCategoria_Articulo", "SB"))
            ' The Categorias parameter is embedded as literal text inside the function call rather
            ' than passed as a value, so it goes through LiteralSql first.
            .From(New TFrom(String.Concat("FN_Tabla_Sucursal('", LiteralSql(_Param.Categorias), "')"), "C", False))
            .Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' Fecha_Id is turned into year-month-day text and compared with both bounds
            ' inclusively. Text comparison keeps date order only when Fecha_Inicio and Fecha_Fin
            ' use the same eight-digit layout.
            .Where(New TDateTOString(New TField("E", "Fecha_Id"), FormatoFechas.YYYYMMdd), OperadoresFiltros.Mayoroigual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Fecha_Id"), FormatoFechas.YYYYMMdd), OperadoresFiltros.Menoroigual, New TValue(_Param.Fecha_Fin))
            ' These conditions join the statistics rows to their branch by company and branch. The
            ' category and subcategory rows are then joined to the statistics rows by company and
            ' category, and by subcategory.
            .Where(New TField("E", "Emp_ID"), OperadoresFiltros.Igual, New TField("S", "Emp_ID"))
            .Where(New TField("E", "Suc_ID"), OperadoresFiltros.Igual, New TField("S", "Suc_ID"))
            .Where(New TField("CA", "Emp_ID"), OperadoresFiltros.Igual, New TField("E", "Emp_ID"))
            .Where(New TField("CA", "Categoria_ID"), OperadoresFiltros.En, New TConjunto(_Param.Categorias))
            .Where(New TField("CA", "Categoria_ID"), OperadoresFiltros.Igual, New TField("E", "Categoria_ID"))
            .Where(New TField("CA", "Categoria_ID"), OperadoresFiltros.Igual, New TField("SB", "Categoria_ID"))
            .Where(New TField("SB", "Emp_ID"), OperadoresFiltros.Igual, New TField("E", "Emp_ID"))
            .Where(New TField("SB", "Categoria_ID"), OperadoresFiltros.Igual, New TField("E", "Categoria_ID"))
            .Where(New TField("SB", "SubCategoria_ID"), OperadoresFiltros.Igual, New TField("E", "SubCategoria_ID"))
            .Where(New TField("E", "Categoria_ID"), OperadoresFiltros.Igual, New TField("C", "Emp_ID"))
            .Where(New TField("E", "SubCategoria_ID"), OperadoresFiltros.Igual, New TField("C", "Suc_ID"))
            ' Rows come out sorted by branch name, then category name, then subcategory name.
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("CA", "Categoria_Nombre", TipoOrden.Ascendente)
            .OrdenBy("SB", "SubCategoria_Nombre", TipoOrden.Ascendente)

        End With
    End Sub
    ''' <summary>
    ''' When the query gives no table, nothing is added, so _Datos stays without this report's
    ''' table.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)

        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If

    End Sub
    ''' <summary>
    ''' Each single quote is doubled, so O'Neil becomes O''Neil. A null value becomes an empty
    ''' string through Convert.ToString.
    ''' </summary>
    Private Shared Function LiteralSql(ByVal Valor As Object) As String
        Return Convert.ToString(Valor).Replace("'", "''")
    End Function
    ''' <summary>
    ''' The incoming table is renamed first so that DataTable.Copy, which copies both structure and
    ''' rows, carries the name VentasXSubCategoria. The caller's table is renamed as well.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim DtRet As New DataTable("VentasXSubCategoria")
        Dt.TableName = "VentasXSubCategoria"
        DtRet = Dt.Copy()
        Return DtRet

    End Function

End Class
