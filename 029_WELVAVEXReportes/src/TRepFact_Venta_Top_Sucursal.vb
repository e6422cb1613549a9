' Works like the company-level top-articles query but breaks the totals down by branch. It sums
' line quantities per article and branch for one company, limited to the chosen branches and an
' inclusive date range. It keeps the top rows by quantity and stores them in _Datos as a named
' table.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepFact_Venta_Top_Sucursal
    Inherits TReporteBase

    Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()

        Dim sumQty As New TSum(New TField("A", "Estadistica_Cantidad_Lineas"), "Cantidad")

        With _Query

            .Top = _Param.Top

            .Selected(New TField("A", "Articulo_id"))
            .Selected(New TField("B", "Articulo_Nombre"))
            .Selected(New TField("C", "Suc_Id"))
            .Selected(New TField("C", "Suc_Nombre"))
            .Selected(sumQty)

            .From(New TFrom("Estadistica_Vta_Dia_Articulo", "A", True))
            .From(New TFrom("Articulo", "B", True))
            .From(New TFrom("Sucursal", "C", True))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            ' Branches are matched on company and branch id together, so a branch of another
            ' company with the same id is not paired with these rows.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))

            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TDateTOString(New TField("A", "Fecha_Id"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Fecha_Id"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            ' Column 5 is the summed Cantidad, which comes after the four article and branch
            ' columns.
            _Query.OrdenBy("", "5", TipoOrden.Descendente)

        End With

    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        ' When the table is Nothing it is skipped, and _Datos gets no Fact_Venta_Top_Sucursal
        ' table.
        If Not IsNothing(Dt) Then
            Dt.TableName = "Fact_Venta_Top_Sucursal"
            _Datos.Tables.Add(Dt)
        End If
    End Sub

End Class
