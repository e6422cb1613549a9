' Builds a sales report grouped by day, sales channel, branch and article with its full
' classification, and hands the resulting table to the report's dataset. Generar_Query first
' builds an inner query of invoice header and detail lines filtered by company, branch set and
' date range. It then wraps that query as derived table A inside the base class's _Query, joins
' branch, zone, level and article catalogs, and aggregates quantities, amounts, profit and margin.
' The base class runs the query and passes the resulting table to LlenarDataSet, which stores a
' renamed copy in _Datos. _Param supplies every filter in both query levels.
Option Strict Off
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepFact_VentasXCategoriaArticulo
    Inherits TReporteBase

    ''' <summary>
    ''' Passes the report parameters and the string "DsReportes" to TReporteBase, which supplies the
    ''' _Param, _Query, _Transaccion and _Datos members used below.
    ''' </summary>
    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' Builds the SQL in two levels: Q yields one row per invoice detail line, and the outer _Query
    ''' groups and totals those rows.
    ''' </summary>
    Protected Overrides Sub Generar_Query()
        ' Links each detail row (B) to its header (A) on all five key columns, so lines from
        ' another company, branch, till or document type with the same invoice number never mix.
        Dim Join_ As New TJoin(TTipoJoin.Inner, "factura_detalle", "B", True)
        With Join_
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("B", "TipoDoc_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField("B", "Caja_Id"))
            .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Factura_Id"))
        End With

        ' The inner query needs the transaction's connection. Its selected columns keep their own
        ' names so the outer query can read them as A.<column>.
        Dim Q As New TQuery(_Transaccion.Conexion)
        With Q
            .Selected(New TField("A", "Emp_Id", "Emp_Id"))
            .Selected(New TField("A", "Factura_Fecha", "Factura_Fecha"))
            .Selected(New TField("A", "Factura_Origen", "Factura_Origen"))
            .Selected(New TField("A", "Suc_Id", "Suc_Id"))
            ' Article and amount columns come from the detail alias B but are exposed under A in
            ' the outer query, which is why the outer join and the expressions below read
            ' A.Detalle_Cantidad and A.articulo_id.
            .Selected(New TField("B", "Articulo_id", "Articulo_id"))
            .Selected(New TField("B", "Detalle_Cantidad", "Detalle_Cantidad"))
            .Selected(New TField("B", "Detalle_Precio_Unitario", "Detalle_Precio_Unitario"))
            .Selected(New TField("B", "Detalle_Descuento_Monto", "Detalle_Descuento_Monto"))
            .Selected(New TField("B", "Detalle_Impuesto_Monto", "Detalle_Impuesto_Monto"))
            .Selected(New TField("B", "Detalle_Costo_Unitario", "Detalle_Costo_Unitario"))

            .From(New TFrom("factura_encabezado", "A", True))   '  -- Tabla Principal
            .From(Join_) '-- Joins de arranque

            'Empresa
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))

            'Rango de Sucursales
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

            '--Fecha de entrada
            .Where(New TField("Convert(varchar(10), A.Factura_Fecha, 112)"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            ' Format 112 renders the date as yyyymmdd without a time part. Comparing with the day
            ' after Fecha_Fin using "less than" makes the end date inclusive: with Fecha_Fin on
            ' the 31st, the bound is the 1st of next month, so every sale on the 31st is kept.
            .Where(New TField("Convert(varchar(10), A.Factura_Fecha, 112)"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
        End With

        ' The joins below all apply to the outer query and read from the derived table A, from the
        ' branch C or from the article F. Each one must be added to _Query after the alias it
        ' reads from.
        Dim Join_Sucursal As New TJoin(TTipoJoin.Inner, "Sucursal", "C", True)
        With Join_Sucursal
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
        End With

        Dim Join_Zona As New TJoin(TTipoJoin.Inner, "Zona", "D", True)
        With Join_Zona
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            .Where(New TField("C", "Zona_Id"), OperadoresFiltros.Igual, New TField("D", "Zona_Id"))
        End With


        ' The level is matched on its three id columns together with the company, all taken from
        ' the branch, so each branch maps to exactly one row of this table.
        Dim Join_Nivel3 As New TJoin(TTipoJoin.Inner, "Nivel3", "E", True)
        With Join_Nivel3
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            .Where(New TField("C", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("E", "Nivel3_Id"))
            .Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("E", "Nivel2_Id"))
            .Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("E", "Nivel1_Id"))

        End With

        ' Every join is Inner, so a detail row whose article, department, brand, house, category,
        ' subcategory or article type has no catalog row drops out of the report rather than
        ' showing empty names.
        Dim Join_Articulo As New TJoin(TTipoJoin.Inner, "Articulo", "F", True)
        With Join_Articulo
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            .Where(New TField("A", "articulo_id"), OperadoresFiltros.Igual, New TField("F", "articulo_id"))
        End With


        Dim Join_Departamento As New TJoin(TTipoJoin.Inner, "Departamento", "I", True)
        With Join_Departamento
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("I", "Emp_Id"))
            .Where(New TField("F", "Depto_Id"), OperadoresFiltros.Igual, New TField("I", "Depto_Id"))
        End With

        Dim Join_Casas As New TJoin(TTipoJoin.Inner, "Casa", "J", True)
        With Join_Casas
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("J", "Emp_Id"))
            .Where(New TField("F", "Casa_Id"), OperadoresFiltros.Igual, New TField("J", "Casa_Id"))
        End With

        Dim Join_Marcas As New TJoin(TTipoJoin.Inner, "Marca", "K", True)
        With Join_Marcas
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("K", "Emp_Id"))
            .Where(New TField("F", "Marca_Id"), OperadoresFiltros.Igual, New TField("K", "Marca_Id"))
        End With

        Dim Join_Categorias As New TJoin(TTipoJoin.Inner, "Categoria_Articulo", "L", True)
        With Join_Categorias
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("L", "Emp_Id"))
            .Where(New TField("F", "Categoria_Id"), OperadoresFiltros.Igual, New TField("L", "Categoria_Id"))
        End With

        ' Each deeper subcategory join repeats all of its parent ids, because a subcategory id is
        ' only unique within its parent path.
        Dim Join_SubCategorias As New TJoin(TTipoJoin.Inner, "SubCategoria_Articulo", "M", True)
        With Join_SubCategorias
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("M", "Emp_Id"))
            .Where(New TField("F", "Categoria_Id"), OperadoresFiltros.Igual, New TField("M", "Categoria_Id"))
            .Where(New TField("F", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("M", "SubCategoria_Id"))
        End With

        Dim Join_SubCategorias2 As New TJoin(TTipoJoin.Inner, "SubCategoria2_Articulo", "N", True)
        With Join_SubCategorias2
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("N", "Emp_Id"))
            .Where(New TField("F", "Categoria_Id"), OperadoresFiltros.Igual, New TField("N", "Categoria_Id"))
            .Where(New TField("F", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("N", "SubCategoria_Id"))
            .Where(New TField("F", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("N", "SubCategoria2_Id"))
        End With

        Dim Join_SubCategorias3 As New TJoin(TTipoJoin.Inner, "SubCategoria3_Articulo", "O", True)
        With Join_SubCategorias3
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("O", "Emp_Id"))
            .Where(New TField("F", "Categoria_Id"), OperadoresFiltros.Igual, New TField("O", "Categoria_Id"))
            .Where(New TField("F", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("O", "SubCategoria_Id"))
            .Where(New TField("F", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("O", "SubCategoria2_Id"))
            .Where(New TField("F", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("O", "SubCategoria3_Id"))
        End With

        Dim Join_SubCategorias4 As New TJoin(TTipoJoin.Inner, "SubCategoria4_Articulo", "P", True)
        With Join_SubCategorias4
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
            .Where(New TField("F", "Categoria_Id"), OperadoresFiltros.Igual, New TField("P", "Categoria_Id"))
            .Where(New TField("F", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("P", "SubCategoria_Id"))
            .Where(New TField("F", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("P", "SubCategoria2_Id"))
            .Where(New TField("F", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("P", "SubCategoria3_Id"))
            .Where(New TField("F", "SubCategoria4_Id"), OperadoresFiltros.Igual, New TField("P", "SubCategoria4_Id"))
        End With

        Dim Join_Tipo_Articulo As New TJoin(TTipoJoin.Inner, "Tipo_Articulo", "Q", True)
        With Join_Tipo_Articulo
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("Q", "Emp_Id"))
            .Where(New TField("F", "Tipo_Articulo_Id"), OperadoresFiltros.Igual, New TField("Q", "Tipo_Articulo_Id"))
        End With

        ' The case takes ISNULL(code, id) as input, with the article id as the fallback, and
        ' compares it with the code. If the main code is null, ISNULL returns the id, the null
        ' comparison fails, and the id is shown. If the code exists, it matches and is shown.
        ' Article 500 with code "X9" shows "X9", and with no code it shows 500.
        Dim Codigo_Articulo As New TCase(
            New TIsNull(New TField("F", "Articulo_Codigo_Principal"), New TField("F", "Articulo_Id")),
            New TField("F", "Articulo_Id"), "Articulo_Codigo_Principal")
        Codigo_Articulo.AddWhen(
            New TField("F", "Articulo_Codigo_Principal"),
            New TField("F", "Articulo_Codigo_Principal"))

        ' Per-line amounts are formed before summing. Quantity times unit price, discount, tax or
        ' cost is computed row by row. For example, 3 units at 10 gives 30 per line.
        Dim Venta As New TExpOperation(
            New TField("A.Detalle_Cantidad"),
            OperacionExp.Mult,
            New TField("A.Detalle_Precio_Unitario"))

        Dim Descuento As New TExpOperation(
            New TField("A.Detalle_Cantidad"),
            OperacionExp.Mult,
            New TField("A.Detalle_Descuento_Monto"))

        ' Net sales are the summed gross amount minus the summed discount. The quoted alias allows
        ' a caption with a space.
        Dim Venta_Neta As New TExpOperation(
            New TSum(Venta),
            OperacionExp.Resta,
            New TSum(Descuento),
            "'Venta Neta'")

        Dim Impuesto As New TExpOperation(
            New TField("A.Detalle_Cantidad"),
            OperacionExp.Mult,
            New TField("A.Detalle_Impuesto_Monto"))

        Dim Costo As New TExpOperation(
            New TField("A.Detalle_Cantidad"),
            OperacionExp.Mult,
            New TField("A.Detalle_Costo_Unitario"))

        ' Profit is net sales minus the summed cost. For example, net 200 with cost 150 gives 50.
        Dim Ganancia As New TExpOperation(Venta_Neta, OperacionExp.Resta,
                                           New TSum(Costo),
                                           "Ganancia")

        ' The divisor repeats Venta_Neta as literal SQL, so it must be changed whenever Venta or
        ' Descuento change. NULLIF turns a zero net into null, and ISNULL replaces it with 1,
        ' avoiding division by zero. With net 0 and cost 50, the margin is -50 / 1.
        Dim Margen_Bruto As New TExpOperation(Ganancia,
                                           OperacionExp.Div,
                                           New TField(" ISNULL( NULLIF( (Sum(( A.Detalle_Cantidad * A.Detalle_Precio_Unitario) )  - Sum((A.Detalle_Cantidad * A.Detalle_Descuento_Monto) ) ),0),1)"))


        ' Scales the ratio to a percentage. Net 200 and profit 50 give 50 / 200 * 100 = 25.
        Dim Margen_Bruto_Porcentaje As New TExpOperation(Margen_Bruto,
                                           OperacionExp.Mult,
                                            New TValue(100),
                                           "'% Margen'")


        ' Multiplying by 1 leaves the total unchanged. The operation supplies the column caption
        ' for the summed value. The next three expressions follow the same pattern.
        Dim Venta_Bruta As New TExpOperation(
            New TSum(Venta),
            OperacionExp.Mult,
            New TValue(1),
            "'Venta Bruta'")

        Dim Descuento_ As New TExpOperation(
            New TSum(Descuento),
            OperacionExp.Mult,
            New TValue(1),
            "Descuento")

        Dim Impuesto_ As New TExpOperation(
            New TSum(Impuesto),
            OperacionExp.Mult,
            New TValue(1),
            "Impuesto")

        Dim Costo_ As New TExpOperation(
            New TSum(Costo),
            OperacionExp.Mult,
            New TValue(1),
            "'Costo Venta'")

        ' Maps the invoice origin code to a channel name. Any code other than the three listed
        ' falls to the empty default.
        Dim Case_ As New TCase(New TField("A", "Factura_Origen"), New TValue(""), "Canal")
        Case_.AddWhen(New TValue("FA"), New TValue("Farmacia"))
        Case_.AddWhen(New TValue("EX"), New TValue("Domicilio"))
        Case_.AddWhen(New TValue("PU"), New TValue("Tienda"))

        ' _Query belongs to the base class. The select list, grouping and ordering below must stay
        ' consistent, because every non-aggregated column selected has to appear in GroupBy.
        With _Query
            ' This format-103 expression must stay textually identical to the GroupBy
            ' entry, or SQL Server rejects the select list.
            .Selected(New TField("Convert(varchar(10), A.Factura_Fecha, 103) as 'Fecha'")) 'Fecha

            .Selected(Case_)
            .Selected(New TField("A", "Suc_Id", "'ID Sucursal'"))
            .Selected(New TField("C", "Suc_Nombre", "Sucursal"))
            ' Codigo_Articulo reads both F.Articulo_Id and F.Articulo_Codigo_Principal, which is
            ' why both are grouped below.
            .Selected(Codigo_Articulo)
            .Selected(New TField("F", "Articulo_Nombre", "'Articulo'"))
            .Selected(New TField("D", "Zona_Id", "'ID Zona'"))
            .Selected(New TField("D", "Zona_Nombre", "Zona"))
            .Selected(New TField("E", "Nivel3_Id", "Nivel3_Id"))
            .Selected(New TField("E", "Nivel3_Nombre", "Nivel3"))
            .Selected(New TField("F", "Depto_Id", "'ID Departamento'"))
            .Selected(New TField("I", "Depto_Nombre", "'Departamento'"))
            .Selected(New TField("F", "Casa_Id", "'ID Casa'"))
            .Selected(New TField("J", "Casa_Nombre", "Casa"))
            .Selected(New TField("F", "Marca_Id", "'ID Marca'"))
            .Selected(New TField("K", "Marca_Nombre", "Marca"))
            .Selected(New TField("F", "Categoria_Id", "'ID Categoria'"))
            .Selected(New TField("L", "Categoria_Nombre", "Categoria"))
            .Selected(New TField("F", "SubCategoria_Id", "'ID SubCategoria 1'"))
            .Selected(New TField("M", "SubCategoria_Nombre", "'SubCategoria 1'"))
            .Selected(New TField("F", "SubCategoria2_Id", "'ID SubCategoria 2'"))
            .Selected(New TField("N", "SubCategoria2_Nombre", "'SubCategoria 2'"))
            .Selected(New TField("F", "SubCategoria3_Id", "'ID SubCategoria 3'"))
            .Selected(New TField("O", "SubCategoria3_Nombre", "'SubCategoria 3'"))
            .Selected(New TField("F", "SubCategoria4_Id", "'ID SubCategoria 4'"))
            .Selected(New TField("P", "SubCategoria4_Nombre", "'SubCategoria 4'"))

            .Selected(New TField("F", "Tipo_Articulo_id", "'ID Tipo Articulo'"))
            .Selected(New TField("Q", "Tipo_Articulo_Nombre", "'Tipo Articulo'"))
            ' Total units sold per group, summed directly from the inner query's quantity column.
            .Selected(New TSum(New TField("A", "Detalle_Cantidad"), "'Venta en Unidades'"))
            .Selected(Venta_Bruta)
            .Selected(Descuento_)
            .Selected(Venta_Neta)
            .Selected(Impuesto_)
            .Selected(Costo_)
            .Selected(Ganancia)
            .Selected(Margen_Bruto_Porcentaje)

            ' Uses the whole inner query Q as the derived table A. The join order that follows
            ' matches the aliases each join reads from.
            .From(New TFrom(Q, "A"))
            .From(Join_Sucursal) '-- Joins Principales
            .From(Join_Zona)
            .From(Join_Nivel3)
            .From(Join_Articulo)
            .From(Join_Departamento)
            .From(Join_Casas)
            .From(Join_Marcas)
            .From(Join_Categorias)
            .From(Join_SubCategorias)
            .From(Join_SubCategorias2)
            .From(Join_SubCategorias3)
            .From(Join_SubCategorias4)
            .From(Join_Tipo_Articulo)
            'Empresa
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))

            'Casas Consultadas
            .Where(New TField("F", "Casa_Id"), OperadoresFiltros.En, New TConjunto(_Param.Casas))
            .Where(New TField("F", "Marca_Id"), OperadoresFiltros.En, New TConjunto(_Param.Marcas))
            ' Filters on the level-4 subcategory row. Because P is joined on the full category
            ' path, picking a P.Consecutivo selects one complete category chain.
            .Where(New TField("P", "Consecutivo"), OperadoresFiltros.En, New TConjunto(_Param.CategoriaNiveles))
            .Where(New TField("F", "Tipo_Articulo_id"), OperadoresFiltros.En, New TConjunto(_Param.TipoArticulos))

            'Filtors de articulos
            If (Not String.IsNullOrEmpty(_Param.Articulos)) Then
                .Where(New TField("F", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            Else
                .Where(New TField("F", "Articulo_Id"), OperadoresFiltros.Diferente, New TValue(""))
            End If
            ' Repeats the inclusive date window from the inner query on the derived table's date
            ' column.
            .Where(New TField("Convert(varchar(10), A.Factura_Fecha, 112)"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("Convert(varchar(10), A.Factura_Fecha, 112)"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))

            ' Grouping by the format-103 text makes each calendar day one group, whatever the time
            ' of the sale.
            .GroupBy("", "Convert(varchar(10), A.Factura_Fecha, 103)")
            .GroupBy("F", "Articulo_Id")
            ' Both the code and the id are grouped because the Codigo_Articulo case reads both
            ' columns.
            .GroupBy("F", "Articulo_Codigo_Principal")
            .GroupBy("A", "Factura_Origen")
            .GroupBy("F", "Articulo_Nombre")
            .GroupBy("A", "Suc_Id")
            .GroupBy("C", "Suc_Nombre")
            .GroupBy("D", "Zona_Id")
            .GroupBy("D", "Zona_Nombre")
            .GroupBy("E", "Nivel3_Id")
            .GroupBy("E", "Nivel3_Nombre")
            .GroupBy("F", "Depto_Id")
            .GroupBy("I", "Depto_Nombre")
            .GroupBy("F", "Casa_Id")
            .GroupBy("J", "Casa_Nombre")
            .GroupBy("F", "Marca_Id")
            .GroupBy("K", "Marca_Nombre")
            .GroupBy("F", "Categoria_Id")
            .GroupBy("L", "Categoria_Nombre")
            .GroupBy("F", "SubCategoria_Id")
            .GroupBy("M", "SubCategoria_Nombre")
            .GroupBy("F", "SubCategoria2_Id")
            .GroupBy("N", "SubCategoria2_Nombre")
            .GroupBy("F", "SubCategoria3_Id")
            .GroupBy("O", "SubCategoria3_Nombre")
            .GroupBy("F", "SubCategoria4_Id")
            .GroupBy("P", "SubCategoria4_Nombre")
            .GroupBy("F", "Tipo_Articulo_id")
            .GroupBy("Q", "Tipo_Articulo_Nombre")

            ' The outer query is grouped, so the raw date cannot be ordered on directly. Min
            ' returns the real date of each day group. Ordering by the dd/mm/yyyy text would
            ' instead put 02/03 before 15/01.
            .OrdenBy("", "Min(A.Factura_Fecha)", TipoOrden.Ascendente)
            .OrdenBy("D", "Zona_Id", TipoOrden.Ascendente)
            .OrdenBy("A", "Suc_Id", TipoOrden.Ascendente)
            .OrdenBy("F", "Categoria_Id", TipoOrden.Ascendente)
            .OrdenBy("F", "SubCategoria_Id", TipoOrden.Ascendente)
            .OrdenBy("F", "SubCategoria2_Id", TipoOrden.Ascendente)
            .OrdenBy("F", "SubCategoria3_Id", TipoOrden.Ascendente)
            .OrdenBy("F", "SubCategoria4_Id", TipoOrden.Ascendente)
            .OrdenBy("F", "Articulo_Id", TipoOrden.Ascendente)
        End With
    End Sub

    ''' <summary>
    ''' Receives the query result. A null table adds nothing to _Datos, and no exception is raised.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(Dt As System.Data.DataTable)


        ' Calling this twice on the same _Datos would add a second table with the same name, which
        ' DataSet rejects.
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub


    ''' <summary>
    ''' Returns a copy of the result named "VentaXCategoria". The caller's table is renamed as well.
    ''' </summary>
    Private Function GenerarEncabezado(Dt As Data.DataTable) As Data.DataTable
        Dim Dtencabezado As New Data.DataTable

        Dt.TableName = "VentaXCategoria"

        ' Copy yields a table with the same schema and rows that belongs to no DataSet, so
        ' Tables.Add accepts it even if Dt already belongs to one.
        Dtencabezado = Dt.Copy()

        ' The copy is named explicitly as well. This is the name under which LlenarDataSet places
        ' it in _Datos.
        Dtencabezado.TableName = "VentaXCategoria"

        Return Dtencabezado

    End Function
End Class
