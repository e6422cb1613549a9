' Builds a report of insurer-covered sales, one row per insurer detail line taken from both ticket
' and invoice detail tables. Generar_Query fills two subqueries with an identical column list and
' the same filters on company, branches, insurers and date range, and adds both to _Union. It then
' wraps that union as TMP inside _Query, joins branch, insurer and policy-affiliate data, and
' derives copay, financed and payable amounts. LlenarDataSet puts a copy of the resulting table
' into _Datos. _Param, _Transaccion, _Union, _Query and _Datos are not declared here and come from
' the base class.
Imports WELVAVEX.AccesoDatos

Public Class TRegFact_Aseguradora
    Inherits TReporteBase

    ''' <summary>
    ''' Passes the report parameters and the dataset name "DsReportes" to the base constructor;
    ''' nothing else is set up here.
    ''' </summary>
    Sub New(pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        ' Both subqueries run on the current transaction's connection and are later unioned, so
        ' their select lists must stay equal in length and column order.
        Dim q1 As New TQuery(_Transaccion.Conexion), q2 As New TQuery(_Transaccion.Conexion)
        ' Links each ticket detail row to its header on the five-part key. The header alias TE is
        ' the same in j2, so the select list and date filters can name TE.* the same way in both
        ' subqueries.
        Dim j1 As New TJoin(TTipoJoin.Left, "Ticket_Encabezado", "TE", True)
        With j1
            .Where(New TField("TDA", "Emp_Id"), OperadoresFiltros.Igual, New TField("TE", "Emp_Id"))
            .Where(New TField("TDA", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("TE", "TipoDoc_Id"))
            .Where(New TField("TDA", "Suc_Id"), OperadoresFiltros.Igual, New TField("TE", "Suc_Id"))
            .Where(New TField("TDA", "Caja_Id"), OperadoresFiltros.Igual, New TField("TE", "Caja_Id"))
            .Where(New TField("TDA", "Factura_Id"), OperadoresFiltros.Igual, New TField("TE", "Factura_Id"))
        End With

        Dim j2 As New TJoin(TTipoJoin.Left, "Factura_Encabezado", "TE", True)
        With j2
            .Where(New TField("TDA", "Emp_Id"), OperadoresFiltros.Igual, New TField("TE", "Emp_Id"))
            .Where(New TField("TDA", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("TE", "TipoDoc_Id"))
            .Where(New TField("TDA", "Suc_Id"), OperadoresFiltros.Igual, New TField("TE", "Suc_Id"))
            .Where(New TField("TDA", "Caja_Id"), OperadoresFiltros.Igual, New TField("TE", "Caja_Id"))
            .Where(New TField("TDA", "Factura_Id"), OperadoresFiltros.Igual, New TField("TE", "Factura_Id"))
        End With

        ' j3, j4 and j5 refer to TMP, the alias given to the union, so they are valid only on the
        ' outer query.
        Dim j3 As New TJoin(TTipoJoin.Left, "Sucursal", "A", True)
        With j3
            .Where(New TField("TMP", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("TMP", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
        End With

        Dim j4 As New TJoin(TTipoJoin.Left, "Aseguradora", "ASE", True)
        With j4
            .Where(New TField("TMP", "Aseguradora_Id"), OperadoresFiltros.Igual, New TField("ASE", "Aseguradora_Id"))
        End With

        ' An inner join, so any union row with no active affiliate (Afiliado_Activo 1) whose
        ' Parentesco_Id is 1 and whose policy id and certificate match is dropped from the report.
        ' The two constant conditions sit in the join condition rather than in a WHERE.
        Dim j5 As New TJoin(TTipoJoin.Inner, "Aseguradora_Poliza_Afiliado", "APA", True)
        With j5
            .Where(New TField("TMP", "Aseguradora_Poliza_Id"), OperadoresFiltros.Igual, New TField("APA", "Aseguradora_Poliza_Id"))
            .Where(New TField("TMP", "Afiliado_Numero_Certificado"), OperadoresFiltros.Igual, New TField("APA", "Afiliado_Numero_Certificado"))
            .Where(New TField("APA", "Parentesco_Id"), OperadoresFiltros.Igual, New TValue(1))
            .Where(New TField("APA", "Afiliado_Activo"), OperadoresFiltros.Igual, New TValue(1))
        End With

        ' Keep this list in step with q2's: adding, removing or reordering a column in only one
        ' subquery breaks the union.
        With q1
            .Selected(New TField("TDA", "Emp_Id"))
            .Selected(New TField("TDA", "Suc_Id"))
            .Selected(New TField("TDA", "Caja_id"))
            .Selected(New TField("TDA", "Aseguradora_Id"))
            .Selected(New TField("TDA", "Poliza_Numero"))
            .Selected(New TField("TDA", "Poliza_Nombre"))
            .Selected(New TField("TDA", "Afiliado_Numero_Certificado"))
            .Selected(New TField("TDA", "Afiliado_Nombre"))
            .Selected(New TField("TDA", "Aseguradora_Poliza_Id"))
            .Selected(New TField("TDA", "Poliza_Monto_Cliente"))
            .Selected(New TField("TDA", "Poliza_Monto_CoPago"))
            .Selected(New TField("TDA", "Codigo_Solicitud"))
            .Selected(New TField("TDA", "Copago_Cliente"))
            .Selected(New TField("TDA", "Aseguradora_Monto_Descuento"))
            .Selected(New TField("TDA", "Deducible"))

            .Selected(New TField("TE", "Factura_Id"))
            .Selected(New TField("TE", "Factura_Fecha"))
            .Selected(New TField("TE", "Factura_Cliente_Plazo"))
            .Selected(New TField("TE", "Factura_Subtotal"))
            .Selected(New TField("TE", "Factura_Descuento"))
            .Selected(New TField("TE", "Factura_Impuesto"))
            .Selected(New TField("TE", "Factura_Servicios"))
            .Selected(New TField("TE", "Factura_Total"))
            .Selected(New TField("TE", "Factura_Numero_CAI"))
            .Selected(New TField("TDA", "Aseguradora_Descuento_Nota"))
            .Selected(New TField("TDA", "Poliza_Tipo_Copago"))

            .From(New TFrom("Ticket_Detalle_Aseguradora", "TDA", True))
            .From(j1)
            .Where(New TField("TDA", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("TDA", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("TDA", "Aseguradora_Id"), OperadoresFiltros.En, New TConjunto(_Param.Aseguradoras))
            ' Style 112 turns the header date into yyyymmdd text with no time part. Because
            ' TE.Factura_Fecha is tested here, detail rows that found no header (a null date) fail
            ' both comparisons and are excluded despite the left join.
            .Where(New TField("Convert(varchar(10), TE.Factura_Fecha, 112)"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            ' Using less than the end date plus one day makes the end date inclusive. With
            ' Fecha_Fin on 31 March, an invoice from that day passes and one from 1 April does
            ' not.
            .Where(New TField("Convert(varchar(10), TE.Factura_Fecha, 112)"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))

        End With

        With q2
            .Selected(New TField("TDA", "Emp_Id"))
            .Selected(New TField("TDA", "Suc_Id"))
            .Selected(New TField("TDA", "Caja_id"))
            .Selected(New TField("TDA", "Aseguradora_Id"))
            .Selected(New TField("TDA", "Poliza_Numero"))
            .Selected(New TField("TDA", "Poliza_Nombre"))
            .Selected(New TField("TDA", "Afiliado_Numero_Certificado"))
            .Selected(New TField("TDA", "Afiliado_Nombre"))
            .Selected(New TField("TDA", "Aseguradora_Poliza_Id"))
            .Selected(New TField("TDA", "Poliza_Monto_Cliente"))
            .Selected(New TField("TDA", "Poliza_Monto_CoPago"))
            .Selected(New TField("TDA", "Codigo_Solicitud"))
            .Selected(New TField("TDA", "Copago_Cliente"))
            .Selected(New TField("TDA", "Aseguradora_Monto_Descuento"))
            .Selected(New TField("TDA", "Deducible"))

            .Selected(New TField("TE", "Factura_Id"))
            .Selected(New TField("TE", "Factura_Fecha"))
            .Selected(New TField("TE", "Factura_Cliente_Plazo"))
            .Selected(New TField("TE", "Factura_Subtotal"))
            .Selected(New TField("TE", "Factura_Descuento"))
            .Selected(New TField("TE", "Factura_Impuesto"))
            .Selected(New TField("TE", "Factura_Servicios"))
            .Selected(New TField("TE", "Factura_Total"))
            .Selected(New TField("TE", "Factura_Numero_CAI"))
            .Selected(New TField("TDA", "Aseguradora_Descuento_Nota"))
            .Selected(New TField("TDA", "Poliza_Tipo_Copago"))

            ' Same columns and filters as q1, but read from the invoice-side detail and header
            ' tables.
            .From(New TFrom("Factura_Detalle_Aseguradora", "TDA", True))
            .From(j2)
            .Where(New TField("TDA", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("TDA", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("TDA", "Aseguradora_Id"), OperadoresFiltros.En, New TConjunto(_Param.Aseguradoras))
            .Where(New TField("Convert(varchar(10), TE.Factura_Fecha, 112)"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("Convert(varchar(10), TE.Factura_Fecha, 112)"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))

        End With

        ' q1 is added before q2, so the ticket rows come first in the union that the outer query
        ' reads as TMP.
        _Union.AddSql(q1)
        _Union.AddSql(q2)


        ' The Dependiente column is built from the affiliate's name (empty when null), the name
        ' stored on the detail row, and the when-pair added next.
        Dim c1 As New TCase(New TIsNull(New TField("APA", "Afiliado_Nombre"), New TValue("")), New TField("TMP", "Afiliado_Nombre"), "Dependiente")
        c1.AddWhen(New TField("TMP", "Afiliado_Nombre"), New TValue(""))

        With _Query
            .Selected(New TField("tmp", "Suc_Id", "Suc_Id"))
            .Selected(New TField("A", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("TMP", "Aseguradora_Id", "Aseguradora_Id"))
            .Selected(New TField("ASE", "Aseguradora_Nombre", "Aseguradora_Nombre"))
            .Selected(New TField("TMP", "Poliza_Numero", "Poliza_Numero"))
            .Selected(New TField("TMP", "Poliza_Nombre", "Poliza_Nombre"))
            .Selected(New TField("TMP", "Afiliado_Numero_Certificado", "Afiliado_Numero_Certificado"))
            ' Asegurado shows the matched affiliate's name, or an empty string when that name is
            ' null.
            .Selected(New TIsNull(New TField("APA", "Afiliado_Nombre", "Asegurado"), New TValue(""), "Asegurado"))
            .Selected(c1)
            .Selected(New TField("TMP", "Factura_Id", "NumRefInternaFactura"))
            .Selected(New TField("TMP", "Factura_Numero_CAI", "NumFactura"))
            .Selected(New TField("TMP", "Factura_Fecha", "Factura_Fecha"))
            .Selected(New TField("TMP", "Factura_Cliente_Plazo", "Plazo"))
            .Selected(New TField("TMP", "Factura_Subtotal", "SubTotal"))
            .Selected(New TField("TMP", "Factura_Descuento", "Descuento"))
            .Selected(New TField("TMP", "Factura_Impuesto", "Impuesto"))
            .Selected(New TField("TMP", "Factura_Servicios", "Servicio"))
            .Selected(New TField("TMP", "Deducible", "Deducible"))
            .Selected(New TField("TMP", "Factura_Total", "Total"))

            ' When Codigo_Solicitud, cast to int, is 0, CoPago comes from Poliza_Monto_Cliente.
            ' Otherwise it comes from the row's Copago_Cliente.
            .Selected(New TField("CASE CAST(TMP.Codigo_Solicitud as Int) WHEN 0 THEN TMP.Poliza_Monto_Cliente ELSE TMP.Copago_Cliente END CoPago"))
            ' Example for a non-zero code: Subtotal 1000, Copago_Cliente 200 and Deducible 50 give
            ' Total_Financiado 1000 - (200 + 50) = 750. For code 0 it is Poliza_Monto_CoPago.
            .Selected(New TField("CASE CAST(TMP.Codigo_Solicitud as Int) WHEN 0 THEN TMP.Poliza_Monto_CoPago ELSE TMP.Factura_Subtotal - (TMP.Copago_Cliente+TMP.Deducible) END Total_Financiado"))
            .Selected(New TField("TMP", "Aseguradora_Monto_Descuento", "Desc_Financiero"))
            ' SQL cannot refer to the Total_Financiado alias in the same SELECT, so the CASE is
            ' repeated here. Continuing the example, a financial discount of 30 gives Valor_Pagar
            ' 750 - 30 = 720.
            .Selected(New TExpOperation(New TField("CASE CAST(TMP.Codigo_Solicitud as Int) WHEN 0 THEN TMP.Poliza_Monto_CoPago ELSE TMP.Factura_Subtotal - (TMP.Copago_Cliente+TMP.Deducible) END"), OperacionExp.Resta, New TField("tmp", "Aseguradora_Monto_Descuento"), "Valor_Pagar"))
            .Selected(New TField("TMP", "Aseguradora_Descuento_Nota", "Desc_Nota"))

            ' The union becomes the outer query's base table TMP. The joins added after it all
            ' hang off TMP.
            .From(New TFrom(_Union, "TMP"))
            .From(j3)
            .From(j4)
            .From(j5)

        End With

    End Sub

    ''' <summary>
    ''' A Nothing table is skipped, leaving _Datos without this table. Otherwise the table is
    ''' renamed and then copied, so the copy carries the new name.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(Dt As DataTable)

        If Not IsNothing(Dt) Then
            Dt.TableName = "DevolucionesconSaldos"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If

    End Sub

    ''' <summary>
    ''' Returns Dt.Copy, which keeps the structure, rows and name; the empty table created first is
    ''' replaced at once. A copy is added because a DataTable that already belongs to a DataSet
    ''' cannot be added to another one.
    ''' </summary>
    Private Function GenerarEncabezado(Dt As DataTable) As DataTable
        Dim Dtaux = New DataTable("DevolucionesconSaldos")
        Dtaux = Dt.Copy
        Return Dtaux
    End Function

End Class
