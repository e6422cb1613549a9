Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoTablas.TConstantes
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Parametros

Public Class TRepInv_SaldosXMarca
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        With _Query
            '---- Campos a Mostrar
            .Selected(New TField("SUC", "Suc_Id", "Suc_Id"))
            .Selected(New TField("SUC", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("B", "Bodega_Id", "Bodega_Id"))
            .Selected(New TField("B", "Bodega_Nombre", "Bodega_Nombre"))
            .Selected(New TField("A", "Articulo_Codigo_Principal", "Id"))
            .Selected(New TField("A", "Articulo_Nombre", "Nombre"))
            .Selected(New TField("AXB", "AxB_Comprometido", "Comprometido"))
            .Selected(New TField("AXS", "AXS_Costo_Actual", "AXS_Costo_Actual"))
            .Selected(New TField("AXS", "AXS_Ultimo_Costo", "AXS_Ultimo_Costo"))
            .Selected(New TField("M", "Marca_Id", "ConsultaPor_ID"))
            .Selected(New TField("M", "Marca_Nombre", "ConsultaPor_Nombre"))
            .Selected(New TSum(New TField("AXB", "AXB_Existencia"), "Existencia"))

            '---- Tablas Involucradas 
            .From(New TFrom("Sucursal", "SUC"))
            .From(New TFrom("Bodega", "B"))
            .From(New TFrom("Marca", "M"))
            _Query.From(New TFrom("Articulo_Info", "A"))
            .From(New TFrom("Articulo_X_Bodega", "AXB"))
            .From(New TFrom("Articulo_X_Sucursal", "AXS"))

            '---- Condiciones para la tabla principal 
            .Where(New TField("SUC", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("SUC", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("B", "Bodega_Id"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))

            ' Warehouses are matched on company and branch as well as id, so a Bodega_Id under
            ' another branch is not joined.
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("SUC", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("SUC", "Suc_Id"))

            .Where(New TField("M", "Marca_Id"), OperadoresFiltros.En, New TConjunto(_Param.Marcas))

            ' Articles are reached through their brand, so only articles of the chosen brands
            ' appear.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("M", "Emp_Id"))
            .Where(New TField("A", "Marca_Id"), OperadoresFiltros.Igual, New TField("M", "Marca_Id"))

            .Where(New TField("AXB", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("AXB", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            .Where(New TField("AXB", "Bodega_Id"), OperadoresFiltros.Igual, New TField("B", "Bodega_Id"))
            ' Cantidad_Existencia picks the stock condition: 0 positive, 1 zero or more, 2 negative,
            ' 3 zero or less, 4 exactly zero, 5 anything but zero. 6, and any other value, adds
            ' no condition, so every balance is listed.
            Select Case _Param.Cantidad_Existencia
                Case 0
                    ' The condition tests the summed stock, so it goes in Having rather than
                    ' Where.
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
            ' Rows with a warehouse id of zero or less are always left out, whatever warehouses
            ' were chosen.
            .Where(New TField("AXB", "Bodega_Id"), OperadoresFiltros.Mayor, New TValue(0))
            If Not _Param.TodosArticulos Then
                .Where(New TField("AXB", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If
            .Where(New TField("AXB", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("AXB", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            ' Costs are matched per branch, not per warehouse, so every warehouse of a branch
            ' shows the same current and last cost for an article.
            .Where(New TField("AXS", "Emp_Id"), OperadoresFiltros.Igual, New TField("AXB", "Emp_Id"))
            .Where(New TField("AXS", "Suc_Id"), OperadoresFiltros.Igual, New TField("AXB", "Suc_Id"))
            .Where(New TField("AXS", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AXB", "Articulo_Id"))

            .OrdenBy("SUC", "Suc_Nombre")
            .OrdenBy("B", "Bodega_Nombre")
            .OrdenBy("M", "Marca_Nombre")
            .OrdenBy("A", "Articulo_Nombre")

        End With
    End Sub

#Region " Llenar Datos "
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        ' When Dt is Nothing, no table is added to _Datos.
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim _Dt As New DataTable("Saldos_Detalle")
        ' The name is set before Copy so the copy comes out as "Saldos_Detalle"; Dt itself is
        ' renamed too.
        Dt.TableName = "Saldos_Detalle"
        _Dt = Dt.Copy

        Return _Dt
    End Function
#End Region
End Class
