' Holds two private query builders for the distribution manager, both running TQuery objects on
' the shared transaction connection. The first follows a chain of single-row lookups: exterior
' receipt to calculation, then order, supplier and suggested order. It returns that supplier's
' suggested lines that still have quantity after bonus. The second builds per-branch, per-article
' rows for distributing a receipt by combining branches not yet saved with rows already saved for
' the distribution, then numbering them per article. On any exception both store the message in
' _MsgError, log it with Save_Msg and return Nothing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Inventario

Partial Public Class TDistribucion
    Inherits TManagerTable

#Region "Caja/Embarque"

    ''' <summary>
    ''' Each step reads only the first row of its query and returns Nothing when that query finds no
    ''' row. A later step never runs unless every earlier step found a row.
    ''' </summary>
    Private Function Cargar_Sugerido_BolExt(pParam As ParamFilter) As DataTable
        Try
            Dim TSql As New TQuery(_Transaccion.Conexion)
            ' Datos Calculo Encabezado
            TSql.Clear()
            TSql.Selected(New TField("A", "Calculo_Id"))
            TSql.From(New TFrom("Boleta_Exterior_Encabezado", "A", True))
            TSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, pParam.Empresa)
            TSql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, pParam.Sucursal)
            TSql.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, pParam.Bodega)
            TSql.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, pParam.DocId)
            If TSql.Open = False Then Throw New Exception(TSql.MSG_Error)

            Dim pId As Long = 0
            Dim pRow As DataRow
            If TSql.Data.Rows.Count > 0 Then
                pRow = TSql.Data.Rows(0)
                ' IIf evaluates both arms before choosing. A null Calculo_Id becomes -1, and the
                ' next query still runs with -1 as its filter.
                pId = IIf(IsDBNull(pRow.Item("Calculo_Id")), -1, pRow.Item("Calculo_Id"))
            Else
                Return Nothing
            End If

            ' Datos Orden Encabezado
            TSql.Clear()
            TSql.Selected(New TField("A", "Orden_Id"))
            TSql.From(New TFrom("Calculo_Encabezado", "A", True))
            TSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, pParam.Empresa)
            TSql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, pParam.Sucursal)
            ' The calculation lookup filters by company and branch only, with no warehouse
            ' condition.
            TSql.Where(New TField("A", "Calculo_Id"), OperadoresFiltros.Igual, pId)
            If TSql.Open = False Then Throw New Exception(TSql.MSG_Error)

            Dim oId As Long = 0
            If TSql.Data.Rows.Count > 0 Then
                pRow = TSql.Data.Rows(0)
                ' A null Orden_Id becomes -1. The order header query and the suggested-order link
                ' query both filter on it.
                oId = IIf(IsDBNull(pRow.Item("Orden_Id")), -1, pRow.Item("Orden_Id"))
            Else
                Return Nothing
            End If

            TSql.Clear()
            TSql.Selected(New TField("A", "Proveedor_Id"))
            TSql.From(New TFrom("Orden_Exterior_Encabezado", "A", True))
            TSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, pParam.Empresa)
            TSql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, pParam.Sucursal)
            TSql.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, pParam.Bodega)
            ' The warehouse filter applies here again, so the order must belong to the same
            ' warehouse as the receipt.
            TSql.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, oId)
            If TSql.Open = False Then Throw New Exception(TSql.MSG_Error)

            Dim pPrId As Long = 0
            If TSql.Data.Rows.Count > 0 Then
                pRow = TSql.Data.Rows(0)
                ' The supplier id limits the suggested detail lines to this supplier. A null
                ' becomes -1.
                pPrId = IIf(IsDBNull(pRow.Item("Proveedor_Id")), -1, pRow.Item("Proveedor_Id"))
            Else
                Return Nothing
            End If

            TSql.Clear()
            TSql.Selected(New TField("A", "Sugerido_Id"))
            TSql.From(New TFrom("Sugerido_Pedido_Orden_Detalle", "A", True))
            TSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, pParam.Empresa)
            ' Only links of document type "EXT" are read, keyed by the order id found above. If
            ' several links exist, only the first returned row is used.
            TSql.Where(New TField("A", "Tipo_Doc"), OperadoresFiltros.Igual, "EXT")
            TSql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, pParam.Sucursal)
            TSql.Where(New TField("A", "Documento_Id"), OperadoresFiltros.Igual, oId)
            If TSql.Open = False Then Throw New Exception(TSql.MSG_Error)

            Dim pSugerido As Long = 0
            If TSql.Data.Rows.Count > 0 Then
                pRow = TSql.Data.Rows(0)
                pSugerido = IIf(IsDBNull(pRow.Item("Sugerido_Id")), -1, pRow.Item("Sugerido_Id"))
            Else
                Return Nothing
            End If

            ' A suggested id of 0, or -1 from a null, skips the detail query and falls through to
            ' return Nothing.
            If pSugerido > 0 Then
                TSql.Clear()
                TSql.Selected(New TField("A", "Suc_Id"))
                TSql.Selected(New TField("A", "Articulo_Id"))
                ' The net quantity is Cantidad minus Bonificado, returned under the name Cantidad.
                ' For example, 10 ordered with 4 bonus gives 6.
                TSql.Selected(New TExpOperation(New TField("A", "Cantidad"), OperacionExp.Resta, New TField("A", "Bonificado"), "Cantidad"))
                TSql.From(New TFrom("Sugerido_Detalle", "A", True))
                TSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, pParam.Empresa)
                TSql.Where(New TField("A", "Sugerido_Id"), OperadoresFiltros.Igual, pSugerido)
                TSql.Where(New TField("A", "Proveedor_Id"), OperadoresFiltros.Igual, pPrId)
                ' The same difference must be greater than 0. A line with 5 ordered and 5 bonus is
                ' left out.
                TSql.Where(New TExpOperation(New TField("A", "Cantidad"), OperacionExp.Resta, New TField("A", "Bonificado")), OperadoresFiltros.Mayor, 0)
                TSql.OrdenBy("A", "Suc_Id", TipoOrden.Ascendente)
                TSql.OrdenBy("A", "Articulo_Id", TipoOrden.Ascendente)
                If TSql.Open = False Then Throw New Exception(TSql.MSG_Error)
                ' Callers get the table under the name "Sugerido", sorted by branch and then by
                ' article.
                TSql.Data.TableName = "Sugerido"
                Return TSql.Data
            End If

            Return Nothing
        Catch ex As Exception
            ' The message is logged under the label "Cargar_Sugerido".
            _MsgError = ex.Message
            Save_Msg(Me, _MsgError, "Cargar_Sugerido")
            Return Nothing
        End Try
    End Function

