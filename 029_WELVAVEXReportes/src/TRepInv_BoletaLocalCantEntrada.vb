' Builds the SQL for an inventory report of entered quantities on local slips, in one of two
' layouts chosen by _Param.Detallado: a detailed one with per-line totals, or a summary one with
' per-unit values and a single computed total. Generar_Query builds two TQuery objects with
' identical select lists, one over the Boleta_Local tables and one over their _Hist counterparts.
' It adds both to _Union so current and historical slips come back as one result. Both queries
' share one article join and one state CASE expression, and they apply the same company, branch,
' date, article and state filters from _Param. LlenarDataSet then stores the returned table in
' _Datos under a name tied to the same Detallado flag.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos

''' <summary>
''' Depends on members inherited from TReporteBase: _Param supplies every filter and the layout
''' flag, _Transaccion supplies the connection, _Union receives the queries and _Datos receives the
''' resulting table.
''' </summary>
Public Class TRepInv_BoletaLocalCantEntrada
    Inherits TReporteBase

    ''' <summary>
    ''' Forwards the report parameters and the dataset name "DsReportes" to TReporteBase; this class
    ''' sets no other state of its own.
    ''' </summary>
    Public Sub New(pParamRep As AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' Assembles both queries in full before handing them to _Union, so each branch below must
    ''' leave vQuery and vQueryHist with the same number, order and kind of selected columns.
    ''' </summary>
    Protected Overrides Sub Generar_Query()
        ' Both are cleared so that the only SQL this report contributes is what is added to _Union
        ' at the end of the method.
        _Store_Procedure = Nothing
        _Query = Nothing

        ' Both queries are built on the same connection so they can be combined into one
        ' statement.
        Dim vQuery As New TQuery(_Transaccion.Conexion)
        Dim vQueryHist As New TQuery(_Transaccion.Conexion)

        ' One join object is reused by both queries in both branches, always against the detail
        ' alias A. Because it is an inner join, detail lines whose company and article have no
        ' Articulo_Info row drop out of the report. This holds even in the summary layout, which
        ' selects no column from E.
        Dim vJoinarticulos As New TJoin(TTipoJoin.Inner, "Articulo_Info", "E", True)
        vJoinarticulos.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
        vJoinarticulos.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("E", "Articulo_Id"))

        ' Translates the two-letter state code in the header into display text, aliased back to
        ' Boleta_Estado. No fallback result is passed, so codes other than GU, AP, CA and DI get
        ' no mapped text. The same instance is selected by both queries.
        Dim Boleta_Estado = New TCase(New TField("BE", "Boleta_Estado"),
                                        Nothing,
                                        "Boleta_Estado")
        With Boleta_Estado
            .AddWhen(New TValue("GU"), New TValue("GUARDADO"))
            .AddWhen(New TValue("AP"), New TValue("APLICADO"))
            .AddWhen(New TValue("CA"), New TValue("CALCULADO"))
            .AddWhen(New TValue("DI"), New TValue("DISTRIBUCIÓN"))
        End With

        ' In the detailed layout, the per-unit money fields are multiplied by
        ' Detalle_Cantidad_Entrada so that each row carries line totals under the original column
        ' names.
        If _Param.Detallado Then
            ' Tax on the units entered. For example, a unit tax of 1.5 with 10 units entered gives
            ' 15.
            Dim Impuesto = New TExpOperation(New TField("A", "Detalle_Impuesto"),
                                             OperacionExp.Mult,
                                             New TField("A", "Detalle_Cantidad_Entrada"))

            ' Tax on the bonus units, for example 1.5 × 2 = 3. This is reused both in the tax
            ' total and in the net cost total below.
            Dim BonIpuesto = New TExpOperation(New TField("A", "Detalle_Impuesto"),
                                              OperacionExp.Mult,
                                              New TField("A", "Detalle_Bonificacion"))
            ' Tax on entered units plus tax on bonus units. With the figures above this gives 15 +
            ' 3 = 18.
            Dim ImpuestoTotal = New TExpOperation(Impuesto,
                                             OperacionExp.Suma,
                                             BonIpuesto)

            ' Picks the tax column per line. When Detalle_Bonifica_CalcIV is True the result is
            ' ImpuestoTotal (18 in the example); otherwise Impuesto, given to the constructor,
            ' applies (15).
            Dim SetImpuesto = New TCase(New TField("A", "Detalle_Bonifica_CalcIV"),
                                        Impuesto,
                                        "Detalle_Impuesto")
            SetImpuesto.AddWhen(New TValue(True), ImpuestoTotal)

            Dim CostoNeto = New TExpOperation(New TField("A", "Detalle_Costo_Neto"),
                                             OperacionExp.Mult,
                                             New TField("A", "Detalle_Cantidad_Entrada"))

            ' Adds the tax on the bonus units, not their cost, to the net line cost. With a unit
            ' net cost of 20, 10 units and 2 bonus units at a unit tax of 1.5, this gives 200 + 3
            ' = 203.
            Dim CostoNetoTotal = New TExpOperation(CostoNeto,
                                             OperacionExp.Suma,
                                             BonIpuesto)

            ' Chooses per line on the same flag as SetImpuesto. A True flag gives the 203 from the
            ' example; otherwise it gives the plain 200.
            Dim SetCostoNeto = New TCase(New TField("A", "Detalle_Bonifica_CalcIV"),
                                        CostoNeto,
                                        "Detalle_Costo_Neto")
            SetCostoNeto.AddWhen(New TValue(True), CostoNetoTotal)

            ' Reads the live tables Boleta_Local_Detalle and Boleta_Local_Encabezado. The select
            ' list must stay column-for-column identical to vQueryHist below.
            With vQuery
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("B", "Suc_Nombre"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("C", "Bodega_Nombre"))
                .Selected(New TField("A", "Boleta_Id"))
                .Selected(New TField("BE", "Orden_Id"))
                .Selected(New TField("BE", "Prov_Id"))
                .Selected(New TField("D", "Prov_Nombre"))
                .Selected(Boleta_Estado)
                .Selected(New TField("BE", "Boleta_Fecha"))
                .Selected(New TField("A", "Detalle_Num_Factura"))
                ' Shows the article's principal code when Articulo_Info has one, and otherwise
                ' falls back to the line's own Articulo_Id, under the column name Articulo_Id.
                .Selected(New TIsNull(New TField("E", "Articulo_Codigo_Principal"),
                                      New TField("A", "Articulo_Id"),
                                      "Articulo_Id"))
                .Selected(New TField("A", "Detalle_Art_Nombre"))
                .Selected(New TField("A", "Detalle_Cantidad_Entrada"))
                .Selected(New TField("A", "Detalle_Bonificacion"))
                ' Each of these products keeps the source column's name as its alias. In this
                ' layout a column such as Detalle_Costo_Bruto therefore holds unit value ×
                ' quantity entered, not the unit value.
                .Selected(New TExpOperation(New TField("A", "Detalle_Costo_Bruto"),
                                OperacionExp.Mult,
                                New TField("A", "Detalle_Cantidad_Entrada"),
                                "Detalle_Costo_Bruto"))

                .Selected(New TExpOperation(New TField("A", "Detalle_Descuento"),
                                OperacionExp.Mult,
                                New TField("A", "Detalle_Cantidad_Entrada"),
                                "Detalle_Descuento"))

                .Selected(New TExpOperation(New TField("A", "Detalle_Pronto_Pago"),
                                OperacionExp.Mult,
                                New TField("A", "Detalle_Cantidad_Entrada"),
                                "Detalle_Pronto_Pago"))

                .Selected(SetCostoNeto)

                .Selected(SetImpuesto)

                .Selected(New TExpOperation(New TField("A", "Detalle_Gasto"),
                                       OperacionExp.Mult,
                                       New TField("A", "Detalle_Cantidad_Entrada"),
                                       "Detalle_Gasto"))

                ' Tables are listed without join conditions. Every relationship between A, BE, B,
                ' C and D is expressed by the Where calls further down, so dropping one of those
                ' Where calls would multiply rows.
                .From(New TFrom("Boleta_Local_Detalle", "A", True))
                .From(vJoinarticulos)
                .From(New TFrom("Boleta_Local_Encabezado", "BE", True))
                .From(New TFrom("Sucursal", "B", True))
                .From(New TFrom("Bodega", "C", True))
                .From(New TFrom("Proveedor", "D", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
                ' Restricts the detail lines to the branches chosen in the parameters.
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
                ' The date range is half-open: from Fecha_Inicio up to, but not including, the day
                ' after Fecha_Fin. With Fecha_Fin at midnight on the 10th, the upper bound is
                ' midnight on the 11th, so slips timed late on the 10th are still included.
                .Where(New TField("BE", "Boleta_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                .Where(New TField("BE", "Boleta_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
                ' The article filter is added only when the user did not ask for all articles;
                ' otherwise every article passes.
                If Not _Param.TodosArticulos Then
                    .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
                End If
                ' Compares the raw header code with _Param.Estado, so the parameter must hold a
                ' code such as "AP", not the display text produced by Boleta_Estado.
                .Where(New TField("BE", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))

                'Enfoque de entidad Boleta_Local_Detalle
                .Where(New TField("BE", "Emp_Id"),
                       OperadoresFiltros.Igual,
                       New TField("A", "Emp_Id"))

                .Where(New TField("BE", "Suc_Id"),
                       OperadoresFiltros.Igual,
                       New TField("A", "Suc_Id"))

                .Where(New TField("BE", "Bodega_Id"),
                       OperadoresFiltros.Igual,
                       New TField("A", "Bodega_Id"))

                .Where(New TField("BE", "Boleta_Id"),
                       OperadoresFiltros.Igual,
                       New TField("A", "Boleta_Id"))

                ' Branch and warehouse names are matched on the detail line's own keys, so each
                ' line shows its own branch and warehouse.
                .Where(New TField("B", "Emp_Id"),
                       OperadoresFiltros.Igual,
                       New TField("A", "Emp_Id"))

                .Where(New TField("B", "Suc_Id"),
                       OperadoresFiltros.Igual,
                       New TField("A", "Suc_Id"))

                .Where(New TField("C", "Emp_Id"),
                       OperadoresFiltros.Igual,
                       New TField("A", "Emp_Id"))

                .Where(New TField("C", "Suc_Id"),
                       OperadoresFiltros.Igual,
                       New TField("A", "Suc_Id"))

                .Where(New TField("C", "Bodega_Id"),
                       OperadoresFiltros.Igual,
                       New TField("A", "Bodega_Id"))

                ' Provider is matched on the detail line's company and the header's provider id,
                ' since the provider lives on the header.
                .Where(New TField("D", "Emp_Id"),
                       OperadoresFiltros.Igual,
                       New TField("A", "Emp_Id"))

                .Where(New TField("D", "Prov_Id"),
                       OperadoresFiltros.Igual,
                       New TField("BE", "Prov_Id"))

            End With

            ' Mirrors vQuery over the _Hist tables. Keep any column change here in step with
            ' vQuery so the two results line up.
            With vQueryHist
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("B", "Suc_Nombre"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("C", "Bodega_Nombre"))
                .Selected(New TField("A", "Boleta_Id"))
                .Selected(New TField("BE", "Orden_Id"))
                .Selected(New TField("BE", "Prov_Id"))
                .Selected(New TField("D", "Prov_Nombre"))
                .Selected(Boleta_Estado)
                .Selected(New TField("BE", "Boleta_Fecha"))
                .Selected(New TField("A", "Detalle_Num_Factura"))
                .Selected(New TIsNull(New TField("E", "Articulo_Codigo_Principal"),
                                      New TField("A", "Articulo_Id"),
                                      "Articulo_Id"))
                .Selected(New TField("A", "Detalle_Art_Nombre"))
                .Selected(New TField("A", "Detalle_Cantidad_Entrada"))
                .Selected(New TField("A", "Detalle_Bonificacion"))
                .Selected(New TExpOperation(New TField("A", "Detalle_Costo_Bruto"),
                                OperacionExp.Mult,
                                New TField("A", "Detalle_Cantidad_Entrada"),
                                "Detalle_Costo_Bruto"))

                .Selected(New TExpOperation(New TField("A", "Detalle_Descuento"),
                                OperacionExp.Mult,
                                New TField("A", "Detalle_Cantidad_Entrada"),
                                "Detalle_Descuento"))

                .Selected(New TExpOperation(New TField("A", "Detalle_Pronto_Pago"),
                                OperacionExp.Mult,
                                New TField("A", "Detalle_Cantidad_Entrada"),
                                "Detalle_Pronto_Pago"))

                .Selected(SetCostoNeto)

                .Selected(SetImpuesto)

                .Selected(New TExpOperation(New TField("A", "Detalle_Gasto"),
                                       OperacionExp.Mult,
                                       New TField("A", "Detalle_Cantidad_Entrada"),
                                       "Detalle_Gasto"))

                ' Historical counterparts of the detail and header tables. The same shared article
                ' join is attached to this query's A alias.
                .From(New TFrom("Boleta_Local_Detalle_Hist", "A", True))
                .From(vJoinarticulos)
                .From(New TFrom("Boleta_Local_Encabezado_Hist", "BE", True))
                .From(New TFrom("Sucursal", "B", True))
                .From(New TFrom("Bodega", "C", True))
                .From(New TFrom("Proveedor", "D", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
                .Where(New TField("BE", "Boleta_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                .Where(New TField("BE", "Boleta_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
                If Not _Param.TodosArticulos Then
                    .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
                End If
                .Where(New TField("BE", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))

                .Where(New TField("BE", "Emp_Id"),
                 OperadoresFiltros.Igual,
                 New TField("A", "Emp_Id"))

                .Where(New TField("BE", "Suc_Id"),
                       OperadoresFiltros.Igual,
                       New TField("A", "Suc_Id"))

                .Where(New TField("BE", "Bodega_Id"),
                       OperadoresFiltros.Igual,
                       New TField("A", "Bodega_Id"))

                .Where(New TField("BE", "Boleta_Id"),
                       OperadoresFiltros.Igual,
                       New TField("A", "Boleta_Id"))


                .Where(New TField("B", "Emp_Id"),
                       OperadoresFiltros.Igual,
                       New TField("A", "Emp_Id"))

                .Where(New TField("B", "Suc_Id"),
                       OperadoresFiltros.Igual,
                       New TField("A", "Suc_Id"))

                .Where(New TField("C", "Emp_Id"),
                       OperadoresFiltros.Igual,
                       New TField("A", "Emp_Id"))

                .Where(New TField("C", "Suc_Id"),
                       OperadoresFiltros.Igual,
                       New TField("A", "Suc_Id"))

                .Where(New TField("C", "Bodega_Id"),
                       OperadoresFiltros.Igual,
                       New TField("A", "Bodega_Id"))


                .Where(New TField("D", "Emp_Id"),
                       OperadoresFiltros.Igual,
                       New TField("A", "Emp_Id"))

                .Where(New TField("D", "Prov_Id"),
                       OperadoresFiltros.Igual,
                       New TField("BE", "Prov_Id"))

                ' Ascending order by slip id is requested on this query only; vQuery sets no
                ' ordering.
                .OrdenBy("A", "Boleta_Id", TipoOrden.Ascendente)

            End With

        Else

            ' In the summary layout, per-unit values are mostly left unmultiplied and one computed
            ' total is produced per line.
            Dim ImpuestoBonificacion = New TExpOperation(New TField("A", "Detalle_Impuesto"),
                                             OperacionExp.Mult,
                                             New TField("A", "Detalle_Bonificacion"))

            Dim CostoNeto = New TExpOperation(New TField("A", "Detalle_Costo_Neto"),
                                             OperacionExp.Mult,
                                             New TField("A", "Detalle_Cantidad_Entrada"))

            Dim CostoNetoBonifica = New TExpOperation(CostoNeto,
                                             OperacionExp.Suma,
                                             ImpuestoBonificacion)

            ' Despite its name, this CASE yields the line total, aliased Detalle_Total. With a
            ' unit net cost of 20, 10 units, 2 bonus units and a unit tax of 1.5, a True
            ' Detalle_Bonifica_CalcIV gives 200 + 3 = 203; otherwise it gives 200.
            Dim SetImpuesto = New TCase(New TField("A", "Detalle_Bonifica_CalcIV"),
                                        CostoNeto,
                                        "Detalle_Total")
            SetImpuesto.AddWhen(New TValue(True), CostoNetoBonifica)

            ' In this branch vQuery reads Boleta_Local_Encabezado_Hist and
            ' Boleta_Local_Detalle_Hist. Its select list, ending with Detalle_Total and the state
            ' text, must match vQueryHist's list.
            With vQuery
                .Selected(New TField("S", "Suc_id"))
                .Selected(New TField("S", "Suc_Nombre"))
                .Selected(New TField("BE", "Bodega_Id"))
                .Selected(New TField("BE", "Boleta_Id"))
                .Selected(New TField("BE", "Boleta_Usuario_Aplica"))
                .Selected(New TField("BE", "Boleta_Fecha"))
                .Selected(New TField("C", "Prov_Id"))
                .Selected(New TField("C", "Prov_Nombre"))
                .Selected(New TField("A", "Detalle_Id"))
                .Selected(New TField("BE", "Orden_Id"))
                ' Unlike the detailed layout, the article id is taken as stored on the line,
                ' without substituting the principal code.
                .Selected(New TField("A", "Articulo_id"))
                .Selected(New TField("A", "Detalle_Art_Nombre", "Articulo_Nombre"))
                ' Quantity entered is exposed under the alias Detalle_Cantidad_Facturada,
                ' alongside the separate scanned quantity.
                .Selected(New TField("A", "Detalle_Cantidad_Entrada", "Detalle_Cantidad_Facturada"))
                .Selected(New TField("A", "Detalle_Cantidad_Scaneo"))
                .Selected(New TField("A", "Detalle_Bonificacion"))
                .Selected(New TField("A", "Detalle_Bonifica_CalcIV"))
                ' Only the gross cost is multiplied here, as Detalle_SubTotal_Bruto. Discount,
                ' tax, expense and gross cost that follow stay per-unit values.
                .Selected(New TExpOperation(New TField("A", "Detalle_Costo_Bruto"),
                                OperacionExp.Mult,
                                New TField("A", "Detalle_Cantidad_Entrada"),
                                "Detalle_SubTotal_Bruto"))
                .Selected(New TField("A", "Detalle_Descuento"))
                .Selected(New TField("A", "Detalle_Impuesto"))
                .Selected(New TField("A", "Detalle_Gasto"))
                .Selected(New TField("A", "Detalle_Costo_Bruto"))


                .Selected(SetImpuesto)
                .Selected(Boleta_Estado)
                ' Header is listed first here. The join conditions follow in the Where calls
                ' below, with the shared article join applying to A.
                .From(New TFrom("Boleta_Local_Encabezado_Hist", "BE", True))
                .From(New TFrom("Boleta_Local_Detalle_Hist", "A", True))
                .From(vJoinarticulos)
                .From(New TFrom("Proveedor", "C", True))
                .From(New TFrom("Sucursal", "S", True))

                ' Header and detail are matched on company, branch, warehouse and slip id.
                .Where(New TField("BE", "Emp_Id"),
                       OperadoresFiltros.Igual,
                       New TField("A", "Emp_Id"))

                .Where(New TField("BE", "Suc_Id"),
                       OperadoresFiltros.Igual,
                       New TField("A", "Suc_Id"))

                .Where(New TField("BE", "Bodega_Id"),
                       OperadoresFiltros.Igual,
                       New TField("A", "Bodega_Id"))

                .Where(New TField("BE", "Boleta_Id"),
                       OperadoresFiltros.Igual,
                       New TField("A", "Boleta_Id"))

                ' Provider is matched through the header's company and provider id.
                .Where(New TField("BE", "Emp_Id"),
                       OperadoresFiltros.Igual,
                       New TField("C", "Emp_Id"))

                .Where(New TField("BE", "Prov_id"),
                       OperadoresFiltros.Igual,
                       New TField("C", "Prov_id"))

                ' Branch name comes from Sucursal matched on the header's company and branch.
                .Where(New TField("BE", "Emp_Id"),
                       OperadoresFiltros.Igual,
                       New TField("S", "Emp_Id"))

                .Where(New TField("BE", "Suc_id"),
                       OperadoresFiltros.Igual,
                       New TField("S", "Suc_Id"))

                ' Parameter filters are applied to header columns here. BE and A are already tied
                ' on company and branch above, so this gives the same rows as filtering on A.
                .Where(New TField("BE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
                .Where(New TField("BE", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
                .Where(New TField("BE", "Boleta_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                .Where(New TField("BE", "Boleta_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
                .Where(New TField("BE", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))
                If Not _Param.TodosArticulos Then
                    .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
                End If
            End With
            ' In this branch vQueryHist reads the live Boleta_Local_Encabezado and
            ' Boleta_Local_Detalle tables. Its conditions mirror vQuery's and it sets no ordering.
            With vQueryHist

                .Selected(New TField("S", "Suc_id"))
                .Selected(New TField("S", "Suc_Nombre"))
                .Selected(New TField("BE", "Bodega_Id"))
                .Selected(New TField("BE", "Boleta_Id"))
                .Selected(New TField("BE", "Boleta_Usuario_Aplica"))
                .Selected(New TField("BE", "Boleta_Fecha"))
                .Selected(New TField("C", "Prov_Id"))
                .Selected(New TField("C", "Prov_Nombre"))
                .Selected(New TField("A", "Detalle_Id"))
                .Selected(New TField("BE", "Orden_Id"))
                .Selected(New TField("A", "Articulo_id"))
                .Selected(New TField("A", "Detalle_Art_Nombre", "Articulo_Nombre"))
                .Selected(New TField("A", "Detalle_Cantidad_Entrada", "Detalle_Cantidad_Facturada"))
                .Selected(New TField("A", "Detalle_Cantidad_Scaneo"))
                .Selected(New TField("A", "Detalle_Bonificacion"))
                .Selected(New TField("A", "Detalle_Bonifica_CalcIV"))
                .Selected(New TExpOperation(New TField("A", "Detalle_Costo_Bruto"),
                                OperacionExp.Mult,
                                New TField("A", "Detalle_Cantidad_Entrada"),
                                "Detalle_SubTotal_Bruto"))
                .Selected(New TField("A", "Detalle_Descuento"))
                .Selected(New TField("A", "Detalle_Impuesto"))
                .Selected(New TField("A", "Detalle_Gasto"))
                .Selected(New TField("A", "Detalle_Costo_Bruto"))

                .Selected(SetImpuesto)
                .Selected(Boleta_Estado)

                .From(New TFrom("Boleta_Local_Encabezado", "BE", True))
                .From(New TFrom("Boleta_Local_Detalle", "A", True))
                .From(vJoinarticulos)
                .From(New TFrom("Proveedor", "C", True))
                .From(New TFrom("Sucursal", "S", True))

                .Where(New TField("BE", "Emp_Id"),
                       OperadoresFiltros.Igual,
                       New TField("A", "Emp_Id"))

                .Where(New TField("BE", "Suc_Id"),
                       OperadoresFiltros.Igual,
                       New TField("A", "Suc_Id"))

                .Where(New TField("BE", "Bodega_Id"),
                       OperadoresFiltros.Igual,
                       New TField("A", "Bodega_Id"))

                .Where(New TField("BE", "Boleta_Id"),
                       OperadoresFiltros.Igual,
                       New TField("A", "Boleta_Id"))

                .Where(New TField("BE", "Emp_Id"),
                       OperadoresFiltros.Igual,
                       New TField("C", "Emp_Id"))

                .Where(New TField("BE", "Prov_id"),
                       OperadoresFiltros.Igual,
                       New TField("C", "Prov_id"))

                .Where(New TField("BE", "Emp_Id"),
                       OperadoresFiltros.Igual,
                       New TField("S", "Emp_Id"))

                .Where(New TField("BE", "Suc_id"),
                       OperadoresFiltros.Igual,
                       New TField("S", "Suc_Id"))

                .Where(New TField("BE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
                .Where(New TField("BE", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
                .Where(New TField("BE", "Boleta_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                .Where(New TField("BE", "Boleta_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
                .Where(New TField("BE", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))
                If Not _Param.TodosArticulos Then
                    .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
                End If
            End With

        End If

        ' Both queries are added in this order. The combined result is produced from _Union by the
        ' base class, not here.
        _Union.AddSql(vQuery)
        _Union.AddSql(vQueryHist)


    End Sub

    ''' <summary>
    ''' Receives the table produced from _Union. It names the table by the same Detallado flag that
    ''' shaped the columns, so each name always corresponds to one column layout.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        ' When no table is passed, nothing is added to _Datos.
        If Not IsNothing(Dt) Then
            If _Param.Detallado Then
                Dt.TableName = "BoletaLocalDetalle"
            Else
                Dt.TableName = "BoletaLocalResumen"
            End If
            ' DataSet.Tables.Add throws if _Datos already holds a table with the same name, so
            ' this must run only once per report instance.
            _Datos.Tables.Add(Dt)
        End If

    End Sub

End Class
