' Builds the cost-of-sales report from daily per-department statistics in
' Estadistica_Vta_Dia_Depto. For each selected branch and department in the date range, it sums
' gross price, discounts, taxes, net sale, cost, a cost factor and expenses. Generar_Query fills
' _Query using expressions built at its start. LlenarDataSet renames the returned DataTable
' CostoDeVentas and adds a copy to _Datos.
Imports System.Data
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos


Public Class TRepFact_CostoDeVentas
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        ' Net sale is the exempt price plus the taxed price of a row, e.g. 300 + 150 = 450, and is
        ' later summed as Venta_Neta.
        Dim VentaNeta As New TExpOperation(
        New TField("E", "Estadistica_Precio_Exento"), OperacionExp.Suma,
        New TField("E", "Estadistica_Precio_Gravado")
        )

        ' VentaBruta is price minus discount, e.g. 500 - 50 = 450. NULLIF makes a zero NULL, so a
        ' row with no net sale leaves its Factor empty instead of dividing by zero.
        Dim VentaBruta As New TField("", "NULLIF(E.Estadistica_Precio - E.Estadistica_Descuento, 0)")

        Dim Division1 As New TExpOperation(
            VentaBruta,
            OperacionExp.Div,
            New TValue(100)
            )
        Dim Division2 As New TExpOperation(
            New TField("E", "Estadistica_Costo"),
            OperacionExp.Div,
            Division1
            )
        ' Factor is Costo / (VentaBruta / 100) / 100: with VentaBruta 450 and Costo 200, 200 /
        ' 4.5 / 100 = 0.444, then summed per branch and department.
        Dim Factor As New TExpOperation(
            Division2, OperacionExp.Div, New TValue(100), "Factor"
            )

        With _Query
            .Selected(New TField("E", "Suc_Id", "Sucursal_Id"))
            .Selected(New TField("E", "Depto_Id", "Depto_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Sucursal_Nombre"))
            .Selected(New TField("D", "Depto_Nombre", "Depto_Nombre"))
            ' Venta_Bruta sums the raw Estadistica_Precio, not the VentaBruta expression defined
            ' above, which only feeds the factor.
            .Selected(New TSum(New TField("E", "Estadistica_Precio"), "Venta_Bruta"))
            .Selected(New TSum(New TField("E", "Estadistica_Descuento"), "Descuentos"))
            .Selected(New TSum(New TField("E", "Estadistica_Impuesto"), "Impuestos"))
            .Selected(New TSum(VentaNeta, "Venta_Neta"))
            .Selected(New TSum(New TField("E", "Estadistica_Costo"), "Costo"))
            ' The factor is computed per row and then summed, so two rows with factors 0.4 and 0.5
            ' give 0.9 rather than a ratio of the totals. Rows whose factor is NULL add nothing to
            ' the SUM.
            .Selected(New TSum(Factor, "Factor"))
            .Selected(New TSum(New TField("E", "Estadistica_Gasto", ""), "Gasto"))
            ''==============================
            '' From
            ''==============================
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Departamento", "D", True))
            .From(New TFrom("Estadistica_Vta_Dia_Depto", "E", True))
            ''==============================
            '' WHERE
            ''==============================
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' Department and statistics rows are tied to the branch's company, and E is matched to
            ' S and D on branch and department, so each statistic falls under its own branch and
            ' department names.
            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("D", "Depto_id"), OperadoresFiltros.En, New TConjunto(_Param.Departamentos))
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            .Where(New TField("E", "Depto_Id"), OperadoresFiltros.Igual, New TField("D", "Depto_Id"))
            .Where(New TDateTOString(New TField("E", "Fecha_Id"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            ' Only the end bound takes .Date, which drops the time part of Fecha_Fin before the
            ' comparison.
            .Where(New TDateTOString(New TField("E", "Fecha_Id"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin.Date))
            ' Rows with zero or negative cost are left out, so they count in none of the sums,
            ' Venta_Bruta and Venta_Neta included.
            .Where(New TField("E", "Estadistica_Costo"), OperadoresFiltros.Mayor, New TValue(0))

            .OrdenBy(New TField("S", "Suc_Nombre"), TipoOrden.Ascendente)
        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If

    End Sub

    ''' <summary>
    ''' The passed table is renamed CostoDeVentas, and a copy carrying that name is what
    ''' LlenarDataSet adds to _Datos.
    ''' </summary>
    Private Function GenerarEncabezado(Dt As DataTable) As DataTable
        GenerarEncabezado = New DataTable("CostoDeVentas")

        Dt.TableName = "CostoDeVentas"
        GenerarEncabezado = Dt.Copy

        Return GenerarEncabezado
    End Function
End Class
