' Builds two inventory balance reports, one grouped by Casa and one by Categoria, on top of
' TReporteBase. Each class overrides Generar_Query, which fills the inherited _Query from the
' filter values in _Param, and LlenarDataSet, which takes a result DataTable and adds a copy of it
' to _Datos. Both classes select the grouping key under the same aliases, ConsultaPor_ID and
' ConsultaPor_Nombre, and both name their output table Saldos_Detalle, so the two reports give the
' same table and column names.
Imports WELVAVEX.AccesoDatos

Public Class TRepInv_SaldosXCasa : Inherits TReporteBase

#Region " Constructores "

    ''' <summary>
    ''' Passes the report parameters and the dataset name "DsReportes" to the base constructor.
    ''' </summary>
    Public Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

#End Region

#Region " Query "


    ''' <summary>
    ''' Uses the inherited _Param for every filter: Empresa is a single value, while Sucursales,
    ''' Bodegas, Casas and Articulos are passed as sets for the En (IN) conditions.
    ''' </summary>
    Protected Overrides Sub Generar_Query()

        With _Query 'SELECT

            .Selected(New TField("SUC", "Suc_Id", "Suc_Id"))
            .Selected(New TField("SUC", "Suc_Nombre", "Suc_Nombre"))

            .Selected(New TField("B", "Bodega_Id", "Bodega_Id"))
            .Selected(New TField("B", "Bodega_Nombre", "Bodega_Nombre"))

            .Selected(New TField("AXB", "Suc_Id", "Suc_Id"))
            ' Articulo_Codigo_Principal and Articulo_Nombre come out under the short aliases Id
            ' and Nombre.
            .Selected(New TField("A", "Articulo_Codigo_Principal", "Id"))
            .Selected(New TField("A", "Articulo_Nombre", "Nombre"))
            ' Existencia is the only aggregated column. Comprometido and both cost columns are
            ' selected as plain fields.
            .Selected(New TSum(New TField("AXB", "AXB_Existencia"), "Existencia"))
            'Cantidades
            .Selected(New TField("AXB", "AxB_Comprometido", "Comprometido"))
            .Selected(New TField("AXS", "AXS_Costo_Actual", "AXS_Costo_Actual"))
            .Selected(New TField("AXS", "AXS_Ultimo_Costo", "AXS_Ultimo_Costo"))

            ' Uses generic aliases so the category report can give the same column names for its
            ' own key.
            .Selected(New TField("C", "Casa_Id", "ConsultaPor_ID"))
            .Selected(New TField("C", "Casa_Nombre", "ConsultaPor_Nombre"))

            ' Lists six tables with no join clauses. They are linked by the field-to-field Where
            ' equalities below.
            .From(New TFrom("Sucursal", "SUC", True))
            .From(New TFrom("Bodega", "B", True))
            .From(New TFrom("Casa", "C", True))
            .From(New TFrom("Articulo_Info", "A", True))
            .From(New TFrom("Articulo_X_Bodega", "AXB", True))
            .From(New TFrom("Articulo_X_Sucursal", "AXS", True))

            ' Empresa is bound only on SUC. The other tables inherit it through the chain of
            ' Emp_Id equalities: B to SUC, AXB to B and to A, A to C, and AXS to AXB.
            .Where(New TField("SUC", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))

            .Where(New TField("SUC", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

            .Where(New TField("B", "Bodega_Id"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("SUC", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("SUC", "Suc_Id"))

            ' Only articles of the selected casas remain, because A must match C on both Emp_Id
            ' and Casa_Id.
            .Where(New TField("C", "Casa_Id"), OperadoresFiltros.En, New TConjunto(_Param.Casas))

            'Condiciones de Articulo
            If Not _Param.TodosArticulos Then
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("A", "Casa_Id"), OperadoresFiltros.Igual, New TField("C", "Casa_Id"))

            ' Each AXB row is tied to one warehouse through the three-part key Emp_Id, Suc_Id and
            ' Bodega_Id.
            .Where(New TField("AXB", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("AXB", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            .Where(New TField("AXB", "Bodega_Id"), OperadoresFiltros.Igual, New TField("B", "Bodega_Id"))

            .Where(New TField("AXB", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("AXB", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            ' Cantidad_Existencia picks how the summed existence is compared with zero: 0 is >, 1
            ' is >=, 2 is <, 3 is <=, 4 is =, 5 is <>. For 6 or any other value, no HAVING is
            ' added and no existence filter applies. For example, a sum of 0 passes under 1, 3 and
            ' 4, but not under 0, 2 or 5.
            Select Case _Param.Cantidad_Existencia
                Case 0
                    .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.Mayor, New TValue(0))
                Case 1
                    .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.MayorOIgual, New TValue(0))
                Case 2
                    .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.Menor, New TValue(0))
                Case 3
                    .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.MenorOIgual, New TValue(0))
                Case 4
                    .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.Igual, New TValue(0))
                Case 5
                    .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.Diferente, New TValue(0))
                Case 6
            End Select

            ' AXS is matched on Emp_Id, Suc_Id and Articulo_Id but not on Bodega_Id. As a result,
            ' the same branch-level costs appear on each warehouse row of that article.
            .Where(New TField("AXS", "Emp_Id"), OperadoresFiltros.Igual, New TField("AXB", "Emp_Id"))
            .Where(New TField("AXS", "Suc_Id"), OperadoresFiltros.Igual, New TField("AXB", "Suc_Id"))
            .Where(New TField("AXS", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AXB", "Articulo_Id"))

            ' Rows are sorted by branch, then warehouse, then casa, then article name.
            .OrdenBy("SUC", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("B", "Bodega_Nombre", TipoOrden.Ascendente)
            .OrdenBy("C", "Casa_Nombre", TipoOrden.Ascendente)
            .OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)

        End With
    End Sub
#End Region

#Region " Metodos mmmmmm "

    ''' <summary>
    ''' A Nothing table adds nothing to _Datos.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Det As New DataTable("Saldos_Detalle")

        ' The rename comes before Copy so that the copy carries the name Saldos_Detalle. The
        ' caller's table is renamed as well.
        Dt.TableName = "Saldos_Detalle"
        Det = Dt.Copy

        Return Det

    End Function
#End Region


End Class

''' <summary>
''' Gives the same warehouse balance as TRepInv_SaldosXCasa, but filters and groups articles by
''' category and adds a Disponible column.
''' </summary>
Public Class TRepInv_SaldosXCategoria : Inherits TReporteBase

#Region " Constructores "

    Public Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

#End Region

#Region " Query "


    ''' <summary>
    ''' Differs from the casa query in three ways: it joins through Categoria_Articulo instead of
    ''' Casa, it adds Disponible, and it keeps only rows whose AXB Bodega_Id is above zero.
    ''' </summary>
    Protected Overrides Sub Generar_Query()

        With _Query 'SELECT

            .Selected(New TField("SUC", "Suc_Id", "Suc_Id"))
            .Selected(New TField("SUC", "Suc_Nombre", "Suc_Nombre"))

            .Selected(New TField("B", "Bodega_Id", "Bodega_Id"))
            .Selected(New TField("B", "Bodega_Nombre", "Bodega_Nombre"))

            .Selected(New TField("AXB", "Suc_Id", "Suc_Id"))
            .Selected(New TField("A", "Articulo_Codigo_Principal", "Id"))
            .Selected(New TField("A", "Articulo_Nombre", "Nombre"))
            .Selected(New TSum(New TField("AXB", "AXB_Existencia"), "Existencia"))
            'Cantidades
            .Selected(New TField("AXB", "AxB_Comprometido", "Comprometido"))
            .Selected(New TField("AXS", "AXS_Costo_Actual", "AXS_Costo_Actual"))
            .Selected(New TField("AXS", "AXS_Ultimo_Costo", "AXS_Ultimo_Costo"))

            ' Disponible is row existence minus AxB_Comprometido. For example, an existence of 10
            ' with 3 committed gives 7. The minuend is the unsummed AXB_Existencia, not the
            ' Existencia sum, and the subtrahend has no table alias.
            .Selected(New TExpOperation(New TField("AXB", "AXB_Existencia"), OperacionExp.Resta, New TField("AxB_Comprometido"), "Disponible"))
            .Selected(New TField("C", "Categoria_Id", "ConsultaPor_ID"))
            .Selected(New TField("C", "Categoria_Nombre", "ConsultaPor_Nombre"))

            .From(New TFrom("Sucursal", "SUC", True))
            .From(New TFrom("Bodega", "B", True))
            .From(New TFrom("Articulo_Info", "A", True))
            .From(New TFrom("Categoria_Articulo", "C", True))
            .From(New TFrom("Articulo_X_Bodega", "AXB", True))
            .From(New TFrom("Articulo_X_Sucursal", "AXS", True))

            .Where(New TField("SUC", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("SUC", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            'Condiciones de Articulo
            If Not _Param.TodosArticulos Then
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If

            .Where(New TField("B", "Bodega_Id"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("SUC", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("SUC", "Suc_Id"))

            .Where(New TField("AXB", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("AXB", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            .Where(New TField("AXB", "Bodega_Id"), OperadoresFiltros.Igual, New TField("B", "Bodega_Id"))
            ' Uses the same Cantidad_Existencia codes as the casa report. 0 to 5 compare the
            ' summed existence with zero, and 6 or any other value adds no HAVING.
            Select Case _Param.Cantidad_Existencia
                Case 0
                    .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.Mayor, New TValue(0))
                Case 1
                    .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.MayorOIgual, New TValue(0))
                Case 2
                    .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.Menor, New TValue(0))
                Case 3
                    .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.MenorOIgual, New TValue(0))
                Case 4
                    .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.Igual, New TValue(0))
                Case 5
                    .Having(New TSum(New TField("AXB", "AXB_Existencia"), "AXB_Existencia"), OperadoresFiltros.Diferente, New TValue(0))
                Case 6
            End Select
            .Where(New TField("AXS", "Emp_Id"), OperadoresFiltros.Igual, New TField("AXB", "Emp_Id"))
            .Where(New TField("AXS", "Suc_Id"), OperadoresFiltros.Igual, New TField("AXB", "Suc_Id"))
            .Where(New TField("AXS", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AXB", "Articulo_Id"))

            ' Excludes AXB rows with a Bodega_Id of zero or below, even when such an id is among
            ' the selected Bodegas.
            .Where(New TField("AXB", "Bodega_Id"), OperadoresFiltros.Mayor, New TValue(0))

            ' Links each article to its AXB row by company and article, which also brings A under
            ' the Empresa chain.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("AXB", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AXB", "Articulo_Id"))

            ' Category membership is checked through the article's own Categoria_Id, so an article
            ' appears under at most one selected category.
            .Where(New TField("C", "Categoria_Id"), OperadoresFiltros.En, New TConjunto(_Param.Categorias))
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("C", "Categoria_Id"), OperadoresFiltros.Igual, New TField("A", "Categoria_Id"))

            ' Rows are sorted by branch, warehouse, category and then article name.
            .OrdenBy("SUC", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("B", "Bodega_Nombre", TipoOrden.Ascendente)
            .OrdenBy("C", "Categoria_Nombre", TipoOrden.Ascendente)
            .OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)

        End With
    End Sub
#End Region

#Region " Metodos mmmmmm "

    ''' <summary>
    ''' Behaves the same as in the casa report: a Nothing table is skipped.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Det As New DataTable("Saldos_Detalle")

        ' Renames the incoming table before copying so that the copy in _Datos is named
        ' Saldos_Detalle.
        Dt.TableName = "Saldos_Detalle"
        Det = Dt.Copy

        Return Det

    End Function
#End Region


End Class
