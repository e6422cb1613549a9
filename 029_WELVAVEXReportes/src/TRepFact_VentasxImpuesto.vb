' Builds a sales-by-tax report as one SQL statement that unions five aggregate queries over
' Estadistica_Vta_Dia_Impuesto, then joins the union to the branch, chain and tax tables for names
' and sort keys. Each sub-query applies the same filters from _Param: one company, the chosen
' branches and taxes, and a date range inclusive at both ends. Constant Orden and Detalle columns
' tag each sub-query's rows, and the outer query uses them to pick labels and set the row order.
' Generar_Query fills the inherited _Query, and LlenarDataSet stores a copy of a result table
' under the name Ventas in _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepFact_VentasxImpuesto
    Inherits TReporteBase

    ''' <summary>
    ''' Passes the report parameters and the name "DsReportes" to TReporteBase, which supplies
    ''' _Param, _Transaccion, _Query and _Datos used below.
    ''' </summary>
    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' Every sub-query selects the same eleven columns in the same order (Orden, Detalle, Emp_Id,
    ''' Suc_Id, Impuesto_id, Cadena_Id and seven sums), because a SQL union matches columns by
    ''' position; a column added to one must be added to all five.
    ''' </summary>
    Protected Overrides Sub Generar_Query()

        ' All five sub-queries and the union share the transaction's connection.
        Dim qry_Sucursales As New TQuery(_Transaccion.Conexion)
        Dim qry_Sucursales_Cadena As New TQuery(_Transaccion.Conexion)
        Dim qry_Cadena As New TQuery(_Transaccion.Conexion)
        Dim qry_Total As New TQuery(_Transaccion.Conexion)
        Dim qry_TotalGeneral As New TQuery(_Transaccion.Conexion)

        Dim Union1 As New TUnion(_Transaccion.Conexion)

        With qry_Sucursales
            ' Orden 1 with Detalle 0 marks the per-branch, per-tax rows that the outer CASE labels
            ' with the plain branch name.
            .Selected(New TValue(1, "Orden"))
            .Selected(New TValue(0, "Detalle"))

            .Selected(New TField("Emp_Id"))
            .Selected(New TField("Suc_Id"))
            .Selected(New TField("Impuesto_id"))

            ' Cadena_Id is fixed at 0 here; only the chain sub-query fills it, and the union needs
            ' the column in this position.
            .Selected(New TValue(0, "Cadena_Id"))

            .Selected(New TSum(New TField("Estadistica_Precio_Exento"), "Venta_Exenta"))
            .Selected(New TSum(New TField("Estadistica_Precio_Gravado"), "Venta_Gravada"))
            .Selected(New TSum(New TField("Estadistica_Precio"), "Venta_Bruta"))

            .Selected(New TSum(New TField("Estadistica_Descuento"), "Venta_Descuento"))
            ' The discount is subtracted row by row inside the sum, so rows with Precio 100 and
            ' Descuento 10 plus Precio 50 and Descuento 0 give Venta_Neta 140.
            .Selected(New TSum(New TExpOperation(New TField("Estadistica_Precio"), OperacionExp.Resta, New TField("Estadistica_Descuento")), "Venta_Neta"))
            .Selected(New TSum(New TField("Estadistica_Impuesto"), "Venta_Impuesto"))

            ' Net plus tax per row: Precio 100, Descuento 10, Impuesto 18 gives Venta_Total 108.
            .Selected(New TSum(New TExpOperation(New TExpOperation(New TField("Estadistica_Precio"), OperacionExp.Resta, New TField("Estadistica_Descuento")), OperacionExp.Suma, New TField("Estadistica_Impuesto")), "Venta_Total"))

            .From(New TFrom("Estadistica_Vta_Dia_Impuesto", True))
            .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' The two Fecha_Id conditions together keep both Fecha_Inicio and Fecha_Fin.
            .Where(New TField("Fecha_Id"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("Fecha_Id"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            .Where(New TField("Impuesto_id"), OperadoresFiltros.En, New TConjunto(_Param.Impuestos))
        End With

        ' Same source and filters as qry_Sucursales, but Impuesto_id is the constant 0, so these
        ' Detalle 1 rows are labelled "Total " plus the branch name with a blank Cat.IVA.
        With qry_Sucursales_Cadena
            .Selected(New TValue(1, "Orden"))
            ' Sharing Orden 1 with qry_Sucursales keeps these rows beside it; the later sort by
            ' Suc_Id then Detalle puts each branch's Detalle 1 row after its Detalle 0 rows.
            .Selected(New TValue(1, "Detalle"))

            .Selected(New TField("Emp_Id"))
            .Selected(New TField("Suc_Id"))
            .Selected(New TValue(0, "Impuesto_id"))

            .Selected(New TValue(0, "Cadena_Id"))

            .Selected(New TSum(New TField("Estadistica_Precio_Exento"), "Venta_Exenta"))
            .Selected(New TSum(New TField("Estadistica_Precio_Gravado"), "Venta_Gravada"))
            .Selected(New TSum(New TField("Estadistica_Precio"), "Venta_Bruta"))

            .Selected(New TSum(New TField("Estadistica_Descuento"), "Venta_Descuento"))
            .Selected(New TSum(New TExpOperation(New TField("Estadistica_Precio"), OperacionExp.Resta, New TField("Estadistica_Descuento")), "Venta_Neta"))
            .Selected(New TSum(New TField("Estadistica_Impuesto"), "Venta_Impuesto"))

            .Selected(New TSum(New TExpOperation(New TExpOperation(New TField("Estadistica_Precio"), OperacionExp.Resta, New TField("Estadistica_Descuento")), OperacionExp.Suma, New TField("Estadistica_Impuesto")), "Venta_Total"))

            .From(New TFrom("Estadistica_Vta_Dia_Impuesto", True))
            .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("Fecha_Id"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("Fecha_Id"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            .Where(New TField("Impuesto_id"), OperadoresFiltros.En, New TConjunto(_Param.Impuestos))
        End With

        ' Detalle 2 rows take Cadena_Id from Sucursal B, and the outer query labels them "Total "
        ' plus that chain's name; Suc_Id is 0.
        With qry_Cadena 'Agrupado por Cadena
            .Selected(New TValue(2, "Orden"))
            .Selected(New TValue(2, "Detalle"))

            ' Emp_Id and Suc_Id exist in both A and B, so the aliases are required here; the
            ' summed Estadistica fields stay unqualified.
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TValue(0, "Suc_Id"))
            .Selected(New TField("A", "Impuesto_id"))

            .Selected(New TField("B", "Cadena_Id"))

            .Selected(New TSum(New TField("Estadistica_Precio_Exento"), "Venta_Exenta"))
            .Selected(New TSum(New TField("Estadistica_Precio_Gravado"), "Venta_Gravada"))
            .Selected(New TSum(New TField("Estadistica_Precio"), "Venta_Bruta"))

            .Selected(New TSum(New TField("Estadistica_Descuento"), "Venta_Descuento"))
            .Selected(New TSum(New TExpOperation(New TField("Estadistica_Precio"), OperacionExp.Resta, New TField("Estadistica_Descuento")), "Venta_Neta"))
            .Selected(New TSum(New TField("Estadistica_Impuesto"), "Venta_Impuesto"))

            .Selected(New TSum(New TExpOperation(New TExpOperation(New TField("Estadistica_Precio"), OperacionExp.Resta, New TField("Estadistica_Descuento")), OperacionExp.Suma, New TField("Estadistica_Impuesto")), "Venta_Total"))

            .From(New TFrom("Estadistica_Vta_Dia_Impuesto", "A", True))
            .From(New TFrom("Sucursal", "B", True))
            ' These two conditions pair each statistics row with its own branch; without them
            ' every row would combine with every branch and the sums would be multiplied.
            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))

            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("A", "Fecha_Id"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("A", "Fecha_Id"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            .Where(New TField("A", "Impuesto_id"), OperadoresFiltros.En, New TConjunto(_Param.Impuestos))
        End With

        ' Detalle 3 rows keep Impuesto_id but zero the branch, and are labelled "Total General"
        ' with the tax name.
        With qry_Total
            .Selected(New TValue(3, "Orden"))
            .Selected(New TValue(3, "Detalle"))

            .Selected(New TField("Emp_Id"))
            .Selected(New TValue(0, "Suc_Id"))
            .Selected(New TField("Impuesto_id"))

            .Selected(New TValue(0, "Cadena_Id"))

            .Selected(New TSum(New TField("Estadistica_Precio_Exento"), "Venta_Exenta"))
            .Selected(New TSum(New TField("Estadistica_Precio_Gravado"), "Venta_Gravada"))
            .Selected(New TSum(New TField("Estadistica_Precio"), "Venta_Bruta"))

            .Selected(New TSum(New TField("Estadistica_Descuento"), "Venta_Descuento"))
            .Selected(New TSum(New TExpOperation(New TField("Estadistica_Precio"), OperacionExp.Resta, New TField("Estadistica_Descuento")), "Venta_Neta"))
            .Selected(New TSum(New TField("Estadistica_Impuesto"), "Venta_Impuesto"))

            .Selected(New TSum(New TExpOperation(New TExpOperation(New TField("Estadistica_Precio"), OperacionExp.Resta, New TField("Estadistica_Descuento")), OperacionExp.Suma, New TField("Estadistica_Impuesto")), "Venta_Total"))

            .From(New TFrom("Estadistica_Vta_Dia_Impuesto", True))
            .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("Fecha_Id"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("Fecha_Id"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            .Where(New TField("Impuesto_id"), OperadoresFiltros.En, New TConjunto(_Param.Impuestos))
        End With


        ' Detalle 4 zeroes branch, tax and chain, giving the rows labelled "Sumatoria Total
        ' General" with a blank Cat.IVA.
        With qry_TotalGeneral
            .Selected(New TValue(4, "Orden"))
            .Selected(New TValue(4, "Detalle"))
            .Selected(New TField("Emp_Id"))
            .Selected(New TValue(0, "Suc_Id"))
            .Selected(New TValue(0, "Impuesto_id"))

            .Selected(New TValue(0, "Cadena_Id"))


            .Selected(New TSum(New TField("Estadistica_Precio_Exento"), "Venta_Exenta"))
            .Selected(New TSum(New TField("Estadistica_Precio_Gravado"), "Venta_Gravada"))
            .Selected(New TSum(New TField("Estadistica_Precio"), "Venta_Bruta"))

            .Selected(New TSum(New TField("Estadistica_Descuento"), "Venta_Descuento"))
            .Selected(New TSum(New TExpOperation(New TField("Estadistica_Precio"), OperacionExp.Resta, New TField("Estadistica_Descuento")), "Venta_Neta"))
            .Selected(New TSum(New TField("Estadistica_Impuesto"), "Venta_Impuesto"))

            .Selected(New TSum(New TExpOperation(New TExpOperation(New TField("Estadistica_Precio"), OperacionExp.Resta, New TField("Estadistica_Descuento")), OperacionExp.Suma, New TField("Estadistica_Impuesto")), "Venta_Total"))

            .From(New TFrom("Estadistica_Vta_Dia_Impuesto", True))
            .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("Fecha_Id"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("Fecha_Id"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            .Where(New TField("Impuesto_id"), OperadoresFiltros.En, New TConjunto(_Param.Impuestos))
        End With


        ' The order of AddSql calls does not set the report's row order; the OrdenBy calls on
        ' _Query do.
        With Union1
            .AddSql(qry_Sucursales)
            .AddSql(qry_Sucursales_Cadena)
            .AddSql(qry_Cadena)
            .AddSql(qry_Total)
            .AddSql(qry_TotalGeneral)
        End With

        ' Supplies the branch name and the branch's Cadena_Id to the outer query.
        Dim join1 As New TJoin(TTipoJoin.Inner, "Sucursal", "B", True)
        With join1
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
        End With

        ' Reaches the chain through the branch's Cadena_Id, giving the Razón Social column and the
        ' second sort key.
        Dim join2 As New TJoin(TTipoJoin.Inner, "Cadena", "C", True)
        With join2
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("B", "Cadena_Id"), OperadoresFiltros.Igual, New TField("C", "Cadena_Id"))
        End With

        ' Supplies the tax name for the Cat.IVA column.
        Dim join3 As New TJoin(TTipoJoin.Inner, "Impuesto", "D", True)
        With join3
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            .Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("D", "Impuesto_Id"))
        End With

        ' A second copy of Cadena, joined on the union's own Cadena_Id, used only for the "Total
        ' <chain>" label of Detalle 2 rows; C cannot serve here because it follows the branch.
        Dim join4 As New TJoin(TTipoJoin.Inner, "Cadena", "E", True)
        With join4
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            .Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TField("E", "Cadena_Id"))
        End With

        With _Query
            ' Chain name of the row's branch, or an empty string when it is null; quoted aliases
            ' allow spaces and accents in the column titles.
            .Selected(New TIsNull(New TField("C", "Cadena_Nombre"), New TValue("''"), "'Razón Social'"))
            ' Detalle picks the label: 0 branch name, 1 "Total " plus branch name, 2 "Total " plus
            ' chain name from E, 3 "Total General", 4 "Sumatoria Total General".
            .Selected(New TField("", "Case Detalle when 0 then B.Suc_Nombre when 1 then 'Total ' + B.Suc_Nombre when 2 then 'Total ' + isnull(E.Cadena_Nombre,'')  when 3 then 'Total General' when 4 then 'Sumatoria Total General' end", "Sucursal"))
            ' Rows with Detalle 1 or 4 have no tax, so the column is blank; other rows show the
            ' tax name, or "Exento" when D gives no name.
            .Selected(New TField("", "case when Detalle = 1 or Detalle = 4 then '' else isnull(D.Impuesto_Nombre,'Exento') end", "'Cat.IVA'"))

            .Selected(New TField("A", "Venta_Exenta", "'Venta Exenta'"))
            .Selected(New TField("A", "Venta_Gravada", "'Venta Gravada'"))
            .Selected(New TField("A", "Venta_Bruta", "'Venta Bruta'"))
            .Selected(New TField("A", "Venta_Descuento", "Descuento"))
            .Selected(New TField("A", "Venta_Neta", "'Venta Neta'"))
            .Selected(New TField("A", "Venta_Impuesto", "Impuesto"))
            .Selected(New TField("A", "Venta_Total", "'Venta Total'"))

            ' The union is the derived table A, which is why join1, join3 and join4 use the A
            ' alias.
            .From(New TFrom(Union1, "A"))
            .From(join1)
            .From(join2)
            .From(join3)
            .From(join4)

            ' Sorting first by Orden keeps groups in the order detail and branch totals, chain
            ' totals, tax totals, then the grand total; inside Orden 1, chain then branch then
            ' Detalle keeps each branch's tax rows just above its total.
            .OrdenBy("A", "Orden", TipoOrden.Ascendente)
            .OrdenBy("C", "Cadena_id", TipoOrden.Ascendente)
            .OrdenBy("A", "Suc_Id", TipoOrden.Ascendente)
            .OrdenBy("A", "Detalle", TipoOrden.Ascendente)
            .OrdenBy("A", "Cadena_id", TipoOrden.Ascendente)
            .OrdenBy("A", "Impuesto_id", TipoOrden.Ascendente)
        End With



    End Sub

    ''' <summary>
    ''' When Dt is Nothing no table is added and _Datos stays as it was.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Dt_Enc As New DataTable("Ventas")
        ' The rename also applies to the caller's Dt, not only to the copy returned.
        Dt.TableName = "Ventas"
        ' A copy is added, so _Datos holds its own table apart from Dt.
        Return Dt.Copy
    End Function

End Class
