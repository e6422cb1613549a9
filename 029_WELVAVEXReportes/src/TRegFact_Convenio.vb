' Builds the data for an agreement-billing report: two queries read agreement lines with their
' header and detail rows, one from the ticket tables and one from the invoice tables, and their
' union becomes the derived table TMP. The outer query on TMP adds branch, agreement and active
' main-affiliate data and computes the reported columns. Generar_Query fills the inherited _Union
' and _Query, and LlenarDataSet then receives the resulting DataTable and adds a copy of it to the
' inherited _Datos set under a fixed table name.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRegFact_Convenio
    Inherits TReporteBase

    ''' <summary>
    ''' Passes the parameters and the fixed dataset name "DsReportes" to the base report.
    ''' </summary>
    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        ' In Visual Basic, "As New" on a multi-name declaration creates a separate TQuery for each
        ' name, so lQry1 and lQry2 are distinct queries on the same transaction connection.
        Dim lQry1, lQry2 As New TQuery(_Transaccion.Conexion)

        ' Ticket and invoice joins both use the aliases TE and TD, so the two branch queries can
        ' share identical select lists and filters that refer to TE and TD.
        Dim lJoinTic_Enc_Ticket_Det_Conv As New TJoin(TTipoJoin.INNER, "Ticket_Encabezado", "TE", True)
        ' Each header join matches the agreement line on the same five key columns (company,
        ' document type, branch, register, document id), and each detail join repeats those keys
        ' from header to detail.
        Dim lJoinFac_Enc_Ticket_Det_Conv, lJoinTic_Det, lJoinFac_Det, lJoinSucursal, lJoinConvenio, lJoinAfiliado As TJoin
        Dim lCase1, lCase2 As TCase

        With lJoinTic_Enc_Ticket_Det_Conv
            .Where(New TField("TDC", "Emp_Id"), OperadoresFiltros.Igual, New TField("TE", "Emp_Id"))
            .Where(New TField("TDC", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("TE", "TipoDoc_Id"))
            .Where(New TField("TDC", "Suc_Id"), OperadoresFiltros.Igual, New TField("TE", "Suc_Id"))
            .Where(New TField("TDC", "Caja_Id"), OperadoresFiltros.Igual, New TField("TE", "Caja_Id"))
            .Where(New TField("TDC", "Factura_Id"), OperadoresFiltros.Igual, New TField("TE", "Factura_Id"))
        End With

        lJoinFac_Enc_Ticket_Det_Conv = New TJoin(TTipoJoin.INNER, "Factura_Encabezado", "TE", True)
        With lJoinFac_Enc_Ticket_Det_Conv
            .Where(New TField("TDC", "Emp_Id"), OperadoresFiltros.Igual, New TField("TE", "Emp_Id"))
            .Where(New TField("TDC", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("TE", "TipoDoc_Id"))
            .Where(New TField("TDC", "Suc_Id"), OperadoresFiltros.Igual, New TField("TE", "Suc_Id"))
            .Where(New TField("TDC", "Caja_Id"), OperadoresFiltros.Igual, New TField("TE", "Caja_Id"))
            .Where(New TField("TDC", "Factura_Id"), OperadoresFiltros.Igual, New TField("TE", "Factura_Id"))
        End With

        lJoinTic_Det = New TJoin(TTipoJoin.INNER, "Ticket_Detalle", "TD", True)
        With lJoinTic_Det
            .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TField("TD", "Emp_Id"))
            .Where(New TField("TE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("TD", "TipoDoc_Id"))
            .Where(New TField("TE", "Suc_Id"), OperadoresFiltros.Igual, New TField("TD", "Suc_Id"))
            .Where(New TField("TE", "Caja_Id"), OperadoresFiltros.Igual, New TField("TD", "Caja_Id"))
            .Where(New TField("TE", "Factura_Id"), OperadoresFiltros.Igual, New TField("TD", "Factura_Id"))
        End With

        lJoinFac_Det = New TJoin(TTipoJoin.INNER, "Factura_Detalle", "TD", True)
        With lJoinFac_Det
            .Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TField("TD", "Emp_Id"))
            .Where(New TField("TE", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("TD", "TipoDoc_Id"))
            .Where(New TField("TE", "Suc_Id"), OperadoresFiltros.Igual, New TField("TD", "Suc_Id"))
            .Where(New TField("TE", "Caja_Id"), OperadoresFiltros.Igual, New TField("TD", "Caja_Id"))
            .Where(New TField("TE", "Factura_Id"), OperadoresFiltros.Igual, New TField("TD", "Factura_Id"))
        End With

        ' Joins from here on refer to TMP, the alias given to the union in the outer query, so
        ' they are only valid in that query.
        lJoinSucursal = New TJoin(TTipoJoin.INNER, "Sucursal", "A", True)
        With lJoinSucursal
            .Where(New TField("TMP", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("TMP", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
        End With

        ' As inner joins, branch and agreement drop any union row whose branch or agreement has no
        ' matching record.
        lJoinConvenio = New TJoin(TTipoJoin.INNER, "Convenio", "CON", True)
        With lJoinConvenio
            .Where(New TField("TMP", "Convenio_Id"), OperadoresFiltros.Igual, New TField("CON", "Convenio_Id"))
        End With

        ' The relationship and active filters sit in this left join's ON conditions, so rows with
        ' no active holder (Parentesco_Id 1) stay in the result with null APA columns, which the
        ' IsNull calls below handle.
        lJoinAfiliado = New TJoin(TTipoJoin.Left, "Convenio_Afiliado", "APA", True)
        With lJoinAfiliado
            .Where(New TField("TMP", "Convenio_Id"), OperadoresFiltros.Igual, New TField("APA", "Convenio_Id"))
            .Where(New TField("TMP", "Afiliado_Numero_Carne"), OperadoresFiltros.Igual, New TField("APA", "Afiliado_Numero_Carne"))
            .Where(New TField("APA", "Parentesco_Id"), OperadoresFiltros.Igual, New TValue(1))
            .Where(New TField("APA", "Afiliado_Activo"), OperadoresFiltros.Igual, New TValue(1))
        End With

        ' Reading the constructor as (input, else, alias): the input is the holder's name, or an
        ' empty string when there is no match, and Dependiente falls back to the name stored on
        ' the document.
        lCase1 = New TCase(New TIsNull(New TField("APA", "Afiliado_Nombre"), New TValue("")),
                           New TField("TMP", "Afiliado_Nombre"), "Dependiente")
        ' When that input equals the name stored on the document, Dependiente is empty, so a bill
        ' made for the holder shows no dependent.
        lCase1.AddWhen(New TField("TMP", "Afiliado_Nombre"), New TValue(""))

        ' Searched case with no input and an else value of 0, so Valor_Pagar is 0 unless the
        ' condition below holds.
        lCase2 = New TCase(Nothing, New TValue(0), "Valor_Pagar")
        ' With a financed amount above zero, the payable value is that amount plus the rounded
        ' summed financial discount: for example, 100 and 3.45 give 103.45, while 0 gives 0.
        lCase2.AddWhen(New TField("TMP", "Convenio_Monto_CoPago"), OperadoresFiltros.Mayor, New TValue(0),
                       New TExpOperation(New TField("TMP", "Convenio_Monto_CoPago"), OperacionExp.Suma, New TRound(New TField("TMP", "Monto_Desc_Financiero"), 2, 0)))

        With lQry1
            .Selected(New TField("TE", "Emp_Id"))
            .Selected(New TField("TE", "Suc_Id"))
            .Selected(New TField("TE", "Factura_Numero_CAI"))
            .Selected(New TField("TE", "Caja_id"))
            .Selected(New TField("TE", "Factura_Id"))
            .Selected(New TField("TDC", "Convenio_Id"))
            .Selected(New TField("TDC", "Afiliado_Numero_Carne"))
            .Selected(New TField("TDC", "Afiliado_Nombre"))
            .Selected(New TField("TDC", "Convenio_Monto_Cliente"))
            .Selected(New TField("TDC", "Convenio_Monto_CoPago"))
            .Selected(New TField("TE", "Factura_Fecha"))
            .Selected(New TField("TE", "Factura_Cliente_Plazo"))
            .Selected(New TField("TE", "Factura_Subtotal"))
            .Selected(New TField("TE", "Factura_Descuento"))
            .Selected(New TField("TE", "Factura_Impuesto"))
            .Selected(New TField("TE", "Factura_Servicios"))
            .Selected(New TField("TE", "Factura_Total"))
            .Selected(New TField("TE", "Resolucion_Tipo_Comprobante_FE"))
            .Selected(New TField("TE", "Factura_Numero"))
            ' The financial discount amounts from the detail rows are summed into
            ' Monto_Desc_Financiero, which the outer query rounds and adds.
            .Selected(New TSum(New TField("TD", "Detalle_Desc_Financiero_Monto"), "Monto_Desc_Financiero"))

            .From(New TFrom("Ticket_Detalle_Convenio", "TDC", True))
            .From(lJoinTic_Enc_Ticket_Det_Conv)
            .From(lJoinTic_Det)
            ' Filters apply to the agreement-line table: one company, plus branch and agreement
            ' lists taken from the report parameters.
            .Where(New TField("TDC", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("TDC", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("TDC", "Convenio_Id"), OperadoresFiltros.En, New TConjunto(_Param.Convenios))
            ' Style 112 turns the date into yyyymmdd text, so time of day is ignored and both
            ' range ends are inclusive, compared with the parameter values as text.
            .Where(New TField("Convert(varchar(10), TE.Factura_Fecha, 112)"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("Convert(varchar(10), TE.Factura_Fecha, 112)"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

        End With

        ' Must keep the same column count, order and types as lQry1, because the two are combined
        ' by union.
        With lQry2
            .Selected(New TField("TE", "Emp_Id"))
            .Selected(New TField("TE", "Suc_Id"))
            .Selected(New TField("TE", "Factura_Numero_CAI"))
            .Selected(New TField("TE", "Caja_id"))
            .Selected(New TField("TE", "Factura_Id"))
            .Selected(New TField("TDC", "Convenio_Id"))
            .Selected(New TField("TDC", "Afiliado_Numero_Carne"))
            .Selected(New TField("TDC", "Afiliado_Nombre"))
            .Selected(New TField("TDC", "Convenio_Monto_Cliente"))
            .Selected(New TField("TDC", "Convenio_Monto_CoPago"))
            .Selected(New TField("TE", "Factura_Fecha"))
            .Selected(New TField("TE", "Factura_Cliente_Plazo"))
            .Selected(New TField("TE", "Factura_Subtotal"))
            .Selected(New TField("TE", "Factura_Descuento"))
            .Selected(New TField("TE", "Factura_Impuesto"))
            .Selected(New TField("TE", "Factura_Servicios"))
            .Selected(New TField("TE", "Factura_Total"))
            .Selected(New TField("TE", "Resolucion_Tipo_Comprobante_FE"))
            .Selected(New TField("TE", "Factura_Numero"))
            .Selected(New TSum(New TField("TD", "Detalle_Desc_Financiero_Monto"), "Monto_Desc_Financiero"))

            ' Same shape as the ticket query, but reads from the invoice tables.
            .From(New TFrom("Factura_Detalle_Convenio", "TDC", True))
            .From(lJoinFac_Enc_Ticket_Det_Conv)
            .From(lJoinFac_Det)
            .Where(New TField("TDC", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("TDC", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("TDC", "Convenio_Id"), OperadoresFiltros.En, New TConjunto(_Param.Convenios))
            .Where(New TField("Convert(varchar(10), TE.Factura_Fecha, 112)"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("Convert(varchar(10), TE.Factura_Fecha, 112)"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
        End With

        ' Order of addition sets the order of the branches in the union; the union is then used
        ' below as the derived table TMP.
        _Union.AddSql(lQry1)
        _Union.AddSql(lQry2)

        With Me._Query
            ' Each concatenation joins the id converted to text, a "-" separator and the name into
            ' a single labelled column.
            .Selected(New TConcat(New TConvertToString(New TField("TMP", "Suc_Id")), New TField("A", "Suc_Nombre"), "Sucursal", "-"))
            .Selected(New TConcat(New TConvertToString(New TField("TMP", "Convenio_Id")), New TField("CON", "Convenio_Nombre"), "Convenio", "-"))
            .Selected(New TField("TMP", "Afiliado_Numero_Carne", "Beneficiario"))
            .Selected(New TIsNull(New TField("APA", "Afiliado_Nombre", "Beneficiario_Nombre"), New TValue(""), "Beneficiario_Nombre"))
            .Selected(lCase1)
            .Selected(New TField("TMP", "Factura_Numero_CAI", "NumFactura"))
            .Selected(New TField("TMP", "Factura_Id NumRefInternaFactura"))
            .Selected(New TField("TMP", "Factura_Fecha", "Factura_Fecha"))
            .Selected(New TField("TMP", "Factura_Cliente_Plazo", "Plazo"))
            .Selected(New TField("TMP", "Factura_Subtotal", "SubTotal"))
            .Selected(New TField("TMP", "Factura_Descuento", "Descuento"))
            .Selected(New TField("TMP", "Factura_Impuesto", "Impuesto"))
            .Selected(New TField("TMP", "Factura_Servicios", "Servicio"))
            .Selected(New TField("TMP", "Factura_Total", "Total"))
            ' The customer portion is shown as CoPago and the agreement co-pay amount as
            ' Total_Financiado; both feed the report under these aliases.
            .Selected(New TField("TMP", "Convenio_Monto_Cliente", "CoPago"))
            .Selected(New TField("TMP", "Convenio_Monto_CoPago", "Total_Financiado"))
            .Selected(New TRound(New TField("TMP", "Monto_Desc_Financiero"), 2, "Desc_Financiero", 0))
            .Selected(lCase2)

            ' Joins are added after the derived table in this order, so the left affiliate join
            ' comes last and cannot remove rows.
            .From(New TFrom(Me._Union, "TMP"))
            .From(lJoinSucursal)
            .From(lJoinConvenio)
            .From(lJoinAfiliado)

        End With
    End Sub

    ''' <summary>
    ''' A missing table leaves _Datos without a report table and raises no error here.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If IsNothing(Dt) = False Then
            ' The name is set before copying so that the copy carries it into the dataset.
            Dt.TableName = "DevolucionesconSaldos"
            Me._Datos.Tables.Add(Me.GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Dt_Encabezado As New DataTable("DevolucionesconSaldos")
        ' DataTable.Copy gives a new table with the same structure and rows, so the table added to
        ' _Datos is separate from the one passed in.
        Dt_Encabezado = Dt.Copy
        Return Dt_Encabezado
    End Function

End Class
