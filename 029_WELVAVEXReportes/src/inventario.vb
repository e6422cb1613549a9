' Builds two inventory reports on top of TReporteBase: each class fills the shared _Query in
' Generar_Query from the report parameters in _Param, and LlenarDataSet places the DataTable it
' receives into _Datos. TRepInv_EquivalenciaMedidas lists stock per branch, warehouse and article
' together with that stock converted by a weight or volume factor. TRepInv_SaldosConPrecio lists
' stock with the article's first branch price and the sales tax amount that price carries, taking
' taxes through a correlated subquery used inside an inner join. Both restrict the tables to the
' company in _Param.Empresa and filter stock by the same sign code.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
''' <summary>
''' Reports stock per branch, warehouse and article, adding an Equivalencia column that converts the
''' stock by a weight or volume factor.
''' </summary>
Public Class TRepInv_EquivalenciaMedidas
    Inherits TReporteBase
    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
    Protected Overrides Sub Generar_Query()

        Dim mCampoUnidadMedida As String = ""
        ' Conversion per unit of stock: package weight or product volume divided by _Param.Factor;
        ' for any other measure it is 1 × 1, so Equivalencia equals the stock.
        Dim mFactor As TExpOperation = Nothing

        Select Case _Param.TipoMedida
            Case eTipoMedida.Peso 'peso
                mFactor = New TExpOperation(New TField("A", "Articulo_Peso_Empaque"), OperacionExp.div, New TValue(_Param.Factor))
            Case eTipoMedida.Volumen 'Volumen
                mFactor = New TExpOperation(New TField("A", "Articulo_Cubicaje_Producto"), OperacionExp.div, New TValue(_Param.Factor))
            Case Else
                mFactor = New TExpOperation(New TValue(1), OperacionExp.mult, New TValue(1))
        End Select

        ' Equivalencia = conversion × AxB_Existencia. Example: package weight 2, Factor 1000 and
        ' stock 500 give 2 / 1000 × 500 = 1.
        Dim mNewfactor As New TExpOperation(mFactor, OperacionExp.mult, New TField("AXB", "AxB_Existencia"), "Equivalencia")

        With _Query
            .Selected(New TField("AXB", "Emp_Id", "Emp_Id"))
            .Selected(New TField("AXB", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("AXB", "Bodega_ID", "Bodega_ID"))
            .Selected(New TField("B", "Bodega_Nombre", "Bodega_Nombre"))
            .Selected(New TField("A", "Articulo_Id", "Articulo_Id"))
            .Selected(New TField("A", "Articulo_Nombre", "Articulo_Nombre"))
            .Selected(New TField("A", "Articulo_Nombre_Corto", "Articulo_Nombre_Corto"))
            .Selected(New TField("AXB", "AxB_Existencia", "AxB_Existencia"))
            .Selected(New TField("U", "Unidad_Id", "Unidad_Id"))
            .Selected(New TField("U", "Unidad_Nombre", "Unidad_Nombre"))
            .Selected(New TField("U", "Unidad_Simbolo", "Unidad_Simbolo"))
            .Selected(New TField("C", "Categoria_Id", "Categoria_Id"))
            .Selected(New TField("C", "Categoria_Nombre", "Categoria_Nombre"))
            ' Factor and EquivalenciaDsc are parameter constants repeated on every row, and the
            ' stock is selected a second time under the name Cantidad.
            .Selected(New TValue(_Param.Factor, "Factor"))
            .Selected(mNewfactor)
            .Selected(New TField("AXB", "AxB_Existencia", "Cantidad"))
            .Selected(New TValue(_Param.EquivalenciaDsc, "EquivalenciaDsc"))
            ' Tables are listed without join clauses; the equality filters further down on Emp_Id
            ' and the key columns link them, so a row appears only when every related record
            ' exists.
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Bodega", "B", True))
            .From(New TFrom("Articulo_x_Bodega", "AXB", True))
            .From(New TFrom("Articulo_Info", "A", True))
            .From(New TFrom("Unidad", "U", True))
            .From(New TFrom("Categoria_Articulo", "C", True))

            .Where(New TField("AXB", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("AXB", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("AXB", "Bodega_Id"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))
            If Not _Param.TodosArticulos Then
                .Where(New TField("AXB", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If

            ' Stock sign filter: 0 nonzero, 1 positive, 2 negative, 3 zero or more, 4 zero, 5 zero
            ' or less; other codes leave the stock unfiltered.
            Select Case _Param.Cantidad_Existencia
                Case 0
                    .Where(New TField("AXB", "AXB_Existencia"), OperadoresFiltros.Diferente, New TValue(0))
                Case 1
                    .Where(New TField("AXB", "AXB_Existencia"), OperadoresFiltros.Mayor, New TValue(0))
                Case 2
                    .Where(New TField("AXB", "AXB_Existencia"), OperadoresFiltros.Menor, New TValue(0))
                Case 3
                    .Where(New TField("AXB", "AXB_Existencia"), OperadoresFiltros.MayorOIgual, New TValue(0))
                Case 4
                    .Where(New TField("AXB", "AXB_Existencia"), OperadoresFiltros.Igual, New TValue(0))
                Case 5
                    .Where(New TField("AXB", "AXB_Existencia"), OperadoresFiltros.MenorOIgual, New TValue(0))
            End Select

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("AXB", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AXB", "Articulo_Id"))

            ' Column of Articulo_Info that the unit join uses; it stays Unidad_Id unless a weight
            ' or volume unit is chosen below.
            mCampoUnidadMedida = "Unidad_Id"

            ' With a unit chosen for weight or volume, only articles whose weight or volume unit
            ' equals it are kept, and U is joined on that same column so the unit name and symbol
            ' describe the converted quantity; Factura, Inventario, Ventas and code 6 add nothing.
            If _Param.UnidadMedida <> eUnidadMedida.Ninguna Then
                Select Case _Param.TipoMedida
                    Case eTipoMedida.Factura

                    Case eTipoMedida.Inventario, eTipoMedida.Ventas
                    Case eTipoMedida.Peso 'PESO
                        .Where(New TField("A", "Unidad_Id_Peso"), OperadoresFiltros.Igual, New TValue(_Param.UnidadMedida))
                        mCampoUnidadMedida = "Unidad_Id_Peso"
                    Case eTipoMedida.Volumen 'VOLUMEN
                        .Where(New TField("A", "Unidad_Id_Volumen"), OperadoresFiltros.Igual, New TValue(_Param.UnidadMedida))
                        mCampoUnidadMedida = "Unidad_Id_Volumen"
                    Case 6

                End Select
            End If

            .Where(New TField("U", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            ' Joins the unit through the column picked above; with TipoMedida Peso but
            ' UnidadMedida Ninguna the factor still uses weight while the unit shown is the
            ' article's Unidad_Id.
            .Where(New TField("U", "Unidad_Id"), OperadoresFiltros.Igual, New TField("A", mCampoUnidadMedida))

            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("AXB", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("AXB", "Suc_Id"))
            .Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("AXB", "Bodega_Id"))

            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))

            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("C", "Categoria_Id"), OperadoresFiltros.Igual, New TField("A", "Categoria_Id"))

            ' Rows come out sorted by branch, warehouse, category and article name.
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("B", "Bodega_Nombre", TipoOrden.Ascendente)
            .OrdenBy("C", "Categoria_Nombre", TipoOrden.Ascendente)
            .OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)
        End With

    End Sub
    ''' <summary>
    ''' The first non-null table is named Equivalencias and added to _Datos; later tables are merged
    ''' into that first table as copies, so rows from several calls accumulate in one table. A
    ''' Nothing table is ignored.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            If _Datos.Tables.Count = 0 Then
                Dt.TableName = "Equivalencias"
                _Datos.Tables.Add(Dt)
            Else
                _Datos.Tables(0).Merge(Dt.Copy)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns a copy of Dt with its schema, rows and name; the new table named Equivalencias is
    ''' replaced by that copy.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As System.Data.DataTable) As System.Data.DataTable
        Dim result As New DataTable("Equivalencias")
        result = Dt.Copy


        Return result
    End Function

End Class
''' <summary>
''' Reports stock per warehouse with the article's AxS_Precio1 and the sales tax amount on that
''' price.
''' </summary>
Public Class TRepInv_SaldosConPrecio
    Inherits TReporteBase
    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
    Protected Overrides Sub Generar_Query()
        ' Subquery of the article's nonzero tax ids; it refers to alias E, which resolves only
        ' inside the main query where Articulo_x_Bodega is E, so it is evaluated per stock row.
        Dim SQLImpuestoSuc As New TQuery(Transaccion.Conexion)

        With SQLImpuestoSuc
            .Selected(New TField("A", "Impuesto_Id"))
            .From(New TFrom("Impuesto_Articulo", "A", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("E", "Articulo_Id"))
            .Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.Diferente, New TValue(0))

            ' Generated here so that its SQL text exists when JoinImpSuc reads SQLImpuestoSuc.SQL.
            .Genere_Query()
        End With


        Dim TotalExistencia As New TField("E", "AxB_Existencia", "AxB_Existencia")
        Dim TotalPorcentaje As New TSum(New TField("F", "Impuesto_Porcentaje"), "Impuesto_Porcentaje")
        ' Tax amount: sum over the joined tax rows of percentage × price / 100, with a null
        ' percentage counted as 0. Example: price 200 with taxes of 13 and 2 percent gives 26 + 4
        ' = 30.
        Dim TotalMonto As New TSum(New TExpOperation(New TExpOperation(New TIsNull(New TField("F", "Impuesto_Porcentaje"), New TValue(0)), OperacionExp.mult, New TField("D", "AxS_Precio1")), OperacionExp.div, New TValue(100)), "Impuesto_Monto")

        Dim JoinImpSuc As TJoin
        ' Inner join to branch taxes: only taxes of the row's company and branch, applicable to
        ' sales and among the article's tax ids, are joined, so a stock row with no such tax drops
        ' out of the result.
        JoinImpSuc = New TJoin(TTipoJoin.Inner, "Impuesto_Sucursal", "F", True)
        JoinImpSuc.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
        JoinImpSuc.Where(New TField("F", "Impuesto_Id"), OperadoresFiltros.En, New TConjunto(SQLImpuestoSuc.SQL))
        JoinImpSuc.Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
        JoinImpSuc.Where(New TField("F", "Impuesto_Aplica_Venta"), OperadoresFiltros.Igual, New TValue(1))

        With _Query
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TField("A", "Suc_Nombre"))
            .Selected(New TField("B", "Bodega_Id"))
            .Selected(New TField("B", "Bodega_Nombre"))
            .Selected(New TField("C", "Articulo_Id"))
            .Selected(New TField("C", "Articulo_Nombre"))
            .Selected(New TField("D", "AxS_Precio1"))
            .Selected(TotalExistencia)
            .Selected(TotalMonto)

            .From(New TFrom("Sucursal", "A", True))
            .From(New TFrom("Bodega", "B", True))
            .From(New TFrom("Articulo", "C", True))
            .From(New TFrom("Articulo_x_Sucursal", "D", True))
            .From(New TFrom("Articulo_x_Bodega", "E", True))
            .From(JoinImpSuc)

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            ' An empty branch list falls back to excluding id 0 instead of an IN list; warehouses
            ' below follow the same rule.
            If _Param.Sucursales <> "" Then
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            Else
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
            End If

            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))

            If _Param.Bodegas <> "" Then
                .Where(New TField("B", "Bodega_Id"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))
            Else
                .Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Diferente, New TValue(0))
            End If

            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            If Not _Param.TodosArticulos Then
                If _Param.Articulos <> "" Then
                    .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
                Else
                    .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.MenorOIgual, New TValue(""))
                End If
            Else
                .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.MayorOIgual, New TValue(""))
            End If

            ' D supplies the article's price at the row's branch; E ties the stock row to branch,
            ' warehouse and article and is the alias the tax subquery and join refer to.
            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))
            .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))


            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("E", "Bodega_Id"), OperadoresFiltros.Igual, New TField("B", "Bodega_Id"))
            .Where(New TField("E", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))

            ' The stock filter applies to the single warehouse row of each group.
            ' Codes 0 to 5 mean nonzero, positive, negative, non-negative, zero and non-positive;
            ' any other value applies no filter.
            Select Case _Param.Cantidad_Existencia
                Case 0
                    .Where(New TField("E", "AXB_Existencia"), OperadoresFiltros.Diferente, New TValue(0))
                Case 1
                    .Where(New TField("E", "AXB_Existencia"), OperadoresFiltros.Mayor, New TValue(0))
                Case 2
                    .Where(New TField("E", "AXB_Existencia"), OperadoresFiltros.Menor, New TValue(0))
                Case 3
                    .Where(New TField("E", "AXB_Existencia"), OperadoresFiltros.MayorOIgual, New TValue(0))
                Case 4
                    .Where(New TField("E", "AXB_Existencia"), OperadoresFiltros.Igual, New TValue(0))
                Case 5
                    .Where(New TField("E", "AXB_Existencia"), OperadoresFiltros.MenorOIgual, New TValue(0))
            End Select

            ' Rows come out sorted by branch name, then warehouse name.
            .OrdenBy("A", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("B", "Bodega_Nombre", TipoOrden.Ascendente)

        End With


    End Sub
    ''' <summary>
    ''' A non-null table is renamed SaldoConPrecio and the copy from GenerarEncabezado is added to
    ''' _Datos, so Dt itself is not attached; Nothing adds no table.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "SaldoConPrecio"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub
    ''' <summary>
    ''' Returns Dt.Copy, which keeps the SaldoConPrecio name set by the caller; the table created on
    ''' the first line is replaced by that copy.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As System.Data.DataTable) As System.Data.DataTable
        Dim result As New DataTable("SaldoConPrecio")
        result = Dt.Copy

        Return result
    End Function
End Class
