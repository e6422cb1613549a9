' Builds the query for a detailed sales report and stores its result. Invoice and ticket headers
' are each left-joined to their detail lines and filtered by company, an optional branch list and
' a date range. The two selects are stacked with UNION ALL into a derived table F, which is then
' joined to branch, article and user tables to produce formatted report columns. Generar_Query
' fills the inherited _Query, and LlenarDataSet takes the resulting DataTable and adds a copy of
' it to _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRegFact_VentasMensualesDetallado
    Inherits TReporteBase

    ''' <summary>
    ''' Hands the report parameters and the dataset name "DsReportes" to TReporteBase, which holds
    ''' them as _Param and _Datos.
    ''' </summary>
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        Dim ParamGenerales As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)
        ParamGenerales.Load()
        '****************************************************************************************************
        '* Consulta
        '****************************************************************************************************
        Dim JDetFacturas As New TJoin(TTipoJoin.Left, "Factura_Detalle", "B", True)
        With JDetFacturas
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TField("B", "TipoDoc_id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField("B", "Caja_Id"))
            .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Factura_Id"))
        End With

        Dim Sql1 As New TQuery(_Transaccion.Conexion)

        ' The column list has 16 entries, and Sql2 must keep the same order because the union
        ' pairs its columns by position.
        With Sql1
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("B", "Articulo_Id"))
            .Selected(New TField("A", "Factura_Id"))
            .Selected(New TField("B", "Detalle_Articulo_Nombre"))
            .Selected(New TField("A", "Factura_Fecha"))
            .Selected(New TField("A", "Factura_Cliente"))
            .Selected(New TField("A", "Factura_Folio_Electronico"))
            .Selected(New TField("B", "Detalle_Impuesto_Porc"))
            .Selected(New TField("B", "Detalle_Descuento_Porc"))
            .Selected(New TField("A", "Usuario_Id"))
            .Selected(New TField("A", "Caja_Id"))
            .Selected(New TField("B", "Detalle_Cantidad"))
            .Selected(New TField("B", "Detalle_Precio_Unitario"))
            .Selected(New TField("B", "Detalle_Descuento_Monto"))
            .Selected(New TField("B", "Detalle_Total"))

            .From(New TFrom("Factura_Encabezado", "A", True))
            .From(JDetFacturas)
            ' An empty branch list adds no branch filter, so every branch of the company is
            ' included. Otherwise TConjunto turns the list into an IN set.
            If _Param.Sucursales <> "" Then .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            ' One day is added to the end date, compared with <, so rows timed after midnight on the
            ' last day still fall inside the range and none of the next day does.
            .Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
        End With

        ' Ticket headers and ticket details are joined on the same five keys as invoices.
        Dim JDetTickets As New TJoin(TTipoJoin.Left, "Ticket_Detalle", "B", True)
        With JDetTickets
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TField("B", "TipoDoc_id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField("B", "Caja_Id"))
            .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Factura_Id"))
        End With

        Dim Sql2 As New TQuery(_Transaccion.Conexion)

        With Sql2
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("B", "Articulo_Id"))
            .Selected(New TField("A", "Factura_Id"))
            .Selected(New TField("B", "Detalle_Articulo_Nombre"))
            .Selected(New TField("A", "Factura_Fecha"))
            .Selected(New TField("A", "Factura_Cliente"))
            .Selected(New TField("A", "Factura_Folio_Electronico"))
            .Selected(New TField("B", "Detalle_Impuesto_Porc"))
            .Selected(New TField("B", "Detalle_Descuento_Porc"))
            .Selected(New TField("A", "Usuario_Id"))
            .Selected(New TField("A", "Caja_Id"))
            .Selected(New TField("B", "Detalle_Cantidad"))
            .Selected(New TField("B", "Detalle_Precio_Unitario"))
            .Selected(New TField("B", "Detalle_Descuento_Monto"))
            .Selected(New TField("B", "Detalle_Total"))

            .From(New TFrom("Ticket_Encabezado", "A", True))
            .From(JDetTickets)
            ' The filters repeat the invoice ones, so both halves of the union cover the same
            ' company, branches and dates.
            If _Param.Sucursales <> "" Then .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
        End With

        ' UNION ALL keeps duplicate rows, so an invoice line and a ticket line with identical
        ' values both appear.
        Dim Union As New TUnion(_Transaccion.Conexion)
        With Union
            .Aplicar_Union_All = True
            .AddSql(Sql1)
            .AddSql(Sql2)
        End With

        ' Lines are split by the article's parent code, with null counted as blank. When there is
        ' no parent code, the absolute quantity goes in Unidades and Fracciones gets 0. When there
        ' is a parent code, the two are swapped. Abs makes a quantity of -3 show as 3.
        Dim ColCaseUnidades As New TCase(New TIsNull(New TField("D", "Articulo_Codigo_Padre"), New TValue("")), New TValue(0), "Unidades")
        ColCaseUnidades.AddWhen(New TValue(""), New TAbs(New TField("F", "Detalle_Cantidad")))
        Dim ColCaseFracciones As New TCase(New TIsNull(New TField("D", "Articulo_Codigo_Padre"), New TValue("")), New TAbs(New TField("F", "Detalle_Cantidad")), "Fracciones")
        ColCaseFracciones.AddWhen(New TValue(""), New TValue(0))
        ' The unit price is split the same way between the 'Precio Unidades' and 'Precio
        ' Fracciones' columns, following the parent-code test used for the quantities.
        Dim ColCasePreUnids As New TCase(New TIsNull(New TField("D", "Articulo_Codigo_Padre"), New TValue("")), New TValue(0), "'Precio Unidades'")
        ColCasePreUnids.AddWhen(New TValue(""), New TIsNull(New TField("F", "Detalle_Precio_Unitario"), New TValue("")))
        Dim ColCasePreFrac As New TCase(New TIsNull(New TField("D", "Articulo_Codigo_Padre"), New TValue("")), New TIsNull(New TField("F", "Detalle_Precio_Unitario"), New TValue("")), "'Precio Fracciones'")
        ColCasePreFrac.AddWhen(New TValue(""), New TValue(0))

        ' Left joins keep lines whose branch or article is not found. A missing article leaves
        ' Articulo_Codigo_Padre null, which the CASE columns treat as blank.
        Dim JSucursal As New TJoin(TTipoJoin.Left, "Sucursal", "C", True)
        With JSucursal
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
        End With

        Dim JArticulo As New TJoin(TTipoJoin.Left, "Articulo", "D", True)
        With JArticulo
            .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            .Where(New TField("F", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))
        End With

        ' This join is inner, so any line whose Usuario_Id has no row in Seg_Usuario is dropped
        ' from the report.
        Dim JUsuario As New TJoin(TTipoJoin.Inner, "Seg_Usuario", "E", True)
        With JUsuario
            .Where(New TField("F", "Usuario_Id"), OperadoresFiltros.Igual, New TField("E", "Usuario_Id"))
        End With

        ' Net subtotal is quantity times the discounted unit price. For example, 3 × (10 − 1.5) =
        ' 25.5.
        Dim ColSubtotalNeto As New TExpOperation(New TField("F", "Detalle_Cantidad"),
                                                 OperacionExp.Mult,
                                                 New TExpOperation(New TField("F", "Detalle_Precio_Unitario"),
                                                            OperacionExp.Resta,
                                                            New TField("F", "Detalle_Descuento_Monto")))
        ' The fields are unqualified, so the database resolves them among the joined tables.
        ' Detalle_Total is multiplied by Detalle_Cantidad.
        Dim ColSubtotalBruto As New TExpOperation(New TField("Detalle_Total"),
                        OperacionExp.Mult, New TField("Detalle_Cantidad"))

        '****************************************************************************************************
        '* Consulta
        '****************************************************************************************************

        With _Query
            .Selected(New TField("F", "Suc_Id", "'ID Sucursal'"))
            .Selected(New TField("C", "Suc_Nombre", "Sucursal"))
            .Selected(New TField("F", "Articulo_Id", "'ID Artículo'"))
            .Selected(New TField("F", "Detalle_Articulo_Nombre", "Artículo"))
            ' FORMAT uses .NET-style patterns, where 'hh' is a 12-hour clock with no AM/PM marker,
            ' so 14:30 shows as 02:30.
            .Selected(New TField("", "Format(F.Factura_Fecha,'dd/MM/yyyy hh:mm')", "Fecha"))
            .Selected(New TField("F", "Factura_Cliente", "'Nombre Cliente'"))
            ' Each part is zero-padded and then cut to its width with RIGHT. Branch 2, register 5
            ' and document 1234 give "002-005-00001234". A branch of 1234 would be cut to "234".
            .Selected(New TField("", "RIGHT('000' + Cast(F.Suc_Id as varchar(15)), 3) + '-' + RIGHT('000' + Cast(F.Caja_Id as varchar(15)),3) + '-' + RIGHT('00000000' + cast(F.Factura_Id as varchar),8)", "'ID Doc Referencia'"))
            ' The expression carries its own alias. The literal '''' adds one apostrophe, so folio
            ' ABC becomes 'ABC. With +, a null folio makes the whole value null.
            .Selected(New TField("'''' + F.Factura_Folio_Electronico 'ID Doc Electrónico'"))
            .Selected(ColCaseUnidades)
            .Selected(ColCaseFracciones)
            .Selected(ColCasePreUnids)
            .Selected(ColCasePreFrac)
            .Selected(New TField("F", "Detalle_Impuesto_Porc", "'% Impuesto'"))
            .Selected(New TField("F", "Detalle_Descuento_Porc", "'% Descuento'"))
            ' Both subtotals are rounded to two decimals.
            .Selected(New TRound(ColSubtotalNeto, 2, "'Subtotal Neto'", 0))
            .Selected(New TRound(ColSubtotalBruto, 2, "'Subtotal Bruto'", 0))
            .Selected(New TField("F", "Usuario_Id", "'ID Cajero'"))
            .Selected(New TField("E", "Usuario_Nombre", "'Cajero'"))
            .Selected(New TField("F", "Caja_Id", "Caja"))
            ' The union becomes derived table F, and every later join and column refers to that
            ' alias.
            .From(New TFrom(Union, "F"))
            .From(JSucursal)
            .From(JArticulo)
            .From(JUsuario)
            ' Rows are ordered by branch, then article, then document date.
            .OrdenBy("F", "Suc_Id")
            .OrdenBy("F", "Articulo_Id")
            .OrdenBy("F", "Factura_Fecha")
        End With
    End Sub

    ''' <summary>
    ''' A null table adds nothing to _Datos. Otherwise the table is renamed before it is copied.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "DevolucionesconSaldos"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    ''' <summary>
    ''' DataTable.Copy brings over the structure, the rows and the name set in LlenarDataSet. _Datos
    ''' therefore receives a separate table rather than Dt itself.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Dt2 As New DataTable("DevolucionesconSaldos")
        Dt2 = Dt.Copy
        Return Dt2
    End Function

End Class
