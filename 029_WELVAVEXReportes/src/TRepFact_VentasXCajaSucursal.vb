' Builds a per-branch sales summary from the daily branch statistics table. Generar_Query first
' composes three derived expressions. It then sums them together with the raw statistics,
' payment-method totals, expenses, services and discount splits, for the company, the chosen
' branches and the date range held in _Param. LlenarDataSet then receives the query's result table
' and adds a copy named VentasXCajaSucursal to the inherited _Datos set.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRepFact_VentasXCajaSucursal
    Inherits TReporteBase

    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        'Venta_Neta (Estadistica_Precio_Gravado + Estadistica_Precio_Exento - Estadistica_Descuento)
        Dim MontoNeto, MontoBruto, TotalFinal As TExpOperation
        ' The expressions are built before the query because MontoBruto feeds MontoNeto and
        ' MontoNeto feeds TotalFinal, and each is reused inside a TSum below.
        MontoBruto = New TExpOperation(New TField("E", "Estadistica_Precio_Exento", "Estadistica_Precio_Exento"), OperacionExp.Suma, New TField("E", "Estadistica_Precio_Gravado"))
        MontoNeto = New TExpOperation(MontoBruto, OperacionExp.Resta, New TField("E", "Estadistica_Descuento"))
        ' TotalFinal adds expenses, services and tax to the net amount. With exento 10, gravado 90
        ' and descuento 5, neto is 95, and with gasto 2, servicio 3 and impuesto 12 the total is
        ' 112.
        TotalFinal = New TExpOperation(New TExpOperation(New TExpOperation(MontoNeto, OperacionExp.Suma, New TField("E", "Estadistica_Gasto")), OperacionExp.Suma, New TField("E", "Estadistica_Servicio")), OperacionExp.Suma, New TField("E", "Estadistica_Impuesto"))

        With _Query
            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))

            .Selected(New TSum(New TField("E", "Estadistica_Precio_Gravado"), "Estadistica_Precio_Gravado"))
            .Selected(New TSum(New TField("E", "Estadistica_Precio_Exento"), "Estadistica_Precio_Exento"))
            .Selected(New TSum(New TField("E", "Estadistica_Articulos"), "Estadistica_Articulos"))
            .Selected(New TSum(New TField("E", "Estadistica_Descuento"), "Estadistica_Descuento"))
            .Selected(New TSum(MontoBruto, "Venta_Bruta"))
            .Selected(New TSum(MontoNeto, "Venta_Neta"))
            .Selected(New TSum(New TField("E", "Estadistica_Impuesto"), "Estadistica_Impuesto"))
            ' Returns are summed on their own and are not subtracted from Venta_Total.
            .Selected(New TSum(New TField("E", "Estadistica_Devoluciones"), "Estadistica_Devolucion"))
            .Selected(New TSum(TotalFinal, "Venta_Total"))
            .Selected(New TSum(New TField("E", "Estadistica_Redondeo"), "Estadistica_Redondeo"))

            ' Several result columns take an alias that differs from the source column: here
            ' FEstadistica_FP_NotaCredito, and below Descuento_Gravado and Descuento_Exento.
            ' Readers of the table must use those names.
            .Selected(New TSum(New TField("E", "Estadistica_FP_NotaCredito"), "FEstadistica_FP_NotaCredito"))
            .Selected(New TSum(New TField("E", "Estadistica_FP_Efectivo"), "Estadistica_FP_Efectivo"))
            .Selected(New TSum(New TField("E", "Estadistica_FP_Tarjeta"), "Estadistica_FP_Tarjeta"))
            .Selected(New TSum(New TField("E", "Estadistica_FP_Cheque"), "Estadistica_FP_Cheque"))
            .Selected(New TSum(New TField("E", "Estadistica_FP_Monedero"), "Estadistica_FP_Monedero"))
            .Selected(New TSum(New TField("E", "Estadistica_FP_Cupon"), "Estadistica_FP_Cupon"))

            .Selected(New TSum(New TField("E", "Estadistica_Gasto"), "Estadistica_Gasto"))
            .Selected(New TSum(New TField("E", "Estadistica_Servicio"), "Estadistica_Servicio"))

            .Selected(New TSum(New TField("E", "Estadistica_Descuento_Gravado"), "Descuento_Gravado"))
            .Selected(New TSum(New TField("E", "Estadistica_Descuento_Exento"), "Descuento_Exento"))

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Estadistica_Vta_Dia_Sucursal", "E", True))

            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

            ' Fecha_Id is compared as a yyyyMMdd string against Fecha_Inicio and Fecha_Fin, which
            ' must use the same form, and both ends are inclusive.
            .Where(New TDateTOString(New TField("E", "Fecha_Id"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Fecha_Id"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            ' These equalities join each statistics row to its branch by company and branch.
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        ' When Dt is Nothing, no table is added.
        If Not IsNothing(Dt) Then _Datos.Tables.Add(GenerarEncabezado(Dt))
    End Sub

    Private Function GenerarEncabezado(Dt As DataTable) As DataTable
        Dim DtEncabezado As New DataTable
        Dt.TableName = "VentasXCajaSucursal"
        DtEncabezado = Dt.Copy
        DtEncabezado.TableName = "VentasXCajaSucursal"
        Return DtEncabezado
    End Function

End Class
