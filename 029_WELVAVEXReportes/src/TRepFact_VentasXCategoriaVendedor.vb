' Builds a sales report of invoice lines by product category and seller, and hands the result to
' the base report as a table named "VentaXCategoria". Generar_Query first builds an inner query
' that joins invoice headers to their detail lines, limited to the chosen company, branches and
' date range. It then wraps that query as alias A and left-joins branch, zone, region, product,
' main supplier, the product hierarchy and seller, adding computed sales, cost, profit and margin
' columns. LlenarDataSet takes the DataTable it is given and adds a renamed copy of it to _Datos.
' Both methods work through members inherited from TReporteBase: _Param, _Transaccion, _Query and
' _Datos.
#Region "Option / Import"
Option Explicit On
Option Strict On
Option Infer Off

Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
#End Region

''' <summary>
''' Filling _Query and _Datos is all this class does; running the query is left to TReporteBase.
''' </summary>
Public Class TRepFact_VentasXCategoriaVendedor
    Inherits TReporteBase

#Region " Generar Reporte "

    Sub New(pParamRep As TParamRep)
        ' The fixed name "DsReportes" goes to the base along with the report parameters.
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' The query has two levels so that the outer joins and expressions can treat each
    ''' header-plus-detail pair as one row under alias A, instead of naming two source tables.
    ''' </summary>
    Protected Overrides Sub Generar_Query()

        ' The detail is left-joined on all five header keys. A header with no detail lines still
        ' produces one row, with null item, quantity and price columns, and so null computed
        ' amounts.
        Dim FacturaDetalle As New TJoin(TTipoJoin.Left, "Factura_Detalle", "B", True)
        FacturaDetalle.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
        FacturaDetalle.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("B", "TipoDoc_Id"))
        FacturaDetalle.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
        FacturaDetalle.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField("B", "Caja_Id"))
        FacturaDetalle.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Factura_Id"))

        ' The inner query is built on the connection of the current transaction.
        Dim Subq As New TQuery(_Transaccion.Conexion)

        With Subq
            .Selected(New TField("A", "Emp_Id", "Emp_Id"))
            .Selected(New TField("A", "Factura_Fecha", "Factura_Fecha"))
            .Selected(New TField("A", "Factura_Origen", "Factura_Origen"))
            .Selected(New TField("A", "Suc_Id", "Suc_Id"))
            .Selected(New TField("A", "Vendedor_Id", "Vendedor_Id"))
            .Selected(New TField("A", "Factura_Id", "Factura_Id"))
            .Selected(New TField("A", "Factura_Numero_Cai", "Factura_Numero_Cai"))
            ' These aliases are what the outer query reads as A.Articulo_id and A.Detalle_*, so
            ' renaming one here breaks the joins and calculations that use it.
            .Selected(New TField("B", "Articulo_id", "Articulo_id"))
            .Selected(New TField("B", "Detalle_Cantidad", "Detalle_Cantidad"))
            .Selected(New TField("B", "Detalle_Precio_Unitario", "Detalle_Precio_Unitario"))
            .Selected(New TField("B", "Detalle_Descuento_Monto", "Detalle_Descuento_Monto"))
            .Selected(New TField("B", "Detalle_Costo_Unitario", "Detalle_Costo_Unitario"))
            .From(New TFrom("factura_encabezado", "A", True))
            .From(FacturaDetalle)

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' Style 112 turns the date into eight-digit year-month-day text, so string comparison
            ' follows calendar order and any time of day is dropped. Fecha_Inicio and Fecha_Fin
            ' must be passed in that same text format.
            .Where(New TField("Convert(varchar(10), A.Factura_Fecha, 112)"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("Convert(varchar(10), A.Factura_Fecha, 112)"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
        End With


        'Join con Sucursal
        Dim Sucursal As New TJoin(TTipoJoin.Left, "Sucursal", "C", True)
        ' The branch is matched on company and branch of the invoice. The zone and region joins
        ' below hang off C, so when the branch is missing they also come back null.
        Sucursal.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
        Sucursal.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))

        'Join con Zona
        Dim Zona As New TJoin(TTipoJoin.Left, "Zona", "D", True)
        Zona.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
        Zona.Where(New TField("C", "Zona_Id"), OperadoresFiltros.Igual, New TField("D", "Zona_Id"))

        'Join con Nivel3
        Dim Nivel3 As New TJoin(TTipoJoin.Left, "Nivel3", "E", True)
        ' A region row must match all three level keys stored on the branch, not just Nivel3_Id.
        Nivel3.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
        Nivel3.Where(New TField("C", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("E", "Nivel3_Id"))
        Nivel3.Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("E", "Nivel2_Id"))
        Nivel3.Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("E", "Nivel1_Id"))

        'Join con Articulo
        Dim Articulo As New TJoin(TTipoJoin.Left, "Articulo", "F", True)
        ' The product is matched on the item id of each detail line. Every join from F onward
        ' (supplier, department, brand, categories, type) is null when this one finds nothing.
        Articulo.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
        Articulo.Where(New TField("A", "articulo_id"), OperadoresFiltros.Igual, New TField("F", "articulo_id"))

        'Join con Articulo_X_Proveedor
        Dim ArticuloXProveedor As New TJoin(TTipoJoin.Left, "articulo_X_proveedor", "G", True)

        ArticuloXProveedor.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
        ArticuloXProveedor.Where(New TField("F", "articulo_id"), OperadoresFiltros.Igual, New TField("G", "articulo_id"))
        ' The prov_principal = 1 test sits inside the join, not in WHERE, so products without a
        ' main supplier keep their row with null supplier columns.
        ArticuloXProveedor.Where(New TField("G", "prov_principal"), OperadoresFiltros.Igual, New TValue(1))

        'Join con Proveedor
        Dim Proveedor As New TJoin(TTipoJoin.Left, "Proveedor", "H", True)
        Proveedor.Where(New TField("G", "Emp_Id"), OperadoresFiltros.Igual, New TField("H", "Emp_Id"))
        Proveedor.Where(New TField("G", "Prov_Id"), OperadoresFiltros.Igual, New TField("H", "Prov_Id"))

        'Join con Departamento
        Dim Departamento As New TJoin(TTipoJoin.Left, "Departamento", "I", True)
        Departamento.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("I", "Emp_Id"))
        Departamento.Where(New TField("F", "Depto_Id"), OperadoresFiltros.Igual, New TField("I", "Depto_Id"))

        'Join con Casa
        Dim Casa As New TJoin(TTipoJoin.Left, "Casa", "J", True)
        Casa.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("J", "Emp_Id"))
        Casa.Where(New TField("F", "Casa_Id"), OperadoresFiltros.Igual, New TField("J", "Casa_Id"))

        'Join con Marca
        Dim Marca As New TJoin(TTipoJoin.Left, "Marca", "K", True)
        Marca.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("K", "Emp_Id"))
        Marca.Where(New TField("F", "Marca_Id"), OperadoresFiltros.Igual, New TField("K", "Marca_Id"))

        'Join con Categoria_Articulo
        Dim CategoriaArticulo As New TJoin(TTipoJoin.Left, "Categoria_Articulo", "L", True)
        ' Each deeper category level is matched on its own id plus every parent id, so a
        ' subcategory id only counts within its own parent chain.
        CategoriaArticulo.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("L", "Emp_Id"))
        CategoriaArticulo.Where(New TField("F", "Categoria_Id"), OperadoresFiltros.Igual, New TField("L", "Categoria_Id"))

        'Join con SubCategoria_Articulo
        Dim SubCategoriaArticulo As New TJoin(TTipoJoin.Left, "SubCategoria_Articulo", "M", True)
        SubCategoriaArticulo.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("M", "Emp_Id"))
        SubCategoriaArticulo.Where(New TField("F", "Categoria_Id"), OperadoresFiltros.Igual, New TField("M", "Categoria_Id"))
        SubCategoriaArticulo.Where(New TField("F", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("M", "SubCategoria_Id"))

        'Join con SubCategoria2_Articulo
        Dim SubCategoria2Articulo As New TJoin(TTipoJoin.Left, "SubCategoria2_Articulo", "N", True)
        SubCategoria2Articulo.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("N", "Emp_Id"))
        SubCategoria2Articulo.Where(New TField("F", "Categoria_Id"), OperadoresFiltros.Igual, New TField("N", "Categoria_Id"))
        SubCategoria2Articulo.Where(New TField("F", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("N", "SubCategoria_Id"))
        SubCategoria2Articulo.Where(New TField("F", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("N", "SubCategoria2_Id"))

        'Join con SubCategoria3_Articulo
        Dim SubCategoria3Articulo As New TJoin(TTipoJoin.Left, "SubCategoria3_Articulo", "O", True)
        SubCategoria3Articulo.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("O", "Emp_Id"))
        SubCategoria3Articulo.Where(New TField("F", "Categoria_Id"), OperadoresFiltros.Igual, New TField("O", "Categoria_Id"))
        SubCategoria3Articulo.Where(New TField("F", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("O", "SubCategoria_Id"))
        SubCategoria3Articulo.Where(New TField("F", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("O", "SubCategoria2_Id"))
        SubCategoria3Articulo.Where(New TField("F", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("O", "SubCategoria3_Id"))

        'Join con Subcategoria4_Articulo
        Dim SubCategoria4Articulo As New TJoin(TTipoJoin.Left, "SubCategoria4_Articulo", "P", True)
        SubCategoria4Articulo.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
        SubCategoria4Articulo.Where(New TField("F", "Categoria_Id"), OperadoresFiltros.Igual, New TField("P", "Categoria_Id"))
        SubCategoria4Articulo.Where(New TField("F", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("P", "SubCategoria_Id"))
        SubCategoria4Articulo.Where(New TField("F", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("P", "SubCategoria2_Id"))
        SubCategoria4Articulo.Where(New TField("F", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("P", "SubCategoria3_Id"))
        SubCategoria4Articulo.Where(New TField("F", "SubCategoria4_Id"), OperadoresFiltros.Igual, New TField("P", "SubCategoria4_Id"))

        'Join con Tipo_Articulo
        Dim TipoArticulo As New TJoin(TTipoJoin.Left, "Tipo_Articulo", "Q", True)
        TipoArticulo.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("Q", "Emp_Id"))
        TipoArticulo.Where(New TField("F", "Tipo_Articulo_Id"), OperadoresFiltros.Igual, New TField("Q", "Tipo_Articulo_Id"))

        'Join con Vendedor
        Dim Vendedor As New TJoin(TTipoJoin.Left, "Vendedor", "R", True)
        Vendedor.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("R", "Emp_Id"))
        Vendedor.Where(New TField("A", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("R", "Vendedor_Id"))

        'Caso Proveedor
        Dim CasoProveedor As New TCase(New TIsNull(New TField("H", "Prov_Nombre"), New TValue("")), New TField("H", "Prov_Nombre"), "Proveedor")

        'Caso Codigo Principal
        Dim CasoCodPrincipal As New TCase(New TIsNull(New TField("F", "Articulo_Codigo_Principal"), New TField("F", "Articulo_Id")), New TField("F", "Articulo_Id"), "'ID Artículo'")
        CasoCodPrincipal.AddWhen(New TField("F", "Articulo_Codigo_Principal"), New TField("F", "Articulo_Codigo_Principal"))

        'Campos Calculados
        Dim VentaTotal As New TExpOperation(New TField("A.Detalle_Cantidad"), OperacionExp.Mult, New TExpOperation(New TField("A.Detalle_Precio_Unitario"), OperacionExp.Resta, New TField("A.Detalle_Descuento_Monto")), "'Venta Total'")
        ' Cost is quantity × unit cost. For example, 3 × 6 = 18, giving a profit of 24 − 18 = 6 on
        ' the next line.
        Dim CostoTotal As New TExpOperation(New TField("A.Detalle_Cantidad"), OperacionExp.Mult, New TField("A.Detalle_Costo_Unitario"), "'Costo Total'")
        Dim Ganancia As New TExpOperation(VentaTotal, OperacionExp.Resta, CostoTotal, "Ganancia")

        ' The divisor, qty×price − qty×discount, equals the sales total. NULLIF turns zero into
        ' null and ISNULL then substitutes 1, so a zero-sales line divides by 1 instead of
        ' failing. With the numbers above: 6 / 24 = 0.25.
        Dim Margen As New TExpOperation(Ganancia, OperacionExp.Div, New TField(" ISNULL( NULLIF( (( A.Detalle_Cantidad * A.Detalle_Precio_Unitario)   - ( A.Detalle_Cantidad * A.Detalle_Descuento_Monto)  ),0),1)"))
        ' Only this scaled expression is selected. For example, 0.25 × 100 gives 25 in "% Margen".
        Dim RMargen As New TExpOperation(Margen, OperacionExp.Mult, New TValue(100), "'% Margen'")

        'Caso Canal
        Dim Canal As New TCase(New TField("A", "Factura_Origen"), New TValue(""), "Canal")

        ' The origin codes FA, EX and PU map to channel names. Any other code, or a null origin,
        ' falls to the empty-string default.
        Canal.AddWhen(New TValue("FA"), New TValue("Farmacia"))
        Canal.AddWhen(New TValue("EX"), New TValue("Domicilio"))
        Canal.AddWhen(New TValue("PU"), New TValue("Tienda"))

        With _Query
            ' Style 103 gives day/month/year text for display. Ordering still uses the raw
            ' A.factura_fecha, so rows sort by date rather than by this text.
            .Selected(New TField("", "Convert(varchar(10), A.Factura_Fecha, 103)", "Fecha"))
            .Selected(Canal)
            .Selected(New TField("A", "Suc_Id", "'ID Sucursal'"))
            .Selected(New TField("C", "Suc_Nombre", "Sucursal"))
            .Selected(New TField("D", "Zona_Nombre", "Zona"))
            .Selected(New TField("E", "Nivel3_Nombre"))
            .Selected(New TField("A", "Vendedor_Id", "'ID Vendedor'"))
            ' Seller name and both surnames are joined with SQL +, so a null in any part, or a
            ' missing seller row, makes the whole Vendedor value null.
            .Selected(New TField("", "R.Vendedor_Nombre+' '+R.Vendedor_Apellido1+' '+R.Vendedor_Apellido2", "Vendedor"))
            ' ISNULL shows an empty string instead of null when no main supplier was joined.
            .Selected(New TIsNull(New TField("H", "Prov_Id"), New TValue(""), "'ID Proveedor Principal'"))
            .Selected(New TIsNull(New TField("H", "Prov_Nombre"), New TValue(""), "'Proveedor Principal'"))
            .Selected(New TField("A", "Factura_Numero_Cai", "Referencia"))
            .Selected(CasoCodPrincipal)
            .Selected(New TField("F", "Articulo_Nombre", "Artículo"))
            .Selected(New TField("F", "Depto_Id", "'ID Departamento'"))
            .Selected(New TField("I", "Depto_Nombre", "Departamento"))
            .Selected(New TField("F", "Casa_Id", "'ID Casa'"))
            .Selected(New TField("J", "Casa_Nombre", "Casa"))
            .Selected(New TField("F", "Marca_Id", "'ID Marca'"))
            .Selected(New TField("K", "Marca_Nombre", "Marca"))
            .Selected(New TField("F", "Categoria_Id", "'ID Categoría'"))
            .Selected(New TField("L", "Categoria_Nombre", "Categoría"))
            .Selected(New TField("F", "SubCategoria_Id", "'ID SubCategoría 1'"))
            .Selected(New TField("M", "SubCategoria_Nombre", "'SubCategoría 1'"))
            .Selected(New TField("F", "SubCategoria2_Id", "'ID SubCategoría 2'"))
            .Selected(New TField("N", "SubCategoria2_Nombre", "'SubCategoría 2'"))
            .Selected(New TField("F", "SubCategoria3_Id", "'ID SubCategoría 3'"))
            .Selected(New TField("O", "SubCategoria3_Nombre", "'SubCategoría 3'"))
            .Selected(New TField("F", "SubCategoria4_Id", "'ID SubCategoría 4'"))
            .Selected(New TField("P", "SubCategoria4_Nombre", "'SubCategoría 4'"))
            .Selected(New TField("F", "Tipo_Articulo_id", "'ID Tipo Artículo'"))
            .Selected(New TField("Q", "Tipo_Articulo_Nombre", "'Tipo Artículo'"))
            .Selected(New TField("A", "Detalle_Cantidad", "'Venta en Unidades'"))
            .Selected(VentaTotal)
            .Selected(CostoTotal)
            .Selected(Ganancia)
            .Selected(RMargen)
            .From(New TFrom(Subq, "A"))
            .From(Sucursal)
            .From(Zona)
            .From(Nivel3)

            .From(Articulo)
            .From(ArticuloXProveedor)
            .From(Proveedor)

            .From(Departamento)
            .From(Casa)
            .From(Marca)
            .From(CategoriaArticulo)
            .From(SubCategoriaArticulo)
            .From(SubCategoria2Articulo)
            .From(SubCategoria3Articulo)
            .From(SubCategoria4Articulo)
            .From(TipoArticulo)
            .From(Vendedor)

            ' The company and date conditions repeat those of the inner query. A row has to pass
            ' both levels.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            ' Casa, Marca, CategoriaNiveles and TipoArticulos are always applied as IN sets. A row
            ' whose product or fourth-level subcategory did not join has null in these columns and
            ' fails IN, so it drops out despite the left joins.
            .Where(New TField("F", "Casa_Id"), OperadoresFiltros.En, New TConjunto(_Param.Casas))
            .Where(New TField("F", "Marca_Id"), OperadoresFiltros.En, New TConjunto(_Param.Marcas))
            ' Category selection is tested on the Consecutivo column of the fourth-level
            ' subcategory row, not on the category ids in F.
            .Where(New TField("P", "Consecutivo"), OperadoresFiltros.En, New TConjunto(_Param.CategoriaNiveles))
            .Where(New TField("F", "Tipo_Articulo_id"), OperadoresFiltros.En, New TConjunto(_Param.TipoArticulos))
            .Where(New TField("Convert(varchar(10), A.Factura_Fecha, 112)"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("Convert(varchar(10), A.Factura_Fecha, 112)"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            ' Articulos is the only optional filter: when it is null or empty, every article
            ' passing the other conditions is kept.
            If Not String.IsNullOrEmpty(_Param.Articulos) Then
                .Where(New TField("F", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If

            ' Rows are ordered by date, then zone name, branch, the category ids from top level
            ' down to level four, and finally article id.
            .OrdenBy("A", "factura_fecha", TipoOrden.Ascendente)
            .OrdenBy("D", "Zona_Nombre", TipoOrden.Ascendente)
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
    ''' When Dt is Nothing, no table is added and _Datos stays as it was.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(Dt As DataTable)

        'Tabla Grilla
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If

    End Sub

    'Genera Tabla con los Datos de la Grilla
    Private Function GenerarEncabezado(Dt As DataTable) As DataTable

        Dim DtEncabezado As New DataTable

        ' This renames the caller's own table as well as the copy made below.
        Dt.TableName = "VentaXCategoria"

        ' Copy takes both schema and rows into a separate table. A DataTable can belong to only
        ' one DataSet, and the copy is what lets it go into _Datos regardless of where Dt lives.
        DtEncabezado = Dt.Copy
        DtEncabezado.TableName = "VentaXCategoria"


        ' The caller receives the copy, which is already named "VentaXCategoria" to match the
        ' report data.
        Return DtEncabezado

    End Function

#End Region

End Class
