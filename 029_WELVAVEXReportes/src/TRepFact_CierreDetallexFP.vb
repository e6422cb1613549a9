' Builds a cash-register closing report for one company, a set of branches and an inclusive range
' on each closing's opening date. Generar_Query fills the inherited _Query with one header row per
' closing, joining the closing, its user and its branch. LlenarDataSet takes that result as a
' DataTable and builds a second, per-document table with Genera_Segunda_Tabla. That table is a
' UNION of cash invoices, tickets, receipts and CxC receipts, each filtered to the same closings.
' Both tables go into _Datos as Cierre_Encabezado and Cierre_FormaPago, and only when both exist.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros

''' <summary>
''' Report class whose query and table layout are fixed here, while running the query and holding
''' _Datos, _Param, _Transaccion and the error fields is left to TReporteBase.
''' </summary>
Public Class TRepFact_CierreDetallexFP
    Inherits TReporteBase

    ''' <summary>
    ''' Passes the report parameters and the dataset name "DsReportes" to the base report.
    ''' </summary>
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' Defines the header query on the inherited _Query: one row per closing with its opening
    ''' amount, its totals per payment form and its withdrawals and returns.
    ''' </summary>
    Protected Overrides Sub Generar_Query()
        ' CASE on the closing state: OPEN becomes ABIERTO and CLOSE becomes CERRADO, while any
        ' other value falls to the Nothing else-value passed here.
        Dim Idetifica_Cierre As New TCase(New TField("CI", "Cierre_Estado"), Nothing, "Cierre_Estado")
        With Idetifica_Cierre
            .AddWhen(New TValue("OPEN"), New TValue("ABIERTO"))
            .AddWhen(New TValue("CLOSE"), New TValue("CERRADO"))
        End With
        With _Query
            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("CI", "Caja_Id", "Caja_Id"))
            .Selected(New TField("U", "Usuario_Id", "Usuario_Id"))
            .Selected(New TField("U", "Usuario_Nombre", "Usuario_Nombre"))
            .Selected(New TField("CI", "Cierre_Fecha_Apertura", "Cierre_Fecha_Apertura"))
            .Selected(Idetifica_Cierre)
            .Selected(New TField("CI", "Cierre_ID", "Cierre_ID"))
            .Selected(New TField("CI", "Cierre_Monto_Apertura_Efect", "Cierre_Monto_Apertura_Efect"))
            .Selected(New TField("CI", "Cierre_FP_Efectivo", "Cierre_FP_Efectivo"))
            .Selected(New TField("CI", "Cierre_FP_Tarjeta", "Cierre_FP_Tarjeta"))
            .Selected(New TField("CI", "Cierre_FP_Cheque", "Cierre_FP_Cheque"))
            .Selected(New TField("CI", "Cierre_FP_Cupon", "Cierre_FP_Cupon"))
            .Selected(New TField("CI", "Cierre_FP_Monedero", "Cierre_FP_Monedero"))
            .Selected(New TField("CI", "Cierre_FP_NotaCredito", "Cierre_FP_NotaCredito"))
            .Selected(New TField("CI", "Cierre_FP_CoPago", "Cierre_FP_CoPago"))
            .Selected(New TField("CI", "Cierre_Ret_Efectivo", "Cierre_Ret_Efectivo"))
            .Selected(New TField("CI", "Cierre_Ret_Tarjeta", "Cierre_Ret_Tarjeta"))
            .Selected(New TField("CI", "Cierre_Ret_Cheque", "Cierre_Ret_Cheque"))
            .Selected(New TField("CI", "Cierre_Ret_Cupon", "Cierre_Ret_Cupon"))
            .Selected(New TField("CI", "Cierre_Ret_Monedero", "Cierre_Ret_Monedero"))
            .Selected(New TField("CI", "Cierre_Devoluciones", "Cierre_Devoluciones"))
            .Selected(New TField("CI", "Cierre_Devoluciones_Credito", "Cierre_Devoluciones_credito"))
            ' These constant columns keep the names Cierre_Deposito through Cierre_GastoTotal in
            ' the result, holding an empty text or zero; each zero is cast to Float so the column
            ' comes back as a floating value rather than an integer.
            .Selected(New TValue("", "Cierre_Deposito"))
            .Selected(New TCast(New TValue(0), TypeField.Float, "Cierre_Subtotal"))
            .Selected(New TCast(New TValue(0), TypeField.Float, "Cierre_DescuentoTotal"))
            .Selected(New TCast(New TValue(0), TypeField.Float, "Cierre_ImpuestoTotal"))
            .Selected(New TCast(New TValue(0), TypeField.Float, "Cierre_Gasto"))
            .Selected(New TCast(New TValue(0), TypeField.Float, "Cierre_Total"))
            .Selected(New TCast(New TValue(0), TypeField.Float, "Cierre_GastoTotal"))
            .Selected(New TField("CI", "Cierre_Ret_NotaCredito", "Cierre_Ret_NotaCredito"))
            .Selected(New TField("CI", "Cierre_Devoluciones_Credito", "Cierre_Devoluciones_credito"))

            ' The three tables are listed in the FROM part, and their joins are expressed as
            ' equalities in the Where calls below rather than as explicit JOINs.
            .From(New TFrom("Seg_Usuario", "U", True))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Caja_Cierre", "CI", True))

            ' Restricts closings to the company in the parameters; the next three filters tie each
            ' closing to its user and to its branch by company and branch id.
            .Where(New TField("CI", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("U", "Usuario_ID"), OperadoresFiltros.Igual, New TField("CI", "Usuario_ID"))
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("CI", "Emp_Id"))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TField("CI", "Suc_Id"))
            ' TConjunto turns the selected branch list into an IN set, so only closings of those
            ' branches are kept.
            .Where(New TField("CI", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' The opening date is turned into a YYYYMMdd string and compared as text; since that
            ' format is fixed-width with year first, text order equals date order, provided
            ' Fecha_Inicio and Fecha_Fin use the same format. Both bounds are inclusive.
            .Where(New TDateTOString(New TField("CI", "Cierre_Fecha_Apertura"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("CI", "Cierre_Fecha_Apertura"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            ' Rows come out grouped visually by branch name; rows within one branch keep whatever
            ' order the database returns.
            .OrdenBy("S", "Suc_Nombre")
        End With
    End Sub

    ''' <summary>
    ''' Receives the header result, builds the detail table first and adds tables to _Datos only
    ''' when neither is Nothing; a failed UNION therefore leaves the dataset without either table.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        ' Genera_Segunda_Tabla returns Nothing on failure after saving the SQL and error message,
        ' which the check below relies on.
        Dim Dt2 As DataTable = Genera_Segunda_Tabla()
        If Not IsNothing(Dt) And Not IsNothing(Dt2) Then
            'Copia el resultado de la 1 tabla al primer reporte en Cierre_Encabezado
            _Datos.Tables.Add(GenerarEncabezado(Dt))
            ' The detail table gets the name Cierre_FormaPago so it can be told apart from the
            ' header table inside _Datos.
            Dt2.TableName = "Cierre_FormaPago"
            _Datos.Tables.Add(Dt2)
        End If
    End Sub

    ''' <summary>
    ''' Returns a copy of the header rows named Cierre_Encabezado; as a side effect it also renames
    ''' the caller's table.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Dtx As New DataTable
        Dt.TableName = "Cierre_Encabezado"
        ' DataTable.Copy duplicates both schema and rows, so the table added to _Datos is separate
        ' from the one the caller passed in.
        Dtx = Dt.Copy
        Dtx.TableName = "Cierre_Encabezado"
        Return Dtx
    End Function

    ''' <summary>
    ''' Builds four queries on the same connection as _Transaccion and runs them as one UNION,
    ''' giving one row per document with amounts per payment form. UNION pairs columns by position,
    ''' so every part selects the same 14 columns in the same order: Documento, Suc_id,
    ''' Documento_Tipo, Caja_id, Cierre_ID, Fecha, then the eight payment-form amounts ending with
    ''' Puntos and CoPago.
    ''' </summary>
    Private Function Genera_Segunda_Tabla() As DataTable
        Dim Fac As New TQuery(_Transaccion.Conexion)

        Dim Tic As New TQuery(_Transaccion.Conexion)
        Dim Recc As New TQuery(_Transaccion.Conexion)
        Dim Rec_Cxc As New TQuery(_Transaccion.Conexion)

        ' Maps the numeric document type to a text prefix for the document label. Codes 1 to 5 get
        ' labels and any other code gets the Nothing else-value.
        Dim Documento_Tip1 As New TCase(New TField("FE", "TipoDoc_ID"), Nothing, "TipoDoc")
        With Documento_Tip1
            .AddWhen(New TValue(1), New TValue("CONT"))
            .AddWhen(New TValue(2), New TValue("APART"))
            .AddWhen(New TValue(3), New TValue("DEV"))
            .AddWhen(New TValue(4), New TValue("CRED"))
            .AddWhen(New TValue(5), New TValue("DEVCEDI"))
        End With

        ' Same mapping as Documento_Tip1, but bound to the ticket alias TE, because each CASE
        ' names the table alias it reads from.
        Dim Documento_Tip2 As New TCase(New TField("TE", "TipoDoc_ID"), Nothing, "TipoDoc")
        With Documento_Tip2
            .AddWhen(New TValue(1), New TValue("CONT"))
            .AddWhen(New TValue(2), New TValue("APART"))
            .AddWhen(New TValue(3), New TValue("DEV"))
            .AddWhen(New TValue(4), New TValue("CRED"))
            .AddWhen(New TValue(5), New TValue("DEVCEDI"))
        End With

        '--== QUERY PARA CAJA CIERRE
        Fac.Selected(New TConcat(Documento_Tip1, New TNumDocumento("FE", "Suc_id", "FE", "Caja_id", "FE", "Factura_id"), "Documento", " - "))
        Fac.Selected(New TField("FE", "Suc_id"))
        ' The raw numeric type is kept as Documento_Tipo next to the text label; receipts below
        ' fill this column with the constants 6 and 7 so every union part has a type code.
        Fac.Selected(New TField("FE", "TipoDoc_ID", "Documento_Tipo"))
        Fac.Selected(New TField("FE", "Caja_id"))
        Fac.Selected(New TField("FE", "Cierre_ID"))
        Fac.Selected(New TField("FE", "Factura_Fecha", "Fecha"))
        Fac.Selected(New TField("FE", "Factura_FP_Efectivo", "Efectivo"))
        Fac.Selected(New TField("FE", "Factura_FP_Tarjeta", "Tarjeta"))
        Fac.Selected(New TField("FE", "Factura_FP_Cheque", "Cheque"))
        Fac.Selected(New TField("FE", "Factura_FP_Monedero", "Monedero"))
        Fac.Selected(New TField("FE", "Factura_FP_NotaCredito", "NC"))
        Fac.Selected(New TField("FE", "Factura_FP_Cupon", "Cupon"))
        Fac.Selected(New TField("FE", "Factura_FP_Puntos", "Puntos"))
        Fac.Selected(New TField("FE", "Factura_FP_CoPago", "CoPago"))

        ' Each invoice is matched to its closing through the Where conditions below rather than a
        ' JOIN clause.
        Fac.From(New TFrom("Caja_Cierre", "CI", True))
        Fac.From(New TFrom("Factura_encabezado", "FE", True))

        Fac.Where(New TField("CI", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
        Fac.Where(New TField("FE", "Emp_Id"), OperadoresFiltros.Igual, New TField("CI", "Emp_Id"))
        ' Only type 1 documents are kept, so in this part Documento_Tip1 always yields CONT.
        Fac.Where(New TField("FE", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(1))
        Fac.Where(New TField("FE", "Suc_Id"), OperadoresFiltros.Igual, New TField("CI", "Suc_Id"))
        Fac.Where(New TField("FE", "Caja_Id"), OperadoresFiltros.Igual, New TField("CI", "Caja_Id"))
        ' An invoice belongs to a closing when branch, cash box and closing id all match; company
        ' is matched separately above.
        Fac.Where(New TField("FE", "Cierre_Id"), OperadoresFiltros.Igual, New TField("CI", "Cierre_Id"))
        Fac.Where(New TField("CI", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
        Fac.Where(New TDateTOString(New TField("CI", "Cierre_Fecha_Apertura"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
        Fac.Where(New TDateTOString(New TField("CI", "Cierre_Fecha_Apertura"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

        '--== QUERY PARA LA CAJA

        Tic.Selected(New TConcat(Documento_Tip2, New TNumDocumento("TE", "Suc_id", "TE", "Caja_id", "TE", "Factura_id"), "Documento", " - "))
        Tic.Selected(New TField("TE", "Suc_id"))
        Tic.Selected(New TField("TE", "TipoDoc_ID", "Documento_Tipo"))
        Tic.Selected(New TField("TE", "Caja_id"))
        Tic.Selected(New TField("TE", "Cierre_ID"))
        Tic.Selected(New TField("TE", "Factura_Fecha", "Fecha"))
        Tic.Selected(New TField("TE", "Factura_FP_Efectivo", "Efectivo"))
        Tic.Selected(New TField("TE", "Factura_FP_Tarjeta", "Tarjeta"))
        Tic.Selected(New TField("TE", "Factura_FP_Cheque", "Cheque"))
        Tic.Selected(New TField("TE", "Factura_FP_Monedero", "Monedero"))
        Tic.Selected(New TField("TE", "Factura_FP_NotaCredito", "NC"))
        Tic.Selected(New TField("TE", "Factura_FP_Cupon", "Cupon"))
        Tic.Selected(New TField("TE", "Factura_FP_Puntos", "Puntos"))
        Tic.Selected(New TField("TE", "Factura_FP_CoPago", "CoPago"))

        Tic.From(New TFrom("Caja_Cierre", "CI", True))
        Tic.From(New TFrom("Ticket_encabezado", "TE", True))

        ' The ticket part repeats the invoice filters field for field, including the restriction
        ' to type 1, so tickets are also labelled CONT.
        Tic.Where(New TField("CI", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
        Tic.Where(New TField("TE", "Emp_Id"), OperadoresFiltros.Igual, New TField("CI", "Emp_Id"))
        Tic.Where(New TField("TE", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(1))
        Tic.Where(New TField("TE", "Suc_Id"), OperadoresFiltros.Igual, New TField("CI", "Suc_Id"))
        Tic.Where(New TField("TE", "Caja_Id"), OperadoresFiltros.Igual, New TField("CI", "Caja_Id"))
        Tic.Where(New TField("TE", "Cierre_Id"), OperadoresFiltros.Igual, New TField("CI", "Cierre_Id"))
        Tic.Where(New TField("CI", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
        Tic.Where(New TDateTOString(New TField("CI", "Cierre_Fecha_Apertura"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
        Tic.Where(New TDateTOString(New TField("CI", "Cierre_Fecha_Apertura"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

        ''--== QUERY RECIBO
        Recc.Selected(New TConcat(New TValue("REC"), New TNumDocumento("RE", "Suc_id", "RE", "Caja_id", "RE", "Recibo_id"), "Documento", " - "))
        Recc.Selected(New TField("RE", "Suc_id"))
        ' Receipts have no document type column, so the constant 6 marks them in Documento_Tipo.
        Recc.Selected(New TValue(6, "Documento_Tipo"))
        Recc.Selected(New TField("RE", "Caja_id"))
        Recc.Selected(New TField("RE", "Cierre_ID"))
        Recc.Selected(New TField("RE", "Recibo_Fecha", "Fecha"))
        Recc.Selected(New TField("RE", "Recibo_FP_Efectivo", "Efectivo"))
        Recc.Selected(New TField("RE", "Recibo_FP_Tarjeta", "Tarjeta"))
        Recc.Selected(New TField("RE", "Recibo_FP_Cheque", "Cheque"))
        Recc.Selected(New TField("RE", "Recibo_FP_Monedero", "Monedero"))
        Recc.Selected(New TField("RE", "Recibo_FP_NotaCredito", "NC"))
        Recc.Selected(New TField("RE", "Recibo_FP_Cupon", "Cupon"))
        ' Receipts carry no points or co-payment amounts, so zero constants stand in those
        ' positions to keep the column count and order equal to the other union parts.
        Recc.Selected(New TCast(New TValue(0D), TypeField.Float, "Puntos"))
        Recc.Selected(New TValue(0, "CoPago"))

        ' Unlike invoices and tickets, receipts are not filtered by any document type; every
        ' receipt tied to a matching closing is included.
        Recc.From(New TFrom("Recibo", "RE", True))
        Recc.From(New TFrom("Caja_Cierre", "CI", True))

        Recc.Where(New TField("CI", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
        Recc.Where(New TField("RE", "Emp_Id"), OperadoresFiltros.Igual, New TField("CI", "Emp_Id"))
        Recc.Where(New TField("RE", "Suc_Id"), OperadoresFiltros.Igual, New TField("CI", "Suc_Id"))
        Recc.Where(New TField("RE", "Caja_Id"), OperadoresFiltros.Igual, New TField("CI", "Caja_Id"))
        Recc.Where(New TField("RE", "Cierre_Id"), OperadoresFiltros.Igual, New TField("CI", "Cierre_Id"))
        Recc.Where(New TField("CI", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
        Recc.Where(New TDateTOString(New TField("CI", "Cierre_Fecha_Apertura"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
        Recc.Where(New TDateTOString(New TField("CI", "Cierre_Fecha_Apertura"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

        ''--== QUERY RECIBO cxc

        Dim Er1 As New TCase(New TField("RFP", "Tipo_Id"), New TValue(0), "Efectivo")
        Er1.AddWhen(New TValue(1), New TField("RFP", "Pago_Total"))
        Dim Tar2 As New TCase(New TField("RFP", "Tipo_Id"), New TValue(0), "Tarjeta")
        Tar2.AddWhen(New TValue(2), New TField("RFP", "Pago_Total"))
        Dim Cheq3 As New TCase(New TField("RFP", "Tipo_Id"), New TValue(0), "Cheque")
        Cheq3.AddWhen(New TValue(4), New TField("RFP", "Pago_Total"))

        Rec_Cxc.Selected(New TConcat(New TValue("RCXC"), New TNumDocumento("RE", "Suc_id", "RE", "Caja_id", "RE", "Recibo_id"), "Documento", " - "))
        Rec_Cxc.Selected(New TField("RE", "Suc_id"))
        ' CxC receipts are marked with the constant type 7 so they can be told apart from plain
        ' receipts (6).
        Rec_Cxc.Selected(New TValue(7, "Documento_Tipo"))
        Rec_Cxc.Selected(New TField("RE", "Caja_id"))
        Rec_Cxc.Selected(New TField("RE", "Cierre_ID"))
        Rec_Cxc.Selected(New TField("RE", "Recibo_Fecha", "Fecha"))
        ' TSum adds up the CASE values over the joined payment rows, turning payment lines into
        ' one amount per payment form.
        Rec_Cxc.Selected(New TSum(Er1, "Efectivo"))
        Rec_Cxc.Selected(New TSum(Tar2, "Tarjeta"))
        Rec_Cxc.Selected(New TSum(Cheq3, "Cheque"))
        ' Only cash, card and cheque come from the payment lines; the remaining payment forms are
        ' fixed at zero to keep the union shape.
        Rec_Cxc.Selected(New TValue(0, "Monedero"))
        Rec_Cxc.Selected(New TValue(0, "NC"))
        Rec_Cxc.Selected(New TValue(0, "Cupon"))
        Rec_Cxc.Selected(New TValue(0, "Puntos"))
        Rec_Cxc.Selected(New TValue(0, "CoPago"))

        ' This part reaches company and branches through Sucursal: the company and branch filters
        ' apply to S, and the closing is tied to S by company and branch.
        Rec_Cxc.From(New TFrom("Sucursal", "S", True))
        Rec_Cxc.From(New TFrom("Caja_Cierre", "CI", True))
        Rec_Cxc.From(New TFrom("CXC_Recibo", "RE", True))
        Rec_Cxc.From(New TFrom("CXC_Recibo_Pago", "RFP", True))

        Rec_Cxc.Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
        Rec_Cxc.Where(New TField("S", "Suc_id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
        Rec_Cxc.Where(New TField("CI", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
        Rec_Cxc.Where(New TField("CI", "Suc_id"), OperadoresFiltros.Igual, New TField("S", "Suc_id"))
        ' Closings with cash box 0 or closing id 0 are left out of this part only.
        Rec_Cxc.Where(New TField("CI", "Caja_id"), OperadoresFiltros.Diferente, New TValue(0))
        Rec_Cxc.Where(New TField("CI", "Cierre_id"), OperadoresFiltros.Diferente, New TValue(0))
        Rec_Cxc.Where(New TDateTOString(New TField("CI", "Cierre_Fecha_Apertura"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
        Rec_Cxc.Where(New TDateTOString(New TField("CI", "Cierre_Fecha_Apertura"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

        ' The CxC receipt's Emp_Id is matched to the branch's Cadena_Id, not to the company id
        ' used in the other parts.
        Rec_Cxc.Where(New TField("RE", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Cadena_Id"))
        Rec_Cxc.Where(New TField("RE", "Suc_Id"), OperadoresFiltros.Igual, New TField("CI", "Suc_Id"))
        Rec_Cxc.Where(New TField("RE", "Caja_Id"), OperadoresFiltros.Igual, New TField("CI", "Caja_Id"))
        Rec_Cxc.Where(New TField("RE", "Cierre_Id"), OperadoresFiltros.Igual, New TField("CI", "Cierre_Id"))

        ' Payment lines are linked to their receipt by company, branch, cash box and receipt id.
        Rec_Cxc.Where(New TField("RFP", "Emp_Id"), OperadoresFiltros.Igual, New TField("RE", "Emp_Id"))
        Rec_Cxc.Where(New TField("RFP", "Suc_Id"), OperadoresFiltros.Igual, New TField("RE", "Suc_Id"))
        Rec_Cxc.Where(New TField("RFP", "Caja_Id"), OperadoresFiltros.Igual, New TField("RE", "Caja_Id"))
        Rec_Cxc.Where(New TField("RFP", "Recibo_Id"), OperadoresFiltros.Igual, New TField("RE", "Recibo_Id"))

        ' The union is stored in the inherited _Union field; the parts are added in the order
        ' invoices, tickets, receipts, CxC receipts.
        _Union = New TUnion(_Transaccion.Conexion)
        _Union.AddSql(Fac)
        _Union.AddSql(Tic)
        _Union.AddSql(Recc)
        _Union.AddSql(Rec_Cxc)
        ' Open reports success as a Boolean; on success the combined rows are returned from Data.
        If _Union.Open() Then
            Return _Union.Data
        Else
            ' On failure the error is logged with this context, the generated SQL and message are
            ' kept in _SQL and _Msg_error, and Nothing is returned so LlenarDataSet adds no
            ' tables.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Union.MSG_Error, "Generando segunda tabla")
            _SQL = _Union.SQL
            _Msg_error = _Union.MSG_Error
            Return Nothing
        End If
    End Function
End Class
