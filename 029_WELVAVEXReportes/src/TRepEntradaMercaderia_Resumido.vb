' Builds a summary report of goods-entry slips for one company, a set of branches, a date range
' and a single slip state. Two queries with identical column lists read the current slip table and
' its history table, and each resolves branch, warehouse and provider names. Both queries are
' added to _Union, pending first. A status CASE that turns state codes into labels is shared by
' both queries. The DataTable handed back to LlenarDataSet is renamed and stored in _Datos.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos


Public Class TRepEntradaMercaderia_Resumido
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")

    End Sub

    Protected Overrides Sub Generar_Query()
        ' Maps A.Boleta_Estado codes to readable labels under the same column name, with Nothing
        ' passed as the ELSE value. For example, a slip stored as "CA" shows "CALCULADO". The same
        ' instance is selected by both queries, so a new AddWhen here changes both halves of the
        ' union.
        Dim mEstado As TCase = New TCase(New TField("A", "Boleta_Estado"), Nothing, "Boleta_Estado")
        _Query = Nothing
        _Store_Procedure = Nothing
        _Query = Nothing

        ' With New in a multi-variable Dim, each name gets its own TQuery instance, and both use
        ' the transaction's connection.
        Dim mQueryPend, mQueryHistorial As New TQuery(_Transaccion.Conexion)

        With mEstado
            .AddWhen(New TValue("GU"), New TValue("GUARDADO"))
            .AddWhen(New TValue("AP"), New TValue("APLICADO"))
            .AddWhen(New TValue("CA"), New TValue("CALCULADO"))
            .AddWhen(New TValue("DI"), New TValue("DISTRIBUCIÓN"))
        End With


        With mQueryPend
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TField("B", "Suc_Nombre"))
            .Selected(New TField("A", "Bodega_Id"))
            .Selected(New TField("C", "Bodega_Nombre"))
            .Selected(New TField("A", "Boleta_Id"))
            .Selected(New TField("A", "Orden_Id"))
            .Selected(New TField("A", "Prov_Id"))
            .Selected(New TField("D", "Prov_Nombre"))
            .Selected(New TField("A", "Boleta_Fecha"))
            .Selected(New TField("A", "Boleta_Subtotal"))
            .Selected(New TField("A", "Boleta_Descuento"))
            .Selected(New TField("A", "Boleta_Impuesto"))
            .Selected(New TField("A", "Boleta_Gasto"))
            .Selected(New TField("A", "Boleta_Total"))
            .Selected(mEstado)

            .From(New TFrom("Boleta_Local_Encabezado", "A", True))
            .From(New TFrom("Sucursal", "B", True))
            .From(New TFrom("Bodega", "C", True))
            .From(New TFrom("Proveedor", "D", True))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' The date column is turned into YYYYMMdd text before it is compared, so Fecha_Inicio
            ' and Fecha_Fin must come in that same text form. Only then does text order match
            ' calendar order. Both bounds are inclusive.
            .Where(New TDateTOString(New TField("A", "Boleta_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Boleta_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            ' Equality on one state means every returned row carries the same Boleta_Estado, so
            ' the CASE column shows one label per run.
            .Where(New TField("A", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))


            ' Branch, warehouse and provider are matched through WHERE equalities rather than join
            ' clauses. A slip with no matching row in any of them is dropped from the report.
            ' Warehouses are keyed by company, branch and warehouse id together.
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("D", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))
        End With

        ' Mirrors mQueryPend against the history table. Columns must stay in the same number and
        ' order as the first query so the union rows line up, so any column change has to be made
        ' in both.
        With mQueryHistorial
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TField("B", "Suc_Nombre"))
            .Selected(New TField("A", "Bodega_Id"))
            .Selected(New TField("C", "Bodega_Nombre"))
            .Selected(New TField("A", "Boleta_Id"))
            .Selected(New TField("A", "Orden_Id"))
            .Selected(New TField("A", "Prov_Id"))
            .Selected(New TField("D", "Prov_Nombre"))
            .Selected(New TField("A", "Boleta_Fecha"))
            .Selected(New TField("A", "Boleta_Subtotal"))
            .Selected(New TField("A", "Boleta_Descuento"))
            .Selected(New TField("A", "Boleta_Impuesto"))
            .Selected(New TField("A", "Boleta_Gasto"))
            .Selected(New TField("A", "Boleta_Total"))
            .Selected(mEstado)

            .From(New TFrom("Boleta_Local_Encabezado_hist", "A", True))
            .From(New TFrom("Sucursal", "B", True))
            .From(New TFrom("Bodega", "C", True))
            .From(New TFrom("Proveedor", "D", True))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TDateTOString(New TField("A", "Boleta_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Boleta_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            .Where(New TField("A", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))


            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("D", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))
            .OrdenBy("A", "Boleta_Id", TipoOrden.Ascendente)
        End With
        ' The pending query is added before the historical one.
        _Union.AddSql(mQueryPend)
        _Union.AddSql(mQueryHistorial)

    End Sub

    ''' <summary>
    ''' Names the result table BoletaLocalResumen and adds it to _Datos. A Nothing table adds
    ''' nothing.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "BoletaLocalResumen"
            _Datos.Tables.Add(Dt)
        End If
    End Sub
End Class
