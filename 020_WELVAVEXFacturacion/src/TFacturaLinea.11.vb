' Finds the automatic sale discount that applies to one invoice line of this class.
' Determina_Descuentos builds four SELECTs with the TQuery builder, for discounts tied to the
' article, to its category tree, to its department and to its providers. When the customer's
' margin allows it, it adds a fifth SELECT for the customer's own discount. It joins them with
' TUnion on the current transaction's connection, and the payment-form code decides which amount
' column each query returns. The combined rows are handed to Determina_Descuentos_Cliente, and the
' first row left after that call is written into _Cols.Descuentos before the table is returned.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Parametros
Imports System.Data.SqlClient
Imports InterfazAPI


Partial Public Class TFacturaLinea
    Inherits TManagerTable

#Region "Descuentos"

    ''' <summary>
    ''' Returns the candidate discounts for the article in pAXS, or Nothing when the union fails to
    ''' open, finds no rows or anything throws. pForma_Pago_Descuento chooses where the amount comes
    ''' from: 2 uses the card tables, keyed by pForma_Pago_Tarjeta_Id; 1 uses the credit columns;
    ''' any other value uses the plain or cash columns. It reads _Cols.Costo to decide whether the
    ''' customer discount may be offered, and it replaces _Cols.Descuentos whenever the union
    ''' returns rows.
    ''' </summary>
    Protected Function Determina_Descuentos(pAXS As TRegArticuloXSucursal, pCategoria_id As Integer, pDepto_id As Integer, _
                                            pCliente As TRegCliente, pForma_Pago_Descuento As Integer, pForma_Pago_Tarjeta_Id As Integer, _
                                            pSubCategoria_Id As Integer, pSubCategoria2_Id As Integer, pSubCategoria3_Id As Integer, _
                                            pSubCategoria4_Id As Integer, pEsExpress As Boolean, pMarcaComercial_Id As Long) As DataTable
        ' Every failure inside ends in the Catch and reaches the caller as Nothing. That includes
        ' the missing-customer exception thrown below and any cast error while copying the chosen
        ' row, so Nothing does not say why no discount was found.
        Try
            ' The union and every query below are bound to _Transaccion.Conexion, and only the
            ' union is opened; the queries are just its members. Going by the section comments
            ' further down, objQueryCategoria ends up holding the per-article query and
            ' objQueryDescClientes the per-category query, whatever their names suggest.
            Dim objUnion As New TUnion(_Transaccion.Conexion)

            'ARTICULO
            Dim objQueryCategoria As New TQuery(_Transaccion.Conexion)
            'CATEGORIA
            Dim objQueryDescClientes As New TQuery(_Transaccion.Conexion)
            'DEPTO
            Dim objQueryDepto As New TQuery(_Transaccion.Conexion)
            'PROVEEDOR
            Dim objQueryProv As New TQuery(_Transaccion.Conexion)
            'CLIENTES
            Dim objDescuentoMaxCliente As TQuery
            'EXCLUIDOS
            Dim objJoinDescuento As Object = New TJoin(TTipoJoin.Left, "Descuento_Venta_Articulo_Excluido", "DVAE", True)

            ' One LEFT JOIN object to Descuento_Venta_Articulo_Excluido is shared by all four
            ' queries. It finds an exclusion row for the same company and discount. Its conditions
            ' name alias A, so each query that uses it must give its discount-detail table the
            ' alias A. The variable is typed Object, so these Where calls bind at run time.
            objJoinDescuento.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("DVAE", "Emp_Id"))
            objJoinDescuento.Where(New TField("A", "Descuento_Id"), OperadoresFiltros.Igual, New TField("DVAE", "Descuento_Id"))
            ' The article id sits in the join condition, not in the WHERE. A discount with no
            ' exclusion for this article therefore still survives the left join, with null DVAE
            ' columns.
            objJoinDescuento.Where(New TField("DVAE", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pAXS.Articulo_Id))

            ' Only the value 2 takes the card branch; 1 and every other value fall to Case Else.
            ' In both branches each query returns the same ten columns in the same order: id,
            ' type, name, amount, three flags, price, origin and brand flag. The union relies on
            ' that to line the rows up.
            Select Case pForma_Pago_Descuento
                Case 2
                    'DESCUENTOS DE PRECIO GLOBAL, POR CATEGORIA, POR DEPTO, POR ARTICULO, POR PROVEEDOR POR ARTICULO
                    Dim objCaseMonto As New TCase(New TField("D", "Descuento_Global"), "Descuento_Monto")
                    ' The CASE on D.Descuento_Global, output as Descuento_Monto, picks between two
                    ' percentages. When the discount is global (1) it uses the article's own
                    ' percentage; when it is not (0) it uses the card percentage. For example,
                    ' global 1 with Descuento_Porcentaje 10 gives 10, and global 0 with
                    ' Tarjeta_Porc_Desc 5 gives 5. No WHEN is added for any other value.
                    objCaseMonto.AddWhen(New TValue(1), New TField("A", "Descuento_Porcentaje"))
                    objCaseMonto.AddWhen(New TValue(0), New TField("T", "Tarjeta_Porc_Desc"))

                    'DESCUENTOS POR ARTICULO
                    objQueryCategoria.Selected(New TField("D", "Descuento_id"))
                    objQueryCategoria.Selected(New TField("D", "Tipo_id"))
                    objQueryCategoria.Selected(New TField("D", "Descuento_Nombre"))
                    objQueryCategoria.Selected(objCaseMonto)
                    objQueryCategoria.Selected(New TField("D", "Descuento_Aplica_Cliente"))
                    objQueryCategoria.Selected(New TField("D", "Descuento_Precio_Default"))
                    objQueryCategoria.Selected(New TField("D", "Descuento_Precio"))
                    ' Origen is a constant column that marks these rows as coming from the
                    ' discount tables. The customer row added later carries
                    ' OrigenDescuento.Cliente instead, so the two can be told apart after the
                    ' union.
                    objQueryCategoria.Selected(New TValue(OrigenDescuento.ProductoExterno, "Origen"))
                    objQueryCategoria.Selected(New TField("D", "Descuento_Aplica_Tipo_Cliente"))
                    objQueryCategoria.Selected(New TField("D", "Descuento_Aplica_Marca_Comercial"))
                    ' The tables are only listed in the FROM and are tied together by the WHERE
                    ' equalities below. A discount therefore produces a row only if it also has a
                    ' matching branch row, card row and article row.
                    objQueryCategoria.From(New TFrom("Descuento_Venta", "D", True))
                    objQueryCategoria.From(New TFrom("Descuento_Venta_Sucursal", "S", True))
                    objQueryCategoria.From(New TFrom("Descuento_Venta_Tarjetas", "T", True))
                    objQueryCategoria.From(New TFrom("Descuento_Venta_Articulo", "A", True))
                    objQueryCategoria.From(objJoinDescuento)
                    ' All later joins compare against D.Emp_id, so this single value ties every
                    ' table to the article's company.
                    objQueryCategoria.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TValue(pAXS.Emp_Id))
                    ' Discount id 0 is left out. That is the id the synthetic customer-discount
                    ' row is given further down.
                    objQueryCategoria.Where(New TField("D", "Descuento_id"), OperadoresFiltros.Diferente, New TValue(0))
                    ' For a non-express sale, only discounts with Descuento_Aplica_Express = 0
                    ' qualify. For an express sale no filter is added, so both values pass.
                    If Not pEsExpress Then
                        objQueryCategoria.Where(New TField("D", "Descuento_Aplica_Express"), OperadoresFiltros.Igual, New TValue(0))
                    End If
                    ' Only discounts flagged as automatic and as valid for card payment are taken
                    ' in this branch.
                    objQueryCategoria.Where(New TField("D", "Descuento_Aplica_Automatico"), OperadoresFiltros.Igual, New TValue(1))
                    objQueryCategoria.Where(New TField("D", "Descuento_Aplica_Pago_Tarjeta"), OperadoresFiltros.Igual, New TValue(1))
                    ' The discount must be active now. Today's date must fall within the inclusive
                    ' start and end dates, and the current time within the inclusive hour range,
                    ' both as produced by Rutinas. The two checks are separate, so an hour range
                    ' whose start is later than its end matches no time of day.
                    objQueryCategoria.Where(New TField("D", "Descuento_Fecha_inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetDate(DateAndTime.Now)))
                    objQueryCategoria.Where(New TField("D", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetDate(DateAndTime.Now)))
                    objQueryCategoria.Where(New TField("D", "Descuento_Hora_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetTime(DateAndTime.Now)))
                    objQueryCategoria.Where(New TField("D", "Descuento_Hora_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetTime(DateAndTime.Now)))
                    ' DayOfWeek counts Sunday as 0, so Sunday is mapped to 7 and the column runs
                    ' from Descuento_Dia1 for Monday to Descuento_Dia7 for Sunday. On a Wednesday
                    ' the filter reads Descuento_Dia3 <> 0; on a Sunday it reads Descuento_Dia7 <>
                    ' 0.
                    objQueryCategoria.Where(New TField("D", "Descuento_Dia" & IIf(DateAndTime.Now.DayOfWeek = DayOfWeek.Sunday, "7", DateAndTime.Now.DayOfWeek)), OperadoresFiltros.Diferente, New TValue(0))

                    objQueryCategoria.Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
                    ' The discount must be enabled for the branch that sells the article.
                    objQueryCategoria.Where(New TField("S", "Suc_id"), OperadoresFiltros.Igual, New TValue(pAXS.Suc_Id))
                    objQueryCategoria.Where(New TField("S", "Descuento_ID"), OperadoresFiltros.Igual, New TField("D", "Descuento_ID"))

                    objQueryCategoria.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
                    objQueryCategoria.Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TField("D", "Descuento_ID"))
                    ' This row in the detail table is what ties the discount to this specific
                    ' article.
                    objQueryCategoria.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pAXS.Articulo_Id))

                    objQueryCategoria.Where(New TField("T", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
                    objQueryCategoria.Where(New TField("T", "Descuento_ID"), OperadoresFiltros.Igual, New TField("D", "Descuento_ID"))
                    ' The discount must list the card used for payment. A card id with no row in
                    ' Descuento_Venta_Tarjetas removes the discount from this query.
                    objQueryCategoria.Where(New TField("T", "Tarjeta_Id"), OperadoresFiltros.Igual, New TValue(pForma_Pago_Tarjeta_Id))

                    ' A null DVAE.Emp_Id means the left join found no exclusion row. Only
                    ' discounts that do not exclude this article are kept.
                    objQueryCategoria.Where(New TField("DVAE", "Emp_Id"), OperadoresFiltros.Es_Nulo, New TValue(""))

                    'DESCUENTOS POR CATEGORIA
                    objQueryDescClientes.Selected(New TField("D", "Descuento_id"))
                    objQueryDescClientes.Selected(New TField("D", "Tipo_id"))
                    objQueryDescClientes.Selected(New TField("D", "Descuento_Nombre"))
                    ' In the card branch the category, department and provider queries always take
                    ' the card percentage. Only the article query uses the global CASE.
                    objQueryDescClientes.Selected(New TField("T", "Tarjeta_Porc_Desc", "Descuento_Monto"))
                    objQueryDescClientes.Selected(New TField("D", "Descuento_Aplica_Cliente"))
                    objQueryDescClientes.Selected(New TField("D", "Descuento_Precio_Default"))
                    objQueryDescClientes.Selected(New TField("D", "Descuento_Precio"))
                    objQueryDescClientes.Selected(New TValue(OrigenDescuento.ProductoExterno, "Origen"))
                    objQueryDescClientes.Selected(New TField("D", "Descuento_Aplica_Tipo_Cliente"))
                    objQueryDescClientes.Selected(New TField("D", "Descuento_Aplica_Marca_Comercial"))
                    objQueryDescClientes.From(New TFrom("Descuento_Venta", "D", True))
                    objQueryDescClientes.From(New TFrom("Descuento_Venta_Sucursal", "S", True))
                    objQueryDescClientes.From(New TFrom("Descuento_Venta_Tarjetas", "T", True))
                    objQueryDescClientes.From(New TFrom("Descuento_Venta_Categoria", "A", True))
                    objQueryDescClientes.From(objJoinDescuento)
                    objQueryDescClientes.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TValue(pAXS.Emp_Id))
                    objQueryDescClientes.Where(New TField("D", "Descuento_id"), OperadoresFiltros.Diferente, New TValue(0))
                    If Not pEsExpress Then
                        objQueryDescClientes.Where(New TField("D", "Descuento_Aplica_Express"), OperadoresFiltros.Igual, New TValue(0))
                    End If
                    objQueryDescClientes.Where(New TField("D", "Descuento_Aplica_Automatico"), OperadoresFiltros.Igual, New TValue(1))
                    objQueryDescClientes.Where(New TField("D", "Descuento_Aplica_Pago_Tarjeta"), OperadoresFiltros.Igual, New TValue(1))
                    objQueryDescClientes.Where(New TField("D", "Descuento_Fecha_inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetDate(DateAndTime.Now)))
                    objQueryDescClientes.Where(New TField("D", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetDate(DateAndTime.Now)))
                    objQueryDescClientes.Where(New TField("D", "Descuento_Hora_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetTime(DateAndTime.Now)))
                    objQueryDescClientes.Where(New TField("D", "Descuento_Hora_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetTime(DateAndTime.Now)))
                    objQueryDescClientes.Where(New TField("D", "Descuento_Dia" & IIf(DateAndTime.Now.DayOfWeek = DayOfWeek.Sunday, "7", DateAndTime.Now.DayOfWeek)), OperadoresFiltros.Diferente, New TValue(0))

                    objQueryDescClientes.Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
                    objQueryDescClientes.Where(New TField("S", "Suc_id"), OperadoresFiltros.Igual, New TValue(pAXS.Suc_Id))
                    objQueryDescClientes.Where(New TField("S", "Descuento_ID"), OperadoresFiltros.Igual, New TField("D", "Descuento_ID"))

                    objQueryDescClientes.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
                    objQueryDescClientes.Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TField("D", "Descuento_ID"))
                    ' Each pair of conditions lets a 0 in the rule mean "any". A rule with
                    ' Categoria_id 12 matches any article in category 12, and a rule with
                    ' Categoria_id 0 matches any category.
                    objQueryDescClientes.WhereOR(True, New TWhere(New TField("A", "Categoria_id"), OperadoresFiltros.Igual, New TValue(0)), _
                                                 New TWhere(New TField("A", "Categoria_id"), OperadoresFiltros.Igual, New TValue(pCategoria_id)))

                    ' The five levels are checked independently and all must pass. For example, a
                    ' rule with Categoria_id 12, SubCategoria2_Id 40 and the other levels at 0
                    ' needs both 12 and 40 to match, and leaves the remaining levels open.
                    objQueryDescClientes.WhereOR(True, New TWhere(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(0)), _
                                                         New TWhere(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(pSubCategoria_Id)))

                    objQueryDescClientes.WhereOR(True, New TWhere(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TValue(0)), _
                                                                 New TWhere(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TValue(pSubCategoria2_Id)))

                    objQueryDescClientes.WhereOR(True, New TWhere(New TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TValue(0)), _
                                                                 New TWhere(New TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TValue(pSubCategoria3_Id)))

                    objQueryDescClientes.WhereOR(True, New TWhere(New TField("A", "SubCategoria4_Id"), OperadoresFiltros.Igual, New TValue(0)), _
                                                                 New TWhere(New TField("A", "SubCategoria4_Id"), OperadoresFiltros.Igual, New TValue(pSubCategoria4_Id)))

                    objQueryDescClientes.Where(New TField("T", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
                    objQueryDescClientes.Where(New TField("T", "Descuento_ID"), OperadoresFiltros.Igual, New TField("D", "Descuento_ID"))
                    objQueryDescClientes.Where(New TField("T", "Tarjeta_Id"), OperadoresFiltros.Igual, New TValue(pForma_Pago_Tarjeta_Id))

                    objQueryDescClientes.Where(New TField("DVAE", "Emp_Id"), OperadoresFiltros.Es_Nulo, New TValue(""))

                    'DESCUENTOS POR DEPARTAMENTO
                    objQueryDepto.Selected(New TField("D", "Descuento_id"))
                    objQueryDepto.Selected(New TField("D", "Tipo_id"))
                    objQueryDepto.Selected(New TField("D", "Descuento_Nombre"))
                    ' Department rules carry no wildcard: A.Depto_id must equal pDepto_id exactly.
                    objQueryDepto.Selected(New TField("T", "Tarjeta_Porc_Desc", "Descuento_Monto"))
                    objQueryDepto.Selected(New TField("D", "Descuento_Aplica_Cliente"))
                    objQueryDepto.Selected(New TField("D", "Descuento_Precio_Default"))
                    objQueryDepto.Selected(New TField("D", "Descuento_Precio"))
                    objQueryDepto.Selected(New TValue(OrigenDescuento.ProductoExterno, "Origen"))
                    objQueryDepto.Selected(New TField("D", "Descuento_Aplica_Tipo_Cliente"))
                    objQueryDepto.Selected(New TField("D", "Descuento_Aplica_Marca_Comercial"))
                    objQueryDepto.From(New TFrom("Descuento_Venta", "D", True))
                    objQueryDepto.From(New TFrom("Descuento_Venta_Sucursal", "S", True))
                    objQueryDepto.From(New TFrom("Descuento_Venta_Tarjetas", "T", True))
                    objQueryDepto.From(New TFrom("Descuento_Venta_Departamento", "A", True))
                    objQueryDepto.From(objJoinDescuento)
                    objQueryDepto.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TValue(pAXS.Emp_Id))
                    objQueryDepto.Where(New TField("D", "Descuento_id"), OperadoresFiltros.Diferente, New TValue(0))
                    If Not pEsExpress Then
                        objQueryDepto.Where(New TField("D", "Descuento_Aplica_Express"), OperadoresFiltros.Igual, New TValue(0))
                    End If
                    objQueryDepto.Where(New TField("D", "Descuento_Aplica_Automatico"), OperadoresFiltros.Igual, New TValue(1))
                    objQueryDepto.Where(New TField("D", "Descuento_Aplica_Pago_Tarjeta"), OperadoresFiltros.Igual, New TValue(1))
                    objQueryDepto.Where(New TField("D", "Descuento_Fecha_inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetDate(DateAndTime.Now)))
                    objQueryDepto.Where(New TField("D", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetDate(DateAndTime.Now)))
                    objQueryDepto.Where(New TField("D", "Descuento_Hora_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetTime(DateAndTime.Now)))
                    objQueryDepto.Where(New TField("D", "Descuento_Hora_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetTime(DateAndTime.Now)))
                    objQueryDepto.Where(New TField("D", "Descuento_Dia" & IIf(DateAndTime.Now.DayOfWeek = DayOfWeek.Sunday, "7", DateAndTime.Now.DayOfWeek)), OperadoresFiltros.Diferente, New TValue(0))

                    objQueryDepto.Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
                    objQueryDepto.Where(New TField("S", "Suc_id"), OperadoresFiltros.Igual, New TValue(pAXS.Suc_Id))
                    objQueryDepto.Where(New TField("S", "Descuento_ID"), OperadoresFiltros.Igual, New TField("D", "Descuento_ID"))

                    objQueryDepto.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
                    objQueryDepto.Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TField("D", "Descuento_ID"))
                    objQueryDepto.Where(New TField("A", "Depto_id"), OperadoresFiltros.Igual, New TValue(pDepto_id))

                    objQueryDepto.Where(New TField("T", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
                    objQueryDepto.Where(New TField("T", "Descuento_ID"), OperadoresFiltros.Igual, New TField("D", "Descuento_ID"))
                    objQueryDepto.Where(New TField("T", "Tarjeta_Id"), OperadoresFiltros.Igual, New TValue(pForma_Pago_Tarjeta_Id))

                    objQueryDepto.Where(New TField("DVAE", "Emp_Id"), OperadoresFiltros.Es_Nulo, New TValue(""))

                    'DESCUENTOS POR PROVEEDOR
                    objQueryProv.Selected(New TField("D", "Descuento_id"))
                    objQueryProv.Selected(New TField("D", "Tipo_id"))
                    objQueryProv.Selected(New TField("D", "Descuento_Nombre"))
                    objQueryProv.Selected(New TField("T", "Tarjeta_Porc_Desc", "Descuento_Monto"))
                    objQueryProv.Selected(New TField("D", "Descuento_Aplica_Cliente"))
                    objQueryProv.Selected(New TField("D", "Descuento_Precio_Default"))
                    objQueryProv.Selected(New TField("D", "Descuento_Precio"))
                    objQueryProv.Selected(New TValue(OrigenDescuento.ProductoExterno, "Origen"))
                    objQueryProv.Selected(New TField("D", "Descuento_Aplica_Tipo_Cliente"))
                    objQueryProv.Selected(New TField("D", "Descuento_Aplica_Marca_Comercial"))
                    objQueryProv.From(New TFrom("Descuento_Venta", "D", True))
                    objQueryProv.From(New TFrom("Descuento_Venta_Sucursal", "S", True))
                    ' Articulo_X_Proveedor supplies the article's providers, and these are matched
                    ' against the provider rules of each discount.
                    objQueryProv.From(New TFrom("Articulo_X_Proveedor", "AXP", True))
                    objQueryProv.From(New TFrom("Descuento_Venta_Tarjetas", "T", True))
                    objQueryProv.From(New TFrom("Descuento_Venta_Proveedor", "A", True))
                    objQueryProv.From(objJoinDescuento)
                    objQueryProv.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TValue(pAXS.Emp_Id))
                    objQueryProv.Where(New TField("D", "Descuento_id"), OperadoresFiltros.Diferente, New TValue(0))
                    If Not pEsExpress Then
                        objQueryProv.Where(New TField("D", "Descuento_Aplica_Express"), OperadoresFiltros.Igual, New TValue(0))
                    End If
                    objQueryProv.Where(New TField("D", "Descuento_Aplica_Automatico"), OperadoresFiltros.Igual, New TValue(1))
                    objQueryProv.Where(New TField("D", "Descuento_Aplica_Pago_Tarjeta"), OperadoresFiltros.Igual, New TValue(1))
                    objQueryProv.Where(New TField("D", "Descuento_Fecha_inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetDate(DateAndTime.Now)))
                    objQueryProv.Where(New TField("D", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetDate(DateAndTime.Now)))
                    objQueryProv.Where(New TField("D", "Descuento_Hora_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetTime(DateAndTime.Now)))
                    objQueryProv.Where(New TField("D", "Descuento_Hora_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetTime(DateAndTime.Now)))
                    objQueryProv.Where(New TField("D", "Descuento_Dia" & IIf(DateAndTime.Now.DayOfWeek = DayOfWeek.Sunday, "7", DateAndTime.Now.DayOfWeek)), OperadoresFiltros.Diferente, New TValue(0))

                    objQueryProv.Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
                    objQueryProv.Where(New TField("S", "Suc_id"), OperadoresFiltros.Igual, New TValue(pAXS.Suc_Id))
                    objQueryProv.Where(New TField("S", "Descuento_ID"), OperadoresFiltros.Igual, New TField("D", "Descuento_ID"))

                    objQueryProv.Where(New TField("AXP", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
                    objQueryProv.Where(New TField("AXP", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pAXS.Articulo_Id))
                    ' Provider id 0 is skipped, so only real provider links are matched. An
                    ' article with several providers can yield several rows when more than one of
                    ' its providers has a discount.
                    objQueryProv.Where(New TField("AXP", "Prov_id"), OperadoresFiltros.Diferente, New TValue(0))

                    objQueryProv.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
                    objQueryProv.Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TField("D", "Descuento_ID"))
                    ' The provider on the discount rule must be one of this article's providers.
                    objQueryProv.Where(New TField("A", "Prov_id"), OperadoresFiltros.Igual, New TField("AXP", "Prov_id"))

                    objQueryProv.Where(New TField("T", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
                    objQueryProv.Where(New TField("T", "Descuento_ID"), OperadoresFiltros.Igual, New TField("D", "Descuento_ID"))
                    objQueryProv.Where(New TField("T", "Tarjeta_Id"), OperadoresFiltros.Igual, New TValue(pForma_Pago_Tarjeta_Id))
                    objQueryProv.Where(New TField("DVAE", "Emp_Id"), OperadoresFiltros.Es_Nulo, New TValue(""))
                ' Outside the card branch no card table is joined and no
                ' Descuento_Aplica_Pago_Tarjeta filter is applied. These rules hold whatever card,
                ' if any, is used.
                Case Else
                    'DESCUENTOS DE PRECIO GLOBAL, POR CATEGORIA, POR DEPTO, POR ARTICULO, POR PROVEEDOR POR ARTICULO

                    Dim objCaseMonto As New TCase(New TField("D", "Descuento_Global"), "Descuento_Monto")
                    objCaseMonto.AddWhen(New TValue(1), New TField("A", "Descuento_Porcentaje"))
                    ' Code 1 reads the credit amount for non-global discounts; every other code
                    ' reads Descuento_Monto. A global discount still takes the article's own
                    ' percentage.
                    If pForma_Pago_Descuento = 1 Then
                        objCaseMonto.AddWhen(New TValue(0), New TField("D", "Descuento_Monto_Credito"))
                    Else
                        objCaseMonto.AddWhen(New TValue(0), New TField("D", "Descuento_Monto"))
                    End If

                    'DESCUENTOS POR ARTICULO
                    objQueryCategoria.Selected(New TField("D", "Descuento_id"))
                    objQueryCategoria.Selected(New TField("D", "Tipo_id"))
                    objQueryCategoria.Selected(New TField("D", "Descuento_Nombre"))
                    objQueryCategoria.Selected(objCaseMonto)
                    objQueryCategoria.Selected(New TField("D", "Descuento_Aplica_Cliente"))
                    objQueryCategoria.Selected(New TField("D", "Descuento_Precio_Default"))
                    objQueryCategoria.Selected(New TField("D", "Descuento_Precio"))
                    objQueryCategoria.Selected(New TValue(OrigenDescuento.ProductoExterno, "Origen"))
                    objQueryCategoria.Selected(New TField("D", "Descuento_Aplica_Tipo_Cliente"))
                    objQueryCategoria.Selected(New TField("D", "Descuento_Aplica_Marca_Comercial"))
                    objQueryCategoria.From(New TFrom("Descuento_Venta", "D", True))
                    objQueryCategoria.From(New TFrom("Descuento_Venta_Sucursal", "S", True))
                    objQueryCategoria.From(New TFrom("Descuento_Venta_Articulo", "A", True))
                    objQueryCategoria.From(objJoinDescuento)
                    objQueryCategoria.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TValue(pAXS.Emp_Id))
                    objQueryCategoria.Where(New TField("D", "Descuento_id"), OperadoresFiltros.Diferente, New TValue(0))
                    If Not pEsExpress Then
                        objQueryCategoria.Where(New TField("D", "Descuento_Aplica_Express"), OperadoresFiltros.Igual, New TValue(0))
                    End If
                    objQueryCategoria.Where(New TField("D", "Descuento_Aplica_Automatico"), OperadoresFiltros.Igual, New TValue(1))
                    ' The time window, day and branch rules here are the same as in the card
                    ' branch.
                    objQueryCategoria.Where(New TField("D", "Descuento_Fecha_inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetDate(DateAndTime.Now)))
                    objQueryCategoria.Where(New TField("D", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetDate(DateAndTime.Now)))
                    objQueryCategoria.Where(New TField("D", "Descuento_Hora_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetTime(DateAndTime.Now)))
                    objQueryCategoria.Where(New TField("D", "Descuento_Hora_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetTime(DateAndTime.Now)))
                    objQueryCategoria.Where(New TField("D", "Descuento_Dia" & IIf(DateAndTime.Now.DayOfWeek = DayOfWeek.Sunday, "7", DateAndTime.Now.DayOfWeek)), OperadoresFiltros.Diferente, New TValue(0))

                    objQueryCategoria.Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
                    objQueryCategoria.Where(New TField("S", "Suc_id"), OperadoresFiltros.Igual, New TValue(pAXS.Suc_Id))
                    objQueryCategoria.Where(New TField("S", "Descuento_ID"), OperadoresFiltros.Igual, New TField("D", "Descuento_ID"))

                    objQueryCategoria.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
                    objQueryCategoria.Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TField("D", "Descuento_ID"))
                    objQueryCategoria.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pAXS.Articulo_Id))
                    objQueryCategoria.Where(New TField("DVAE", "Emp_Id"), OperadoresFiltros.Es_Nulo, New TValue(""))

                    'DESCUENTOS POR CATEGORIA
                    objQueryDescClientes.Selected(New TField("D", "Descuento_id"))
                    objQueryDescClientes.Selected(New TField("D", "Tipo_id"))
                    objQueryDescClientes.Selected(New TField("D", "Descuento_Nombre"))
                    ' The category amount is the maximum of the category table's credit or cash
                    ' percentage, depending on the code, output as Descuento_Monto.
                    If pForma_Pago_Descuento = 1 Then
                        objQueryDescClientes.Selected(New TMax(New TField("A", "Porcentaje_Credito"), "Descuento_Monto"))
                    Else
                        objQueryDescClientes.Selected(New TMax(New TField("A", "Porcentaje_Contado"), "Descuento_Monto"))
                    End If
                    objQueryDescClientes.Selected(New TField("D", "Descuento_Aplica_Cliente"))
                    objQueryDescClientes.Selected(New TField("D", "Descuento_Precio_Default"))
                    objQueryDescClientes.Selected(New TField("D", "Descuento_Precio"))
                    objQueryDescClientes.Selected(New TValue(OrigenDescuento.ProductoExterno, "Origen"))
                    objQueryDescClientes.Selected(New TField("D", "Descuento_Aplica_Tipo_Cliente"))
                    objQueryDescClientes.Selected(New TField("D", "Descuento_Aplica_Marca_Comercial"))
                    objQueryDescClientes.From(New TFrom("Descuento_Venta", "D", True))
                    objQueryDescClientes.From(New TFrom("Descuento_Venta_Sucursal", "S", True))
                    objQueryDescClientes.From(New TFrom("Descuento_Venta_Categoria", "A", True))
                    objQueryDescClientes.From(objJoinDescuento)
                    objQueryDescClientes.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TValue(pAXS.Emp_Id))
                    objQueryDescClientes.Where(New TField("D", "Descuento_id"), OperadoresFiltros.Diferente, New TValue(0))
                    If Not pEsExpress Then
                        objQueryDescClientes.Where(New TField("D", "Descuento_Aplica_Express"), OperadoresFiltros.Igual, New TValue(0))
                    End If
                    objQueryDescClientes.Where(New TField("D", "Descuento_Aplica_Automatico"), OperadoresFiltros.Igual, New TValue(1))
                    objQueryDescClientes.Where(New TField("D", "Descuento_Fecha_inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetDate(DateAndTime.Now)))
                    objQueryDescClientes.Where(New TField("D", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetDate(DateAndTime.Now)))
                    objQueryDescClientes.Where(New TField("D", "Descuento_Hora_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetTime(DateAndTime.Now)))
                    objQueryDescClientes.Where(New TField("D", "Descuento_Hora_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetTime(DateAndTime.Now)))
                    objQueryDescClientes.Where(New TField("D", "Descuento_Dia" & IIf(DateAndTime.Now.DayOfWeek = DayOfWeek.Sunday, "7", DateAndTime.Now.DayOfWeek)), OperadoresFiltros.Diferente, New TValue(0))

                    objQueryDescClientes.Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
                    objQueryDescClientes.Where(New TField("S", "Suc_id"), OperadoresFiltros.Igual, New TValue(pAXS.Suc_Id))
                    objQueryDescClientes.Where(New TField("S", "Descuento_ID"), OperadoresFiltros.Igual, New TField("D", "Descuento_ID"))

                    objQueryDescClientes.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
                    objQueryDescClientes.Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TField("D", "Descuento_ID"))
                    objQueryDescClientes.WhereOR(True, New TWhere(New TField("A", "Categoria_id"), OperadoresFiltros.Igual, New TValue(0)), _
                                                 New TWhere(New TField("A", "Categoria_id"), OperadoresFiltros.Igual, New TValue(pCategoria_id)))

                    objQueryDescClientes.WhereOR(True, New TWhere(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(0)), _
                                                         New TWhere(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(pSubCategoria_Id)))

                    objQueryDescClientes.WhereOR(True, New TWhere(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TValue(0)), _
                                                                 New TWhere(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TValue(pSubCategoria2_Id)))

                    objQueryDescClientes.WhereOR(True, New TWhere(New TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TValue(0)), _
                                                                 New TWhere(New TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TValue(pSubCategoria3_Id)))

                    objQueryDescClientes.WhereOR(True, New TWhere(New TField("A", "SubCategoria4_Id"), OperadoresFiltros.Igual, New TValue(0)), _
                                                                 New TWhere(New TField("A", "SubCategoria4_Id"), OperadoresFiltros.Igual, New TValue(pSubCategoria4_Id)))

                    objQueryDescClientes.Where(New TField("DVAE", "Emp_Id"), OperadoresFiltros.Es_Nulo, New TValue(""))

                    'DESCUENTOS POR DEPARTAMENTO
                    objQueryDepto.Selected(New TField("D", "Descuento_id"))
                    objQueryDepto.Selected(New TField("D", "Tipo_id"))
                    objQueryDepto.Selected(New TField("D", "Descuento_Nombre"))
                    ' Under code 1 the credit column is given the alias Descuento_Monto, so the
                    ' union column name stays the same under either code.
                    If pForma_Pago_Descuento = 1 Then
                        objQueryDepto.Selected(New TField("D", "Descuento_Monto_Credito", "Descuento_Monto"))
                    Else
                        objQueryDepto.Selected(New TField("D", "Descuento_Monto"))
                    End If
                    objQueryDepto.Selected(New TField("D", "Descuento_Aplica_Cliente"))
                    objQueryDepto.Selected(New TField("D", "Descuento_Precio_Default"))
                    objQueryDepto.Selected(New TField("D", "Descuento_Precio"))
                    objQueryDepto.Selected(New TValue(OrigenDescuento.ProductoExterno, "Origen"))
                    objQueryDepto.Selected(New TField("D", "Descuento_Aplica_Tipo_Cliente"))
                    objQueryDepto.Selected(New TField("D", "Descuento_Aplica_Marca_Comercial"))
                    objQueryDepto.From(New TFrom("Descuento_Venta", "D", True))
                    objQueryDepto.From(New TFrom("Descuento_Venta_Sucursal", "S", True))
                    objQueryDepto.From(New TFrom("Descuento_Venta_Departamento", "A", True))
                    objQueryDepto.From(objJoinDescuento)
                    objQueryDepto.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TValue(pAXS.Emp_Id))
                    objQueryDepto.Where(New TField("D", "Descuento_id"), OperadoresFiltros.Diferente, New TValue(0))
                    If Not pEsExpress Then
                        objQueryDepto.Where(New TField("D", "Descuento_Aplica_Express"), OperadoresFiltros.Igual, New TValue(0))
                    End If
                    objQueryDepto.Where(New TField("D", "Descuento_Aplica_Automatico"), OperadoresFiltros.Igual, New TValue(1))
                    objQueryDepto.Where(New TField("D", "Descuento_Fecha_inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetDate(DateAndTime.Now)))
                    objQueryDepto.Where(New TField("D", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetDate(DateAndTime.Now)))
                    objQueryDepto.Where(New TField("D", "Descuento_Hora_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetTime(DateAndTime.Now)))
                    objQueryDepto.Where(New TField("D", "Descuento_Hora_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetTime(DateAndTime.Now)))
                    objQueryDepto.Where(New TField("D", "Descuento_Dia" & IIf(DateAndTime.Now.DayOfWeek = DayOfWeek.Sunday, "7", DateAndTime.Now.DayOfWeek)), OperadoresFiltros.Diferente, New TValue(0))

                    objQueryDepto.Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
                    objQueryDepto.Where(New TField("S", "Suc_id"), OperadoresFiltros.Igual, New TValue(pAXS.Suc_Id))
                    objQueryDepto.Where(New TField("S", "Descuento_ID"), OperadoresFiltros.Igual, New TField("D", "Descuento_ID"))

                    objQueryDepto.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
                    objQueryDepto.Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TField("D", "Descuento_ID"))
                    objQueryDepto.Where(New TField("A", "Depto_id"), OperadoresFiltros.Igual, New TValue(pDepto_id))
                    objQueryDepto.Where(New TField("DVAE", "Emp_Id"), OperadoresFiltros.Es_Nulo, New TValue(""))

                    'DESCUENTOS POR PROVEEDOR
                    objQueryProv.Selected(New TField("D", "Descuento_id"))
                    objQueryProv.Selected(New TField("D", "Tipo_id"))
                    objQueryProv.Selected(New TField("D", "Descuento_Nombre"))
                    ' The provider query chooses its amount column the same way the department
                    ' query does.
                    If pForma_Pago_Descuento = 1 Then
                        objQueryProv.Selected(New TField("D", "Descuento_Monto_Credito", "Descuento_Monto"))
                    Else
                        objQueryProv.Selected(New TField("D", "Descuento_Monto"))
                    End If
                    objQueryProv.Selected(New TField("D", "Descuento_Aplica_Cliente"))
                    objQueryProv.Selected(New TField("D", "Descuento_Precio_Default"))
                    objQueryProv.Selected(New TField("D", "Descuento_Precio"))
                    objQueryProv.Selected(New TValue(OrigenDescuento.ProductoExterno, "Origen"))
                    objQueryProv.Selected(New TField("D", "Descuento_Aplica_Tipo_Cliente"))
                    objQueryProv.Selected(New TField("D", "Descuento_Aplica_Marca_Comercial"))
                    objQueryProv.From(New TFrom("Descuento_Venta", "D", True))
                    objQueryProv.From(New TFrom("Descuento_Venta_Sucursal", "S", True))
                    objQueryProv.From(New TFrom("Articulo_X_Proveedor", "AXP", True))
                    objQueryProv.From(New TFrom("Descuento_Venta_Proveedor", "A", True))
                    objQueryProv.From(objJoinDescuento)
                    objQueryProv.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TValue(pAXS.Emp_Id))
                    objQueryProv.Where(New TField("D", "Descuento_id"), OperadoresFiltros.Diferente, New TValue(0))
                    If Not pEsExpress Then
                        objQueryProv.Where(New TField("D", "Descuento_Aplica_Express"), OperadoresFiltros.Igual, New TValue(0))
                    End If
                    objQueryProv.Where(New TField("D", "Descuento_Aplica_Automatico"), OperadoresFiltros.Igual, New TValue(1))
                    objQueryProv.Where(New TField("D", "Descuento_Fecha_inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetDate(DateAndTime.Now)))
                    objQueryProv.Where(New TField("D", "Descuento_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetDate(DateAndTime.Now)))
                    objQueryProv.Where(New TField("D", "Descuento_Hora_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Rutinas.GetTime(DateAndTime.Now)))
                    objQueryProv.Where(New TField("D", "Descuento_Hora_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetTime(DateAndTime.Now)))
                    objQueryProv.Where(New TField("D", "Descuento_Dia" & IIf(DateAndTime.Now.DayOfWeek = DayOfWeek.Sunday, "7", DateAndTime.Now.DayOfWeek)), OperadoresFiltros.Diferente, New TValue(0))

                    objQueryProv.Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
                    objQueryProv.Where(New TField("S", "Suc_id"), OperadoresFiltros.Igual, New TValue(pAXS.Suc_Id))
                    objQueryProv.Where(New TField("S", "Descuento_ID"), OperadoresFiltros.Igual, New TField("D", "Descuento_ID"))

                    objQueryProv.Where(New TField("AXP", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
                    objQueryProv.Where(New TField("AXP", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pAXS.Articulo_Id))
                    objQueryProv.Where(New TField("AXP", "Prov_id"), OperadoresFiltros.Diferente, New TValue(0))

                    objQueryProv.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
                    objQueryProv.Where(New TField("A", "Descuento_ID"), OperadoresFiltros.Igual, New TField("D", "Descuento_ID"))
                    objQueryProv.Where(New TField("A", "Prov_id"), OperadoresFiltros.Igual, New TField("AXP", "Prov_id"))
                    objQueryProv.Where(New TField("DVAE", "Emp_Id"), OperadoresFiltros.Es_Nulo, New TValue(""))
            End Select

            ' This check runs after the queries are built but before anything is opened. Because
            ' the method's own Catch handles the exception, a customer id of 0 makes the method
            ' return Nothing.
            If pCliente.Cliente_Id = 0 Then
                Throw New Exception("Cliente no existe")
            End If

            'DESCUENTOS DE MARGEN DE UTILIDAD
            If pCliente.Descuento > 0 Then

                ' The customer discount is considered only when the customer has one. It is
                ' offered only if the article's margin at the customer's price level reaches the
                ' customer's required profit.
                Dim pTipoMargen As Double = 0

                ' With a positive cost, the margin comes from the article's Margen column that
                ' matches pCliente.Precio. A price level outside 1 to 6 leaves the margin at 0.
                If _Cols.Costo > 0 Then
                    Select Case pCliente.Precio
                        Case 1
                            pTipoMargen = pAXS.Margen1
                        Case 2
                            pTipoMargen = pAXS.Margen2
                        Case 3
                            pTipoMargen = pAXS.Margen3
                        Case 4
                            pTipoMargen = pAXS.Margen4
                        Case 5
                            pTipoMargen = pAXS.Margen5
                        Case 6
                            pTipoMargen = pAXS.Margen6
                    End Select
                Else
                    ' With a cost of zero or less, the margin is taken as 100.
                    pTipoMargen = 100
                End If


                ' For example, price level 3 with Margen3 = 25 and Utilidad = 20 passes (25 >=
                ' 20), so the customer query is built. The same customer with Margen3 = 15 gets no
                ' customer row. With zero cost, the 100 passes any Utilidad up to 100.
                If pTipoMargen >= pCliente.Utilidad Then

                    objDescuentoMaxCliente = New TQuery(_Transaccion.Conexion)

                    ' The customer row is built from constants so that it fits the union's ten
                    ' columns. It has id 0, type 4, a fixed name, the customer's discount as the
                    ' amount and the customer's price level as the price, and it is flagged as a
                    ' default-price discount.
                    objDescuentoMaxCliente.Selected(New TValue(0, "Descuento_id"))
                    objDescuentoMaxCliente.Selected(New TValue(4, "Tipo_id"))
                    objDescuentoMaxCliente.Selected(New TValue("Descuento de Cliente", "Descuento_Nombre"))
                    objDescuentoMaxCliente.Selected(New TField("C", "Cliente_Descuento", "Descuento_Monto"))
                    objDescuentoMaxCliente.Selected(New TValue(False, "Descuento_Aplica_Cliente"))
                    objDescuentoMaxCliente.Selected(New TValue(True, "Descuento_Precio_Default"))
                    objDescuentoMaxCliente.Selected(New TField("C", "Cliente_Precio", "Descuento_Precio"))
                    objDescuentoMaxCliente.Selected(New TValue(OrigenDescuento.Cliente, "Origen"))
                    objDescuentoMaxCliente.Selected(New TValue(False, "Descuento_Aplica_Tipo_Cliente"))
                    objDescuentoMaxCliente.Selected(New TValue(False, "Descuento_Aplica_Marca_Comercial"))
                    objDescuentoMaxCliente.From(New TFrom("Cliente", "C", True))
                    objDescuentoMaxCliente.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TValue(pAXS.Emp_Id))
                    objDescuentoMaxCliente.Where(New TField("C", "Cliente_id"), OperadoresFiltros.Igual, New TValue(pCliente.Cliente_Id))
                    ' A customer whose stored Cliente_Descuento is 0 produces no row, even after
                    ' passing the margin check.
                    objDescuentoMaxCliente.Where(New TField("C", "Cliente_Descuento"), OperadoresFiltros.Diferente, New TValue(0))


                End If
            End If


            ' The queries are added in a fixed order: article, category, department, provider, and
            ' then the customer row when there is one. That order is what later decides which row
            ' comes first.
            objUnion.AddSql(objQueryCategoria)
            objUnion.AddSql(objQueryDescClientes)
            objUnion.AddSql(objQueryDepto)
            ' objDescuentoMaxCliente is created only when the margin check passed; otherwise it
            ' stays Nothing. The descending Descuento_Monto order is always placed on whichever
            ' query is added to the union last.
            If Not IsNothing(objDescuentoMaxCliente) Then
                objDescuentoMaxCliente.OrdenBy("", "Descuento_Monto", TipoOrden.Descendente)
                objUnion.AddSql(objQueryProv)
                objUnion.AddSql(objDescuentoMaxCliente)
            Else
                objQueryProv.OrdenBy("", "Descuento_Monto", TipoOrden.Descendente)
                objUnion.AddSql(objQueryProv)
            End If


            ' A failed open returns Nothing, the same result as an empty union.
            If objUnion.Open Then
                If objUnion.Data.Rows.Count > 0 Then
                    ' _Cols.Descuentos is replaced as soon as any rows come back, before it is
                    ' known whether a discount will be chosen. On the empty-table path below it
                    ' keeps the fresh, unfilled record.
                    _Cols.Descuentos = New TRegFacturaDescuento
                    objUnion.Data.TableName = "Descuentos"

                    Dim pTmpDesc As DataTable

                    ' Determina_Descuentos_Cliente works on a copy, so objUnion.Data stays as
                    ' read. The row count is checked again after the call, and the first row of
                    ' whatever the copy then holds becomes the chosen discount.
                    pTmpDesc = objUnion.Data.Copy

                    If Determina_Descuentos_Cliente(pTmpDesc, pAXS.Emp_Id, pCliente, pMarcaComercial_Id) Then
                        If pTmpDesc.Rows.Count > 0 Then
                            ' These casts throw on a DBNull value, and the Catch then turns the
                            ' whole call into Nothing. Descuento_Precio is cast with CInt, so a
                            ' fractional price level is rounded.
                            _Cols.Descuentos.ID = CInt(pTmpDesc.Rows(0)("Descuento_id"))
                            _Cols.Descuentos.Nombre = CStr(pTmpDesc.Rows(0)("Descuento_Nombre"))
                            _Cols.Descuentos.Porcentaje = CDbl(pTmpDesc.Rows(0)("Descuento_Monto"))
                            _Cols.Descuentos.Tipo = CInt(pTmpDesc.Rows(0)("Tipo_id"))
                            _Cols.Descuentos.Origen = CInt(pTmpDesc.Rows(0)("Origen"))
                            _Cols.Descuentos.PrecioDefault = CBool(pTmpDesc.Rows(0)("Descuento_Precio_Default"))
                            _Cols.Descuentos.Precio = CInt(pTmpDesc.Rows(0)("Descuento_Precio"))
                            ' The copy is returned with its first row already recorded in
                            ' _Cols.Descuentos.
                            Return pTmpDesc
                        End If
                    End If
                    ' Clone returns the union's columns with no rows. The caller gets an empty
                    ' table when discounts were found but none survived
                    ' Determina_Descuentos_Cliente, and Nothing when none were found at all.
                    Return objUnion.Data.Clone
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If

        Catch ex As Exception
            ' Any exception from building, opening or reading the union lands here. When rows had
            ' already been returned, _Cols.Descuentos may by then hold a new or partly filled
            ' record.
            Return Nothing
        End Try
    End Function

#End Region


End Class
