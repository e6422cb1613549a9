' Lists bank deposits for one company, a set of branches and an inclusive date range, one row per
' deposit detail line. The header's totals, branch name, manager name and bank name repeat on each
' line. Generar_Query builds the inherited _Query from five tables joined through equality filters
' and adds a constant Tipo column chosen from _Param.Detallado. LlenarDataSet passes the result to
' GenerarEncabezado and adds the returned copy to _Datos; a Nothing table adds nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TRepInv_DepositosRetiro
    Inherits WELVAVEX.Reportes.TReporteBase

    Public Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
    Protected Overrides Sub Generar_Query()
        With _Query

            .Selected(New WELVAVEX.AccesoDatos.TField("DE", "Emp_Id"))
            .Selected(New WELVAVEX.AccesoDatos.TField("DE", "Suc_Id"))
            .Selected(New WELVAVEX.AccesoDatos.TField("S", "Suc_Nombre"))
            .Selected(New WELVAVEX.AccesoDatos.TField("DE", "Deposito_Id"))
            .Selected(New WELVAVEX.AccesoDatos.TField("DE", "Deposito_Fecha"))
            .Selected(New WELVAVEX.AccesoDatos.TField("DE", "Deposito_NumeroControl"))
            .Selected(New WELVAVEX.AccesoDatos.TField("DE", "Encargado_Id"))
            .Selected(New WELVAVEX.AccesoDatos.TField("E", "Encargado_Nombre"))
            .Selected(New WELVAVEX.AccesoDatos.TField("DE", "Banco_Id"))
            .Selected(New WELVAVEX.AccesoDatos.TField("B", "Banco_Nombre"))
            ' Header totals get Total* aliases because the detail table DD has columns with the
            ' same names, selected just below. The aliases keep header and detail amounts
            ' distinguishable by name.
            .Selected(New WELVAVEX.AccesoDatos.TField("DE", "Deposito_Efectivo", "TotalEfectivo"))
            .Selected(New WELVAVEX.AccesoDatos.TField("DE", "Deposito_MonedaExt", "TotalMoneda"))
            .Selected(New WELVAVEX.AccesoDatos.TField("DE", "Deposito_Cheque", "TotalCheque"))
            .Selected(New WELVAVEX.AccesoDatos.TField("DE", "Deposito_Monto", "TotalMonto"))
            .Selected(New WELVAVEX.AccesoDatos.TField("DD", "Detalle_Id"))
            .Selected(New WELVAVEX.AccesoDatos.TField("DD", "Caja_Id"))
            .Selected(New WELVAVEX.AccesoDatos.TField("DD", "Cierre_Id"))
            .Selected(New WELVAVEX.AccesoDatos.TField("DD", "Retiro_Id"))
            .Selected(New WELVAVEX.AccesoDatos.TField("DD", "Deposito_Efectivo"))
            .Selected(New WELVAVEX.AccesoDatos.TField("DD", "Deposito_MonedaExt"))
            .Selected(New WELVAVEX.AccesoDatos.TField("DD", "Deposito_Cheque"))
            .Selected(New WELVAVEX.AccesoDatos.TField("DD", "Deposito_Monto"))

            ' The constant goes into every row as column Tipo: "D" when _Param.Detallado is True,
            ' "R" otherwise. The inner quotes make it a text literal, and the rest of the query is
            ' identical in both cases.
            If _Param.Detallado Then
                .Selected(New WELVAVEX.AccesoDatos.TValue("'D'", "Tipo"))
            Else
                .Selected(New WELVAVEX.AccesoDatos.TValue("'R'", "Tipo"))
            End If


            ' The five tables are related only by the Where equalities below. A deposit without
            ' detail rows, or whose manager, branch or bank is missing from its table, is left
            ' out.
            .From(New WELVAVEX.AccesoDatos.TFrom("Deposito_Encabezado", "DE", True))
            .From(New WELVAVEX.AccesoDatos.TFrom("Deposito_Detalle", "DD", True))
            .From(New WELVAVEX.AccesoDatos.TFrom("Deposito_Encargado", "E", True))
            .From(New WELVAVEX.AccesoDatos.TFrom("Sucursal", "S", True))
            .From(New WELVAVEX.AccesoDatos.TFrom("Banco", "B", True))

            .Where(New WELVAVEX.AccesoDatos.TField("DE", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Param.Empresa))
            .Where(New WELVAVEX.AccesoDatos.TField("DE", "Suc_Id"), OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(_Param.Sucursales))
            ' Ids of zero or less are excluded, here for headers and below for detail lines.
            .Where(New WELVAVEX.AccesoDatos.TField("DE", "Deposito_Id"), OperadoresFiltros.Mayor, New WELVAVEX.AccesoDatos.TValue(0))

            ' Both sides are compared as yyyyMMdd text, which makes both bounds inclusive and
            ' ignores time of day: a deposit made on the end day itself still passes.
            .Where(New WELVAVEX.AccesoDatos.TDateTOString(New WELVAVEX.AccesoDatos.TField("DE", "Deposito_Fecha"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MayorOIgual, New WELVAVEX.AccesoDatos.TValue(Format(_Param.Fecha_Inicio, "yyyyMMdd")))
            .Where(New WELVAVEX.AccesoDatos.TDateTOString(New WELVAVEX.AccesoDatos.TField("DE", "Deposito_Fecha"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MenorOIgual, New WELVAVEX.AccesoDatos.TValue(Format(_Param.Fecha_Fin, "yyyyMMdd")))

            ' A detail line matches its header on all three of company, branch and deposit id.
            .Where(New WELVAVEX.AccesoDatos.TField("DE", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("DD", "Emp_Id"))
            .Where(New WELVAVEX.AccesoDatos.TField("DE", "Suc_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("DD", "Suc_Id"))
            .Where(New WELVAVEX.AccesoDatos.TField("DE", "Deposito_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("DD", "Deposito_Id"))
            .Where(New WELVAVEX.AccesoDatos.TField("DD", "Detalle_Id"), OperadoresFiltros.Mayor, New WELVAVEX.AccesoDatos.TValue(0))

            .Where(New WELVAVEX.AccesoDatos.TField("DE", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("S", "Emp_Id"))
            .Where(New WELVAVEX.AccesoDatos.TField("DE", "Suc_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("S", "Suc_Id"))
            ' Manager and bank rows are matched within the header's company as well as by their
            ' own ids.
            .Where(New WELVAVEX.AccesoDatos.TField("DE", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("E", "Emp_Id"))
            .Where(New WELVAVEX.AccesoDatos.TField("DE", "Encargado_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("E", "Encargado_Id"))
            .Where(New WELVAVEX.AccesoDatos.TField("DE", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"))
            .Where(New WELVAVEX.AccesoDatos.TField("DE", "Banco_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Banco_Id"))

            ' Rows are ordered by deposit date only; lines sharing a date have no stated order
            ' among themselves.
            .OrdenBy("DE", "Deposito_Fecha", TipoOrden.Ascendente)

        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        If Not IsNothing(Dt) Then

            _Datos.Tables.Add(GenerarEncabezado(Dt))

        End If
    End Sub

    ''' <summary>
    ''' Returns a DataTable.Copy of Dt, which carries its structure and rows, so the table added to
    ''' _Datos is separate from the one passed in. The table created on the next line is replaced by
    ''' that copy.
    ''' </summary>
    Private Function GenerarEncabezado(Dt As DataTable) As DataTable
        Dim Encabezado As New DataTable("DepositosRetiros")
        Encabezado = Dt.Copy

        Return Encabezado

    End Function

End Class
