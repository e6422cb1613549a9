' Builds the data for a report of coupon sales per article, taken from both invoices and tickets.
' Generar_Query assembles two parallel queries, one over the Factura tables and one over the
' Ticket tables. Each joins the coupon line (A) to its article, its document header, one matching
' detail line, the article's house and the cashier, and both queries go to _Union. PrimeraLinea
' supplies the correlated subquery that chooses which detail line a coupon line is paired with.
' When a result arrives, LlenarDataSet stores a copy of it named Ventas in _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepFact_VentasXArticuloCuponAutomatico
    Inherits TReporteBase
    ''' <summary>
    ''' Only forwards the report parameters and the name DsReportes to TReporteBase; the filters
    ''' below read those parameters through _Param.
    ''' </summary>
    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
    Protected Overrides Sub Generar_Query()
        Dim QFactura As TQuery = New TQuery(_Transaccion.Conexion)
        Dim QTicket As TQuery = New TQuery(_Transaccion.Conexion)
        ' _Query is reset to Nothing; what this method produces is the two queries added to _Union
        ' at the end.
        _Query = Nothing
        ' The three CASE columns below split the same Detalle_Cupon_Monto by Promocion_Cupon_Tipo,
        ' so for types 1 to 3 only one column carries it: type 1 goes to the discount column, type
        ' 2 to the amount column and type 3 to the unpaid-pieces column, while the other two get
        ' 0. For a type 2 coupon with monto 50, the row reads 0, 50, 0.
        Dim Cupon_Descuento As TCase = New TCase(New TField("A", "Promocion_Cupon_Tipo"), "Promocion_Cupon_Descuento")
        Cupon_Descuento.AddWhen(New TValue(1), New TField("A", "Detalle_Cupon_Monto"))
        Cupon_Descuento.AddWhen(New TValue(2), New TValue(0))
        Cupon_Descuento.AddWhen(New TValue(3), New TValue(0))


        Dim Cupon_Monto As TCase = New TCase(New TField("A", "Promocion_Cupon_Tipo"), "Promocion_Cupon_Monto")
        Cupon_Monto.AddWhen(New TValue(1), New TValue(0))
        Cupon_Monto.AddWhen(New TValue(2), New TField("A", "Detalle_Cupon_Monto"))
        Cupon_Monto.AddWhen(New TValue(3), New TValue(0))

        Dim Cupon_Piezas_No_Cobradas As TCase = New TCase(New TField("A", "Promocion_Cupon_Tipo"), "Promocion_Cupon_Piezas_Nocobradas")
        Cupon_Piezas_No_Cobradas.AddWhen(New TValue(1), New TValue(0))
        Cupon_Piezas_No_Cobradas.AddWhen(New TValue(2), New TValue(0))
        Cupon_Piezas_No_Cobradas.AddWhen(New TValue(3), New TField("A", "Detalle_Cupon_Monto"))


        ' Order matters in this select list: QTicket repeats these columns in the same order so
        ' that the two result sets line up in the union.
        QFactura.Selected(New TField("A", "Articulo_Id"))
        QFactura.Selected(New TField("B", "Articulo_Nombre"))

        QFactura.Selected(New TField("C", "Factura_Fecha"))

        QFactura.Selected(New TField("D", "Detalle_Precio_Unitario"))
        QFactura.Selected(New TField("D", "Detalle_Cantidad"))

        QFactura.Selected(Cupon_Descuento)
        QFactura.Selected(Cupon_Monto)
        QFactura.Selected(Cupon_Piezas_No_Cobradas)

        QFactura.Selected(New TField("B", "Casa_Id"))
        QFactura.Selected(New TField("C", "Usuario_Id"))

        QFactura.Selected(New TField("E", "Casa_Nombre"))
        QFactura.Selected(New TField("F", "Usuario_Nombre"))

        ' The aliases are fixed: the Where clauses below and the PrimeraLinea subquery refer to A
        ' as the coupon table, so renaming an alias means changing them too.
        QFactura.From(New TFrom("Factura_Detalle_Cupon", "A", True))
        QFactura.From(New TFrom("Articulo", "B", True))
        QFactura.From(New TFrom("Factura_Encabezado", "C", True))
        QFactura.From(New TFrom("Factura_Detalle", "D", True))
        QFactura.From(New TFrom("Casa", "E", True))
        QFactura.From(New TFrom("Seg_Usuario", "F", True))

        ' Coupon lines are limited to the chosen company, document type 1, the listed branches and
        ' positive Caja_Id, Factura_Id and Detalle_Id. Every other table is tied to A field by
        ' field, so these filters carry through the joins.
        QFactura.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
        QFactura.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(1))
        QFactura.Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
        QFactura.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Mayor, New TValue(0))

        QFactura.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Mayor, New TValue(0))
        QFactura.Where(New TField("A", "Detalle_Id"), OperadoresFiltros.Mayor, New TValue(0))
        QFactura.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))

        QFactura.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
        ' The house filter is added only when Casas is not empty; otherwise articles of every
        ' house pass. Sucursales has no such guard.
        If _Param.Casas <> "" Then
            QFactura.Where(New TField("B", "Casa_Id"), OperadoresFiltros.En, New TConjunto(_Param.Casas))
        End If

        ' The header is matched on all five document key fields of the coupon line.
        QFactura.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        QFactura.Where(New TField("C", "TipoDoc_id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_id"))
        QFactura.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
        QFactura.Where(New TField("C", "Caja_Id"), OperadoresFiltros.Igual, New TField("A", "Caja_Id"))
        QFactura.Where(New TField("C", "Factura_Id"), OperadoresFiltros.Igual, New TField("A", "Factura_Id"))

        If _Param.Cajeros <> "" Then
            QFactura.Where(New TField("C", "Usuario_Id"), OperadoresFiltros.En, New TConjunto(_Param.Cajeros))
        End If

        ' Factura_Fecha is turned into YYYYMMDD text and compared inclusively with Fecha_Inicio
        ' and Fecha_Fin. Because the bounds are compared as text, they must use the same format;
        ' fixed-width YYYYMMDD text sorts in date order.
        QFactura.Where(New TDateTOString(New TField("C", "Factura_Fecha"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
        QFactura.Where(New TDateTOString(New TField("C", "Factura_Fecha"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

        QFactura.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        QFactura.Where(New TField("D", "TipoDoc_id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_id"))
        QFactura.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
        QFactura.Where(New TField("D", "Caja_Id"), OperadoresFiltros.Igual, New TField("A", "Caja_Id"))
        QFactura.Where(New TField("D", "Factura_Id"), OperadoresFiltros.Igual, New TField("A", "Factura_Id"))
        ' A coupon's Detalle_Id numbers the coupons, not the detail lines, so each coupon line
        ' pairs with the first detail line of its article in the same document.
        QFactura.Where(New TField("D", "Detalle_Id"), OperadoresFiltros.Igual, Nothing, PrimeraLinea("Factura_Detalle"))
        ' Together with the subquery above, each coupon line joins only the first detail line of
        ' its article. A coupon whose article has no detail line in the document yields no row,
        ' because MIN over no rows is NULL and the equality fails.
        QFactura.Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

        QFactura.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        ' The house name comes through the article: E is keyed by company and B's Casa_Id, not by
        ' any field of the coupon line.
        QFactura.Where(New TField("E", "Casa_Id"), OperadoresFiltros.Igual, New TField("B", "Casa_Id"))

        ' The cashier is matched by Usuario_Id alone, without Emp_Id.
        QFactura.Where(New TField("F", "Usuario_Id"), OperadoresFiltros.Igual, New TField("C", "Usuario_Id"))


        ' The ticket query mirrors the invoice query over the Ticket tables, with the same columns
        ' and filters. It still uses the Factura_Id and Factura_Fecha field names and TipoDoc_id
        ' 1, so a change to one query usually needs the same change in the other.
        QTicket.Selected(New TField("A", "Articulo_Id"))
        QTicket.Selected(New TField("B", "Articulo_Nombre"))

        QTicket.Selected(New TField("C", "Factura_Fecha"))

        QTicket.Selected(New TField("D", "Detalle_Precio_Unitario"))
        QTicket.Selected(New TField("D", "Detalle_Cantidad"))
        QTicket.Selected(Cupon_Descuento)
        QTicket.Selected(Cupon_Monto)
        QTicket.Selected(Cupon_Piezas_No_Cobradas)

        QTicket.Selected(New TField("B", "Casa_Id"))
        QTicket.Selected(New TField("C", "Usuario_Id"))

        QTicket.Selected(New TField("E", "Casa_Nombre"))
        QTicket.Selected(New TField("F", "Usuario_Nombre"))

        QTicket.From(New TFrom("Ticket_Detalle_Cupon", "A", True))
        QTicket.From(New TFrom("Articulo", "B", True))
        QTicket.From(New TFrom("Ticket_Encabezado", "C", True))
        QTicket.From(New TFrom("Ticket_Detalle", "D", True))
        QTicket.From(New TFrom("Casa", "E", True))
        QTicket.From(New TFrom("Seg_Usuario", "F", True))

        QTicket.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
        QTicket.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(1))
        QTicket.Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
        QTicket.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Mayor, New TValue(0))

        QTicket.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Mayor, New TValue(0))
        QTicket.Where(New TField("A", "Detalle_Id"), OperadoresFiltros.Mayor, New TValue(0))

        QTicket.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        QTicket.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
        If _Param.Casas <> "" Then
            QTicket.Where(New TField("B", "Casa_Id"), OperadoresFiltros.En, New TConjunto(_Param.Casas))
        End If

        QTicket.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        QTicket.Where(New TField("C", "TipoDoc_id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_id"))
        QTicket.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
        QTicket.Where(New TField("C", "Caja_Id"), OperadoresFiltros.Igual, New TField("A", "Caja_Id"))
        QTicket.Where(New TField("C", "Factura_Id"), OperadoresFiltros.Igual, New TField("A", "Factura_Id"))
        If _Param.Cajeros <> "" Then
            QTicket.Where(New TField("C", "Usuario_Id"), OperadoresFiltros.En, New TConjunto(_Param.Cajeros))
        End If
        QTicket.Where(New TDateTOString(New TField("C", "Factura_Fecha"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
        QTicket.Where(New TDateTOString(New TField("C", "Factura_Fecha"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

        QTicket.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        QTicket.Where(New TField("D", "TipoDoc_id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_id"))
        QTicket.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
        QTicket.Where(New TField("D", "Caja_Id"), OperadoresFiltros.Igual, New TField("A", "Caja_Id"))
        QTicket.Where(New TField("D", "Factura_Id"), OperadoresFiltros.Igual, New TField("A", "Factura_Id"))
        ' Same first-line pairing as the invoice query, with the subquery run over Ticket_Detalle.
        QTicket.Where(New TField("D", "Detalle_Id"), OperadoresFiltros.Igual, Nothing, PrimeraLinea("Ticket_Detalle"))
        QTicket.Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

        QTicket.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        QTicket.Where(New TField("E", "Casa_Id"), OperadoresFiltros.Igual, New TField("B", "Casa_Id"))

        QTicket.Where(New TField("F", "Usuario_Id"), OperadoresFiltros.Igual, New TField("C", "Usuario_Id"))

        ' Invoices are added before tickets; both queries select the same Cupon_* case objects
        ' built above.
        _Union.AddSql(QFactura)
        _Union.AddSql(QTicket)
    End Sub

    ''' <summary>
    ''' The lowest Detalle_Id of pTabla with the coupon line's (A) document and article.
    ''' </summary>
    Private Function PrimeraLinea(ByVal pTabla As String) As TQuery
        Dim QLinea As TQuery = New TQuery(_Transaccion.Conexion)
        QLinea.Selected(New TMin(New TField("DL", "Detalle_Id"), "Detalle_Id"))
        QLinea.From(New TFrom(pTabla, "DL", True))
        For Each Campo As String In {"Emp_Id", "TipoDoc_id", "Suc_Id", "Caja_Id", "Factura_Id", "Articulo_Id"}
            QLinea.Where(New TField("DL", Campo), OperadoresFiltros.Igual, New TField("A", Campo))
        Next
        Return QLinea
    End Function

    ''' <summary>
    ''' Receives the query result; a Nothing table adds nothing to _Datos, which leaves the report
    ''' without a Ventas table.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarDataset(Dt))
        End If

    End Sub
    Private Function GenerarDataset(ByVal Dt As DataTable) As DataTable
        ' The rename comes before the copy because DataTable.Copy keeps the source's TableName, so
        ' the returned table is also named Ventas. Returning a copy rather than Dt gives a table
        ' that belongs to no DataSet, which Tables.Add requires.
        Dt.TableName = "Ventas"
        Dim NewDT As DataTable = New DataTable("Ventas")
        NewDT = Dt.Copy
        Return NewDT
    End Function

End Class
