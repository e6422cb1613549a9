' Builds the min/max stock report as an override of TReporteBase. Generar_Query fills the
' inherited _Query with branch, warehouse and article data joined to Articulo_X_Compra, plus two
' computed columns. The first maps the rotation flag to "Dias" or "Cantidad". The second is a
' coverage figure, stock divided by daily average. LlenarDataSet adds a copy of the result named
' "SaldosXMinMax" to _Datos when the table is not null.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoTablas.TConstantes
Public Class TRepInv_SaldosXMinMax
    Inherits TReporteBase

    ''' <summary>
    ''' Hands the parameters and "DsReportes" to the base constructor.
    ''' </summary>
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
    Protected Overrides Sub Generar_Query()
        With _Query
            ' Politica_Inventario shows "Dias" when AXC_Rotacion_Dias is 1 and "Cantidad" when it
            ' is 0.
            Dim Cs_Politica_Inventario As New TCase(New TField("AXC", "AXC_Rotacion_Dias"), "Politica_Inventario")
            With Cs_Politica_Inventario
                .AddWhen(New TValue(1), New TValue("Dias"))
                .AddWhen(New TValue(0), New TValue("Cantidad"))
            End With
            ' Coverage is total stock divided by the daily average. For example, 120 units at 4
            ' per day gives 30.
            Dim Exp_Cobertura As New TExpOperation(New TField("AXC", "AXC_Existencia_Total"), OperacionExp.Div, New TField("AXC", "AXC_Promedio_Diario"), "Cobertura")
            ' The When maps a zero daily average to 0, so the division is not what a zero divisor
            ' yields.
            Dim Cs_Cobertura As New TCase(New TField("AXC", "AXC_Promedio_Diario"), Exp_Cobertura, "Cobertura")
            With Cs_Cobertura
                .AddWhen(New TValue(0), New TValue(0))
            End With


            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("B", "Bodega_Id", "Bodega_Id"))
            .Selected(New TField("B", "Bodega_Nombre", "Bodega_Nombre"))
            .Selected(New TField("A", "Articulo_Codigo_Principal", "Articulo_Id"))
            .Selected(New TField("A", "Articulo_Nombre", "Articulo_Nombre"))
            .Selected(New TField("AXC", "AXC_Promedio_Diario", "AXC_Promedio_Diario"))
            .Selected(New TField("AXC", "AXC_ABC", "AXC_ABC"))
            .Selected(New TField("AXC", "AXC_Existencia_Total", "AXC_Existencia_Total"))
            .Selected(New TField("AXC", "AXC_Rotacion_Minimo", "AXC_Rotacion_Minimo"))
            .Selected(New TField("AXC", "AXC_Rotacion_Maximo", "AXC_Rotacion_Maximo"))
            .Selected(Cs_Politica_Inventario)
            .Selected(Cs_Cobertura)
            '---- Tablas Involucradas 
            .From(New TFrom("Sucursal", "S"))
            ' Tables are linked only through the Where equalities below.
            .From(New TFrom("Bodega", "B"))
            .From(New TFrom("Articulo_Info", "A"))
            .From(New TFrom("Articulo_X_Compra", "AxC"))

            '---- Condiciones para la tabla principal 
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            ' Restricts to the company, then to the chosen branches and warehouses.
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("B", "Bodega_Id"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))

            ' The article filter is applied to Articulo_Info, and AxC follows it through the
            ' article join.
            If Not _Param.TodosArticulos Then
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If

            ' A warehouse belongs to a branch by company and branch id.
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            ' Purchase statistics join on the full warehouse key, so each row's figures are per
            ' warehouse.
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("AxC", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("AxC", "Suc_Id"))
            .Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("AxC", "Bodega_Id"))

            ' Articles match purchase rows by company and article id.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("AxC", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AxC", "Articulo_Id"))

            ' Sorted by branch, warehouse and article name.
            .OrdenBy("S", "Suc_Nombre")
            .OrdenBy("B", "Bodega_Nombre")
            .OrdenBy("A", "Articulo_Nombre")



        End With
    End Sub

#Region " Llenar Datos "
    ''' <summary>
    ''' A null result table adds nothing to _Datos.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    ''' <summary>
    ''' Renames the incoming table to "SaldosXMinMax" and returns its Copy, so the added table
    ''' carries that name with the same columns and rows.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim _Dt As New DataTable("SaldosXMinMax")
        Dt.TableName = "SaldosXMinMax"
        _Dt = Dt.Copy

        Return _Dt
    End Function

#End Region

End Class
