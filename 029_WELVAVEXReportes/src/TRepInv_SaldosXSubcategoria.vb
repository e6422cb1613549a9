' Builds a stock balance report by subcategory in a single _Query. Warehouse stock rows from
' Articulo_X_Bodega are joined to branch, warehouse, article, category, subcategory and per-branch
' cost and price rows, and their stock is summed into Existencia. Two table-valued functions
' narrow the rows: one is fed _Param.Categorias and the other _Param.BodegasID.
' _Param.Cantidad_Existencia picks a HAVING test of the summed stock against zero. Results are
' ordered by branch, warehouse, category and article name, and LlenarDataSet stores a copy of the
' returned table named Saldos_SubCategoria.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Data.SqlDbType
Imports WELVAVEX.Tipos


Public Class TRepInv_SaldosXSubcategoria
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub


    Protected Overrides Sub Generar_Query()
        With _Query
            ' The third argument of each TField gives the column name in the result; Suc_Id is
            ' requested from both SUC and AXB under that same name.
            .Selected(New TField("SUC", "Suc_Id", "Suc_Id"))
            .Selected(New TField("SUC", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("B", "Bodega_Id", "Bodega_Id"))
            .Selected(New TField("B", "Bodega_Nombre", "Bodega_Nombre"))
            .Selected(New TField("AXB", "Suc_Id", "Suc_Id"))
            .Selected(New TField("A", "Articulo_Codigo_Principal", "Id"))
            .Selected(New TField("A", "Articulo_Nombre", "Nombre"))
            .Selected(New TField("AXB", "AxB_Comprometido", "Comprometido"))
            .Selected(New TField("AXS", "AXS_Costo_Actual", "AXS_Costo_Actual"))
            .Selected(New TField("AXS", "AXS_Ultimo_Costo", "AXS_Ultimo_Costo"))
            .Selected(New TField("AXS", "AXS_Precio1", "AXS_Precio1"))
            .Selected(New TField("S", "SubCategoria_Id", "SubCategoria_Id"))
            .Selected(New TField("S", "SubCategoria_Nombre", "SubCategoria_Nombre"))
            .Selected(New TField("C", "Categoria_Id", "Categoria_ID"))
            .Selected(New TField("C", "Categoria_Nombre", "Categoria_Nombre"))
            .Selected(New TSum(New TField("AXB", "AXB_Existencia"), "Existencia"))
            .From(New TFrom("Sucursal", "SUC"))
            .From(New TFrom("Bodega", "B"))
            .From(New TFrom("Articulo_Info", "A"))
            .From(New TFrom("Categoria_Articulo", "C"))
            .From(New TFrom("Subcategoria_Articulo", "S"))
            .From(New TFrom("Articulo_X_Bodega", "AXB"))
            .From(New TFrom("Articulo_X_Sucursal", "AXS"))
            ' Single quotes in the parameter text are doubled before it is placed inside the
            ' quoted function argument, so a Categorias value of x'y becomes 'x''y' and does not
            ' end the SQL literal early.
            .From(New TFrom("FN_Tabla_Sucursal('" & Replace(_Param.Categorias, "'", "''") & "')", "SUB", False))
            .From(New TFrom("FN_Tabla_Bodega('" & Replace(_Param.BodegasID, "'", "''") & "')", "H", False))
            .Where(New TField("SUC", "Emp_Id"), OperadoresFiltros.En, New TValue(_Param.Empresa))
            ' Joining H to AXB on branch and warehouse keeps only the stock rows for warehouses
            ' that FN_Tabla_Bodega returns for BodegasID.
            .Where(New TField("H", "Suc_Id"), OperadoresFiltros.Igual, New TField("AXB", "Suc_Id"))
            .Where(New TField("H", "Bod_Id"), OperadoresFiltros.Igual, New TField("AXB", "Bodega_Id"))
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("SUC", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("SUC", "Suc_Id"))
            .Where(New TField("AXB", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("AXB", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            .Where(New TField("AXB", "Bodega_Id"), OperadoresFiltros.Igual, New TField("B", "Bodega_Id"))
            ' The HAVING clause tests each group's summed AXB_Existencia against zero; a value of
            ' 2, for example, keeps only groups whose total stock is below zero. Case 6, and any
            ' value outside 0 to 6, adds no HAVING and keeps every group.
            Select Case _Param.Cantidad_Existencia
                Case 0 'MAYOR QUE '0'
                    .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.Mayor, New TValue(0))
                Case 1 'MAYOR IGUAL QUE '0'
                    .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.MayorOIgual, New TValue(0))
                Case 2 'MENOR QUE '0'
                    .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.Menor, New TValue(0))
                Case 3 'MENOR IGUAL QUE '0'
                    .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.MenorOIgual, New TValue(0))
                Case 4 'IGUAL QUE '0'
                    .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.Igual, New TValue(0))
                Case 5 'DIFERENTE DE '0'
                    .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.Diferente, New TValue(0))
                Case 6 'TODOS
            End Select


            ' Rows with a Bodega_Id of 0 or less are left out.
            .Where(New TField("AXB", "Bodega_Id"), OperadoresFiltros.Mayor, New TValue(0))
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("C", "Categoria_Id"), OperadoresFiltros.Igual, New TField("A", "Categoria_Id"))
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("S", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C", "Categoria_Id"))
            If Not _Param.TodosArticulos Then
                .Where(New TField("AXB", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If
            .Where(New TField("AXB", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("AXB", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            .Where(New TField("AXS", "Emp_Id"), OperadoresFiltros.Igual, New TField("AXB", "Emp_Id"))
            .Where(New TField("AXS", "Suc_Id"), OperadoresFiltros.Igual, New TField("AXB", "Suc_Id"))
            .Where(New TField("AXS", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AXB", "Articulo_Id"))
            .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("S", "SubCategoria_Id"))
            ' The article's Categoria_ID and SubCategoria_ID are matched against the Emp_ID and
            ' Suc_ID columns of the FN_Tabla_Sucursal result built from Categorias, which limits
            ' articles to the pairs that function returns.
            .Where(New TField("A", "Categoria_ID"), OperadoresFiltros.Igual, New TField("SUB", "Emp_ID"))
            .Where(New TField("A", "SubCategoria_ID"), OperadoresFiltros.Igual, New TField("SUB", "Suc_ID"))
            .OrdenBy("SUC", "Suc_Nombre")
            .OrdenBy("B", "Bodega_Nombre")
            .OrdenBy("C", "Categoria_Nombre")
            .OrdenBy("A", "Articulo_Nombre")
        End With
    End Sub

    ''' <summary>
    ''' A Nothing table adds nothing to _Datos.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        ' _Tabla has no As clause, so it is declared Object; the DataTable made on the next line
        ' is replaced by Dt.Copy, and because Dt is renamed first, the returned copy is named
        ' Saldos_SubCategoria.
        Dim _Tabla
        _Tabla = New DataTable("Saldos_SubCategoria")
        Dt.TableName = "Saldos_SubCategoria"
        _Tabla = Dt.Copy
        Return _Tabla
    End Function
End Class
