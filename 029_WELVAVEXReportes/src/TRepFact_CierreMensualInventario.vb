' Builds a monthly inventory closing report of summed stock and current cost per branch and
' article for one period, then returns the fetched rows as a dataset table. Generar_Query adds the
' columns and joins Sucursal, Estadistica_Valuacion_Inventario and Articulo_info. It then applies
' filters from _Param, some of them optional. LlenarDataSet renames the result and adds a copy of
' it to the inherited _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

#Region "Costo Total de Inventario"
Public Class TRepFact_CierreMensualInventario
    Inherits TReporteBase
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes2")
    End Sub

    Protected Overrides Sub Generar_Query()
        With Me._Query
            ' Se agregan los parametros a la consulta.

            .Selected(New AccesoDatos.TField("S", "Emp_Id", "Empresa_ID"))
            .Selected(New AccesoDatos.TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New AccesoDatos.TField("S", "Suc_Nombre", "Sucursal_Nombre"))
            .Selected(New AccesoDatos.TField("A", "Articulo_Id", "Articulo_Id"))
            .Selected(New AccesoDatos.TField("A", "Articulo_Nombre", "Articulo_Nombre"))
            ' Existencia and Costo are sums over the valuation rows. The other selected columns
            ' identify the branch and the article.
            .Selected(New AccesoDatos.TSum(New TField("E", "Estadistica_Existencia", ""), "Existencia"))
            .Selected(New AccesoDatos.TSum(New TField("E", "Estadistica_Costo_Actual", ""), "Costo"))


            ' Se completa la consulta
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Estadistica_Valuacion_Inventario", "E", True))
            .From(New TFrom("Articulo_info", "A", True)) ' Se agrega Articulo_info 
            .Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("E", "Periodo_id"), OperadoresFiltros.Igual, New TValue(_Param.Periodo))
            .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.En, New TConjunto(_Param.Categorias))
            ' An empty article list adds no filter, so every article in the chosen categories is
            ' included.
            If _Param.Articulos <> "" Then
                .Where(New TField("E", "Articulo_id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If

            ' The code chooses how stock is compared with zero: 0 less, 1 greater, 2 at most, 3 at
            ' least, 4 equal, 5 different. The value 6, or any other value, adds no stock filter.
            ' For example, 1 keeps only rows with positive stock.
            Select Case _Param.Cantidad_Existencia
                Case 0 ' Menor que
                    .Where(New TField("E", "Estadistica_Existencia"), OperadoresFiltros.Menor, New TValue("0"))
                Case 1 'Mayor  que
                    .Where(New TField("E", "Estadistica_Existencia"), OperadoresFiltros.Mayor, New TValue("0"))
                Case 2 'Menor  o igual que
                    .Where(New TField("E", "Estadistica_Existencia"), OperadoresFiltros.MenorOIgual, New TValue("0"))
                Case 3 'Mayor o igual que
                    .Where(New TField("E", "Estadistica_Existencia"), OperadoresFiltros.MayorOIgual, New TValue("0"))
                Case 4 ' Igual que
                    .Where(New TField("E", "Estadistica_Existencia"), OperadoresFiltros.Igual, New TValue("0"))
                Case 5 ' Diferente 
                    .Where(New TField("E", "Estadistica_Existencia"), OperadoresFiltros.Diferente, New TValue("0"))
                Case 6 ' Todos 

            End Select

            ' Join conditions match valuation rows to their branch by company and branch id, and
            ' to their article by company and article id. Without them, the three tables would
            ' pair rows freely.
            .Where(New TField("E", "Emp_ID"), OperadoresFiltros.Igual, New TField("S", "Emp_ID"))
            .Where(New TField("E", "Suc_ID"), OperadoresFiltros.Igual, New TField("S", "Suc_ID"))
            ' se agregan los valores de las tablas de un mismo reporte
            .Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TField("E", "Emp_ID"))
            .Where(New TField("A", "Articulo_ID"), OperadoresFiltros.Igual, New TField("E", "Articulo_ID"))
            ' Rows are ordered by branch name, then by article id within each branch.
            .OrdenBy("S", "Suc_Nombre")
            .OrdenBy("A", "Articulo_id")
        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))

        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim DtTemp As New DataTable("CierreMensualInventario")

        ' Renaming the incoming table before copying gives the copy the report's table name. The
        ' caller's Dt is renamed as well, and the table created above is discarded.
        Dt.TableName = "CierreMensualInventario"

        DtTemp = Dt.Copy

        Return DtTemp
    End Function
End Class
#End Region
