' Builds a commission report listing sales commissions by date, seller and article, then returns
' the fetched rows as a dataset table. Generar_Query fills the inherited _Query with columns, a
' three-table join and filters taken from _Param. LlenarDataSet takes the resulting DataTable and
' adds a copy of it to the inherited _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TRegFact_ComisionXVendedor
    Inherits TReporteBase
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        ' Computed column that divides Comision_CantArticulo by Comision_Monto. For example, a
        ' quantity of 10 over an amount of 5 gives 2.
        Dim op As New TExpOperation(New TField("B", "Comision_CantArticulo", "Cantidad"), OperacionExp.Div, New TField("B", "Comision_Monto", "Monto"), "Monto")

        With Me._Query
            .Selected(New TField("B", "Emp_Id"))
            .Selected(New TField("B", "Comision_Fecha"))
            .Selected(New TField("B", "Vendedor_Id"))
            .Selected(New TField("V", "Vendedor_Nombre_Completo"))
            .Selected(New TField("B", "Articulo_Id"))
            .Selected(New TField("A", "Articulo_Nombre"))
            .Selected(New TField("B", "Comision_CantArticulo"))
            .Selected(New TField("B", "Comision_Monto"))
            .Selected(op)
            .From(New TFrom("Comision_Bitacora", "B", True))
            .From(New TFrom("Articulo", "A", True))
            .From(New TFrom("Vendedor", "V", True))


            ' Se completa la consulta
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' Both date bounds compare the dates rendered as yyyyMMdd text. Because that format is
            ' fixed-width year, month, day, string order matches calendar order, and both ends of
            ' the range are inclusive.
            .Where(New TDateTOString(New TField("B", "Comision_Fecha")), OperadoresFiltros.MayorOIgual, New TValue(Format(_Param.Fecha_Inicio, "yyyyMMdd")))
            .Where(New TDateTOString(New TField("B", "Comision_Fecha")), OperadoresFiltros.MenorOIgual, New TValue(Format(_Param.Fecha_Fin, "yyyyMMdd")))

            .Where(New TField("B", "Vendedor_Id"), OperadoresFiltros.En, New TConjunto(_Param.Vendedores))
            .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Mayor, New TValue("''"))
            ' These four equalities are the join conditions that tie each log row to its article
            ' and seller by company and id. Without any one of them, rows from the listed tables
            ' would be paired freely and multiply.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            .Where(New TField("V", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("V", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("B", "Vendedor_Id"))

            .OrdenBy("B", "Comision_Fecha")

        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        ' A missing result table adds nothing to _Datos.
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim DtTemp As New DataTable("ComisionXVenededor")

        ' The copy replaces the table created above, so the returned table carries Dt's name
        ' rather than the name given on the line above.
        DtTemp = Dt.Copy

        Return DtTemp
    End Function
End Class
