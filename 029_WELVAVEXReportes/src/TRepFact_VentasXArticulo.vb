' Builds the "Ventas por Articulos" report: Generar_Query fills the inherited _Query with a
' per-branch, per-article list of summed sales amounts from the daily article statistics table.
' The query is limited to one company, a set of branches, a date range and, optionally, a set of
' articles. LlenarDataSet takes the resulting table and adds a copy named "Ventas" to the
' inherited _Datos, which is the table a report layout would look up by that name.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports System.Data


''' <summary>
''' Clase que genera el reporte de "Ventas por Articulos"
''' </summary>
Public Class TRepFact_VentasXArticulo
    Inherits TReporteBase
    ''' <summary>
    ''' Passed to the base constructor as the dataset name; the cash-register report uses the same
    ''' value, so both fill a dataset of the same name.
    ''' </summary>
    Private Const _NombreDataSet As String = "DsReportes"

    Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, _NombreDataSet)
    End Sub

    Protected Overrides Sub Generar_Query()
        Dim FieldExp3 As TExpOperation
        Dim FieldExpr As TExpOperation
        Dim FieldTotal As TExpOperation
        ' Venta_Total per row is exento + gravado - descuento + gasto + impuesto, built as nested
        ' operations and summed in the select; for example 100 + 200 - 30 + 10 + 26 gives 306.
        FieldExp3 = New TExpOperation(New TField("E", "Estadistica_Precio_Exento", "Estadistica_Precio_Exento"), OperacionExp.Suma,
            New TField("E", "Estadistica_Precio_Gravado"))
        FieldExpr = New TExpOperation(FieldExp3, OperacionExp.Resta, New TField("E", "Estadistica_Descuento"))
        FieldTotal = New TExpOperation(FieldExpr, OperacionExp.Suma, New TField("E", "Estadistica_Gasto"))
        FieldTotal = New TExpOperation(FieldTotal, OperacionExp.Suma, New TField("E", "Estadistica_Impuesto"))

        With _Query
            .Selected(New TField("E", "Emp_Id", "Empresa_ID"))
            .Selected(New TField("Em", "Emp_Nombre", "Empresa_Nombre"))
            .Selected(New TField("S", "Suc_Id", "Sucursal_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Sucursal_Nombre"))
            .Selected(New TField("A", "Articulo_Codigo_Principal", "Codigo"))
            .Selected(New TField("A", "Articulo_Nombre", "Nombre"))
            .Selected(New TSum(New TField("E", "Estadistica_Precio_Exento", ""), "Ventas_Exentas"))
            .Selected(New TSum(New TField("E", "Estadistica_Precio_Gravado", ""), "Ventas_Gravadas"))
            .Selected(New TSum(New TField("E", "Estadistica_Descuento", ""), "Descuentos"))
            .Selected(New TSum(New TField("E", "Estadistica_Impuesto", ""), "Impuestos"))
            .Selected(New TSum(FieldTotal, "Venta_Total"))
            .Selected(New TSum(New TField("E", "Estadistica_Gasto", ""), "Gasto"))
            .Selected(New TSum(New TField("E", "Estadistica_Cantidad_Lineas", ""), "Cantidad"))
            ' The four tables are listed without join clauses and are tied together only by the
            ' equality conditions in the Where calls below.
            .From(New TFrom("Estadistica_Vta_Dia_Articulo", "E", True))
            .From(New TFrom("Empresa", "EM", True))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Articulo_Info", "A", True))
            .Where(New TField("EM", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            ' Keeps only branches whose id is in the Sucursales parameter set.
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("EM", "Emp_ID"))
            ' Fecha_ID is turned into text in year-month-day form and compared as text, so
            ' Fecha_Inicio and Fecha_Fin must use the same layout for the range to select the
            ' right days.
            .Where(New TDateTOString(New TField("E", "Fecha_ID"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Fecha_ID"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_ID"))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            If _Param.TodosArticulos = False Then
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_ID"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("E", "Articulo_ID"))
            ' Rows come out grouped visually by branch name, then article name, both ascending.
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)
        End With
    End Sub

    ''' <summary>
    ''' When Dt is Nothing, nothing is added, so _Datos ends up without a "Ventas" table.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function ObtenerPorcentaje(ByVal Dt As DataTable, ByVal MontoLinea As Double, ByVal EsVenta As Boolean) As Integer
        Dim TotalNeto_Dia As Double = 0
        Dim Fila As DataRow
        For Each Fila In Dt.Rows
            If EsVenta = True Then
                TotalNeto_Dia = TotalNeto_Dia + CDbl(Fila("Estadistica_Precio_Exento")) + CDbl(Fila("Estadistica_Precio_Gravado")) + CDbl(Fila("Estadistica_Impuesto")) - CDbl(Fila("Estadistica_Descuento"))
            Else 'Ventas Costo
                TotalNeto_Dia += CDbl(Fila("Estadistica_Costo"))
            End If
        Next
        Return CInt((MontoLinea * 100) / TotalNeto_Dia)
    End Function

    ''' <summary>
    ''' Dt is renamed before copying so the copy also carries the name "Ventas"; a copy is returned
    ''' because it belongs to no DataSet and can be added to _Datos.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dt.TableName = "Ventas"
        Dim DtEncabezado = New DataTable("Ventas")
        DtEncabezado = Dt.Copy()

        Return DtEncabezado
    End Function


End Class
