' Builds a query that sums sold line quantities per article for one company over a date range and
' keeps only the top rows, then stores the result as a named table. Generar_Query only describes
' the query on the inherited _Query, and LlenarDataSet takes the resulting table and adds it to
' _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepFact_Venta_Top_Empresa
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
            .Selected(sumQty)

            .From(New TFrom("Estadistica_Vta_Dia_Articulo", "A", True))
            .From(New TFrom("Articulo", "B", True))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            ' Fecha_Id is turned into YYYYMMDD text before it is compared, and both bounds of the
            ' range are inclusive.
            .Where(New TDateTOString(New TField("A", "Fecha_Id"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Fecha_Id"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            ' Column 3 is the summed Cantidad, so the top rows are the articles with the largest
            ' quantities.
            _Query.OrdenBy("", "3", TipoOrden.Descendente)

        End With

    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "Fact_Venta_Top_Empresa"
            _Datos.Tables.Add(Dt)
        End If
    End Sub

End Class
