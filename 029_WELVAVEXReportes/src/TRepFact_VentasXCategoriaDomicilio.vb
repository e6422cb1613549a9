' Builds the SQL for a sales report on invoice lines of the express and AKI origins, broken down
' by branch, zone, house, client type, call-center user and a five-level article category tree.
' Generar_Query first composes an inner query over invoice headers, their detail lines and any
' matching return record, filtered by company, branches and date range. It then wraps that query
' as alias A and joins branch, article, client, express-order, user and category tables around it.
' The Utiliza_Marcas_Comerciales parameter decides, while the query is built, whether a
' trade-brand join and column are added. Generar_Query only fills the inherited _Query, and
' LlenarDataSet only receives an already filled table, which it stores as a renamed copy in
' _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepFact_VentasXCategoriaDomicilio
    Inherits TReporteBase

    ''' <summary>
    ''' Nothing is stored here: the parameters and the fixed name "DsReportes" go to TReporteBase,
    ''' and _Param, _Transaccion, _Query and _Datos used below are not declared in this class.
    ''' </summary>
    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
    ''' <summary>
    ''' All join objects are built first and attached to _Query later in a fixed order, because
    ''' several joins refer to aliases introduced by earlier ones: D and E use C, G and M through Q
    ''' use F, K and K2 use J, and L and L2 use K and K2.
    ''' </summary>
    Protected Overrides Sub Generar_Query()
        Dim Params As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)
        ' Only the exact value SI turns on the trade-brand join R. Any other value leaves R out
        ' and emits an empty brand column instead.
        Dim SucEsMarcaComercial As Boolean = IIf(Params.ParametroValor("Utiliza_Marcas_Comerciales") = "SI", True, False)
        Dim j3 As TJoin
        Dim In_OrigenesNoDomicilio As String = "EX,PU"

        ' Detail lines are matched on all five header keys. As a left join it keeps headers
        ' without lines, whose detail columns then come back null.
        Dim jVtaEnc As New TJoin(TTipoJoin.Left, "factura_detalle", "B", True)
        With jVtaEnc
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("B", "TipoDoc_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField("B", "Caja_Id"))
            .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Factura_Id"))
        End With
        ' A header whose Factura_Id equals a Devolucion_Id with the same company, type, branch and
        ' register is a return. Its C row carries the keys of the invoice it returns.
        Dim JDevolucion As New TJoin(TTipoJoin.Left, "Factura_Devolucion", "C", True)
        With JDevolucion
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("C", "TipoDoc_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField("C", "Caja_Id"))
            .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("C", "Devolucion_Id"))
        End With

        'Encabezado
        Dim QueryEncabezado As TQuery
        ' The inner query yields one row per header and detail line, and exposes B's detail
        ' columns under their own names so the outer query can read them as A columns.
        QueryEncabezado = New TQuery(_Transaccion.Conexion)
        With QueryEncabezado
            .Selected(New TField("A", "Emp_Id", "Emp_Id"))
            .Selected(New TField("A", "Factura_Fecha", "Factura_Fecha"))
            .Selected(New TField("A", "Factura_Origen", "Factura_Origen"))
            .Selected(New TField("A", "Suc_Id", "Suc_Id"))
            .Selected(New TField("A", "TipoDoc_id", "TipoDoc_id"))
            .Selected(New TField("A", "Caja_Id", "Caja_Id"))
            .Selected(New TField("A", "Cierre_Id", "Cierre_Id"))
            .Selected(New TField("A", "Cliente_Id", "Cliente_Id"))
            .Selected(New TField("A", "Factura_Id", "Factura_Id"))
            .Selected(New TField("A", "Vendedor_Id", "Vendedor_Id"))
            .Selected(New TField("A", "Factura_Vendedor", "Factura_Vendedor"))
            .Selected(New TField("A", "Factura_Numero_Cai", "Factura_Numero_Cai"))
            .Selected(New TField("A", "Marca_Comercial_Id", "Marca_Comercial_Id"))

            .Selected(New TField("B", "Articulo_id", "Articulo_id"))
            .Selected(New TField("B", "Detalle_Cantidad", "Detalle_Cantidad"))
            .Selected(New TField("B", "Detalle_Precio_Unitario", "Detalle_Precio_Unitario"))
            .Selected(New TField("B", "Detalle_Descuento_Monto", "Detalle_Descuento_Monto"))
            .Selected(New TField("B", "Detalle_Costo_Unitario", "Detalle_Costo_Unitario"))

            ' These four columns point each row at the invoice it belongs to. For example, return
            ' 500 whose C row points to invoice 120 gives Factura_Id_Factura 120, and invoice 120
            ' itself, having no C row, also gives 120, so the later J join matches both to the
            ' same express record.
            .Selected(New TField("", "case when C.Suc_Factura is null then A.Suc_Id else C.Suc_Factura end", "Suc_Id_Factura"))
            .Selected(New TField("", "case when C.TipoDoc_Factura is null then A.TipoDoc_id else C.TipoDoc_Factura end", "TipoDoc_Id_Factura"))
            .Selected(New TField("", "case when C.Caja_Factura is null then A.Caja_Id else C.Caja_Factura end", "Caja_Id_Factura"))
            .Selected(New TField("", "case when C.Factura_Id is null then A.Factura_Id else C.Factura_Id end", "Factura_Id_Factura"))

            .From(New TFrom("Factura_Encabezado", "A", True))
            .From(jVtaEnc)
            .From(JDevolucion)
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' Style 112 turns the date into yyyymmdd text without time, so filtering is by whole
            ' day. The upper bound is the day after Fecha_Fin with a strict less-than, so every
            ' sale made on Fecha_Fin itself is included.
            .Where(New TField("Convert(varchar(10), A.Factura_Fecha, 112)"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("Convert(varchar(10), A.Factura_Fecha, 112)"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
        End With

        'Sucursal y zona
        Dim jOutSuc As New TJoin(TTipoJoin.Left, "Sucursal", "C", True)
        With jOutSuc
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
        End With

        ' Zone and level-3 area hang off the branch row C, not off the invoice. Nivel3 is matched
        ' on all three level ids, because a level-3 id is only meaningful under its level-1 and
        ' level-2 parents.
        Dim jOutZona As New TJoin(TTipoJoin.Left, "Zona", "D", True)
        With jOutZona
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            .Where(New TField("C", "Zona_Id"), OperadoresFiltros.Igual, New TField("D", "Zona_Id"))
        End With
        Dim jOutSubZona As New TJoin(TTipoJoin.Left, "Nivel3", "E", True)
        With jOutSubZona
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            .Where(New TField("C", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("E", "Nivel3_Id"))
            .Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("E", "Nivel2_Id"))
            .Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("E", "Nivel1_Id"))
        End With

        'Casa
        Dim jOutCasa As New TJoin(TTipoJoin.Left, "Articulo", "F", True)
        ' A.articulo_id is the detail line's article that the inner query took from B.
        With jOutCasa
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            .Where(New TField("A", "articulo_id"), OperadoresFiltros.Igual, New TField("F", "articulo_id"))
        End With
        Dim jOutC As New TJoin(TTipoJoin.Left, "Casa", "G", True)
        With jOutC
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
            .Where(New TField("F", "Casa_Id"), OperadoresFiltros.Igual, New TField("G", "Casa_Id"))
        End With

        'Cliente
        Dim jOutCliente As New TJoin(TTipoJoin.Inner, "Cliente", "H", True)
        With jOutCliente
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("H", "Emp_Id"))
            .Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TField("H", "Cliente_Id"))
        End With
        ' This is declared as a left join, but the Tipo_id filter in the Where clause later
        ' discards rows with no client type, so in practice a match is required.
        Dim jOutTipoCliente As New TJoin(TTipoJoin.Left, "Tipo_Cliente", "I", True)
        With jOutTipoCliente
            .Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TField("I", "Emp_Id"))
            .Where(New TField("H", "Tipo_Id"), OperadoresFiltros.Igual, New TField("I", "Tipo_Id"))
        End With

        'Relacion expreso
        Dim jOutExpEnc As New TJoin(TTipoJoin.Inner, "Exp_Factura_Express", "J", True)
        ' This inner join uses the *_Factura columns, so only lines whose invoice, or the invoice
        ' a return points to, appears in Exp_Factura_Express remain.
        With jOutExpEnc
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("J", "Emp_Id"))
            .Where(New TField("A", "TipoDoc_id_Factura"), OperadoresFiltros.Igual, New TField("J", "TipoDoc_id"))
            .Where(New TField("A", "Suc_Id_Factura"), OperadoresFiltros.Igual, New TField("J", "Suc_Id"))
            .Where(New TField("A", "Caja_Id_Factura"), OperadoresFiltros.Igual, New TField("J", "Caja_Id"))
            .Where(New TField("A", "Factura_Id_Factura"), OperadoresFiltros.Igual, New TField("J", "Factura_Id"))
        End With

        ' K and K2 are both inner joins on the same order keys taken from J, so a row survives
        ' only if its order exists in both Exp_Orden_Encabezado and Exp_Orden_Encabezado_Par.
        Dim jOutExpOrdenEnc As New TJoin(TTipoJoin.Inner, "Exp_Orden_Encabezado", "K", True)
        With jOutExpOrdenEnc
            .Where(New TField("J", "Emp_Id"), OperadoresFiltros.Igual, New TField("K", "Emp_Id"))
            .Where(New TField("J", "CC_Id"), OperadoresFiltros.Igual, New TField("K", "CC_Id"))
            .Where(New TField("J", "Orden_Id"), OperadoresFiltros.Igual, New TField("K", "Orden_Id"))
        End With

        Dim jOutExpOrdenEnc_Par As New TJoin(TTipoJoin.Inner, "Exp_Orden_Encabezado_Par", "K2", True)
        With jOutExpOrdenEnc_Par
            .Where(New TField("J", "Emp_Id"), OperadoresFiltros.Igual, New TField("K2", "Emp_Id"))
            .Where(New TField("J", "CC_Id"), OperadoresFiltros.Igual, New TField("K2", "CC_Id"))
            .Where(New TField("J", "Orden_Id"), OperadoresFiltros.Igual, New TField("K2", "Orden_Id"))
        End With

        ' Users are matched by login against each order table's registering user. L and L2 are
        ' separate aliases of Seg_Usuario so that both orders' users can be read in the same row.
        Dim jOutUsuarioVendedor As New TJoin(TTipoJoin.Inner, "Seg_Usuario", "L", True)
        With jOutUsuarioVendedor
            .Where(New TField("K", "orden_usuario_registro"), OperadoresFiltros.Igual, New TField("L", "Usuario_Login"))
        End With

        Dim jOutUsuarioVendedor2 As New TJoin(TTipoJoin.Inner, "Seg_Usuario", "L2", True)
        With jOutUsuarioVendedor2
            .Where(New TField("K2", "orden_usuario_registro"), OperadoresFiltros.Igual, New TField("L2", "Usuario_Login"))
        End With

        'Tablas SubNiveles
        Dim jCategoria As New TJoin(TTipoJoin.Left, "Categoria_Articulo", "M", True)
        ' Each category level is matched on the article's whole key path from Categoria_Id down. A
        ' level id alone is not unique, since it repeats under different parents.
        With jCategoria
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("M", "Emp_Id"))
            .Where(New TField("F", "Categoria_Id"), OperadoresFiltros.Igual, New TField("M", "Categoria_Id"))
        End With
        Dim jSubCategoria1 As New TJoin(TTipoJoin.Left, "SubCategoria_Articulo", "N", True)
        With jSubCategoria1
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("N", "Emp_Id"))
            .Where(New TField("F", "Categoria_Id"), OperadoresFiltros.Igual, New TField("N", "Categoria_Id"))
            .Where(New TField("F", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("N", "SubCategoria_Id"))
        End With
        Dim jSubCategoria2 As New TJoin(TTipoJoin.Left, "SubCategoria2_Articulo", "O", True)
        With jSubCategoria2
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("O", "Emp_Id"))
            .Where(New TField("F", "Categoria_Id"), OperadoresFiltros.Igual, New TField("O", "Categoria_Id"))
            .Where(New TField("F", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("O", "SubCategoria_Id"))
            .Where(New TField("F", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("O", "SubCategoria2_Id"))
        End With
        Dim jSubCategoria3 As New TJoin(TTipoJoin.Left, "SubCategoria3_Articulo", "P", True)
        With jSubCategoria3
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
            .Where(New TField("F", "Categoria_Id"), OperadoresFiltros.Igual, New TField("P", "Categoria_Id"))
            .Where(New TField("F", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("P", "SubCategoria_Id"))
            .Where(New TField("F", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("P", "SubCategoria2_Id"))
            .Where(New TField("F", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("P", "SubCategoria3_Id"))

        End With
        ' Q, the deepest level, also supplies Consecutivo, which the CategoriaNiveles filter
        ' checks. Rows with no level-4 match are therefore dropped by that filter.
        Dim jSubCategoria4 As New TJoin(TTipoJoin.Left, "SubCategoria4_Articulo", "Q", True)
        With jSubCategoria4
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("Q", "Emp_Id"))
            .Where(New TField("F", "Categoria_Id"), OperadoresFiltros.Igual, New TField("Q", "Categoria_Id"))
            .Where(New TField("F", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("Q", "SubCategoria_Id"))
            .Where(New TField("F", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("Q", "SubCategoria2_Id"))
            .Where(New TField("F", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("Q", "SubCategoria3_Id"))
            .Where(New TField("F", "SubCategoria4_Id"), OperadoresFiltros.Igual, New TField("Q", "SubCategoria4_Id"))
        End With

        If SucEsMarcaComercial Then
            ' j3 is only created here. It is attached to the From clause, together with its
            ' GroupBy, at the end of the select block under the same condition.
            j3 = New TJoin(TTipoJoin.Inner, "Marca_Comercial", "R", True)
            With j3
                .Where(New TField("A", "Marca_Comercial_Id"), OperadoresFiltros.Igual, New TField("R", "Marca_Comercial_Id"))
            End With
        End If

        'Casos
        Dim cCodInterno As New TCase(New TIsNull(New TField("F", "Articulo_Codigo_Principal"), New TField("F", "Articulo_Id")), New TField("F", "Articulo_Id"), "'ID Artículo'")
        cCodInterno.AddWhen(New TField("F", "Articulo_Codigo_Principal"), New TField("F", "Articulo_Codigo_Principal"))
        Dim ExpVentaTotal = New TExpOperation(New TField("A", "Detalle_Cantidad"), OperacionExp.Mult, New TField("A", "Detalle_Precio_Unitario"))
        ' The amount columns chain as follows. Take cantidad 2, precio 10, descuento 1 and costo
        ' 6: the net unit price is 9, Venta Total is 2×9=18, Costo Total is 2×6=12, and Ganancia
        ' is 18−12=6.
        Dim ExpPrecioNeto = New TExpOperation(New TField("A", "Detalle_Precio_Unitario"), OperacionExp.RESTA, New TField("A", "Detalle_Descuento_Monto"), "'Precio Unitario'")
        Dim ExpPrecioBruto = New TExpOperation(New TField("A", "Detalle_Cantidad"), OperacionExp.Mult, ExpPrecioNeto, "'Venta Total'")
        Dim ExpCosto = New TExpOperation(New TField("A", "Detalle_Cantidad"), OperacionExp.Mult, New TField("A", "Detalle_Costo_Unitario"), "'Costo Total'")
        Dim ExpTotal_Ganancia = New TExpOperation(ExpPrecioBruto, OperacionExp.RESTA, ExpCosto, "Ganancia")
        Dim ExpPrecio = New TExpOperation(ExpTotal_Ganancia, OperacionExp.Div, ExpPrecioBruto)
        Dim ExpMargen = New TExpOperation(ExpPrecio, OperacionExp.Mult, New TValue(100), "'% Margen'")

        ' Factura_Origen is mapped to a channel label, and any code not listed falls to an empty
        ' string.
        Dim c1 As New TCase(New TField("A", "Factura_Origen"), New TValue(""), "Canal")
        c1.AddWhen(New TValue("FA"), New TValue("Farmacia"))
        c1.AddWhen(New TValue("EX"), New TValue("Ventas Express"))
        c1.AddWhen(New TValue("PU"), New TValue("Ventas AKI"))
        ' An empty child code is labelled PADRE and every other value HIJO. Under CASE comparison
        ' a null code does not equal the empty string, so it also gives HIJO.
        Dim cItem As New TCase(New TField("F", "Articulo_Codigo_Hijo"), New TValue("HIJO"), "'Tipo Item'")
        cItem.AddWhen(New TValue(""), New TValue("PADRE"))
        ' No aggregate is selected. Every plain column and expression here must reappear in
        ' GroupBy, with the identical text where raw SQL is used.
        With _Query
            ' Style 103 gives dd/mm/yyyy text for display. The GroupBy repeats this exact
            ' expression, so changing one requires changing the other.
            .Selected(New TField("Convert(varchar(10), A.Factura_Fecha, 103) as 'Fecha'"))
            .Selected(c1)
            .Selected(New TField("A", "Suc_Id", "'ID Sucursal'"))
            .Selected(New TField("C", "Suc_Nombre", "Sucursal"))
            .Selected(New TField("D", "Zona_Id", "'ID Zona'"))
            .Selected(New TField("D", "Zona_Nombre", "Zona"))
            .Selected(New TField("E", "Nivel3_Id", "Nivel3_Id"))
            .Selected(New TField("E", "Nivel3_Nombre", "Nivel3_Nombre"))
            .Selected(New TField("F", "Casa_Id", "'ID Casa'"))
            .Selected(New TField("G", "Casa_Nombre", "'Casa'"))
            .Selected(New TField("I", "Tipo_Id", "'ID Tipo Cliente'"))
            .Selected(New TField("I", "Tipo_Nombre", "'Tipo Cliente'"))
            .Selected(New TField("F", "Categoria_Id", "'ID Categoría'"))
            .Selected(New TField("M", "Categoria_Nombre", "'Categoría'"))
            .Selected(New TField("F", "SubCategoria_Id", "'ID SubCategoría 1'"))
            .Selected(New TField("N", "SubCategoria_Nombre", "'SubCategoría 1'"))
            .Selected(New TField("F", "SubCategoria2_Id", "'ID SubCategoría 2'"))
            .Selected(New TField("O", "SubCategoria2_Nombre", "'SubCategoría 2'"))
            .Selected(New TField("F", "SubCategoria3_Id", "'ID SubCategoría 3'"))
            .Selected(New TField("P", "SubCategoria3_Nombre", "'SubCategoría 3'"))
            .Selected(New TField("F", "SubCategoria4_Id", "'ID SubCategoría 4'"))
            .Selected(New TField("Q", "SubCategoria4_Nombre", "'SubCategoría 4'"))
            .Selected(New TField("A", "Vendedor_Id", "'ID Vendedor Farmacia'"))
            .Selected(New TField("A", "Factura_Vendedor", "'Vendedor Farmacia'"))
            ' The login and name of the first order's user are shown, falling back to the second
            ' order's user when the first is null.
            .Selected(New TField("", "isnull(L.Usuario_Login, L2.Usuario_Login)", "'Usuario Call Center'"))
            .Selected(New TField("", "isnull(L.Usuario_Nombre, L2.Usuario_Nombre)", "'Nombre Usuario Call Center'"))
            .Selected(cCodInterno)
            .Selected(New TField("F", "Articulo_Nombre", "'Artículo'"))
            .Selected(cItem)
            .Selected(New TField("A", "Factura_Numero_Cai", "'Referencia'"))
            .Selected(New TField("A", "Detalle_Cantidad", "'Venta en Unidades'"))
            .Selected(ExpPrecioNeto)
            .Selected(ExpPrecioBruto)
            .Selected(New TField("A", "Detalle_Costo_Unitario", "'Costo Unitario'"))
            .Selected(ExpCosto)
            .Selected(ExpTotal_Ganancia)
            ' The margin is written as raw SQL so the divisor can be guarded. With the figures
            ' above it gives 6/18×100≈33.33. When Venta Total is 0 the divisor becomes 1, so the
            ' result is the profit times 100; for example, a cost of 12 gives −1200.
            .Selected(New TField("", " ( ( ( ( A.Detalle_Cantidad * ( A.Detalle_Precio_Unitario - A.Detalle_Descuento_Monto) )  - ( A.Detalle_Cantidad * A.Detalle_Costo_Unitario) )  / case when ( A.Detalle_Cantidad * ( A.Detalle_Precio_Unitario - A.Detalle_Descuento_Monto) )=0 then 1 else ( A.Detalle_Cantidad * ( A.Detalle_Precio_Unitario - A.Detalle_Descuento_Monto) )end )  * 100) '% Margen'"))

            ' Both branches produce a column named Marca Comercial, so the output columns are the
            ' same whichever way the parameter is set.
            If SucEsMarcaComercial Then
                .Selected(New TField("R", "Marca_Nombre", "'Marca Comercial'"))
            Else
                .Selected(New TValue("", "'Marca Comercial'"))
            End If

            ' A null order id is shown as 0. The GroupBy uses the same isnull expression.
            .Selected(New TIsNull(New TField("J", "Orden_Id"), New TValue(0), "Orden_Id"))

            ' The inner query becomes the derived table A, and the joins follow in dependency
            ' order, each one after the aliases it references.
            .From(New TFrom(QueryEncabezado, "A"))
            .From(jOutSuc)
            .From(jOutZona)
            .From(jOutSubZona)
            .From(jOutCasa)
            .From(jOutC)
            .From(jOutCliente)
            .From(jOutTipoCliente)
            .From(jOutExpEnc)
            .From(jOutExpOrdenEnc)
            .From(jOutExpOrdenEnc_Par)
            .From(jOutUsuarioVendedor)
            .From(jOutUsuarioVendedor2)
            .From(jCategoria)
            .From(jSubCategoria1)
            .From(jSubCategoria2)
            .From(jSubCategoria3)
            .From(jSubCategoria4)

            ' The Casa, Consecutivo and Tipo_id filters compare columns of the left-joined tables
            ' F, Q and I. Null never matches an IN list, so these filters also require those joins
            ' to match.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("F", "Casa_Id"), OperadoresFiltros.En, New TConjunto(_Param.Casas))
            .Where(New TField("Q", "Consecutivo"), OperadoresFiltros.En, New TConjunto(_Param.CategoriaNiveles))
            .Where(New TField("I", "Tipo_id"), OperadoresFiltros.En, New TConjunto(_Param.TiposDeCliente))
            ' These add origins EX and PU as alternative conditions on Factura_Origen.
            .WhereOR(New TField("A", "Factura_Origen"), OperadoresFiltros.Igual, New TValue("EX"))
            .WhereOR(New TField("A", "Factura_Origen"), OperadoresFiltros.Igual, New TValue("PU"))

            ' With no aggregates, grouping acts as a distinct. For example, two detail lines of
            ' the same article on the same invoice that match in quantity, price, discount and
            ' cost collapse into one row showing one line's quantity.
            .GroupBy("", "Convert(varchar(10), A.Factura_Fecha, 103)")
            .GroupBy("A", "Factura_Origen")
            .GroupBy("A", "Detalle_Cantidad")
            .GroupBy("A", "Detalle_Descuento_Monto")
            .GroupBy("A", "Detalle_Precio_Unitario")
            .GroupBy("A", "Suc_Id")
            .GroupBy("C", "Suc_Nombre")
            .GroupBy("D", "Zona_Id")
            .GroupBy("D", "Zona_Nombre")
            .GroupBy("E", "Nivel3_Id")
            .GroupBy("E", "Nivel3_Nombre")
            .GroupBy("F", "Casa_Id")
            .GroupBy("G", "Casa_Nombre")
            .GroupBy("I", "Tipo_Id")
            .GroupBy("I", "Tipo_Nombre")
            .GroupBy("F", "Articulo_Id")
            .GroupBy("F", "Articulo_Codigo_Principal")
            .GroupBy("F", "Articulo_Codigo_Hijo")
            .GroupBy("A", "Factura_Origen")
            .GroupBy("F", "Articulo_Nombre")
            .GroupBy("A", "Vendedor_Id")
            .GroupBy("A", "Factura_Vendedor")
            .GroupBy("A", "Factura_Numero_Cai")
            .GroupBy("A", "Detalle_Costo_Unitario")
            .GroupBy("F", "Categoria_Id")
            .GroupBy("M", "Categoria_Nombre")
            .GroupBy("F", "SubCategoria_Id")
            .GroupBy("N", "SubCategoria_Nombre")
            .GroupBy("F", "SubCategoria2_Id")
            .GroupBy("O", "SubCategoria2_Nombre")
            .GroupBy("F", "SubCategoria3_Id")
            .GroupBy("P", "SubCategoria3_Nombre")
            .GroupBy("F", "SubCategoria4_Id")
            .GroupBy("Q", "SubCategoria4_Nombre")
            .GroupBy("I", "Tipo_Id")
            .GroupBy("", "isnull(L.Usuario_Login, L2.Usuario_Login)")
            .GroupBy("", "isnull(L.Usuario_Nombre, L2.Usuario_Nombre)")
            .GroupBy("", "isnull(J.Orden_Id,0)")


            If SucEsMarcaComercial Then
                ' R references only A, so joining it after the category tables is enough.
                ' Marca_Nombre is grouped only here because only then is it selected.
                .From(j3)
                .GroupBy("R", "Marca_Nombre")
            End If
        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        ' A null table leaves _Datos unchanged.
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    ''' <summary>
    ''' A DataTable can belong to only one DataSet, so a copy, which has none, is added to _Datos
    ''' instead of Dt itself. Both tables are named VentaXCategoria.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim DtNuevo As DataTable = New DataTable()
        Dt.TableName = "VentaXCategoria"
        DtNuevo = Dt.Copy
        DtNuevo.TableName = "VentaXCategoria"
        Return DtNuevo
    End Function

End Class