#End Region

#Region "Promediar"

    ''' <summary>
    ''' For local receipts, the current detail table is read when the supplier distributes, and the
    ''' history table otherwise. Exterior receipts always read the history table.
    ''' </summary>
    Private Function Cargar_Sucursales_Distribucion(pParam As ParamFilter, pBoleta_Local As Boolean) As DataTable
        Try
            Dim nTABLE As String = String.Empty
            If pBoleta_Local Then
                If pParam.Prov_Distribuye Then
                    nTABLE = "Boleta_Local_Detalle"
                Else
                    nTABLE = "Boleta_Local_Detalle_Hist"
                End If
            Else
                nTABLE = "Boleta_Exterior_Detalle_Hist"
            End If

            ' This join finds the destination branches attached to the receipt branch as a
            ' distribution center.
            Dim nJoin4 As New TJoin(TTipoJoin.Left, "Sucursal_x_Cedi", "D", True)
            nJoin4.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            nJoin4.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Cedi_Id"))
            ' The subquery drops destinations that already have a saved row for this distribution
            ' and article, so they come only from the second query. Because the join is a left
            ' join, a failed condition leaves D, and so B and C, null instead of dropping the
            ' receipt line. DistribucionID is placed into the SQL text directly.
            nJoin4.Where(New TField("", "(Select Count(*) From dbo.Inv_Dist_Detalle_Ped Where Emp_Id = A.Emp_Id And Suc_Id = A.Suc_Id And Dist_ID = " & pParam.DistribucionID & " And Articulo_Id = A.Articulo_Id And Destino = D.Suc_Id)"), OperadoresFiltros.Igual, 0)

            Dim nJoin1 As New TJoin(TTipoJoin.Left, "Sucursal", "B", True)
            nJoin1.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            nJoin1.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))

            Dim nJoin2 As New TJoin(TTipoJoin.Left, "Articulo_x_Compra", "C", True)
            nJoin2.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            nJoin2.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            ' Only rows with Bodega_Id above 0 count. A destination's stock is summed across all
            ' of its warehouse rows for the article.
            nJoin2.Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Mayor, 0)
            nJoin2.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))

            Dim TSql As New TQuery(_Transaccion.Conexion)
            ' In this half, Cantidad is a fixed 0 and Existencia is the summed stock, or 0 when no
            ' stock row matched. Transito is the largest transit value among the matched rows.
            TSql.Selected(New TCast(New TField("B", "Suc_Id"), TypeField.Int, "ID"))
            TSql.Selected(New TField("B", "Suc_Nombre", "Nombre"))
            TSql.Selected(New TField("A", "Articulo_id", "Articulo"))
            TSql.Selected(New TValue(0, "Cantidad"))
            TSql.Selected(New TIsNull(New TSum(New TField("C", "AxC_Existencia_Total")), New TValue(0), "Existencia"))
            TSql.Selected(New TMax(New TField("C", "AxC_Transito"), "Transito"))
            TSql.From(New TFrom(nTABLE, "A", True))
            TSql.From(nJoin4)
            TSql.From(nJoin1)
            TSql.From(nJoin2)
            TSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, pParam.Empresa)
            TSql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, pParam.Sucursal)
            TSql.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, pParam.Bodega)
            TSql.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, pParam.DocId)
            ' Grouping by destination and article collapses the several warehouse rows into one
            ' row per branch and article.
            TSql.GroupBy("B", "Suc_Id")
            TSql.GroupBy("B", "Suc_Nombre")
            TSql.GroupBy("A", "Articulo_Id")

            ' This second half reads rows already saved in Inv_Dist_Detalle_Ped, matching Destino
            ' to the center's branch list for the name. It uses Articulo_x_Compra only for
            ' transit.
            Dim nJoin44 As New TJoin(TTipoJoin.Left, "Sucursal_x_Cedi", "D", True)
            nJoin44.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            nJoin44.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Cedi_Id"))
            nJoin44.Where(New TField("A", "Destino"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))

            Dim nJoin11 As New TJoin(TTipoJoin.Left, "Sucursal", "B", True)
            nJoin11.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            nJoin11.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))

            Dim nJoin22 As New TJoin(TTipoJoin.Left, "Articulo_x_Compra", "C", True)
            nJoin22.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            nJoin22.Where(New TField("A", "Destino"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            nJoin22.Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Mayor, 0)
            nJoin22.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))

            Dim TSql2 As New TQuery(_Transaccion.Conexion)
            TSql2.Selected(New TField("A", "Destino", "ID"))
            TSql2.Selected(New TField("B", "Suc_Nombre", "Nombre"))
            TSql2.Selected(New TField("A", "Articulo_Id", "Articulo"))
            ' Quantity and stock come from the saved row rather than being recomputed.
            TSql2.Selected(New TField("A", "Detalle_Cantidad", "Cantidad"))
            TSql2.Selected(New TField("A", "Detalle_Existencia", "Existencia"))
            TSql2.Selected(New TMax(New TField("C", "AxC_Transito"), "Transito"))
            TSql2.From(New TFrom("Inv_Dist_Detalle_Ped", "A", True))
            TSql2.From(nJoin44)
            TSql2.From(nJoin11)
            TSql2.From(nJoin22)
            TSql2.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, pParam.Empresa)
            TSql2.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, pParam.Sucursal)
            TSql2.Where(New TField("A", "Dist_ID"), OperadoresFiltros.Igual, pParam.DistribucionID)
            ' Only saved rows with Tipo 0 are included.
            TSql2.Where(New TField("A", "Tipo"), OperadoresFiltros.Igual, 0)
            TSql2.GroupBy("A", "Destino")
            TSql2.GroupBy("B", "Suc_Nombre")
            TSql2.GroupBy("A", "Articulo_Id")
            ' The saved quantity and stock are grouping columns, so MAX can fold transit across
            ' warehouse rows.
            TSql2.GroupBy("A", "Detalle_Cantidad")
            TSql2.GroupBy("A", "Detalle_Existencia")

            ' UNION ALL keeps every row without removing duplicates. Both queries list ID, Nombre,
            ' Articulo, Cantidad, Existencia and Transito in the same order, which the union
            ' relies on.
            Dim TUnion As New TUnion(_Transaccion.Conexion)
            TUnion.AddSql(TSql)
            TUnion.AddSql(TSql2)
            TUnion.Aplicar_Union_All = True

            Dim TSql_Final As New TQuery(_Transaccion.Conexion)
            TSql_Final.Selected(New TField("Q", "ID"))
            TSql_Final.Selected(New TField("Q", "Nombre"))
            TSql_Final.Selected(New TField("Q", "Articulo"))
            TSql_Final.Selected(New TField("Q", "Cantidad"))
            ' Sugerido is added as a constant 0 column after the union.
            TSql_Final.Selected(New TValue(0, "Sugerido"))
            TSql_Final.Selected(New TField("Q", "Existencia"))
            TSql_Final.Selected(New TField("Q", "Transito"))
            ' Indice numbers the rows within each article starting at 1, so an article with three
            ' destinations gets 1, 2 and 3. The numbering orders only by the article itself, so
            ' which branch gets which number is not tied to the final Nombre ordering.
            TSql_Final.Selected(New TField("", "Row_Number() Over(Partition By Q.Articulo Order By Q.Articulo Asc)", "Indice"))
            TSql_Final.From(New TFrom(TUnion, "Q"))
            TSql_Final.OrdenBy(New TField("Q", "Articulo"), TipoOrden.Ascendente)
            TSql_Final.OrdenBy(New TField("Q", "Nombre"), TipoOrden.Ascendente)

            If TSql_Final.Open Then
                TSql_Final.Data.TableName = "Sucursales"
                ' The table is named "Sucursales" and passes through Formatea_Datatable_Boleta
                ' before being returned.
                Return Formatea_Datatable_Boleta(TSql_Final.Data)
            Else
                Throw New Exception("Cargar_Sucursales_Distribucion: " & TSql_Final.MSG_Error)
            End If
        Catch ex As Exception
            ' This method logs with ex.Source as the context, not a fixed method name.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

#End Region

End Class
