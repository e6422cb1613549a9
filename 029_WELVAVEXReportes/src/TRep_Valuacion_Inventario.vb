' Reads the stored inventory valuation for one company, period and set of branches, one row per
' article and warehouse with gross cost, current cost, stock and first price. Generar_Query adds
' the joins and optional filters to _Query, and LlenarDataSet hands a copy of the result, named
' Valuacion_Inventario, to _Datos.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRep_Valuacion_Inventario
    Inherits TReporteBase

    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "command")
    End Sub

    Protected Overrides Sub Generar_Query()
        _Union = Nothing

        With _Query
            .Selected(New TField("B", "Emp_Id"))
            .Selected(New TField("B", "Suc_Id"))
            .Selected(New TField("B", "Suc_Nombre"))
            .Selected(New TField("C", "Articulo_Id"))
            .Selected(New TField("C", "Articulo_Nombre"))
            .Selected(New TField("D", "Bodega_Id"))
            .Selected(New TField("D", "Bodega_Nombre"))
            .Selected(New TField("A", "Estadistica_Costo_Bruto"))
            .Selected(New TField("A", "Estadistica_Costo_Actual"))
            .Selected(New TField("A", "Estadistica_Existencia"))
            .Selected(New TField("A", "Estadistica_Precio1"))
            .Selected(New TField("A", "Periodo_Id"))


            .From(New TFrom("Estadistica_Valuacion_Inventario", "A", True))
            .From(New TFrom("Sucursal", "B", True))
            .From(New TFrom("Articulo", "C", True))
            .From(New TFrom("Bodega", "D", True))

            ' These three conditions pick the snapshot: one company, the branches in
            ' _Param.Sucursales and the single period _Param.Periodo.
            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("A", "Periodo_id"), OperadoresFiltros.Igual, New TValue(_Param.Periodo))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("c", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))

            ' A warehouse is matched on company, branch and warehouse id together, so the same
            ' Bodega_Id under two branches is kept apart.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("d", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("d", "Suc_Id"))
            .Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TField("d", "Bodega_Id"))

            If Not _Param.TodosArticulos Then
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If

            ' Codes 0 to 5 compare stock with zero; for example code 3 keeps a row with
            ' Estadistica_Existencia of -2 or 0 but drops one with 5. Code 6 and any other value
            ' add no stock condition.
            Select Case _Param.Cantidad_Existencia
                Case 0 ''Existencia Mayor Cero
                    .Where(New TField("A", "Estadistica_Existencia"), OperadoresFiltros.Mayor, New TValue(0))
                Case 1 ''Existencia Mayor o Igual Cero
                    .Where(New TField("A", "Estadistica_Existencia"), OperadoresFiltros.MayorOIgual, New TValue(0))
                Case 2 ''Existencia Menor Cero
                    .Where(New TField("A", "Estadistica_Existencia"), OperadoresFiltros.Menor, New TValue(0))
                Case 3 ''Existencia Menor o Igual Cero
                    .Where(New TField("A", "Estadistica_Existencia"), OperadoresFiltros.MenorOIgual, New TValue(0))
                Case 4 ''Existencia Igual Cero
                    .Where(New TField("A", "Estadistica_Existencia"), OperadoresFiltros.Igual, New TValue(0))
                Case 5 ''Existencia No Igual Cero
                    .Where(New TField("A", "Estadistica_Existencia"), OperadoresFiltros.Diferente, New TValue(0))
                Case 6
            End Select

            ' Unlike the article list, the category and subcategory sets are always applied.
            .Where(New TField("C", "Categoria_Id"), OperadoresFiltros.En, New TConjunto(_Param.Categorias))
            .Where(New TField("C", "SubCategoria_Id"), OperadoresFiltros.En, New TConjunto(_Param.Subcategorias))

        End With

    End Sub

    ''' <summary>
    ''' When Dt is Nothing, nothing is added to _Datos.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "Valuacion_Inventario"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    ''' <summary>
    ''' Returns Dt.Copy(), which carries Dt's rows, columns and the table name set by the caller;
    ''' the table created on the first line is replaced by that copy.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Encabezado As New DataTable("Valuacion_Inventario")

        Encabezado = Dt.Copy()
        Return Encabezado
    End Function
End Class
