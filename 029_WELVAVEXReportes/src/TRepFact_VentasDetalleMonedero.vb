' Builds a retail sales-detail report limited to purchases made with a loyalty-wallet card, and
' loads the result into the report's data set. Generar_Query creates two twin queries, one over
' invoices and one over tickets, with the same column list. It joins each header to its detail
' lines and unions the two. The union then becomes the derived table TMP, which the outer query
' joins to branch, zone, article, client, card, plan, seller and category lookups before filtering
' by category level and ordering by date. LlenarDataSet then takes the resulting DataTable and
' adds a renamed copy of it to the inherited data set.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRepFact_VentasDetalleMonedero
    Inherits TReporteBase

    ''' <summary>
    ''' The base class receives the parameter object plus the data-set name "DsReportes"; the
    ''' inherited members _Param, _Transaccion, _Query, _Union and _Datos used below come from it.
    ''' </summary>
    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' Fills the inherited _Union with the invoice and ticket subqueries and then the inherited
    ''' _Query with the outer select. _Union must be filled before the outer query uses it as its
    ''' FROM source.
    ''' </summary>
    Protected Overrides Sub Generar_Query()
        Dim _Query1 As New TQuery(_Transaccion.Conexion)
        Dim _Query2 As New TQuery(_Transaccion.Conexion)
        ' Joins on all five keys (company, document type, branch, cash register, invoice), so each
        ' detail line matches exactly its own header. Because it is a left join, a header with no
        ' lines still yields one row whose detail columns are null.
        Dim _join1 As New TJoin(TTipoJoin.Left, "factura_detalle", "B", True)

        With _join1
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("B", "TipoDoc_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField("B", "Caja_Id"))
            .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Factura_Id"))
        End With

        ' Reuses alias B because it lives in the separate ticket query; the two subqueries never
        ' share an alias scope.
        Dim _Join2 As New TJoin(TTipoJoin.Left, "Ticket_Detalle", "B", True)


        With _Join2
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("B", "TipoDoc_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField("B", "Caja_Id"))
            .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Factura_Id"))
        End With

        ' Every join from here on hangs off "tmp", the alias of the unioned rows, so these joins
        ' are valid only in the outer query.
        Dim _Join3 As New TJoin(TTipoJoin.Left, "Sucursal", "C", True)
        With _Join3
            .Where(New TField("tmp", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("tmp", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
        End With

        Dim _Join4 As New TJoin(TTipoJoin.Left, "Zona", "D", True)
        With _Join4
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            .Where(New TField("C", "Zona_Id"), OperadoresFiltros.Igual, New TField("D", "Zona_Id"))
        End With

        Dim _Join6 As New TJoin(TTipoJoin.Left, "Articulo", "F", True)
        With _Join6
            .Where(New TField("tmp", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            .Where(New TField("tmp", "articulo_id"), OperadoresFiltros.Igual, New TField("F", "articulo_id"))
        End With

        Dim _Join6A As New TJoin(TTipoJoin.Left, "Casa", "G", True)
        With _Join6A
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
            .Where(New TField("F", "Casa_Id"), OperadoresFiltros.Igual, New TField("G", "Casa_Id"))
        End With

        ' The only inner join: a sale whose client id has no Cliente row for the same company is
        ' dropped from the report. Every other lookup is a left join and just leaves its columns
        ' null.
        Dim _Join7 As New TJoin(TTipoJoin.Inner, "Cliente", "H", True)
        With _Join7
            .Where(New TField("tmp", "Emp_Id"), OperadoresFiltros.Igual, New TField("H", "Emp_Id"))
            .Where(New TField("tmp", "Cliente_Id"), OperadoresFiltros.Igual, New TField("H", "Cliente_Id"))
        End With

        Dim _Join8 As New TJoin(TTipoJoin.Left, "Tipo_Cliente", "I", True)
        With _Join8
            .Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TField("I", "Emp_Id"))
            .Where(New TField("H", "Tipo_Id"), OperadoresFiltros.Igual, New TField("I", "Tipo_Id"))
        End With

        ' The card number carried up from the header as NumTarjeta is matched against the card
        ' table's MonederoTarj_Id. J is the source for the plan, level and cardholder-contact
        ' columns.
        Dim _Join9 As New TJoin(TTipoJoin.Left, "Monedero_Tarjetas", "J", True)
        With _Join9
            .Where(New TField("tmp", "Emp_Id"), OperadoresFiltros.Igual, New TField("J", "Emp_Id"))
            .Where(New TField("tmp", "NumTarjeta"), OperadoresFiltros.Igual, New TField("J", "MonederoTarj_Id"))
        End With

        ' Matches on all three level ids from the card row, so a level-3 name is found only when
        ' its parent level-1 and level-2 ids also match.
        Dim _Join10 As New TJoin(TTipoJoin.Left, "Nivel3", "E", True)
        With _Join10
            .Where(New TField("J", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            .Where(New TField("J", "Monedero_Nivel3"), OperadoresFiltros.Igual, New TField("E", "Nivel3_Id"))
            .Where(New TField("J", "Monedero_Nivel2"), OperadoresFiltros.Igual, New TField("E", "Nivel2_Id"))
            .Where(New TField("J", "Monedero_Nivel1"), OperadoresFiltros.Igual, New TField("E", "Nivel1_Id"))
        End With

        Dim _Join12 As New TJoin(TTipoJoin.Left, "Monedero_Plan", "K", True)
        With _Join12
            .Where(New TField("J", "Emp_Id"), OperadoresFiltros.Igual, New TField("K", "Emp_Id"))
            .Where(New TField("J", "Monedero_Id"), OperadoresFiltros.Igual, New TField("K", "Monedero_Id"))
        End With

        Dim _Join13 As New TJoin(TTipoJoin.Left, "Vendedor", "L", True)
        With _Join13
            .Where(New TField("tmp", "Emp_Id"), OperadoresFiltros.Igual, New TField("L", "Emp_Id"))
            .Where(New TField("tmp", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("L", "Vendedor_Id"))
        End With


        ' Starts a chain that climbs the article's category tree. Each step keys on one fewer id
        ' (six, five, four, three, two), ending at Categoria_Articulo (Q), whose name fills the
        ' "Categoría" column.
        Dim _join18 As New TJoin(TTipoJoin.Left, "SubCategoria4_Articulo", "M", True)
        With _join18
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("M", "Emp_Id"))
            .Where(New TField("F", "Categoria_Id"), OperadoresFiltros.Igual, New TField("M", "Categoria_Id"))
            .Where(New TField("F", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("M", "SubCategoria_Id"))
            .Where(New TField("F", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("M", "SubCategoria2_Id"))
            .Where(New TField("F", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("M", "SubCategoria3_Id"))
            .Where(New TField("F", "SubCategoria4_Id"), OperadoresFiltros.Igual, New TField("M", "SubCategoria4_Id"))
        End With

        Dim _join19 As New TJoin(TTipoJoin.Left, "SubCategoria3_Articulo", "N", True)
        With _join19
            .Where(New TField("M", "Emp_Id"), OperadoresFiltros.Igual, New TField("N", "Emp_Id"))
            .Where(New TField("M", "Categoria_Id"), OperadoresFiltros.Igual, New TField("N", "Categoria_Id"))
            .Where(New TField("M", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("N", "SubCategoria_Id"))
            .Where(New TField("M", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("N", "SubCategoria2_Id"))
            .Where(New TField("M", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("N", "SubCategoria3_Id"))
        End With

        Dim _join20 As New TJoin(TTipoJoin.Left, "SubCategoria2_Articulo", "O", True)
        With _join20
            .Where(New TField("N", "Emp_Id"), OperadoresFiltros.Igual, New TField("O", "Emp_Id"))
            .Where(New TField("N", "Categoria_Id"), OperadoresFiltros.Igual, New TField("O", "Categoria_Id"))
            .Where(New TField("N", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("O", "SubCategoria_Id"))
            .Where(New TField("N", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("O", "SubCategoria2_Id"))
        End With

        Dim _join21 As New TJoin(TTipoJoin.Left, "SubCategoria_Articulo", "P", True)
        With _join21
            .Where(New TField("O", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
            .Where(New TField("O", "Categoria_Id"), OperadoresFiltros.Igual, New TField("P", "Categoria_Id"))
            .Where(New TField("O", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("P", "SubCategoria_Id"))
        End With

        Dim _join22 As New TJoin(TTipoJoin.Left, "Categoria_Articulo", "Q", True)
        With _join22
            .Where(New TField("P", "Emp_Id"), OperadoresFiltros.Igual, New TField("Q", "Emp_Id"))
            .Where(New TField("P", "Categoria_Id"), OperadoresFiltros.Igual, New TField("Q", "Categoria_Id"))
        End With

        ' Tests ISNULL(main code, article id) against the main code. When the code exists, both
        ' sides are equal, so the code is shown. When it is null, the comparison with null never
        ' matches, so the fallback shows Articulo_Id.
        Dim CaseCodPrincipal As New TCase(New TIsNull(New TField("F", "Articulo_Codigo_Principal"), New TField("F", "Articulo_Id")), New TField("F", "Articulo_Id"), "Articulo_Codigo_Principal")
        CaseCodPrincipal.AddWhen(New TField("F", "Articulo_Codigo_Principal"), New TField("F", "Articulo_Codigo_Principal"))

        ' Maps the header origin to a channel label: FA gives Farmacia, EX gives Domicilio, PU
        ' gives Tienda. Any other value, including null, falls to the empty-string default.
        Dim CaseCanal As New TCase(New TField("tmp", "Factura_Origen"), New TValue(""), "Canal")
        CaseCanal.AddWhen(New TValue("FA"), New TValue("Farmacia"))
        CaseCanal.AddWhen(New TValue("EX"), New TValue("Domicilio"))
        CaseCanal.AddWhen(New TValue("PU"), New TValue("Tienda"))

        Dim OperacionMontoDesc As New TExpOperation(New TField("tmp", "Detalle_Cantidad"), OperacionExp.Mult, New TField("tmp", "Detalle_Descuento_Monto"))
        Dim OperacionCantDescuento As New TExpOperation(New TField("tmp", "ROUND( Detalle_Cantidad,2)"), OperacionExp.Mult, New TField("tmp", "ROUND(Detalle_Precio_Unitario,2)"))
        Dim OperacionPrecioMenosDesc As New TExpOperation(New TField("tmp", "ROUND(Detalle_Precio_Unitario,2)"), OperacionExp.Resta, New TField("tmp", "ROUND(Detalle_Descuento_Monto,2)"))
        Dim OperacionDetTotal As New TExpOperation(New TField("tmp", "Detalle_Cantidad"), OperacionExp.Mult, OperacionPrecioMenosDesc)
        Dim OperacionMontoAcumulado As New TExpOperation(New TField("tmp", "Detalle_Cantidad"), OperacionExp.Mult, New TField("tmp", "Detalle_AcumMonedero"))
        ' Quantity times unit cost, rounded later by TRound into the "Costo Venta" column. For
        ' example, 4 × 2.3456 = 9.3824, shown as 9.38.
        Dim OperacionCostoVenta As New TExpOperation(New TField("tmp", "Detalle_Cantidad"), OperacionExp.Mult, New TField("tmp", "Detalle_Costo_Unitario"))

        With _Query1
            .Selected(New TField("A", "Emp_Id", "Emp_Id"))
            .Selected(New TField("A", "Suc_Id", "Suc_Id"))
            .Selected(New TField("A", "Cliente_Id", "Cliente_Id"))
            .Selected(New TField("A", "Vendedor_Id", "Vendedor_Id"))
            .Selected(New TField("B", "Articulo_Id", "Articulo_Id"))
            ' The header's card id is renamed NumTarjeta here so the outer query and _Join9 can
            ' refer to it through tmp.
            .Selected(New TField("A", "MonederoTarj_id", "NumTarjeta"))
            .Selected(New TField("A", "Factura_Numero_CAI", "Documento"))
            .Selected(New TField("B", "Detalle_Cantidad", "Detalle_Cantidad"))
            .Selected(New TField("B", "Detalle_Descuento_Monto", "Detalle_Descuento_Monto"))
            .Selected(New TField("B", "Detalle_Precio_Unitario", "Detalle_Precio_Unitario"))
            .Selected(New TField("B", "Detalle_AcumMonedero", "Detalle_AcumMonedero"))
            .Selected(New TField("B", "Detalle_Costo_Unitario", "Detalle_Costo_Unitario"))
            .Selected(New TField("A", "Factura_Fecha", "Factura_Fecha"))
            .Selected(New TField("A", "Factura_Origen", "Factura_Origen"))
            .From(New TFrom("factura_encabezado", "A", True))
            .From(_join1)
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            ' Together with the next filter, keeps only sales whose card id is neither empty nor
            ' "0", meaning only purchases tied to a wallet card.
            .Where(New TField("A", "MonederoTarj_id"), OperadoresFiltros.Diferente, New TValue(""))
            .Where(New TField("A", "MonederoTarj_id"), OperadoresFiltros.Diferente, New TValue("0"))
            ' Branch filter: only branches listed in _Param.Sucursales pass.
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' Style 112 turns the date into yyyymmdd text, so the time of day plays no part in
            ' the range test. The upper bound is Fecha_Fin itself.
            .Where(New TField("Convert(varchar(10), A.Factura_Fecha, 112)"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            ' Both bounds are compared as text, so Fecha_Inicio and Fecha_Fin must be eight-digit
            ' year-month-day strings; only then does string order match calendar order.
            .Where(New TField("Convert(varchar(10), A.Factura_Fecha, 112)"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
        End With

        ' Must select the same columns in the same order as _Query1, because the two are stacked
        ' by a union and columns pair up by position.
        With _Query2
            .Selected(New TField("A", "Emp_Id", "Emp_Id"))
            .Selected(New TField("A", "Suc_Id", "Suc_Id"))
            .Selected(New TField("A", "Cliente_Id", "Cliente_Id"))
            .Selected(New TField("A", "Vendedor_Id", "Vendedor_Id"))
            .Selected(New TField("B", "Articulo_Id", "Articulo_Id"))
            .Selected(New TField("A", "MonederoTarj_id", "NumTarjeta"))
            .Selected(New TField("A", "Factura_Numero_CAI", "Documento"))
            .Selected(New TField("B", "Detalle_Cantidad", "Detalle_Cantidad"))
            .Selected(New TField("B", "Detalle_Descuento_Monto", "Detalle_Descuento_Monto"))
            .Selected(New TField("B", "Detalle_Precio_Unitario", "Detalle_Precio_Unitario"))
            .Selected(New TField("B", "Detalle_AcumMonedero", "Detalle_AcumMonedero"))
            .Selected(New TField("B", "Detalle_Costo_Unitario", "Detalle_Costo_Unitario"))
            .Selected(New TField("A", "Factura_Fecha", "Factura_Fecha"))
            .Selected(New TField("A", "Factura_Origen", "Factura_Origen"))
            ' Same logic as the invoice query, but reading ticket headers and lines. Tickets and
            ' invoices therefore appear side by side in one result.
            .From(New TFrom("Ticket_Encabezado", "A", True))
            .From(_Join2)
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "MonederoTarj_id"), OperadoresFiltros.Diferente, New TValue(""))
            .Where(New TField("A", "MonederoTarj_id"), OperadoresFiltros.Diferente, New TValue("0"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("Convert(varchar(10), A.Factura_Fecha, 112)"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("Convert(varchar(10), A.Factura_Fecha, 112)"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
        End With

        ' Adds both subqueries to the inherited union object.
        _Union.AddSql(_Query1)
        _Union.AddSql(_Query2)

        With _Query
            .Selected(New TField("D", "Zona_Nombre", "Zona"))
            .Selected(New TField("C", "Suc_Id", "'Código Sucursal'"))
            .Selected(New TField("C", "Suc_Nombre", "'Nombre Sucursal'"))
            .Selected(New TField("I", "Tipo_Nombre", "'Tipo de Cliente'"))
            .Selected(New TField("K", "Monedero_Nombre", "'Plan'"))
            .Selected(New TField("tmp", "NumTarjeta", "'N°. Tarjeta'"))
            .Selected(New TField("J", "Monedero_Identificacion", "'Identificación Cliente'"))
            ' Builds the cardholder name. When the second given name is the empty string, it
            ' prints first name and both surnames. Otherwise it prints all four names.
            .Selected(New TField("case  J.Monedero_Segundo_Nombre when '' then  J.Monedero_Primer_Nombre + ' '+ J.Monedero_Primer_Apellido + ' ' + J.Monedero_Segundo_Apellido else CONVERT(VARCHAR(50), '') + ' ' + J.Monedero_Primer_Nombre + ' ' + J.Monedero_Segundo_Nombre + ' ' + J.Monedero_Primer_Apellido + ' ' + J.Monedero_Segundo_Apellido end 'Nombre Cliente'"))
            .Selected(New TField("E", "Nivel3_Nombre", "nivel3_id"))
            .Selected(New TField("J", "Monedero_Celular", "Celular"))
            .Selected(New TField("J", "Monedero_Email", "'Correo Electrónico'"))
            .Selected(New TField("tmp", "Documento", "'N°. Documento'"))
            .Selected(New TField("tmp", "Vendedor_Id", "'Código Vendedor'"))
            .Selected(New TField("L.Vendedor_Nombre+' '+L.Vendedor_Apellido1+' '+L.Vendedor_Apellido2 as 'Nombre Vendedor'"))
            .Selected(New TField("Q", "Categoria_Nombre", "Categoría"))
            .Selected(CaseCodPrincipal)
            .Selected(New TField("F", "Articulo_Nombre", "'Nombre Artículo'"))
            .Selected(New TField("tmp", "Detalle_Cantidad", "Cantidad"))
            ' Casting to decimal(10,2) rounds to two places for display only; the total column
            ' below does its own ROUND on the raw values.
            .Selected(New TField("convert(decimal(10,2),Detalle_Precio_Unitario) as 'Precio Unitario'"))
            .Selected(New TField("convert(decimal(10,2),Detalle_Descuento_Monto) as Descuento"))
            .Selected(New TField("ROUND(tmp.Detalle_Precio_Unitario,2)-round(tmp.Detalle_Descuento_Monto,2) 'Precio Unitario Menos Descuento'"))
            ' Example: quantity 3, price 10.456 rounds to 10.46, discount 1.234 rounds to 1.23.
            ' The net unit price is 9.23, so the total is 3 × 9.23 = 27.69.
            .Selected(New TField("Detalle_Cantidad * (ROUND(tmp.Detalle_Precio_Unitario,2)-round(tmp.Detalle_Descuento_Monto,2)) 'Total de Ventas'"))
            ' For negative quantities the accrual is just negated, not multiplied. Quantity −2
            ' with accrual 5 gives −5, while quantity 2 gives 10.
            .Selected(New TField("case when Detalle_Cantidad < 0 then Detalle_AcumMonedero*-1  else  Detalle_Cantidad*Detalle_AcumMonedero end as 'Monto Acumulado'"))
            .Selected(New TField("convert(decimal(10,2),Detalle_Costo_Unitario) as 'Costo Unitario'"))
            .Selected(New TRound(OperacionCostoVenta, 2, "'Costo Venta'", 0))
            .Selected(New TField("G", "Casa_Nombre", "Casa"))
            ' In the format, HH is a 24-hour clock, so 14:05 and 02:05 print differently.
            .Selected(New TField("FORMAT(tmp.Factura_Fecha,'dd/MM/yyyy HH:mm:ss') as 'Fecha de Movimiento'"))
            .Selected(CaseCanal)
            ' The two unioned subqueries become the derived table TMP, the driving source for
            ' every lookup join that follows.
            .From(New TFrom(_Union, "TMP"))
            .From(_Join3)
            .From(_Join4)
            .From(_Join6)
            .From(_Join6A)
            .From(_Join7)
            .From(_Join8)
            .From(_Join9)
            .From(_Join10)
            .From(_Join12)
            .From(_Join13)
            .From(_join18)
            .From(_join19)
            .From(_join20)
            .From(_join21)
            .From(_join22)
            ' Filters on the level-4 subcategory row M. An article with no matching M row has a
            ' null Consecutivo, which cannot be a member of the set, so under standard SQL IN
            ' semantics it drops out.
            .Where(New TField("M", "Consecutivo"), OperadoresFiltros.En, New TConjunto(_Param.CategoriaNiveles))
            ' Sorts ascending by the raw movement date, so the time of day orders rows within one
            ' day.
            .OrdenBy("tmp", "Factura_Fecha", TipoOrden.Ascendente)
        End With

    End Sub

    ''' <summary>
    ''' A Nothing table adds nothing to _Datos. Otherwise a renamed copy of the table, not the table
    ''' itself, is added.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "DevolucionesconSaldos"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    ''' <summary>
    ''' Renames the incoming table and returns a full copy of it (DataTable.Copy duplicates schema
    ''' and rows) under the name "VentaXCategoria". That is the name the table carries in _Datos.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim DtDev As New DataTable

        Dt.TableName = "VentaXCategoria"

        DtDev = Dt.Copy()
        DtDev.TableName = "VentaXCategoria"

        Return DtDev
    End Function

End Class
