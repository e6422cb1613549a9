' Summarises the stored inventory valuation per branch and warehouse for one company, period and
' set of branches. Each row gives total stock and total cost at current cost. Articulo is not
' joined, so every article in a warehouse counts toward its totals. The summed table is copied
' into _Datos as Valuacion_Inventario_Resumen.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRep_Valuacion_Inventario_Resumen

    Inherits TReporteBase

    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "command")
    End Sub

    Protected Overrides Sub Generar_Query()
        _Union = Nothing

        With _Query
            .Selected(New TField("B", "Emp_Id"))
            ' TConcat joins the id converted to text and the name with " - ", so branch 3 named
            ' Centro shows as 3 - Centro.
            .Selected(New TConcat(New TConvertToString(New TField("B", "Suc_Id")), New TField("B", "Suc_Nombre"), "Sucursal", " - "))
            .Selected(New TConcat(New TConvertToString(New TField("D", "Bodega_Id")), New TField("D", "Bodega_Nombre"), "Bodega", " - "))
            .Selected(New TSum(New TField("A", "Estadistica_Existencia"), "Existencia_Total"))
            ' Cost is multiplied per row before summing: rows of 10 units at 2.0 and 5 units at
            ' 4.0 give Costo_Total 40, not the summed stock times an average cost.
            .Selected(New TSum(New TExpOperation(New TField("A", "Estadistica_Costo_Actual"), _
                                                 OperacionExp.Mult, _
                                                 New TField("A", "Estadistica_Existencia")), _
                               "Costo_Total"))
            .Selected(New TField("A", "Periodo_Id"))


            .From(New TFrom("Estadistica_Valuacion_Inventario", "A", True))
            .From(New TFrom("Sucursal", "B", True))
            .From(New TFrom("Bodega", "D", True))

            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("A", "Periodo_id"), OperadoresFiltros.Igual, New TValue(_Param.Periodo))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("d", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("d", "Suc_Id"))
            .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TField("d", "Bodega_Id"))

            ' Every selected column that is not summed is grouped here, including the id and name
            ' behind each concatenated text, so each branch, warehouse and period yields one row.
            .GroupBy("B", "Emp_Id")
            .GroupBy("B", "Suc_Id")
            .GroupBy("B", "Suc_Nombre")
            .GroupBy("D", "Bodega_Id")
            .GroupBy("D", "Bodega_Nombre")
            .GroupBy("A", "Periodo_Id")
        End With

    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "Valuacion_Inventario_Resumen"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Encabezado As New DataTable("Valuacion_Inventario_Resumen")

        Encabezado = Dt.Copy()
        Return Encabezado
    End Function

End Class
