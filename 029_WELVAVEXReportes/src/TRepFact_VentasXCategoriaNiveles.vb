' Defines, for its TReporteBase parent, a sales report that totals invoice lines per day by zone,
' Nivel3/Nivel2 levels and the article's department, house, brand, category chain and article
' type. Generar_Query first builds an inner query that joins invoice headers to their detail lines
' for one company, the chosen branches and a date range. It then uses that query as alias A, joins
' it to branch, zone, level and article catalog tables, applies the remaining filters and groups
' with summed units, amounts, cost, profit and margin. All filter values are read from _Param and
' the query is written into _Query. LlenarDataSet takes the result table and stores a copy named
' VentaXCategoria in _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Supplies only the query and the dataset filling for this report; the rest of the report
''' behaviour comes from TReporteBase.
''' </summary>
Public Class TRepFact_VentasXCategoriaNiveles
    Inherits TReporteBase

#Region "Constructor"
    Public Sub New(ByVal pParamRep As TParamRep)

        ' Hands the report parameters and the name "DsReportes" to the base constructor, which is
        ' where _Param, _Transaccion, _Query and _Datos used below must be prepared.
        MyBase.New(pParamRep, "DsReportes")

    End Sub
#End Region

#Region "Funciones"

    ''' <summary>
    ''' Builds the statement in two stages: an inner query of invoice lines, then an outer grouped
    ''' query over it. The inner stage filters by company, branch and date before any catalog join
    ''' is made. Every join is Inner, so an invoice line whose branch, zone, level, article or any
    ''' catalog row is missing drops out of the totals.
    ''' </summary>
    Protected Overrides Sub Generar_Query()

        ' Joins each header A to its detail lines B on the full five-part invoice key, so each
        ' header row repeats once per line.
        Dim SQL_Detalle As New TJoin(TTipoJoin.Inner, "factura_detalle", "B", True)
        With SQL_Detalle
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id")).
            Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("B", "TipoDoc_Id")).
            Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id")).
            Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField("B", "Caja_Id")).
            Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Factura_Id"))
        End With

        ' The inner query runs on the report's transaction connection and exposes header keys and
        ' date plus the per-line quantity, price, discount, tax and cost that the outer sums use
        ' as A.Detalle_*.
        Dim SBSubF = New TQuery(_Transaccion.Conexion)
        With SBSubF

            .Selected(New TField("A", "Emp_Id", "Emp_Id")).
              Selected(New TField("A", "TipoDoc_id", "TipoDoc_id")).
            Selected(New TField("A", "Suc_Id", "Suc_Id")).
            Selected(New TField("A", "Caja_Id", "Caja_Id")).
            Selected(New TField("A", "Factura_Id", "Factura_Id")).
            Selected(New TField("A", "Factura_Fecha", "Factura_Fecha")).
            Selected(New TField("B", "Articulo_id", "Articulo_id")).
            Selected(New TField("B", "Detalle_Cantidad", "Detalle_Cantidad")).
            Selected(New TField("B", "Detalle_Precio_Unitario", "Detalle_Precio_Unitario")).
            Selected(New TField("B", "Detalle_Descuento_Monto", "Detalle_Descuento_Monto")).
             Selected(New TField("B", "Detalle_Impuesto_Monto", "Detalle_Impuesto_Monto")).
            Selected(New TField("B", "Detalle_Costo_Unitario", "Detalle_Costo_Unitario"))

            ' Style 112 turns the date into a yyyymmdd string, which drops the time of day. The
            ' upper bound is the day after Fecha_Fin with a strict less-than. For example, with
            ' Fecha_Inicio 1st and Fecha_Fin 31st, a sale at 23:59 on the 31st is still counted.
            .From(New TFrom("factura_encabezado", "A", True)).
            From(SQL_Detalle).
            Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa)).
             Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales)).
            Where(New TField("Convert(varchar(10), A.Factura_Fecha, 112)"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio)).
            Where(New TField("Convert(varchar(10), A.Factura_Fecha, 112)"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
        End With


        ' From here on, alias A means the inner query, not the header table, so A.Suc_Id and
        ' A.Emp_Id are the columns it selected.
        Dim SQL_Sucursal As New TJoin(TTipoJoin.Inner, "Sucursal", "C", True)
        With SQL_Sucursal
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id")).
            Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
        End With

        ' Zone is reached through the branch row C, not through the invoice, so a branch without a
        ' matching zone removes its sales.
        Dim SQL_Zona As New TJoin(TTipoJoin.Inner, "Zona", "D", True)
        With SQL_Zona
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id")).
            Where(New TField("C", "Zona_Id"), OperadoresFiltros.Igual, New TField("D", "Zona_Id"))
        End With


        ' Nivel3 must match the branch on Nivel3, Nivel2 and Nivel1 together, so the same
        ' Nivel3_Id under another parent is a different row.
        Dim SQL_Niveles3 As New TJoin(TTipoJoin.Inner, "Nivel3", "E", True)
        With SQL_Niveles3
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id")).
            Where(New TField("C", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("E", "Nivel3_Id")).
            Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("E", "Nivel2_Id")).
            Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("E", "Nivel1_Id"))
        End With

        ' Nivel2 is matched on Nivel2 and Nivel1 from the same branch row, giving the parent level
        ' name beside Nivel3.
        Dim SQL_Niveles2 As New TJoin(TTipoJoin.Inner, "Nivel2", "E1", True)
        With SQL_Niveles2
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("E1", "Emp_Id")).
            Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("E1", "Nivel2_Id")).
            Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("E1", "Nivel1_Id"))
        End With

        ' Article F is looked up through the Articulo_id the inner query took from the detail
        ' line. Department, house, brand, category and type below all hang off F.
        Dim SQL_Articulos As New TJoin(TTipoJoin.Inner, "Articulo", "F", True)
        With SQL_Articulos
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id")).
            Where(New TField("A", "articulo_id"), OperadoresFiltros.Igual, New TField("F", "articulo_id"))
        End With

        Dim SQL_Departamento As New TJoin(TTipoJoin.Inner, "Departamento", "G", True)
        With SQL_Departamento
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id")).
            Where(New TField("F", "Depto_Id"), OperadoresFiltros.Igual, New TField("G", "Depto_Id"))
        End With

        Dim SQL_Casa As New TJoin(TTipoJoin.Inner, "Casa", "H", True)
        With SQL_Casa
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("H", "Emp_Id")).
            Where(New TField("F", "Casa_Id"), OperadoresFiltros.Igual, New TField("H", "Casa_Id"))
        End With

        Dim SQL_Marca As New TJoin(TTipoJoin.Inner, "Marca", "I", True)
        With SQL_Marca
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("I", "Emp_Id")).
            Where(New TField("F", "Marca_Id"), OperadoresFiltros.Igual, New TField("I", "Marca_Id"))
        End With

        Dim SQL_Categoria As New TJoin(TTipoJoin.Inner, "Categoria_Articulo", "J", True)
        With SQL_Categoria
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("J", "Emp_Id")).
            Where(New TField("F", "Categoria_Id"), OperadoresFiltros.Igual, New TField("J", "Categoria_Id"))
        End With

        ' Each subcategory level repeats every higher category key, so SubCategoria_Articulo needs
        ' Categoria_Id and SubCategoria_Id both to match the article.
        Dim SQL_SubCategoria As New TJoin(TTipoJoin.Inner, "SubCategoria_Articulo", "K", True)
        With SQL_SubCategoria
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("K", "Emp_Id")).
            Where(New TField("F", "Categoria_Id"), OperadoresFiltros.Igual, New TField("K", "Categoria_Id")).
            Where(New TField("F", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("K", "SubCategoria_Id"))
        End With

        Dim SQL_SubCategoria2 As New TJoin(TTipoJoin.Inner, "SubCategoria2_Articulo", "L", True)
        With SQL_SubCategoria2
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("L", "Emp_Id")).
            Where(New TField("F", "Categoria_Id"), OperadoresFiltros.Igual, New TField("L", "Categoria_Id")).
            Where(New TField("F", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("L", "SubCategoria_Id")).
            Where(New TField("F", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("L", "SubCategoria2_Id"))
        End With

        ' Level 3 needs four matching keys, one more than level 2, following the same cumulative
        ' pattern.
        Dim SQL_SubCategoria3 As New TJoin(TTipoJoin.Inner, "SubCategoria3_Articulo", "M", True)
        With SQL_SubCategoria3
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("M", "Emp_Id")).
            Where(New TField("F", "Categoria_Id"), OperadoresFiltros.Igual, New TField("M", "Categoria_Id")).
            Where(New TField("F", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("M", "SubCategoria_Id")).
            Where(New TField("F", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("M", "SubCategoria2_Id")).
            Where(New TField("F", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("M", "SubCategoria3_Id"))
        End With

        ' Level 4 needs all five category keys. Its row N is also where the Consecutivo filter on
        ' CategoriaNiveles is applied further down.
        Dim SQL_SubCategoria4 As New TJoin(TTipoJoin.Inner, "SubCategoria4_Articulo", "N", True)
        With SQL_SubCategoria4
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("N", "Emp_Id")).
            Where(New TField("F", "Categoria_Id"), OperadoresFiltros.Igual, New TField("N", "Categoria_Id")).
            Where(New TField("F", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("N", "SubCategoria_Id")).
            Where(New TField("F", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("N", "SubCategoria2_Id")).
            Where(New TField("F", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("N", "SubCategoria3_Id")).
            Where(New TField("F", "SubCategoria4_Id"), OperadoresFiltros.Igual, New TField("N", "SubCategoria4_Id"))

        End With

        Dim SQL_TipoArticulo As New TJoin(TTipoJoin.Inner, "Tipo_Articulo", "Q", True)
        With SQL_TipoArticulo
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("Q", "Emp_Id")).
            Where(New TField("F", "Tipo_Articulo_Id"), OperadoresFiltros.Igual, New TField("Q", "Tipo_Articulo_Id"))
        End With

        ' Gross amount per line is quantity times unit price. With quantity 2 and price 50 it is
        ' 100.
        Dim Venta_Neta As New TExpOperation(New TField("A.Detalle_Cantidad"), OperacionExp.Mult, New TField("A.Detalle_Precio_Unitario"))
        ' The discount is taken as a per-unit amount times quantity. A discount of 5 with quantity
        ' 2 gives 10.
        Dim Descuento_Total As New TExpOperation(New TField("A.Detalle_Cantidad"), OperacionExp.Mult, New TField("A.Detalle_Descuento_Monto"))
        ' The summed gross minus the summed discount, labelled 'Venta Neta'. With the example
        ' above this is 100 - 10 = 90.
        Dim VentaxX As New TExpOperation(New TSum(Venta_Neta), OperacionExp.Resta, New TSum(Descuento_Total), "'Venta Neta'")


        ' Tax per unit times quantity. It is summed on its own and is not part of net sales or
        ' profit.
        Dim Impuesto_Total As New TExpOperation(New TField("A.Detalle_Cantidad"), OperacionExp.Mult, New TField("A.Detalle_Impuesto_Monto"))
        Dim Costo_Total As New TExpOperation(New TField("A.Detalle_Cantidad"), OperacionExp.Mult, New TField("A.Detalle_Costo_Unitario"))

        ' Profit is net sales minus the summed cost. With a unit cost of 30 and quantity 2 this is
        ' 90 - 60 = 30.
        Dim Ganancia As New TExpOperation(VentaxX, OperacionExp.Resta, New TSum(Costo_Total), "Ganancia")

        Dim VentaXDivision As New TCase(New TValue(VentaxX), New TValue(VentaxX))
        VentaXDivision.AddWhen(New TValue(0), New TValue(1))
        ' Divides profit by the net sale written out again as raw SQL. NULLIF turns a zero net
        ' into NULL and ISNULL turns that into 1, so a zero net never causes division by zero. In
        ' that case the margin equals the profit itself.
        Dim MargenPctTotal As New TExpOperation(Ganancia, OperacionExp.Div, New TField(" ISNULL( NULLIF( (Sum(( A.Detalle_Cantidad * A.Detalle_Precio_Unitario) )  - Sum(( A.Detalle_Cantidad * A.Detalle_Descuento_Monto) ) ),0),1)"))
        ' Scales the ratio by 100 into a percentage. In the example, 30 / 90 × 100 gives about
        ' 33.3.
        Dim Margen As New TExpOperation(MargenPctTotal, OperacionExp.Mult, New TValue(100), "Margen")

        ' Multiplying by 1 leaves the plain summed value unchanged. The same shape is repeated for
        ' discount, tax and cost so each carries its own column label.
        Dim VentaBruta As New TExpOperation(New TSum(Venta_Neta), OperacionExp.Mult, New TValue(1), "'Venta Bruta'")
        Dim Descuento As New TExpOperation(New TSum(Descuento_Total), OperacionExp.Mult, New TValue(1), "Descuento")
        Dim Impuesto As New TExpOperation(New TSum(Impuesto_Total), OperacionExp.Mult, New TValue(1), "Impuesto")
        Dim CostoVenta As New TExpOperation(New TSum(Costo_Total), OperacionExp.Mult, New TValue(1), "'Costo Venta'")

        '--Query
        With _Query

            ' Style 103 renders the date as dd/mm/yyyy. The GroupBy list uses the same expression,
            ' so totals are per calendar day rather than per invoice timestamp.
            .Selected(New TField("Convert(varchar(10), A.Factura_Fecha, 103) as Fecha")).
            Selected(New TField("D.Zona_Id as 'ID Zona'")).
            Selected(New TField("D", "Zona_Nombre", "Zona")).
            Selected(New TField("E", "Nivel3_Nombre", "Nivel3")).
            Selected(New TField("E", "Nivel3_id", "Nivel3_id")).
            Selected(New TField("E1", "Nivel2_Id", "Nivel2_Id")).
            Selected(New TField("E1", "Nivel2_Nombre", "Nivel2_Nombre")).
            Selected(New TField("F.Depto_Id as 'ID Departamento'")).
            Selected(New TField("G.Depto_Nombre Departamento")).
            Selected(New TField("F.Casa_Id 'ID Casa'")).
            Selected(New TField("H", "Casa_Nombre", "Casa")).
            Selected(New TField("F.Marca_Id 'ID Marca'")).
            Selected(New TField("I", "Marca_Nombre", "Marca")).
            Selected(New TField("F.Categoria_Id 'ID Categoria'")).
            Selected(New TField("J", "Categoria_Nombre", "Categoria")).
            Selected(New TField("F.SubCategoria_Id 'ID SubCategoria 1'")).
            Selected(New TField("K.SubCategoria_Nombre 'SubCategoria 1'")).
            Selected(New TField("F.SubCategoria2_Id 'ID SubCategoria 2'")).
            Selected(New TField("L.SubCategoria2_Nombre 'SubCategoria 2'")).
            Selected(New TField("F.SubCategoria3_Id 'ID SubCategoria 3'")).
            Selected(New TField("M.SubCategoria3_Nombre 'SubCategoria 3'")).
            Selected(New TField("F.SubCategoria4_Id 'ID SubCategoria 4'")).
            Selected(New TField("N.SubCategoria4_Nombre 'SubCategoria 4'")).
            Selected(New TField("F.Tipo_Articulo_id 'ID Tipo Articulo'")).
            Selected(New TField("Q.Tipo_Articulo_Nombre 'Tipo Articulo'")).
            Selected(New TSum(New TField("A", "Detalle_Cantidad"), "'Venta Unidades'")).
            Selected(VentaBruta).
            Selected(Descuento).
            Selected(VentaxX).
            Selected(Impuesto).
            Selected(CostoVenta).
            Selected(Ganancia).
            Selected(Margen)


            ' Each join refers to aliases introduced by earlier joins (C before D, E, E1; F before
            ' G through Q), so the From calls must stay in this order. The company and date
            ' filters are repeated here on the inner query's columns. Casas, Marcas,
            ' CategoriaNiveles and TipoArticulos are turned into IN sets. Every non-aggregate
            ' column selected above has a matching GroupBy entry, and any column added to the
            ' select list needs one too.
            .From(New TFrom(SBSubF, "A")).
            From(SQL_Sucursal).
            From(SQL_Zona).
            From(SQL_Niveles3).
            From(SQL_Niveles2).
            From(SQL_Articulos).
            From(SQL_Departamento).
            From(SQL_Casa).
            From(SQL_Marca).
            From(SQL_Categoria).
            From(SQL_SubCategoria).
            From(SQL_SubCategoria2).
            From(SQL_SubCategoria3).
            From(SQL_SubCategoria4).
            From(SQL_TipoArticulo).
            Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa)).
            Where(New TField("F", "Casa_Id"), OperadoresFiltros.En, New TConjunto(_Param.Casas)).
            Where(New TField("F", "Marca_Id"), OperadoresFiltros.En, New TConjunto(_Param.Marcas)).
            Where(New TField("N", "Consecutivo"), OperadoresFiltros.En, New TConjunto(_Param.CategoriaNiveles)).
            Where(New TField("F", "Tipo_Articulo_id"), OperadoresFiltros.En, New TConjunto(_Param.TipoArticulos)).
            Where(New TField("Convert(varchar(10), A.Factura_Fecha, 112)"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio)).
            Where(New TField("Convert(varchar(10), A.Factura_Fecha, 112)"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1))).
            GroupBy("", "Convert(varchar(10), A.Factura_Fecha, 103)").
            GroupBy("D", "Zona_Id").
            GroupBy("D", "Zona_Nombre").
            GroupBy("E", "Nivel3_Nombre").
            GroupBy("E", "Nivel3_id").
            GroupBy("E1", "Nivel2_Id").
            GroupBy("E1", "Nivel2_Nombre").
            GroupBy("F", "Depto_Id").
            GroupBy("G", "Depto_Nombre").
            GroupBy("F", "Casa_Id").
            GroupBy("H", "Casa_Nombre").
            GroupBy("F", "Marca_Id").
            GroupBy("I", "Marca_Nombre").
            GroupBy("F", "Categoria_Id").
            GroupBy("J", "Categoria_Nombre").
            GroupBy("F", "SubCategoria_Id").
            GroupBy("K", "SubCategoria_Nombre").
            GroupBy("F", "SubCategoria2_Id").
            GroupBy("L", "SubCategoria2_Nombre").
            GroupBy("F", "SubCategoria3_Id").
            GroupBy("M", "SubCategoria3_Nombre").
            GroupBy("F", "SubCategoria4_Id").
            GroupBy("N", "SubCategoria4_Nombre").
            GroupBy("F", "Tipo_Articulo_id").
            GroupBy("Q", "Tipo_Articulo_Nombre")

        End With

    End Sub


    ''' <summary>
    ''' Only a non-Nothing result is stored; otherwise _Datos is left without the VentaXCategoria
    ''' table.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)

        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If

    End Sub

    ''' <summary>
    ''' Renames the incoming table and returns a Copy of it, holding the same columns and rows,
    ''' under the same name. The copy is what goes into _Datos, so the added table is separate from
    ''' any DataSet that Dt may already belong to. Because DataTableCollection.Add rejects a
    ''' duplicate name, _Datos can hold only one table named VentaXCategoria.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim DtEncabezado As New DataTable

        ' This changes the name of the caller's table as well, not just the copy.
        Dt.TableName = "VentaXCategoria"

        DtEncabezado = Dt.Copy

        ' The name is set on the copy too, since this is the table that ends up in _Datos.
        DtEncabezado.TableName = "VentaXCategoria"

        Return DtEncabezado

    End Function

#End Region


End Class
