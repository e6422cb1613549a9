' Builds a query that lists each apartado with the receipts tied to it, including the amount paid
' per payment method. The rows are filtered by company, branches, a client range, an optional
' Factura_Id range and an Apdo_Fecha range. Generar_Query fills the inherited _Query from _Param,
' and LlenarDataSet adds a copy of a result table to _Datos under the name ApartadoAbonos through
' GenerarEncabezado. No Empresa table is joined and no Apdo_Estado filter applies, so apartados in
' every state are included.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Data

Public Class TRepFact_ApartadosAbonos
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        With _Query

            .Selected(New TField("A", "Emp_Id", "Emp_Id"))
            .Selected(New TField("A", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("A", "Cliente_Id", "Cliente_Id"))
            .Selected(New TField("C", "Cliente_Nombre", "Cliente_Nombre"))
            ' TNumDocumento composes the Documento column from the apartado's Suc_ID, Caja_Id and
            ' Factura_Id columns.
            .Selected(New TNumDocumento("A", "Suc_ID", "A", "Caja_Id", "A", "Factura_Id", "Documento"))
            .Selected(New TField("A", "Apdo_Total", "Apdo_Total"))
            .Selected(New TField("A", "Apdo_Saldo", "Apdo_Saldo"))
            .Selected(New TField("A", "Apdo_Cancelado", "Apdo_Cancelado"))
            .Selected(New TField("A", "Apdo_Estado", "Apdo_Estado"))
            .Selected(New TField("A", "Apdo_Fecha", "Apdo_Fecha"))
            .Selected(New TField("F", "Recibo_Id", "Recibo_Id"))
            .Selected(New TField("F", "Recibo_Total", "Recibo_Monto"))
            .Selected(New TField("F", "Recibo_Fecha", "Recibo_Fecha"))
            .Selected(New TField("A", "Caja_Id", "Caja_Id"))
            .Selected(New TField("A", "Factura_Id", "Factura_Id"))
            .Selected(New TField("A", "Apdo_Vencimiento", "Apdo_Vencimiento"))
            ' Each payment-method column of the receipt gets its own alias, some in plural form
            ' (Recibo_Cheques, Recibo_Cupones); consumers of the table read these names.
            .Selected(New TField("F", "Recibo_FP_Efectivo", "Recibo_Efectivo"))
            .Selected(New TField("F", "Recibo_FP_Tarjeta", "Recibo_Tarjeta"))
            .Selected(New TField("F", "Recibo_FP_Cheque", "Recibo_Cheques"))
            .Selected(New TField("F", "Recibo_FP_Monedero", "Recibo_Monedero"))
            .Selected(New TField("F", "Recibo_FP_Cupon", "Recibo_Cupones"))
            .Selected(New TField("F", "Recibo_FP_NotaCredito", "Recibo_NotaCredito"))
            .Selected(New TField("F", "Recibo_Redondeo", "Recibo_Redondeo"))

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Apartado", "A", True))
            .From(New TFrom("Cliente", "C", True))
            .From(New TFrom("Recibo", "F", True))

            ' The company filter is set on Sucursal directly, because Empresa is not among the
            ' From tables.
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_ID"))
            .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("A", "Suc_ID"), OperadoresFiltros.Igual, New TField("S", "Suc_ID"))
            .Where(New TField("C", "Emp_ID"), OperadoresFiltros.Igual, New TField("A", "Emp_ID"))
            .Where(New TField("C", "Cliente_Id"), OperadoresFiltros.Igual, New TField("A", "Cliente_Id"))
            ' Receipts are matched to the apartado by client, company, branch, and a Documento_ID
            ' equal to the apartado's Factura_Id, so an apartado appears once for each matching
            ' receipt.
            .Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TField("F", "Cliente_Id"))
            .Where(New TField("F", "Emp_ID"), OperadoresFiltros.Igual, New TField("A", "Emp_ID"))
            .Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("F", "Documento_ID"), OperadoresFiltros.Igual, New TField("A", "Factura_Id"))
            .Where(New TField("A", "Cliente_Id"), OperadoresFiltros.MayorOIgual, New TField(CStr(_Param.Valor_Minimo)))
            .Where(New TField("A", "Cliente_Id"), OperadoresFiltros.MenorOIgual, New TField(CStr(_Param.Valor_Maximo)))
            ' When both bounds are -1, no Factura_Id range is applied. VB's And evaluates both
            ' sides and CDbl throws on non-numeric text, so both parameters must be numeric. If
            ' only one bound is -1, the range is still applied: a minimum of -1 and a maximum of
            ' 50 keeps Factura_Id -1 through 50.
            If Not (CDbl(_Param.Valor_Minimo_Apartado) = -1 And CDbl(_Param.Valor_Maximo_Apartado) = -1) Then
                .Where(New TField("A", "Factura_Id"), OperadoresFiltros.MayorOIgual, New TField(_Param.Valor_Minimo_Apartado))
                .Where(New TField("A", "Factura_Id"), OperadoresFiltros.MenorOIgual, New TField(_Param.Valor_Maximo_Apartado))
            End If
            ' This range is on Apdo_Fecha, not the due date, and uses the same inclusive
            ' year-month-day text comparison against Fecha_Inicio and Fecha_Fin.
            .Where(New TDateTOString(New TField("A", "Apdo_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Apdo_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            ' Receipts of the same apartado share its Apdo_Fecha, so their relative order is not
            ' set by this query.
            .OrdenBy("A", "Apdo_Fecha", TipoOrden.Ascendente)

        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        ' A null table adds nothing to _Datos.
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub
    ''' <summary>
    ''' Renames the incoming table to "ApartadoAbonos" and returns a copy, so the caller's table
    ''' keeps the new name as well; the copy can be added to _Datos because a DataTable may belong
    ''' to only one DataSet.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As System.Data.DataTable) As DataTable
        Dim Table As New DataTable("ApartadoAbonos")
        Dt.TableName = "ApartadoAbonos"
        Table = Dt.Copy
        Return Table
    End Function

End Class
